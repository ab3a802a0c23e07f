Imports System.Diagnostics
Imports System.IO
Imports Microsoft.Win32

' Test helper: attaches one device stand-in of each model (stubs/Device/attach), and one that
' answers nothing, in the test's current folder, after clearing the device lists that Discovery
' reads, and ends them afterwards.
Public Class StandIns
    Implements IDisposable

    Private ReadOnly _ends As New List(Of String)

    Public Sub New()
        Detach()
        Attach("DI-145 SN000145 COM41")
        Attach("DI-149 SN000149 COM42")
        Attach("DI-155 SN000155 COM43 --gaps 5")
        Attach("DI-145 SN000146 COM45 --silent")
    End Sub

    Private Sub Attach(arguments As String)
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(folder, "Daq.sln"))
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        End While
        Dim start As New ProcessStartInfo(Path.Combine(folder, "stubs", "Device", "attach"), arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Environment.CurrentDirectory}
        Using attaching = Process.Start(start)
            _ends.Add(attaching.StandardOutput.ReadToEnd().Trim())
            attaching.WaitForExit()
        End Using
    End Sub

    ' Every command the stand-in on the port has received.
    Public Function Log(port As String) As String
        Return File.ReadAllText(port & ".log")
    End Function

    Private Shared Sub Detach()
        Registry.LocalMachine.DeleteSubKeyTree("SYSTEM\CurrentControlSet\Services\usbser\Enum", False)
        Registry.LocalMachine.DeleteSubKeyTree("SYSTEM\CurrentControlSet\Services\FTSER2K\Enum", False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each id In _ends
            Process.Start("kill", id).WaitForExit()
        Next
        Detach()
    End Sub
End Class

<CollectionDefinition("Devices")>
Public Class DevicesCollection
    Implements ICollectionFixture(Of StandIns)
End Class
