Imports System.IO
Imports System.Media
Imports System.Runtime.InteropServices

Module Main

#Region " Global Variables "

    ' Ramp 8 Startup Program.

    ' This program name is fixed. It is Ramp8.exe.
    ' The program that this program starts is always Ramp8-App.exe in folder APF.
    ' The last stage of this program is to download and install Ramp8-App.exe in the APF if the
    ' version number in it is different than the version number in the file LocalVersion.txt' in the APF.

    ' 8-26-2016
    ' During start up check the IP address of the server.
    ' Version 7.4
    ' Download the App Demo by default.
    ' 8-14-2016 Ramp Edition Changes
    ' Ramp8-App to Demo folder and checked in.
    ' Set up Ramp folder.
    ' Set up to download Demo folder.
    ' 5-25-2016 Change ext. from .exe to .bin
    ' 6-22-2016 Make the Edit window work
    ' 6-30-2016 Add Keyboard
    ' 7-3-2016 remove keyboard.
    ' 7-8-2016 add trade from web browser.
    ' Add showing of high impact market news.
    ' 7-12-2016 Rel 8000 Base for Model 1 Web Mgt Server Install 2
    ' Change gDataURL to web version.
    ' Enable the auto downloads.
    ' 8-31-2016 one more change


    ' Subscriber User Name.
    Public gUserName As String ' Logged in client user name.
    Public gPassword As String ' Logged in Client Password.


    Public gDataURL As String = ""

    ' Global Abort variable. Set to true to abort program.
    Public gAbort As Boolean = False

    ' Global Error Display Flag
    Public gD As Boolean = True

    ' Global Last Data.
    Public gLastData As String = ""

    ' Global InStartup Flag.
    Public gInStartup As Boolean = False

    ' Global Timer1Counter
    Public gTimer1Counter As Long

    ' Global Title Bar Updated every 6 secs.
    Public gUpdateInterval As Long = 6000

    ' Global App Data Folder Set at Start up.
    Public APF As String = ""

    ' Global Last h2 tag value begin.
    Public gLasth2 As String = ""

    ' Global Last State  
    ' Values are normal, error, warning, urgent.
    Public gLastState As String = "normal"

    ' Global Play Audio Alert On or Off.
    Public gPlayAudioAlert As Boolean = True

    ' Global Error String
    Public gE As String = ""

    ' Global Report Errors
    ' False Errors Stored in APF\R8-Errors.txt.
    ' True Errors are popped up with message box plus stored in file.
    Public gReportErrors As Boolean = False


    ' Global Alert Text For Ramp 8
    Public gShowForex As Boolean
    Public gShowUSStocks As Boolean
    Public gShowOnly As Boolean
    Public gShowOnlyArray() As String

#End Region

#Region " Play Sound. "

    Public Declare Auto Function PlaySound Lib "winmm.dll" (ByVal name As String, ByVal hmod As Integer, ByVal flags As Integer) As Integer
    Public Declare Auto Function PlaySound Lib "winmm.dll" (ByVal name As Byte(), ByVal hmod As Integer, ByVal flags As Integer) As Integer

    Public Const SND_SYNC As Integer = &H0
    Public Const SND_ASYNC As Integer = &H1
    Public Const SND_MEMORY As Integer = &H4
    Public Const SND_ALIAS As Integer = &H10000
    Public Const SND_NODEFAULT As Integer = &H2
    Public Const SND_FILENAME As Integer = &H20000
    Public Const SND_RESOURCE As Integer = &H40004

#End Region

#Region " Install Error Log. "

    Public Sub InstallLogError(ByVal st As String)

        FileClose(2)
        FileOpen(2, APF & "\InstallErrorLog.txt", OpenMode.Append)
        Print(2, vbCrLf)
        Print(2, st)
        Print(2, vbCrLf)
        FileClose(2)


    End Sub


#End Region

End Module
