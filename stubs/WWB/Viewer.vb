' Stand-in for the viewer's process (WWB.exe RECORDING), which the program starts: it stays up
' until it is ended or the program that started it ends.
Module Viewer
    Sub Main()
        Dim parent = CInt(File.ReadAllText("/proc/self/stat").Split(")"c)(1).Split(" "c)(2))
        Do While Directory.Exists("/proc/" & parent)
            Threading.Thread.Sleep(500)
        Loop
    End Sub
End Module
