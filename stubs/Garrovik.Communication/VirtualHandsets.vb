' Stand-in for Garrovik.Communication.IVirtualHandset and its two senders, clsLDHandsetProtocolOverXCP
' and clsLDPVirtualHandset, of GarroVik's communication library (not to be had here): the handset
' keys sent to the control box, over the XCP session or over the box's own LDP handset line.

''' <summary>Handset commands. MotorGroup and MemoNumber are zero-based; returns are negative on failure.</summary>
Public Interface IVirtualHandset
    ''' <summary>True for the LDP handset line, False for the handset protocol over XCP.</summary>
    ReadOnly Property ProtocolSerial As Boolean
    Property DisplayDigits As Integer
    Function Connect(ByVal ComPort As String) As Integer
    Function Disconnect() As Integer
    Function SendForceDisplayUpdate() As Integer
    Function SendMoveUpCmd(ByVal MotorGroup As Integer) As Integer
    Function SendMoveDownCmd(ByVal MotorGroup As Integer) As Integer
    Function SendMoveToMemoPos(ByVal MemoNumber As Integer) As Integer
    Function SendMoveToPosition(ByVal Position As Integer, ByVal MotorGroup As Integer) As Integer
    Function SendMoveToMemoPosDoubleClick(ByVal MemoNumber As Integer) As Integer
    Function SendMoveToPositionDoubleClick(ByVal Position As Integer, ByVal MotorGroup As Integer) As Integer
    Function SendSaveMemoCmd(ByVal MemoNumber As Integer) As Integer
    Function SendSetContainerShelfStop(ByVal Activate As Boolean, ByVal MotorGroup As Integer) As Integer
    Function SendSKey() As Integer
    Function SendSKeyLong() As Integer
    Function SendMultiButtons(ByVal Buttons() As Byte) As Integer
End Interface

