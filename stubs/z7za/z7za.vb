' Stand-in for 7-Zip's Windows console (z7za.exe), which cannot run here. SetPdv unpacks this
' managed exe from its resources and starts it as z7za.exe; Mono runs it. It takes the same
' command line, turns the Windows "\" into "/" and hands it to Debian's 7-Zip (7za, p7zip-full),
' passing its output through and returning its exit code.
Module z7za
    Function Main(args As String()) As Integer
        Dim startInfo As New ProcessStartInfo("7za", String.Join(" ", args.Select(Function(a) """" & a.Replace("\", "/") & """")))
        startInfo.UseShellExecute = False
        Using proceso As Process = Process.Start(startInfo)
            proceso.WaitForExit()
            Return proceso.ExitCode
        End Using
    End Function
End Module
