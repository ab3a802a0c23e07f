' Finds attached devices by reading the Windows registry instead of scanning ports.
' UsbComEnumerateRegistry walks one serial driver's instance list and keeps paths containing the
' vendor ID. It maps each product ID to a device type and reads the COM port from the instance's
' Device Parameters key. DiscoverUsb runs this for the usbser and FTSER2K drivers and opens each
' usbser port briefly to read a serial number. DiscoverAll, DiscoverModel and DiscoverSerial build
' on it, so every call repeats the walk and the probing.
Imports System.IO.Ports
Imports Microsoft.Win32

Namespace Connections
''' <summary>
''' Provide methods to discover devices/models attached using the various computer interfaces.
''' </summary>
Public NotInheritable Class Discovery
	Private Sub New()
	End Sub
	
	''' <summary>
	''' Discover all types of connections to PRIBERO products.
	''' </summary>
	''' <returns>IConnection[]</returns>
    Public Shared Function DiscoverAll() As Connections.IConnection()
        Dim connectionlist As New List(Of IConnection)

        ' DiscoverUsb returns Nothing on any failure, which yields an empty array here.
        Dim usbconnections As Connections.IConnection() = DiscoverUsb()
        If Not usbconnections Is Nothing Then
            connectionlist.AddRange(usbconnections)
        End If

        Return connectionList.ToArray

    End Function

    ''' <summary>
    ''' Perform a discovery of USB connections 
	''' </summary>
	''' <returns>IConnection[]</returns>
    Public Shared Function DiscoverUsb() As Connections.IConnection()
        Dim connectionList As List(Of IConnection) = New List(Of IConnection)()
        Try
            'Look for the DI-155 as a comm port.
            Dim usbconnections As Connections.IConnection() = UsbComEnumerateRegistry(Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\"), Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\usbser\Enum\"))
            If Not (usbconnections Is Nothing) Then
                Dim tmpconnection As IConnection
                For Each tmpconnection In usbconnections
                    Try
                        ' If the first Connect throws, the port is closed, given 100 ms and opened
                        ' once more. A second failure falls to the outer Catch, and that device
                        ' gets no serial number.
                        Try
                            tmpconnection.Connect()
                        Catch ex As Exception
                            tmpconnection.Disconnect()
                            System.Threading.Thread.Sleep(100)
                        End Try
                        If tmpconnection.IsConnected = False Then
                        tmpconnection.Connect()
                        End If
                        DirectCast(tmpconnection,UsbConnection)._SerialPort.DiscardInBuffer
                        DirectCast(tmpconnection,UsbConnection)._SerialPort.Write("info 6" + vbCr)
                        Dim tmpSNStopwatch As Stopwatch = New Stopwatch
                        tmpSNStopwatch.Start

                        ' Polls every 10 ms until at least 18 bytes are buffered, for 1,000 ms
                        ' at most; a shorter reply leaves the serial number empty.
                        While DirectCast(tmpconnection,UsbConnection)._SerialPort.BytesToRead < 18 AndAlso tmpSNStopwatch.ElapsedMilliseconds < 1000
                            Threading.Thread.Sleep(10)
                        End While

                        tmpSNStopwatch.Stop()
                        Dim strbuf As String = DirectCast(tmpconnection,UsbConnection)._SerialPort.ReadExisting()
                        If (Len(strbuf) >= 18) Then
                            Try
                                Dim pos As Integer = strbuf.IndexOf("info 6")
                                ' Takes the 8 characters that start 7 past where the echoed "info
                                ' 6" begins, that is, after the command and one separator. A reply
                                ' too short for that throws and leaves the serial number empty.
                                strbuf = strbuf.Substring((pos + 7), 8)
                            Catch ex As Exception
                                strbuf=""
                            End Try
                            Else
                            strbuf = ""
                        End If
                        DirectCast(tmpconnection, UsbConnection)._SerialNumber = strbuf
                        tmpconnection.Disconnect

                    Catch ex As Exception
                    End Try
                Next
                ' Every entry is added, including ones whose probe failed; those keep a Nothing
                ' serial number, as do the FTSER2K entries below, which are never probed.
                connectionList.AddRange(usbconnections)
            End If

            'Look for the DI-149 as a comm port
            usbconnections = UsbComEnumerateRegistry(Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\"),Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\FTSER2K\Enum\"))
            If Not (usbconnections is Nothing) Then
                connectionList.AddRange(usbconnections)
            End If
            Return connectionList.ToArray

        Catch ex As Exception
            Return Nothing
        End try

    End Function

    Private Shared Function UsbComEnumerateRegistry(ByVal regKeyInstalled As RegistryKey, ByVal regKeyConnected As RegistryKey) As IConnection()
    	Dim connectionList As New List(Of IConnection)
    	
    	If (regKeyConnected Is Nothing Or regKeyInstalled Is Nothing) Then
    		Return nothing
    	End If

        ' Only Windows versions with a major number above 4 are searched; others get Nothing.
        If Environment.OSVersion.Version.Major > 4 Then

            Try
                Dim nodeCount As Integer
                Dim regKey As RegistryKey
                Dim dq As UsbConnection = Nothing

                Dim str As String
                ' Values "0" to Count-1 each hold one device instance path. A missing Count
                ' converts to 0, so the loop then runs zero times.
                nodeCount = CInt(regKeyConnected.GetValue("Count")) - 1
                For i As Integer = 0 To nodeCount
                  Try
                    str = CStr(regKeyConnected.GetValue(i.ToString))
                    If (str.ToUpper().Contains(UsbConnection.VID_PRIBERO_S) = True) Then
                        ' A length of 21 guarantees that characters 17 to 20 exist; in a path of
                        ' the form USB\VID_xxxx&PID_xxxx\..., they are the product ID digits. Text
                        ' that isn't hexadecimal throws, and only this entry is skipped.
                        If str.Length >= 21 Then
                            Select Case UInt32.Parse(str.Substring(17, 4), System.Globalization.NumberStyles.HexNumber)
                            	case &h1450
                                    dq = New UsbConnection(GetType(Pribero.Devices.DI145))
                                
                                Case &h1490
                                    dq = New UsbConnection(GetType(Pribero.Devices.DI149))
                                Case &h1550
                                    dq = New UsbConnection(GetType(Pribero.Devices.DI155))
                                ' An unrecognized product adds a Nothing entry; DiscoverModel and
                                ' DiscoverSerial test each entry for Nothing.
                                Case Else
                                	dq = nothing
                                	connectionList.Add(dq)
                            End Select
                            If Not (dq Is Nothing) Then
                                regKey = regKeyInstalled.OpenSubKey(str & "\Device Parameters")
                                ' Keeps "COM" plus the characters after the first three of
                                ' PortName, so "COM7" gives "COM7". A missing Device Parameters
                                ' key throws and skips the entry.
                                dq.Port = "COM" & CStr(regKey.GetValue("PortName")).Substring(3)
                                regKey.Close()

                                connectionList.Add(dq)
                            End If
                        End If
                    End If
                  Catch ex As Exception
                    ' An entry that can't be read is skipped; the others are still found.
                  End Try
                Next i
            Catch ex As Exception
                Return Nothing
            End Try
			return connectionList.ToArray()
        End If

		return nothing

    End Function
    
    ''' <summary>
    ''' Perform a discovery of ethernet connected PRIBERO products.
	''' (NOT YET IMPLEMENTED)
	''' </summary>
	''' <returns>IConnection[]</returns>
    Public Shared Function DiscoverEthernet() As Connections.IConnection()
        Throw New NotImplementedException
    End Function
    
    ''' <summary>
    ''' Discover devices of a particular model.
	''' </summary>
	''' <param name="model">Type of the model you are looking for.</param>
	''' <returns>IConnection[]</returns>
	Public Shared Function DiscoverModel(ByVal model As System.Type) As Connections.IConnection()
		Dim modellist As New List(Of IConnection)

		For Each con as IConnection in Discovery.DiscoverAll
		if Not (con Is nothing) Then
			if(con.ModelType = model) Then
				modellist.Add(con)
			End If
		End If
		Next
		' No match returns Nothing rather than an empty array.
		If modellist.Count = 0 Then
			return Nothing
		Else
			Return modellist.ToArray()
		End If
		
	End Function
	
	''' <summary>
	''' Find a connection that has been uniquely identified by its serial number.
	''' </summary>
	''' <param name="SerialNumber">Serial number of the device you want</param>
	''' <returns>IConnection</returns>
	Public Shared Function DiscoverSerial(ByVal SerialNumber As String) As Connections.IConnection
		
		' Returns the first connection whose serial number matches.
		For Each con as IConnection in discovery.DiscoverAll
			If Not (con Is nothing) Then
				If con.SerialNumber = SerialNumber Then
					Return con
				End If
			End If
		Next
		return nothing
	End Function
End Class
End Namespace
