Imports System.IO
Imports System.Net

Public Class Form1

    ''' <summary>
    ''' Start the work from a timer rather than from Load, so the form can be shown and painted
    ''' before the blocking download steps run half a second later.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Timer1.Interval = 500
        Timer1.Enabled = True

    End Sub

    ''' <summary>
    ''' Each step has its own Try, so a failing step records lStep and the exception in gE and then
    ''' the next step still runs. From the later steps on, InstallLogError also gets the message.
    ''' The flow is: prepare the folder and logs, read the local and web release strings, decide
    ''' DownloadRequired, fetch the app if needed, launch it, then arm Timer2 to end this process.
    ''' </summary>
    Private Sub DownloadFiles()

        Dim lErr As String = "Ramp 8.0 Startup Program Form1 Sub DownloadFiles()"
        Dim lStep As String = " Dim "
        Dim i As Integer = 1
        Dim LS As String = ""
        Dim LS2 As String = ""
        Dim LS3 As String = ""
        Dim LS4 As String = ""
        ' Long positions from InStr, passed to Mid when extracting the text between "Rel=" and the
        ' first comma.
        Dim Pos1 As Long = 0
        Dim Pos2 As Long = 0
        Dim PathExist As Boolean = False
        Dim Response As System.Net.HttpWebResponse = Nothing
        Dim PageSource As String
        Dim WebVersion As String = ""
        Dim DownloadRequired As Boolean = False
        ' Defaults to "0" so that, if LocalVersion.txt cannot be parsed, the comparison with the
        ' web string still has a value and normally differs.
        Dim LocalVersion As String = "0"
        Dim Client As New System.Net.WebClient
        Dim NotFoundMessage As String = ""
        Dim RunApp As Boolean

        ' With gD forced to True, every Catch below shows its error in a MsgBox as well as storing
        ' it in gE.
        gD = True

        lStep = " Define Application Folder as APF "
        Try

            ' PathExist becomes True only when the folder is created here, and Section4 copies the
            ' launch folder's files only in that case.
            PathExist = False
            LS3 = Environ("APPDATA")
            APF = LS3 & "\Ramp8"
            LS = Dir(APF, FileAttribute.Directory)
            If LS = "" Then
                ' APF Does not exist.
                PathExist = True
                MkDir(APF)
                P("APF Created Successfully.")
                ' Create it.
            Else
                P("APF Already Exist")
            End If

        Catch ex As Exception
            gE = "Error in sub " & lErr & vbCrLf & "Section = " & lStep & vbCrLf & "Error = " & ex.ToString
            If gD = True Then
                MsgBox(gE)
            End If
        End Try

        lStep = "Open Progress.txt"
        Try

            FileClose(3)
            ' Output mode truncates the progress log for this run, including the lines P appended
            ' just before, which then remain only in ListBox1.
            FileOpen(3, APF & "\Startup-Progress.txt", OpenMode.Output)
            Print(3, "Line 1" & vbCrLf)
            FileClose(3)

        Catch ex As Exception
            gE = "Error in sub " & lErr & vbCrLf & "Section = " & lStep & vbCrLf & "Error = " & ex.ToString
            If gD = True Then
                MsgBox(gE)
            End If
        End Try

        lStep = " Delete InstallErrorLog.txt "
        Try

            LS3 = APF & "\InstallErrorLog.txt"
            LS4 = Dir(LS3, FileAttribute.Normal)
            If LS4 <> "" Then
                P("Delete InstallErrorLog.txt")
                Kill(LS3)
                P("InstallErrorLog.txt deleted successfully")
            Else
                P("InstallErrorLog.txt did not exist.")
            End If

        Catch ex As Exception
            gE = "Error in sub " & lErr & vbCrLf & "Section = " & lStep & vbCrLf & "Error = " & ex.ToString
            If gD = True Then
                MsgBox(gE)
            End If
        End Try

        lStep = " Look for LocalVersion.txt file in the app. folder APF. "
        Try

            LS3 = APF & "\LocalVersion.txt"
            LS4 = Dir(LS3, FileAttribute.Normal)
            If LS4 = "" Then
                ' LocalVersion.txt file not found set force DownloadRequired = True.
                P("LocalVersion.txt Not Found.")
                DownloadRequired = True
                ' With no local version, skip the version read, the web check and the exe check;
                ' DownloadRequired is already True.
                GoTo Section4
            Else
                P("LocalVersion.txt Found.")
            End If

        Catch ex As Exception
            gE = "Error in sub " & lErr & vbCrLf & "Section = " & lStep & vbCrLf & "Error = " & ex.ToString
            If gD = True Then
                MsgBox(gE)
            End If
            InstallLogError(gE)
        End Try

        lStep = " Read LocalVersion from LocalVersion.txt file in the APF. "
        Try

            LS3 = APF & "\LocalVersion.txt"
            LS4 = Dir(LS3, FileAttribute.Normal)
            If LS4 <> "" Then

                ' LocalVersion.txt file found.
                ' Open it and read the version data.
                P("Open LocalVersion.txt")
                FileClose(1)
                FileOpen(1, LS3, OpenMode.Input)
                LS2 = LineInput(1)
                FileClose(1)
                P("Parce LocalVersion.txt")
                ' For a first line such as "Rel=8.1,x", InStr gives 1, so Pos1 = 5 and Pos2 = 8,
                ' and Mid returns the three characters "8.1". With no comma, Pos2 is 0 and the
                ' negative length makes Mid throw into the Catch, leaving LocalVersion at "0".
                Pos1 = InStr(LS2, "Rel=") + 4
                Pos2 = InStr(LS2, ",")
                LocalVersion = Mid(LS2, Pos1, Pos2 - Pos1)
                P("Local Version = " & LocalVersion)

            Else

                ' File Not found.
                P("LocalVersion.txt found")
            End If

        Catch ex As Exception
            gE = "Error in sub " & lErr & vbCrLf & "Section = " & lStep & vbCrLf & "Error = " & ex.ToString
            If gD = True Then
                MsgBox(gE)
            End If
            InstallLogError(gE)
        End Try

        Try
            lStep = " Download WebVersion.txt "
            ' Download the WebVersion.txt
            P("Navigatr to WebVersion.txt")
            LS = "https://www.updates.example/install-R8/webversion.txt"
            ' Busy-wait with DoEvents until the page finishes loading, keeping the form
            ' responsive. Body.InnerHtml is then both saved to WebVersion.txt and parsed with the
            ' same "Rel=" rule.
            WebBrowser1.Navigate(LS)
            While WebBrowser1.ReadyState <> WebBrowserReadyState.Complete
                Application.DoEvents()
            End While
            LS = WebBrowser1.Document.Body.InnerHtml
            P("WebVersion html = " & LS)

            lStep = " Create the WebVersion.txt file. "
            P("Create the WebVersion.txt file.")
            LS3 = APF & "\WebVersion.txt"
            FileClose(1)
            FileOpen(1, LS3, OpenMode.Output)
            Print(1, LS)
            FileClose(1)
            P("WebVersion.txt file creation complete")

            lStep = " Compare Local and Web Versions "
            P("Compare Local and Web Versions")

            Pos1 = InStr(LS, "Rel=") + 4
            Pos2 = InStr(LS, ",")
            WebVersion = Mid(LS, Pos1, Pos2 - Pos1)
            P("WebVersion = " & WebVersion)
            P("Local Version = " & LocalVersion)

            ' Plain string inequality: any difference, newer or older, triggers a download. If
            ' this Try fails before this point, DownloadRequired keeps its earlier value.
            If WebVersion <> LocalVersion Then
                DownloadRequired = True
                P("Download Files = True")
            Else
                DownloadRequired = False
                P("Download Files = False")
            End If

        Catch ex As Exception
            gE = "Error in sub " & lErr & vbCrLf & "Section = " & lStep & vbCrLf & "Error = " & ex.ToString
            If gD = True Then
                MsgBox(gE)
            End If
            InstallLogError(gE)
        End Try

Section2:
        Try

            lStep = " Look for Ramp8-App.exe "
            LS3 = APF & "\Ramp8-App.exe"
            LS4 = Dir(LS3, FileAttribute.Normal)
            ' A missing executable forces a download even when the version strings matched.
            If LS4 = "" Then
                P("Local Ramp8-App.exe not Found Set DownloadFiles to True")
                DownloadRequired = True
            Else
                P("Local Ramp8-App.exe Found")
            End If

        Catch ex As Exception
            gE = "Error in sub " & lErr & vbCrLf & "Section = " & lStep & vbCrLf & "Error = " & ex.ToString
            If gD = True Then
                MsgBox(gE)
            End If
            InstallLogError(gE)
        End Try

Section4:
        Try

            lStep = " Copy Files to App Folder. "
            If PathExist = True Then

                LS = My.Computer.FileSystem.CurrentDirectory
                LS = LS & "\*.*"
                ' Dir returns bare file names. FileCopy gets the bare name as its source, so it
                ' resolves against the same current directory that was listed. The two executables
                ' are skipped.
                LS2 = Dir(LS, FileAttribute.Normal)

                Do
                    LS3 = APF & "\" & LS2
                    If LS2 <> "Ramp8.exe" And LS2 <> "Ramp8-App.exe" Then
                        FileCopy(LS2, LS3)
                    End If
                    LS2 = Dir()
                Loop Until LS2 = ""

            End If

        Catch ex As Exception
            gE = "Error in sub " & lErr & vbCrLf & "Section = " & lStep & vbCrLf & "Error = " & ex.ToString
            If gD = True Then
                MsgBox(gE)
            End If
            InstallLogError(gE)
        End Try

        ' Download the app if needed.
        Try
            ' LocalVersion.txt is deleted before downloading. The exit check in Timer2 then waits
            ' until that file exists again.
            If DownloadRequired = True Then
                P("New Ramp8-App.bin download required.")

                lStep = " Delete LocalVersion.txt "
                LS3 = APF & "\LocalVersion.txt"
                LS4 = Dir(LS3, FileAttribute.Normal)
                If LS4 <> "" Then
                    P("Delete LocalVersion.txt")
                    Kill(LS3)
                    P("LocalVersion.txt Deleted")
                End If

                lStep = " Download Ramp8-App.bin "
                P("Download Ramp8-App.bin")
                LS = "https://www.updates.example/install-R8/Ramp8-App.bin"
                LS3 = APF & "\Ramp8-App.bin"
                LS4 = APF & "\Ramp8-App.exe"
                ' The file is downloaded under a .bin name and then copied over Ramp8-App.exe. If
                ' the download throws, the copy is skipped and any existing executable is left in
                ' place.
                Client.DownloadFile(LS, LS3)
                P("New App Download Complete")

                lStep = "Copy Ramp8-App.bin to Ramp8-App.exe "
                P("Copy Ramp8-App.bin to Ramp8-App.exe Started")
                FileCopy(LS3, LS4)
                P("Copy Ramp8-App.bin to Ramp8-App.exe Completed")

            Else
                P("New Ramp8-App.bin download not required.")
            End If

        Catch ex As Exception
            gE = "Error in sub " & lErr & vbCrLf & "Section = " & lStep & vbCrLf & "Error = " & ex.ToString
            If gD = True Then
                MsgBox(gE)
            End If
            InstallLogError(gE)
        End Try

        lStep = " Shell to Ramp8-App.exe "
        Try
            ' Shell to the App.
            LS3 = APF & "\Ramp8-App.exe"
            LS4 = Dir(LS3, FileAttribute.Normal)
            ' Launch is based only on the executable being present, whether or not a download
            ' happened in this run.
            If LS4 <> "" Then
                P("Shell to Ramp8-App.exe Started")
                Dim proc As New Process
                proc.StartInfo.FileName = LS3
                proc.Start()
                P("Shell to Ramp8-App.exe Completed")
                RunApp = True
            Else
                NotFoundMessage = "The file " & LS3 & " was not found. Check you fire wall and be sure that Ramp8 has permission to download files."
                MsgBox(NotFoundMessage)
                P(NotFoundMessage)
                Label1.Text = "The file " & LS3 & " was not found."
                ListBox1.Items.Add("The file " & LS3 & " was not found.")
                RunApp = False
                ' On failure, the form grows to 5.2 times its height and 2.5 times its width, and
                ' it stays open since RunApp is False.
                Me.Height = Me.Height * 5.2
                Me.Width = Me.Width * 2.5
            End If

        Catch ex As Exception
            gE = "Error in sub " & lErr & vbCrLf & "Section = " & lStep & vbCrLf & "Error = " & ex.ToString
            If gD = True Then
                MsgBox(gE)
            End If
            InstallLogError(gE)
        End Try


        lStep = " Exit using Timer 2. "
        Try
            ' Exit this process.
            If RunApp = True Then
                Timer2.Interval = 1000
                Timer2.Enabled = True
            End If

        Catch ex As Exception
            gE = "Error in sub " & lErr & vbCrLf & "Section = " & lStep & vbCrLf & "Error = " & ex.ToString
            If gD = True Then
                MsgBox(gE)
            End If
            InstallLogError(gE)
        End Try


    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' Disabling the timer first makes DownloadFiles run only once.
        Timer1.Enabled = False

        DownloadFiles()

    End Sub

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        Dim LS As String = ""

        ' Every second, check for LocalVersion.txt and end the whole process once it exists. If it
        ' never appears, the timer keeps polling and the form stays open.
        LS = Dir(APF & "\LocalVersion.txt", FileAttribute.Normal)
        If LS <> "" Then
            End ' Exit the App.
        End If

    End Sub

    ''' <summary>
    ''' Logs one progress line both on screen and in Startup-Progress.txt. DoEvents lets the list
    ''' box repaint during the long synchronous steps. File number 3 is closed before reopening in
    ''' Append mode, so a handle left open does not block the write. APF must already be set before
    ''' the first call.
    ''' </summary>
    Public Sub P(ByVal LS As String)

        ListBox1.Items.Add(LS)
        Application.DoEvents()
        FileClose(3)
        FileOpen(3, APF & "\Startup-Progress.txt", OpenMode.Append)
        LS = LS & vbCrLf
        Print(3, LS)
        FileClose(3)


    End Sub


End Class
