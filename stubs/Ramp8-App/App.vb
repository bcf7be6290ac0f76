' Stand-in for Ramp8-App, the client program that Ramp8.exe downloads and starts; it is not in this repository.
' It is built with the update server's webversion.txt inside it, so its release is the one that file names,
' and records that release in %APPDATA%\Ramp8\LocalVersion.txt in the Rel=<release>, form that Form1 reads.

Module App

    Sub Main()
        Dim LS As String

        Using Reader As New StreamReader(Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("webversion.txt"))
            LS = Reader.ReadLine()
        End Using

        FileOpen(1, Environ("APPDATA") & "\Ramp8\LocalVersion.txt", OpenMode.Output)
        PrintLine(1, LS)
        FileClose(1)
    End Sub

End Module
