' Stand-in for a GarroVik control box on a COM port (the device behind Garrovik.Communication): a
' simulated box on the port that the environment variable GARROVIK_SIMULATED_PORT names.

''' <summary>
''' A simulated GarroVik control box with motor group 1 fitted. Its configuration data is a set of
''' numbered entries, each a block of bytes with 16-bit values little-endian and 65535 (-1) meaning
''' unset. The handset commands move the group at IMPULSES_PER_MS impulses per ms between its limits
''' (narrowed by active container and shelf stops); a held key keeps it going for HOLD_MS after each
''' command, a double click (auto move) drives it to its target by itself.
''' </summary>
Public Class SimulatedControlBox
    Public Const PORT_VARIABLE As String = "GARROVIK_SIMULATED_PORT"
    'Configuration entries
    Public Const FIRMWARE_VERSION As Integer = 7
    Public Const LOGGED_CURRENTS As Integer = 39
    Public Const SYSTEM_STATE As Integer = 48
    Public Const NUMBER_OF_MOVES As Integer = 67
    Public Const POSITIONS As Integer = 69
    Public Const LOWER_LIMITS As Integer = 96
    Public Const UPPER_LIMITS As Integer = 97
    Public Const CONTAINER_SHELF_STOPS As Integer = 98
    Public Const MEMORY_POSITIONS As Integer = 99 'one entry per motor group, 99 to 103
    Public Const HANDSET_TYPE As Integer = 104
    Public Const DISPLAY_DATA As Integer = 105
    Public Const DISPLAY_UNIT As Integer = 106
    Public Const CURRENT_ERROR As Integer = 107
    Public Const SAFETY_STOPS As Integer = 108
    Public Const GROUP_ASSIGNMENT As Integer = 109
    Public Const OEM_INFORMATION As Integer = 110
    Public Const HANDSET_FEATURES As Integer = 111
    Private Const GROUPS As Integer = 5
    Private Const MEMOS As Integer = 6
    Private Const STATE_NORMOP As Byte = 2
    Private Const STATE_RSTCAL As Byte = 5
    Private Const IMPULSES_PER_MS As Double = 2.0
    Private Const HOLD_MS As Double = 300
    Private Const SKEY_SAVE_MS As Double = 5000
    ''' <summary>What the box sends on its line when it was driven while no PC was connected.</summary>
    Private Shared ReadOnly SYNC_AFTER_DRIVING() As Byte = {2, 254, 72, 72}
    Private Shared ReadOnly Boxes As New Dictionary(Of String, SimulatedControlBox)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly READ_ONLY_ENTRIES() As Integer = {FIRMWARE_VERSION, LOGGED_CURRENTS, SYSTEM_STATE, NUMBER_OF_MOVES, POSITIONS, CURRENT_ERROR}

    Private ReadOnly Config As New Dictionary(Of Integer, Byte())
    Private ReadOnly Position(GROUPS - 1) As Double
    Private ReadOnly Target(GROUPS - 1) As Double
    Private ReadOnly MoveUntil(GROUPS - 1) As Double
    Private ReadOnly Moving(GROUPS - 1) As Boolean
    Private ReadOnly Faults As New List(Of Integer)
    Private ReadOnly Outgoing As New List(Of Byte)
    Private ReadOnly Clock As Stopwatch = Stopwatch.StartNew()
    Private LastTime As Double
    Private SaveModeUntil As Double = -1
    Private PortTaken As Boolean

    Public ReadOnly Property Name As String = "GarroVik control box (simulated)"
    ''' <summary>255: not branded for a customer.</summary>
    Public ReadOnly Property Branding As Integer = 255
    Public ReadOnly Property SessionOpen As Boolean

    Private Sub New()
        Config(FIRMWARE_VERSION) = {2, 1}
        Config(LOGGED_CURRENTS) = Filled(80, 255)
        Config(SYSTEM_STATE) = {STATE_NORMOP}
        Config(NUMBER_OF_MOVES) = Filled(40, 0)
        Config(POSITIONS) = Filled(10, 255)
        Config(LOWER_LIMITS) = Filled(10, 255)
        Config(UPPER_LIMITS) = Filled(10, 255)
        Config(CONTAINER_SHELF_STOPS) = Filled(25, 255)
        For g As Integer = 0 To GROUPS - 1
            Config(MEMORY_POSITIONS + g) = Filled(12, 255)
            Config(CONTAINER_SHELF_STOPS)(g * 5 + 4) = 0
            Position(g) = -1
        Next
        Config(HANDSET_TYPE) = {255}
        Config(DISPLAY_DATA) = Filled(40, 255)
        Config(DISPLAY_UNIT) = {0, 1, 0} 'cm, decimal point for group 1
        Config(CURRENT_ERROR) = {255, 255}
        Config(SAFETY_STOPS) = {255, 255}
        Config(GROUP_ASSIGNMENT) = Filled(10, 255)
        Config(OEM_INFORMATION) = Filled(4, 0)
        Config(HANDSET_FEATURES) = {0}
        'Motor group 1: impulses 0 to 6000, shown as 65.0 to 125.0 cm; stops available, both off
        Config(GROUP_ASSIGNMENT)(0) = 0
        SetInt16(LOWER_LIMITS, 0, 0)
        SetInt16(UPPER_LIMITS, 0, 6000)
        SetInt16(CONTAINER_SHELF_STOPS, 0, 0)
        SetInt16(CONTAINER_SHELF_STOPS, 2, Int16.MaxValue)
        Config(CONTAINER_SHELF_STOPS)(4) = 1
        SetInt16(DISPLAY_DATA, 0, 0)
        SetInt16(DISPLAY_DATA, 2, 6000)
        SetInt16(DISPLAY_DATA, 4, 650)
        SetInt16(DISPLAY_DATA, 6, 1250)
        Position(0) = 1000
        Advance()
    End Sub

    ''' <summary>The port name the environment variable gives, "" when it is not set.</summary>
    Public Shared Function PortName() As String
        Return If(Environment.GetEnvironmentVariable(PORT_VARIABLE), "")
    End Function

    ''' <summary>The box on the port, created on first use; Nothing for any port but PortName().</summary>
    Public Shared Function OnPort(ByVal Port As String) As SimulatedControlBox
        If String.IsNullOrEmpty(Port) OrElse Not String.Equals(Port, PortName(), StringComparison.OrdinalIgnoreCase) Then Return Nothing
        SyncLock Boxes
            If Not Boxes.ContainsKey(Port) Then Boxes(Port) = New SimulatedControlBox()
            Return Boxes(Port)
        End SyncLock
    End Function

    ''' <summary>Sets configuration data as the maker's parameter tool does (Write's rules, no session needed).</summary>
    Public Function Configure(ByVal Entry As Integer, ByVal Data() As Byte) As Integer
        Return WriteData(Entry, Data, Data.Length)
    End Function

    ''' <summary>The box detects a fault: it stops, shows it as current error and logs it.</summary>
    Public Sub RaiseFault(ByVal Code As Integer)
        SyncLock Me
            Advance()
            Array.Clear(Moving, 0, GROUPS)
            SetInt16(CURRENT_ERROR, 0, Code)
            Faults.Add(Code)
        End SyncLock
    End Sub

    Public Sub ClearFault()
        SyncLock Me
            SetInt16(CURRENT_ERROR, 0, -1)
        End SyncLock
    End Sub

    '--- Line and session ---
    Friend Function TakePort() As Boolean
        SyncLock Me
            If PortTaken Then Return False
            PortTaken = True
            Outgoing.Clear()
            Return True
        End SyncLock
    End Function

    Friend Sub ReleasePort()
        SyncLock Me
            CloseSession()
            PortTaken = False
        End SyncLock
    End Sub

    Friend Sub OpenSession()
        SyncLock Me
            Advance()
            _SessionOpen = True
        End SyncLock
    End Sub

    Friend Sub CloseSession()
        SyncLock Me
            Advance()
            _SessionOpen = False
        End SyncLock
    End Sub

    Friend Function PendingBytes() As Integer
        SyncLock Me
            Advance()
            Return Outgoing.Count
        End SyncLock
    End Function

    Friend Function TakeBytes(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Count As Integer) As Integer
        SyncLock Me
            Count = Math.Min(Count, Outgoing.Count)
            Outgoing.CopyTo(0, Buffer, Offset, Count)
            Outgoing.RemoveRange(0, Count)
            Return Count
        End SyncLock
    End Function

    '--- Configuration data ---
    ''' <summary>Copies Length bytes of an entry; -2 for an unknown entry or a length beyond it.</summary>
    Friend Function ReadData(ByVal Index As Integer, ByVal Buffer() As Byte, ByVal Length As Integer) As Integer
        SyncLock Me
            Advance()
            If Not Config.ContainsKey(Index) OrElse Length > Config(Index).Length OrElse Length > Buffer.Length Then Return -2
            Array.Copy(Config(Index), Buffer, Length)
            Return Length
        End SyncLock
    End Function

    ''' <summary>Writes the first Length bytes of an entry; -3 for the box's own live values.</summary>
    Friend Function WriteData(ByVal Index As Integer, ByVal Buffer() As Byte, ByVal Length As Integer) As Integer
        SyncLock Me
            If Not Config.ContainsKey(Index) OrElse Length > Config(Index).Length OrElse Length > Buffer.Length Then Return -2
            If Array.IndexOf(READ_ONLY_ENTRIES, Index) >= 0 Then Return -3
            Array.Copy(Buffer, Config(Index), Length)
            Return Length
        End SyncLock
    End Function

    Friend Function NewestFault() As Integer
        SyncLock Me
            Return If(Faults.Count = 0, -1, Faults(Faults.Count - 1))
        End SyncLock
    End Function

    '--- Handset commands: 0 when taken, negative when refused ---
    ''' <summary>A held up or down key. In the reset state only down is taken, down to the lower limit.</summary>
    Friend Function MoveManual(ByVal Group As Integer, ByVal Up As Boolean) As Integer
        SyncLock Me
            If Not Ready(Group) Then Return -1
            If Config(SYSTEM_STATE)(0) = STATE_RSTCAL Then
                If Up Then Return -4
                Return StartMove(Group, GetInt16(LOWER_LIMITS, Group * 2), True)
            End If
            Return StartMove(Group, If(Up, Upper(Group), Lower(Group)), True)
        End SyncLock
    End Function

    Friend Function MoveTo(ByVal Group As Integer, ByVal Position As Integer, ByVal Auto As Boolean) As Integer
        SyncLock Me
            If Not Ready(Group) OrElse Config(SYSTEM_STATE)(0) <> STATE_NORMOP Then Return -1
            Return StartMove(Group, Math.Max(Lower(Group), Math.Min(Upper(Group), Position)), Not Auto)
        End SyncLock
    End Function

    ''' <summary>Drives every fitted group to its position in the slot; right after an S key it saves there instead.</summary>
    Friend Function MoveToMemo(ByVal Memo As Integer, ByVal Auto As Boolean) As Integer
        SyncLock Me
            If Memo < 0 OrElse Memo >= MEMOS Then Return -2
            Advance()
            If Not Auto AndAlso LastTime < SaveModeUntil Then
                SaveModeUntil = -1
                Return SaveMemo(Memo)
            End If
            For g As Integer = 0 To GROUPS - 1
                Dim slot As Integer = GetInt16(MEMORY_POSITIONS + g, Memo * 2)
                If Fitted(g) AndAlso slot <> -1 Then MoveTo(g, slot, Auto)
            Next
            Return 0
        End SyncLock
    End Function

    Friend Function SaveMemo(ByVal Memo As Integer) As Integer
        SyncLock Me
            If Memo < 0 OrElse Memo >= MEMOS Then Return -2
            Advance()
            For g As Integer = 0 To GROUPS - 1
                If Fitted(g) Then SetInt16(MEMORY_POSITIONS + g, Memo * 2, CInt(Math.Round(Position(g))))
            Next
            Return 0
        End SyncLock
    End Function

    ''' <summary>Refuses a position outside the group's limits.</summary>
    Friend Function SetMemo(ByVal Group As Integer, ByVal Memo As Integer, ByVal Value As Integer) As Integer
        SyncLock Me
            If Group < 0 OrElse Group >= GROUPS OrElse Memo < 0 OrElse Memo >= MEMOS Then Return -2
            If Fitted(Group) AndAlso (Value < GetInt16(LOWER_LIMITS, Group * 2) OrElse Value > GetInt16(UPPER_LIMITS, Group * 2)) Then Return -5
            SetInt16(MEMORY_POSITIONS + Group, Memo * 2, Value)
            Return 0
        End SyncLock
    End Function

    ''' <summary>
    ''' Sets a stop at the position, or at the current one when none is given: below the current
    ''' position it is the container stop, above it the shelf stop; at the current position the lower
    ''' half of the limits gives the container stop, the upper half the shelf stop.
    ''' </summary>
    Friend Function SetStop(ByVal Group As Integer, ByVal Position As Integer?, ByVal Active As Boolean) As Integer
        SyncLock Me
            If Group < 0 OrElse Group >= GROUPS OrElse (Config(CONTAINER_SHELF_STOPS)(Group * 5 + 4) And 1) = 0 Then Return -2
            Advance()
            Dim current As Integer = CInt(Math.Round(Me.Position(Group)))
            Dim value As Integer = If(Position, current)
            Dim shelf As Boolean = If(value <> current, value > current, value * 2 >= GetInt16(LOWER_LIMITS, Group * 2) + GetInt16(UPPER_LIMITS, Group * 2))
            Dim flag As Byte = If(shelf, CByte(4), CByte(2))
            SetInt16(CONTAINER_SHELF_STOPS, Group * 5 + If(shelf, 2, 0), value)
            Dim flags As Byte = Config(CONTAINER_SHELF_STOPS)(Group * 5 + 4)
            Config(CONTAINER_SHELF_STOPS)(Group * 5 + 4) = If(Active, flags Or flag, flags And Not flag)
            Return 0
        End SyncLock
    End Function

    ''' <summary>The S key opens save mode (a memo key then saves); held long it puts the box into its reset state.</summary>
    Friend Function SKey(ByVal HeldLong As Boolean) As Integer
        SyncLock Me
            Advance()
            If GetInt16(CURRENT_ERROR, 0) <> -1 Then Return -1
            If HeldLong Then
                Array.Clear(Moving, 0, GROUPS)
                Config(SYSTEM_STATE)(0) = STATE_RSTCAL
            Else
                SaveModeUntil = LastTime + SKEY_SAVE_MS
            End If
            Return 0
        End SyncLock
    End Function

    ''' <summary>What the box's own handset shows for the group: the error, a blinking 0 in the reset state, or the height.</summary>
    Friend Function DisplayText(ByVal Group As Integer, ByVal Digits As Integer, ByRef IsBlinking As Boolean) As String
        SyncLock Me
            Advance()
            IsBlinking = False
            Dim fault As Integer = GetInt16(CURRENT_ERROR, 0) And &HFFFF
            If fault <> &HFFFF Then Return "E" & (fault >> 8)
            If Config(SYSTEM_STATE)(0) = STATE_RSTCAL Then
                IsBlinking = True
                Return "0".PadLeft(Digits)
            End If
            Dim lowImp As Integer = GetInt16(DISPLAY_DATA, Group * 8), upImp As Integer = GetInt16(DISPLAY_DATA, Group * 8 + 2)
            If upImp = lowImp OrElse GetInt16(DISPLAY_DATA, Group * 8 + 4) = -1 Then Return New String("-"c, Digits)
            Dim low As Double = GetInt16(DISPLAY_DATA, Group * 8 + 4) / 10.0, up As Double = GetInt16(DISPLAY_DATA, Group * 8 + 6) / 10.0
            Dim value As Double = low + (up - low) * (Position(Group) - lowImp) / (upImp - lowImp)
            Dim pointed As Boolean = (BitConverter.ToUInt16(Config(DISPLAY_UNIT), 1) And (1 << Group)) <> 0 AndAlso value < 100
            Return value.ToString(If(pointed, "0.0", "0"), Globalization.CultureInfo.InvariantCulture).PadLeft(Digits)
        End SyncLock
    End Function

    '--- Motion ---
    Private Function Ready(ByVal Group As Integer) As Boolean
        Return Group >= 0 AndAlso Group < GROUPS AndAlso Fitted(Group) AndAlso GetInt16(CURRENT_ERROR, 0) = -1
    End Function

    Private Function Fitted(ByVal Group As Integer) As Boolean
        Return Config(GROUP_ASSIGNMENT)(Group) <> 255
    End Function

    ''' <summary>The lower limit, raised by an active container stop.</summary>
    Private Function Lower(ByVal Group As Integer) As Integer
        Dim limit As Integer = GetInt16(LOWER_LIMITS, Group * 2)
        If (Config(CONTAINER_SHELF_STOPS)(Group * 5 + 4) And 2) <> 0 Then limit = Math.Max(limit, GetInt16(CONTAINER_SHELF_STOPS, Group * 5))
        Return limit
    End Function

    ''' <summary>The upper limit, lowered by an active shelf stop.</summary>
    Private Function Upper(ByVal Group As Integer) As Integer
        Dim limit As Integer = GetInt16(UPPER_LIMITS, Group * 2)
        If (Config(CONTAINER_SHELF_STOPS)(Group * 5 + 4) And 4) <> 0 Then limit = Math.Min(limit, GetInt16(CONTAINER_SHELF_STOPS, Group * 5 + 2))
        Return limit
    End Function

    ''' <summary>Starts or continues a move; a new direction counts as a new move.</summary>
    Private Function StartMove(ByVal Group As Integer, ByVal Destination As Double, ByVal Held As Boolean) As Integer
        Advance()
        Dim up As Boolean = Destination > Position(Group)
        If Destination = Position(Group) Then
            Moving(Group) = False
            Return 0
        End If
        If Not Moving(Group) OrElse up <> (Target(Group) > Position(Group)) Then
            Dim counter As Integer = NUMBER_OF_MOVES
            SetInt16(counter, Group * 4 + If(up, 2, 0), GetInt16(counter, Group * 4 + If(up, 2, 0)) + 1)
        End If
        Target(Group) = Destination
        MoveUntil(Group) = If(Held, LastTime + HOLD_MS, Double.MaxValue)
        Moving(Group) = True
        Return 0
    End Function

    ''' <summary>Brings the motors up to now and writes their positions into the configuration data.</summary>
    Private Sub Advance()
        Dim now As Double = Clock.Elapsed.TotalMilliseconds
        For g As Integer = 0 To GROUPS - 1
            If Not Moving(g) Then Continue For
            Dim stepSize As Double = IMPULSES_PER_MS * (Math.Min(now, MoveUntil(g)) - LastTime)
            If Math.Abs(Target(g) - Position(g)) <= stepSize Then
                Position(g) = Target(g)
                Moving(g) = False
                'A reset drive ends at the lower limit
                If Config(SYSTEM_STATE)(0) = STATE_RSTCAL AndAlso Position(g) = GetInt16(LOWER_LIMITS, g * 2) Then Config(SYSTEM_STATE)(0) = STATE_NORMOP
            ElseIf stepSize > 0 Then
                Position(g) += Math.Sign(Target(g) - Position(g)) * stepSize
            End If
            If now >= MoveUntil(g) Then Moving(g) = False
            If Not Moving(g) AndAlso Not SessionOpen AndAlso PortTaken Then Outgoing.AddRange(SYNC_AFTER_DRIVING)
        Next
        LastTime = now
        For g As Integer = 0 To GROUPS - 1
            If Fitted(g) Then SetInt16(POSITIONS, g * 2, CInt(Math.Round(Position(g))))
        Next
    End Sub

    Private Function GetInt16(ByVal Entry As Integer, ByVal Offset As Integer) As Integer
        Return BitConverter.ToInt16(Config(Entry), Offset)
    End Function

    Private Sub SetInt16(ByVal Entry As Integer, ByVal Offset As Integer, ByVal Value As Integer)
        Dim bytes() As Byte = BitConverter.GetBytes(CUShort(Value And &HFFFF))
        Array.Copy(bytes, 0, Config(Entry), Offset, 2)
    End Sub

    Private Shared Function Filled(ByVal Length As Integer, ByVal Value As Byte) As Byte()
        Dim bytes(Length - 1) As Byte
        For i As Integer = 0 To Length - 1
            bytes(i) = Value
        Next
        Return bytes
    End Function
End Class