''' <summary>
''' The commands both senders share. A held key is sent again and again; single commands (double
''' clicks, save, stops) once.
''' </summary>
Public MustInherit Class HandsetSender
    Implements IVirtualHandset

    ''' <summary>The box the sender reaches now, Nothing when it reaches none.</summary>
    Protected MustOverride ReadOnly Property Box As SimulatedControlBox
    Public MustOverride ReadOnly Property ProtocolSerial As Boolean Implements IVirtualHandset.ProtocolSerial
    Public Property DisplayDigits As Integer = 3 Implements IVirtualHandset.DisplayDigits
    Public MustOverride Function Connect(ByVal ComPort As String) As Integer Implements IVirtualHandset.Connect
    Public MustOverride Function Disconnect() As Integer Implements IVirtualHandset.Disconnect
    Public MustOverride Function SendForceDisplayUpdate() As Integer Implements IVirtualHandset.SendForceDisplayUpdate

    ''' <summary>Runs a command on the box; -1 when no box is reached. Senders may answer with the display.</summary>
    Protected Overridable Function Send(ByVal Command As Func(Of SimulatedControlBox, Integer)) As Integer
        Dim target As SimulatedControlBox = Box
        Return If(target Is Nothing, -1, Command(target))
    End Function

    Public Function SendMoveUpCmd(ByVal MotorGroup As Integer) As Integer Implements IVirtualHandset.SendMoveUpCmd
        Return Send(Function(b) b.MoveManual(MotorGroup, True))
    End Function

    Public Function SendMoveDownCmd(ByVal MotorGroup As Integer) As Integer Implements IVirtualHandset.SendMoveDownCmd
        Return Send(Function(b) b.MoveManual(MotorGroup, False))
    End Function

    Public Function SendMoveToMemoPos(ByVal MemoNumber As Integer) As Integer Implements IVirtualHandset.SendMoveToMemoPos
        Return Send(Function(b) b.MoveToMemo(MemoNumber, False))
    End Function

    Public Function SendMoveToPosition(ByVal Position As Integer, ByVal MotorGroup As Integer) As Integer Implements IVirtualHandset.SendMoveToPosition
        Return Send(Function(b) b.MoveTo(MotorGroup, Position, False))
    End Function

    Public Function SendMoveToMemoPosDoubleClick(ByVal MemoNumber As Integer) As Integer Implements IVirtualHandset.SendMoveToMemoPosDoubleClick
        Return Send(Function(b) b.MoveToMemo(MemoNumber, True))
    End Function

    Public Function SendMoveToPositionDoubleClick(ByVal Position As Integer, ByVal MotorGroup As Integer) As Integer Implements IVirtualHandset.SendMoveToPositionDoubleClick
        Return Send(Function(b) b.MoveTo(MotorGroup, Position, True))
    End Function

    Public Function SendSaveMemoCmd(ByVal MemoNumber As Integer) As Integer Implements IVirtualHandset.SendSaveMemoCmd
        Return Send(Function(b) b.SaveMemo(MemoNumber))
    End Function

    Public Function SendSetContainerShelfStop(ByVal Activate As Boolean, ByVal MotorGroup As Integer) As Integer Implements IVirtualHandset.SendSetContainerShelfStop
        Return Send(Function(b) b.SetStop(MotorGroup, CType(Nothing, Integer?), Activate))
    End Function

    Public Function SendSKey() As Integer Implements IVirtualHandset.SendSKey
        Return Send(Function(b) b.SKey(False))
    End Function

    Public Function SendSKeyLong() As Integer Implements IVirtualHandset.SendSKeyLong
        Return Send(Function(b) b.SKey(True))
    End Function

    ''' <summary>
    ''' Sends a two-byte button word: bits 0 to 10 are the keys UP1, UP2, DOWN1, DOWN2, MEM1 to MEM6
    ''' and SKEY, bits 11 and up the click state (1 = double click, 3 = long click).
    ''' </summary>
    Public Function SendMultiButtons(ByVal Buttons() As Byte) As Integer Implements IVirtualHandset.SendMultiButtons
        If Buttons Is Nothing OrElse Buttons.Length < 2 Then Return -2
        Dim word As Integer = BitConverter.ToUInt16(Buttons, 0)
        Dim click As Integer = word >> 11
        If (word And &H400) <> 0 Then Return If(click = 3, SendSKeyLong(), SendSKey())
        For memo As Integer = 0 To 5
            If (word And (&H10 << memo)) <> 0 Then Return If(click = 1, SendMoveToMemoPosDoubleClick(memo), SendMoveToMemoPos(memo))
        Next
        For group As Integer = 0 To 1
            If (word And (&H1 << group)) <> 0 Then Return SendMoveUpCmd(group)
            If (word And (&H4 << group)) <> 0 Then Return SendMoveDownCmd(group)
        Next
        Return 0
    End Function
End Class

''' <summary>The handset protocol sent over the XCP session of a control box.</summary>
Public Class clsLDHandsetProtocolOverXCP
    Inherits HandsetSender

    Private ReadOnly ControlBox As UnknownXCPControlbox

    ''' <summary>With WakeUp the box's session is checked (and reopened) at once.</summary>
    Public Sub New(ByVal ControlBox As IControlBox, ByVal WakeUp As Boolean)
        Me.ControlBox = TryCast(ControlBox, UnknownXCPControlbox)
        If WakeUp Then IsAlive(True)
    End Sub

    Protected Overrides ReadOnly Property Box As SimulatedControlBox
        Get
            Return If(ControlBox Is Nothing, Nothing, ControlBox.SessionBox)
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolSerial As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>The XCP session belongs to the control box; Connect only checks it.</summary>
    Public Overrides Function Connect(ByVal ComPort As String) As Integer
        Return If(Box Is Nothing, -1, 0)
    End Function

    Public Overrides Function Disconnect() As Integer
        Return 0
    End Function

    ''' <summary>Over XCP the display is read from the box's data, so there is nothing to force.</summary>
    Public Overrides Function SendForceDisplayUpdate() As Integer
        Return If(Box Is Nothing, -1, 0)
    End Function

    ''' <summary>True when the box answers; with SendWakeUpBurst a lapsed session is opened again.</summary>
    Public Function IsAlive(ByVal SendWakeUpBurst As Boolean) As Boolean
        If ControlBox Is Nothing Then Return False
        If Box Is Nothing AndAlso SendWakeUpBurst Then ControlBox.Connect()
        Return Box IsNot Nothing
    End Function

    Public Function SendSetMemoPosition(ByVal Position As Integer, ByVal MemoNumber As Integer, ByVal MotorGroup As Integer) As Integer
        Return Send(Function(b) b.SetMemo(MotorGroup, MemoNumber, Position))
    End Function

    ''' <summary>The box takes a position below the current one as container stop, above it as shelf stop.</summary>
    Public Function SendSetContainerShelfStopToPosition(ByVal Position As Integer, ByVal Active As Boolean, ByVal MotorGroup As Integer) As Integer
        Return Send(Function(b) b.SetStop(MotorGroup, Position, Active))
    End Function
End Class

''' <summary>
''' The LDP virtual handset: the box's own handset line on the port, held by this sender. Each answer
''' of the box carries its display, passed on as OnUpdateDisplay.
''' </summary>
Public Class clsLDPVirtualHandset
    Inherits HandsetSender

    Public Structure HandsetDisplay
        Dim DisplayText As String
        Dim IsBlinking As Boolean
    End Structure

    Public Event OnUpdateDisplay(ByVal HandsetDisplay As HandsetDisplay)

    Private ReadOnly Port As New PortConnection()

    Protected Overrides ReadOnly Property Box As SimulatedControlBox
        Get
            Return Port.Box
        End Get
    End Property

    Public Overrides ReadOnly Property ProtocolSerial As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function Connect(ByVal ComPort As String) As Integer
        Port.Close()
        Return Port.Open(ComPort)
    End Function

    Public Overrides Function Disconnect() As Integer
        Port.Close()
        Return 0
    End Function

    Public Overrides Function SendForceDisplayUpdate() As Integer
        Return Send(Function(b) 0)
    End Function

    ''' <summary>Returns 0 when the box answers on the line, with its display; -1 otherwise.</summary>
    Public Function WakeupControlUnit(ByVal SendWakeUpBurst As Boolean) As Integer
        Return SendForceDisplayUpdate()
    End Function

    Protected Overrides Function Send(ByVal Command As Func(Of SimulatedControlBox, Integer)) As Integer
        Dim result As Integer = MyBase.Send(Command)
        If result >= 0 Then
            Dim display As New HandsetDisplay()
            display.DisplayText = Box.DisplayText(0, DisplayDigits, display.IsBlinking)
            RaiseEvent OnUpdateDisplay(display)
        End If
        Return result
    End Function
End Class
