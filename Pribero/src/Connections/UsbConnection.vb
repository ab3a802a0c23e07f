' Wraps a SerialPort as a device connection. The constructor fixes the model names from the device
' type and sets 500 ms timeouts. The port name comes later through Port, which Discovery sets
' before any Connect. Connect opens the port and forwards each DataReceived to the Friend NewData
' event, and Disconnect undoes both; Discovery also reaches _SerialPort and _SerialNumber
' directly.
Imports System.IO.Ports
Imports Microsoft.Win32

Namespace Connections
''' <summary>
''' Serial-port connection to a USB-attached PRIBERO product.
''' </summary>
Public Class UsbConnection
	Implements IConnection
	Implements IConnectionIO
	
	Friend Const VID_PRIBERO_S = "VID_0683"

    Protected Friend WithEvents _SerialPort As SerialPort
    Private _Manufacturer As String
	Private _Model As String
	Private _ModelType As Type
	Private _Series As String
	Friend _SerialNumber As String
	
	Private Sub New()
	End Sub
	
	''' <summary>
	''' Only the exact DI145, DI149 and DI155 types are accepted; any other Type, subclasses
	''' included, throws NotSupportedException.
	''' </summary>
	Public Sub New(ByVal model As System.Type)
		_ModelType = model
		Select Case _ModelType
			Case GetType(Devices.DI145)
				_Model = "DI-145"
				_Series = "DI-145"
			Case GetType(Devices.DI149)
				_Model = "DI-149"
				_Series = "DI-149"
			Case GetType(Devices.DI155)
				_Model = "DI-155"
				_Series = "DI-155"
				
			Case Else
				Throw New NotSupportedException
		End Select
		
		_Manufacturer = Constants.Manufacturer
		
		_SerialPort = New SerialPort
		' A threshold of 1 raises DataReceived as soon as any byte arrives. The carriage-return
		' NewLine matches the commands, which end in vbCr.
		_SerialPort.ReceivedBytesThreshold = 1
		_SerialPort.ReadTimeout = 500
		_SerialPort.WriteTimeout = 500
		_SerialPort.NewLine = ControlChars.Cr
	End Sub
	
	''' <summary>
	''' 0 stands for no timeout: SerialPort's -1 reads back as 0 and setting 0 stores -1. Negative
	''' values are ignored.
	''' </summary>
	Public Property ReadTimeout() As Integer Implements Pribero.Connections.IConnection.ReadTimeout
		Get
			If _SerialPort.ReadTimeout = -1 Then
				Return 0
			End If
			Return _SerialPort.ReadTimeout
		End Get
		Set (Value As Integer)
			If Value = 0 Then
				_SerialPort.ReadTimeout = -1
			ElseIf Value > 0 Then
				_SerialPort.ReadTimeout = Value
			End If
		End Set
	End Property
	
	Public Property WriteTimeout() As Integer Implements Pribero.Connections.IConnection.WriteTimeout
		Get
			If _SerialPort.WriteTimeout = -1 Then
				Return 0
			End If
			Return _SerialPort.WriteTimeout
		End Get
		Set (Value As Integer)
			If Value = 0 Then
				_SerialPort.WriteTimeout = -1
			ElseIf Value > 0 Then
				_SerialPort.WriteTimeout = Value
			End If
		End Set
	End Property
	
	''' <summary>
	''' The handler is added only after Open succeeds; opening a port that is already open throws
	''' InvalidOperationException from SerialPort.
	''' </summary>
	Public Sub Connect() Implements Pribero.Connections.IConnection.Connect
		_SerialPort.Open
		AddHandler _SerialPort.DataReceived, AddressOf OnNewData
	End Sub
	
	''' <summary>
	''' Any exception is swallowed, so this also runs without error on a port that never opened.
	''' </summary>
	Public Sub Disconnect() Implements Pribero.Connections.IConnection.Disconnect
		Try
			RemoveHandler _SerialPort.DataReceived, AddressOf OnNewData
			_SerialPort.DiscardInBuffer
			_SerialPort.Close
		Catch ex As Exception
		End Try
		
	End Sub
	
	Public ReadOnly Property IsConnected() As Boolean Implements Pribero.Connections.IConnection.IsConnected
		get
			Return _SerialPort.IsOpen
		end get
	End Property
	
	Public ReadOnly Property Manufacturer() As String Implements Pribero.Connections.IConnection.Manufacturer
		get
			Return _Manufacturer
		end get
	End Property
	
	Public ReadOnly Property Model() As String Implements Pribero.Connections.IConnection.Model
		get
			Return _Model
		end get
	End Property
	
	Public ReadOnly Property ModelType() As Type Implements Pribero.Connections.IConnection.ModelType
		get
			Return _ModelType
		end get
	End Property
	
	Public ReadOnly Property Series() As String Implements Pribero.Connections.IConnection.Series
		get
			Return _Series
		end get
	End Property
	
	Public ReadOnly Property SerialNumber() As String Implements Pribero.Connections.IConnection.SerialNumber
		get
			Return _SerialNumber
		end get
	End Property

	#Region "IConnection(IO)"
	''' <summary>
	''' Returns only once size bytes have arrived; a gap longer than ReadTimeout throws
	''' TimeoutException out of the loop.
	''' </summary>
	Public Function Read(ByVal buffer() As Byte,ByVal offset As Integer,ByVal size As Integer) As Integer Implements IConnectionIO.Read
		' A serial read may return fewer bytes than asked for; read on until all size have come.
		Dim count As Integer = 0
		Do While count < size
			count += _SerialPort.Read(buffer, offset + count, size - count)
		Loop
		return size
	End Function

	Public Function Write(ByVal buffer() As Byte,ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Write
		_SerialPort.Write(buffer, offset, size)
		return size
	End Function

	Public readonly Property Available() As Integer Implements IConnectionIO.Available
		Get
			return _SerialPort.BytesToRead
		End Get
	End Property

	#End Region
		
	#Region "Events"
	Friend Event NewData(sender As Object, e As EventArgs)
    ''' <summary>
    ''' SerialPort raises DataReceived on a secondary thread, so NewData handlers run there too.
    ''' </summary>
    Protected Overridable Sub OnNewData(sender As Object, e As EventArgs)
        RaiseEvent NewData(Me, e)
    End Sub
    #End Region

    Public Property Port() As String
        Get
            Return _SerialPort.PortName
        End Get
        Set(value As String)
            ' Setting PortName while the port is open throws InvalidOperationException.
            _SerialPort.PortName = value
        End Set
    End Property
End Class
End Namespace
