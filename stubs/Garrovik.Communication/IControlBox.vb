' Stand-in for Garrovik.Communication.IControlBox and UnknownXCPControlbox of GarroVik's
' communication library (not to be had here): an XCP session with the control box on a port.

Public Interface IControlBox
    Enum EnumDataLocation As Integer
        Configuration_Data = 0
    End Enum

    Structure StructVersionInfo
        Dim DisplayName As String
        Dim FirmwareVersion As Version
        ''' <summary>The customer number the box is branded for; 255 and 65535 are unbranded.</summary>
        Dim Branding As Integer
    End Structure

    Structure StructFaultEntry
        ''' <summary>The fault code of the entry.</summary>
        Dim CurrentFaultEntryNumber As Integer
    End Structure

    ''' <summary>Filled by Connect.</summary>
    ReadOnly Property ControlboxVersionInfo As StructVersionInfo

    Function Connect() As Integer
    Function Disconnect() As Integer
    ''' <summary>Reads Length bytes of the data entry numbered Index into Buffer.</summary>
    Function Read(ByVal Location As EnumDataLocation, ByVal Buffer() As Byte, ByVal Index As Integer, ByVal Length As Integer) As Integer
    Function Write(ByVal Location As EnumDataLocation, ByVal Buffer() As Byte, ByVal Index As Integer, ByVal Length As Integer) As Integer
    Function GetVersion(ByRef VersionInfo As StructVersionInfo) As Integer
    ''' <summary>Returns the number of entries read (0 when the fault log is empty), negative on failure.</summary>
    Function ReadNewestFaultEntry(ByRef FaultEntry As StructFaultEntry) As Integer
End Interface

''' <summary>
''' An XCP control box found on a port. Every call goes to the box behind the port; all but Connect
''' need the session that Connect opens. Returns are negative on failure.
''' </summary>
Public Class UnknownXCPControlbox
    Implements IControlBox

    Private ReadOnly Port As PortConnection
    Private VersionInfo As IControlBox.StructVersionInfo

    Public Sub New(ByVal Port As PortConnection)
        Me.Port = Port
    End Sub

    Public ReadOnly Property ControlboxVersionInfo As IControlBox.StructVersionInfo Implements IControlBox.ControlboxVersionInfo
        Get
            Return VersionInfo
        End Get
    End Property

    ''' <summary>The box when the port is open and its XCP session is up, else Nothing.</summary>
    Friend ReadOnly Property SessionBox As SimulatedControlBox
        Get
            Dim box As SimulatedControlBox = Port.Box
            Return If(box IsNot Nothing AndAlso box.SessionOpen, box, Nothing)
        End Get
    End Property

    ''' <summary>Toggles DTR, which readies the box's serial interface; -1 when the port is closed.</summary>
    Public Function InitSerialInterface() As Integer
        Return If(Port.IsOpen, 0, -1)
    End Function

    Public Function Connect() As Integer Implements IControlBox.Connect
        If Port.Box Is Nothing Then Return -1
        Port.Box.OpenSession()
        Return GetVersion(VersionInfo)
    End Function

    Public Function Disconnect() As Integer Implements IControlBox.Disconnect
        If Port.Box Is Nothing Then Return -1
        Port.Box.CloseSession()
        Return 0
    End Function

    Public Function Read(ByVal Location As IControlBox.EnumDataLocation, ByVal Buffer() As Byte, ByVal Index As Integer, ByVal Length As Integer) As Integer Implements IControlBox.Read
        If SessionBox Is Nothing Then Return -1
        Return SessionBox.ReadData(Index, Buffer, Length)
    End Function

    Public Function Write(ByVal Location As IControlBox.EnumDataLocation, ByVal Buffer() As Byte, ByVal Index As Integer, ByVal Length As Integer) As Integer Implements IControlBox.Write
        If SessionBox Is Nothing Then Return -1
        Return SessionBox.WriteData(Index, Buffer, Length)
    End Function

    Public Function GetVersion(ByRef VersionInfo As IControlBox.StructVersionInfo) As Integer Implements IControlBox.GetVersion
        Dim box As SimulatedControlBox = SessionBox
        If box Is Nothing Then Return -1
        Dim firmware(1) As Byte
        box.ReadData(SimulatedControlBox.FIRMWARE_VERSION, firmware, 2)
        VersionInfo = New IControlBox.StructVersionInfo With {.DisplayName = box.Name, .FirmwareVersion = New Version(firmware(0), firmware(1)), .Branding = box.Branding}
        Return 0
    End Function

    Public Function ReadNewestFaultEntry(ByRef FaultEntry As IControlBox.StructFaultEntry) As Integer Implements IControlBox.ReadNewestFaultEntry
        If SessionBox Is Nothing Then Return -1
        Dim code As Integer = SessionBox.NewestFault()
        If code < 0 Then Return 0
        FaultEntry = New IControlBox.StructFaultEntry With {.CurrentFaultEntryNumber = code}
        Return 1
    End Function
End Class
