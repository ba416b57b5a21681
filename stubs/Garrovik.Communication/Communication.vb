' Stand-in for Garrovik.Communication.Communication, the entry class of GarroVik's communication
' library (not to be had here). It reaches no real serial port: the only port is the one where the
' simulated control box sits (see SimulatedControlBox).

''' <summary>
''' Opens a port, finds the XCP control box behind it and hands it out as ControlBox.
''' </summary>
Public Class Communication
    Public Enum EnumDeviceClass As Integer
        ControlBox_XCP = 1
    End Enum

    Public ReadOnly Property SerialPort As New PortConnection()

    ''' <summary>The box found by the last GetConnectedDevice; a new object on every call.</summary>
    Public ReadOnly Property ControlBox As IControlBox
        Get
            Return FoundControlBox
        End Get
    End Property

    Public ReadOnly Property PortIsOpen As Boolean
        Get
            Return SerialPort.IsOpen
        End Get
    End Property

    Private FoundControlBox As IControlBox

    ''' <summary>Returns 0, or -1 when the port does not exist or is in use.</summary>
    Public Function Open(ByVal PortName As String) As Integer
        If SerialPort.IsOpen Then Close()
        Return SerialPort.Open(PortName)
    End Function

    Public Sub Close()
        FoundControlBox = Nothing
        SerialPort.Close()
    End Sub

    ''' <summary>
    ''' Asks the open port for a device of the class. Returns the number found (0 or 1) and keeps the
    ''' box as ControlBox. With InitInterface the port's DTR line is toggled first.
    ''' </summary>
    Public Function GetConnectedDevice(ByVal DeviceClass As EnumDeviceClass, ByVal InitInterface As Boolean) As Integer
        FoundControlBox = Nothing
        If Not SerialPort.IsOpen OrElse DeviceClass <> EnumDeviceClass.ControlBox_XCP Then Return 0
        Dim box As New UnknownXCPControlbox(SerialPort)
        If InitInterface AndAlso box.InitSerialInterface() < 0 Then Return 0
        If SerialPort.Box Is Nothing Then Return 0
        FoundControlBox = box
        Return 1
    End Function

    ''' <summary>
    ''' Tries every port in turn and returns the first one with a device of the class, with its version
    ''' info; "" when none answers. Ports are closed again afterwards.
    ''' </summary>
    Public Function GetComPortOfConnectedXCPControlbox(ByRef VersionInfo As IControlBox.StructVersionInfo, ByVal DeviceClass As EnumDeviceClass) As String
        For Each portName As String In SerialPort.GetPortNames()
            If Open(portName) < 0 Then Continue For
            Try
                If GetConnectedDevice(DeviceClass, True) > 0 AndAlso ControlBox.Connect() >= 0 Then
                    VersionInfo = ControlBox.ControlboxVersionInfo
                    ControlBox.Disconnect()
                    Return portName
                End If
            Finally
                Close()
            End Try
        Next
        Return ""
    End Function
End Class

''' <summary>
''' The library's serial port. Only the simulated box's port can be opened; a port is open by one
''' owner at a time. Bytes the box sends while nobody is connected wait here (BytesToRead, Read).
''' </summary>
Public Class PortConnection
    Private OpenBox As SimulatedControlBox

    Public Function GetPortNames() As String()
        Dim name As String = SimulatedControlBox.PortName()
        Return If(name = "", New String() {}, New String() {name})
    End Function

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return OpenBox IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property BytesToRead As Integer
        Get
            If OpenBox Is Nothing Then Throw New InvalidOperationException("The port is closed.")
            Return OpenBox.PendingBytes()
        End Get
    End Property

    Public Function Read(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Count As Integer) As Integer
        If OpenBox Is Nothing Then Throw New InvalidOperationException("The port is closed.")
        Return OpenBox.TakeBytes(Buffer, Offset, Count)
    End Function

    ''' <summary>The box behind the open port, Nothing when closed.</summary>
    Friend ReadOnly Property Box As SimulatedControlBox
        Get
            Return OpenBox
        End Get
    End Property

    Friend Function Open(ByVal PortName As String) As Integer
        Dim found As SimulatedControlBox = SimulatedControlBox.OnPort(PortName)
        If found Is Nothing OrElse Not found.TakePort() Then Return -1
        OpenBox = found
        Return 0
    End Function

    Friend Sub Close()
        If OpenBox IsNot Nothing Then OpenBox.ReleasePort()
        OpenBox = Nothing
    End Sub
End Class
