' Stand-in for two members that Mono's System.IO.Ports.SerialPort lacks: it never raises
' DataReceived, and setting ReceivedBytesThreshold throws NotImplementedException. This class
' adds only those two; a background poll raises DataReceived while BytesToRead reaches the
' threshold. Pribero references it off Windows only, where UsbConnection binds to it by name.
Public Class SerialPort
    Inherits System.IO.Ports.SerialPort

    Private ReadOnly _lock As New Object
    Private _handlers As SerialDataReceivedEventHandler
    Private _poll As Thread

    Public Shadows Property ReceivedBytesThreshold As Integer = 1

    Public Shadows Custom Event DataReceived As SerialDataReceivedEventHandler
        AddHandler(value As SerialDataReceivedEventHandler)
            SyncLock _lock
                _handlers = CType([Delegate].Combine(_handlers, value), SerialDataReceivedEventHandler)
                If _poll Is Nothing Then
                    _poll = New Thread(AddressOf Poll) With {.IsBackground = True}
                    _poll.Start()
                End If
            End SyncLock
        End AddHandler
        RemoveHandler(value As SerialDataReceivedEventHandler)
            SyncLock _lock
                _handlers = CType([Delegate].Remove(_handlers, value), SerialDataReceivedEventHandler)
            End SyncLock
        End RemoveHandler
        RaiseEvent(sender As Object, e As SerialDataReceivedEventArgs)
            Dim handlers = _handlers
            If handlers IsNot Nothing Then handlers.Invoke(sender, e)
        End RaiseEvent
    End Event

    ' Handlers run one at a time on this thread, which ends once the last handler is removed.
    Private Sub Poll()
        Do
            SyncLock _lock
                If _handlers Is Nothing Then
                    _poll = Nothing
                    Exit Do
                End If
            End SyncLock
            Try
                If IsOpen AndAlso BytesToRead >= ReceivedBytesThreshold Then RaiseEvent DataReceived(Me, Nothing)
            Catch ex As Exception
                ' The port closed between the check and the read.
            End Try
            Thread.Sleep(5)
        Loop
    End Sub
End Class
