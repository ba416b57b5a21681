Imports System.Collections.Concurrent
Imports System.Threading
Imports Garrovik.Communication
Imports Xunit

''' <summary>
''' VirtualHandset over the Garrovik.Communication stand-in and a simulated box (group 1: impulses 0
''' to 6000 shown as 65.0 to 125.0 cm, starting at 1000). Each test gets a box on a port of its own;
''' the collection keeps them apart, as the port variable is shared by the process.
''' </summary>
<Collection("GarroVik box")>
Public Class VirtualHandsetTests
    Implements IDisposable

    Private ReadOnly Handset As New VirtualHandset()
    ''' <summary>
    ''' Eight hex digits from a fresh GUID ("N" format has no hyphens) give each test instance a
    ''' port name no other test uses, so boxes from earlier tests cannot answer.
    ''' </summary>
    Private ReadOnly Port As String = "SIM" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly Box As SimulatedControlBox

    Public Sub New()
        ' The port variable is process-wide, so it only names this test's box while no other test
        ' runs; the collection attribute keeps tests in this class from running in parallel.
        Environment.SetEnvironmentVariable(SimulatedControlBox.PORT_VARIABLE, Port)
        Box = SimulatedControlBox.OnPort(Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The result is ignored, so a test that already disconnected or disposed the handset does
        ' not fail here.
        Handset.Disconnect()
    End Sub

    Private Function Settings() As VirtualHandset.ControlUnitSettings
        Dim s As New VirtualHandset.ControlUnitSettings()
        ' Every helper read asserts a 0 return, so an error code from GetAllSettings fails the
        ' test at the read rather than leaving default values.
        Assert.Equal(0, Handset.GetAllSettings(s))
        Return s
    End Function

    Private Function Position() As Integer
        ' Index 0 is motor group 1, the only group the box moves.
        Return Settings().CurrentPosition(0)
    End Function

    Private Shared Sub WaitFor(ByVal Condition As Func(Of Boolean))
        ' The condition is checked before the deadline, so one that already holds returns at once;
        ' otherwise polling every 50 ms fails with "timed out" after 15 seconds.
        Dim deadline As Date = Now.AddSeconds(15)
        Do Until Condition()
            Assert.True(Now < deadline, "timed out")
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>Waits until the position holds still and returns it.</summary>
    Private Function Halted() As Integer
        ' Returns once two reads 600 ms apart agree; there is no deadline, so it polls for as long
        ' as the position keeps changing.
        Dim last As Integer = Position()
        Do
            Thread.Sleep(600)
            Dim now As Integer = Position()
            If now = last Then Return now
            last = now
        Loop
    End Function

    <Fact>
    Public Sub FindsConnectsAndDisconnects()
        Assert.Contains(Port, Handset.GetAvailableComPorts())
        Assert.Equal(Port, Handset.GetPortOfFirstFoundControlUnit())
        ' The unbranded box (255) is refused where only a customer's branding may connect
        Assert.Equal(-30, Handset.Connect(Port, "a customer's hash", False))
        ' The same hash with the last argument True returns 0, so that flag decides whether the
        ' unbranded box may connect.
        Assert.Equal(0, Handset.Connect(Port, "a customer's hash", True))
        Assert.True(Handset.IsConnected())
        ' A Connect while already connected returns -10 instead of reopening the port.
        Assert.Equal(-10, Handset.Connect(Port))
        Assert.Equal(New Version(2, 1), Settings().FirmwareVersion)
        ' The port is held: a second handset cannot open it
        Assert.Equal(-20, New VirtualHandset().Connect(Port))
        Assert.Equal(0, Handset.Disconnect())
        ' A second Disconnect with nothing open returns -5.
        Assert.Equal(-5, Handset.Disconnect())
        ' An unknown port returns -20, the same code as a port held by another handset, and leaves
        ' the handset disconnected.
        Assert.Equal(-20, Handset.Connect("COM_NONE"))
        Assert.False(Handset.IsConnected())
        ' Disposed, a connected handset lets go of its port
        Assert.Equal(0, Handset.Connect(Port))
        Handset.Dispose()
        Dim Other As New VirtualHandset()
        ' A new handset can open the port only if Dispose closed it.
        Assert.Equal(0, Other.Connect(Port))
        Assert.Equal(0, Other.Disconnect())
    End Sub

    <Fact>
    Public Sub MovesUpAndDownAndStops()
        Assert.Equal(0, Handset.Connect(Port))
        Assert.Equal(0, Handset.BeginMove(VirtualHandset.MovingDirection.Upwards))
        ' From the start at 1000, the wait ends once the box has gone 300 impulses up.
        WaitFor(Function() Position() > 1300)
        Assert.Equal(0, Handset.EndMove())
        Dim top As Integer = Halted()
        ' The upper bound 5999 shows EndMove stopped the box before the 6000 limit.
        Assert.InRange(top, 1301, 5999)

        Handset.BeginMove(VirtualHandset.MovingDirection.Downwards)
        WaitFor(Function() Position() < top - 200)
        Assert.Equal(0, Handset.StopMovement())
        Dim bottom As Integer = Halted()
        ' A bottom of at least 1 shows StopMovement halted it above the lower limit 0.
        Assert.InRange(bottom, 1, top - 201)
        Dim moves As VirtualHandset.Moves = Settings().NumberOfMoves(0)
        ' Each BeginMove counts as one move however long the key is held.
        Assert.Equal(1, moves.MovesUpwards)
        Assert.Equal(1, moves.MovesDownwards)
        ' A cast value with no motor group behind it is refused with -20.
        Assert.Equal(-20, Handset.BeginMove(VirtualHandset.MovingDirection.Upwards, CType(5, VirtualHandset.MotorGroup)))
    End Sub

    <Fact>
    Public Sub MovesToMemorySlotsAndPositions()
        Assert.Equal(0, Handset.Connect(Port))
        Assert.Equal(0, Handset.WriteMemoryPosition(VirtualHandset.MotorGroup.MotorGroup1, VirtualHandset.MemoNumber.Memo2, 2200))
        ' AutoMoveToMemoryPosition reaches 2200 and the test sends no EndMove afterwards; the memo
        ' overload of BeginMove below does get one.
        Assert.Equal(0, Handset.AutoMoveToMemoryPosition(VirtualHandset.MemoNumber.Memo2))
        WaitFor(Function() Position() = 2200)

        Handset.WriteMemoryPosition(VirtualHandset.MotorGroup.MotorGroup1, VirtualHandset.MemoNumber.Memo1, 1500)
        Assert.Equal(0, Handset.BeginMove(VirtualHandset.MemoNumber.Memo1))
        WaitFor(Function() Position() = 1500)
        Handset.EndMove()

        ' Targets are in impulses: 1900 and 1100 lie inside the 0 to 6000 range.
        Assert.Equal(0, Handset.BeginMoveToPosition(1900))
        WaitFor(Function() Position() = 1900)
        Handset.EndMove()
        Assert.Equal(0, Handset.AutoMoveToPosition(1100))
        WaitFor(Function() Position() = 1100)
    End Sub
    <Fact>
    Public Sub SavesAndWritesMemoryPositions()
        Assert.Equal(0, Handset.Connect(Port))
        Assert.Equal(0, Handset.SaveMemoryPosition(VirtualHandset.MemoNumber.Memo4))
        ' Memo4 is index 3; the box saves the current position (1000 at start), and the save is
        ' polled because it is not read back at once.
        WaitFor(Function() Settings().MemoryPositions(0)(3) = 1000)

        ' Five groups of six slots, all -1.
        Dim slots()() As Integer = Enumerable.Range(0, 5).Select(Function(g) Enumerable.Repeat(-1, 6).ToArray()).ToArray()
        slots(0) = {600, 4000, -1, -1, 5800, 0}
        Assert.Equal(0, Handset.WriteMemoryPosition(slots))
        ' A -1 leaves a slot as it was: index 3 keeps the 1000 saved above, while 0 is written as
        ' a real position.
        Assert.Equal(New Integer() {600, 4000, -1, 1000, 5800, 0}, Settings().MemoryPositions(0))
        ' Beyond the box's upper limit (6000) the box refuses; beyond 16 bits the handset does
        Assert.Equal(-100, Handset.WriteMemoryPosition(VirtualHandset.MotorGroup.MotorGroup1, VirtualHandset.MemoNumber.Memo1, 6001))
        Assert.Equal(-40, Handset.WriteMemoryPosition(VirtualHandset.MotorGroup.MotorGroup1, VirtualHandset.MemoNumber.Memo1, 40000))
        ' An array with one group row instead of five is refused with -30.
        Assert.Equal(-30, Handset.WriteMemoryPosition(New Integer()() {slots(0)}))
        ' Slot 0 still holds 600, so none of the three refused writes changed it.
        Assert.Equal(600, Settings().MemoryPositions(0)(0))
    End Sub

    <Fact>
    Public Sub DisplaysHeightWhileMovingAndTheFault()
        Dim shown As New ConcurrentQueue(Of VirtualHandset.HandsetDisplay)
        ' The queue lets display updates be enqueued while the test thread reads them.
        AddHandler Handset.OnUpdateDisplay, Sub(d) shown.Enqueue(d)
        ' An inch box: 0 to 6000 impulses shown as 25.6 to 49.2 in, with a decimal point
        Box.Configure(SimulatedControlBox.DISPLAY_UNIT, {1, 1, 0})
        Box.Configure(SimulatedControlBox.DISPLAY_DATA, {0, 0, &H70, &H17, 0, 1, &HEC, 1})
        Handset.DisplayDigits = VirtualHandset.HandsetDigits._4Digits
        Assert.Equal(0, Handset.Connect(Port))
        Dim s As VirtualHandset.ControlUnitSettings = Settings()
        Assert.Equal(VirtualHandset.DisplayUnit.Inch, s.DisplaySettings.DisplayUnit)
        ' At 1000 of 6000 impulses the height is 25.6 + 1000 / 6000 * 23.6 = 29.53 in, shown with
        ' four digits as "29.5"; the second display has no group and shows "----".
        Assert.Equal("29.5", s.CurrentHandsetDisplay(0).DisplayText)
        Assert.Equal("----", s.CurrentHandsetDisplay(1).DisplayText)

        Handset.BeginMove(VirtualHandset.MovingDirection.Upwards)
        WaitFor(Function() Position() > 1600)
        Handset.EndMove()
        ' Heights in inch, rising while it moves
        Dim heights = shown.Select(Function(d) d.DisplayText).Where(Function(t) t.Contains(".")).Select(Function(t) Double.Parse(t, Globalization.CultureInfo.InvariantCulture)).ToList()
        Assert.True(heights.Count >= 2 AndAlso heights.Last() > heights.First() AndAlso heights.First() >= 29.5, String.Join(" ", heights))
        Halted()

        ' FLT_OVERCURRENT_M1 (6144 = &H1800) shows E24 and stops the box
        Box.RaiseFault(VirtualHandset.Faults.FLT_OVERCURRENT_M1)
        Dim before As Integer = Position()
        Handset.BeginMove(VirtualHandset.MovingDirection.Upwards)
        WaitFor(Function() shown.Any(Function(d) d.DisplayText = "E24"))
        Handset.EndMove()
        Dim text As String = Nothing
        Assert.Equal(0, Handset.GetDisplayedError(text))
        Assert.Equal("E24", text)
        s = Settings()
        ' With the fault raised, BeginMove does not move the box: the position matches the one
        ' read before.
        Assert.Equal(before, s.CurrentPosition(0))
        Assert.Equal(VirtualHandset.Faults.FLT_OVERCURRENT_M1, s.LastLoggedErrorCode)
        Box.ClearFault()
        ' GetDisplayedError still returns 0 after ClearFault and hands back an empty text.
        Assert.Equal(0, Handset.GetDisplayedError(text))
        Assert.Equal("", text)
    End Sub

    <Fact>
    Public Sub StopsOemInformationAndSKeysReachTheBox()
        Assert.Equal(0, Handset.Connect(Port))
        Dim stops As New VirtualHandset.ContainerShelfStopSettings With {.ContainerStopPosition = 800, .ContainerStopActive = True, .ShelfStopPosition = 1400, .ShelfStopActive = True}
        Assert.Equal(0, Handset.WriteContainerAndShelfStopSetting(VirtualHandset.MotorGroup.MotorGroup1, stops))
        ' The stops read back equal to the structure written, field by field.
        Assert.Equal(stops, Settings().ContainerAndShelfStop(0))
        Handset.BeginMove(VirtualHandset.MovingDirection.Upwards)
        ' Although the up key is never released, the box halts at the shelf stop 1400, and the
        ' down move then halts at the container stop 800.
        WaitFor(Function() Position() = 1400)
        Handset.BeginMove(VirtualHandset.MovingDirection.Downwards)
        WaitFor(Function() Position() = 800)
        Handset.EndMove()
        ' At 800 (lower half) the stop key switches the container stop
        Assert.Equal(0, Handset.SetContainerOrShelfStop(VirtualHandset.MotorGroup.MotorGroup1, False))
        WaitFor(Function() Not Settings().ContainerAndShelfStop(0).ContainerStopActive)
        Assert.True(Settings().ContainerAndShelfStop(0).ShelfStopActive)
        ' Index 1 is motor group 2, which has no container and shelf stop function, so writing its
        ' shelf stop is refused with -100.
        Assert.False(Settings().ContainerAndShelfStopFunctionAvailable(1))
        Assert.Equal(-100, Handset.WriteShelfStopSetting(VirtualHandset.MotorGroup.MotorGroup2, 1000, True))

        Assert.Equal(0, Handset.WriteOEMInformation({1, 2, 3, 4}))
        Assert.Equal(New Byte() {1, 2, 3, 4}, Settings().OEMInformation)
        ' Two bytes instead of four are refused by the box with -100.
        Assert.Equal(-100, Handset.WriteOEMInformation({9, 9}))

        ' S key, then a memo key: the box saves the current position there
        Thread.Sleep(800)
        Assert.Equal(0, Handset.SendSKey())
        Thread.Sleep(300)
        Handset.BeginMove(VirtualHandset.MemoNumber.Memo5)
        ' Memo5 is index 4 and receives 800, the position held at the container stop.
        WaitFor(Function() Settings().MemoryPositions(0)(4) = 800)
        Handset.EndMove()
        ' S key held long: reset state until a down move reaches the lower limit
        Handset.SendSKeyLong()
        WaitFor(Function() Settings().SystemState = VirtualHandset.SystemState.MSCST_RSTCAL)
        ' In the reset state the display shows "  0", padded to three characters.
        Assert.Equal("  0", Settings().CurrentHandsetDisplay(0).DisplayText)
        Handset.BeginMove(VirtualHandset.MovingDirection.Downwards)
        WaitFor(Function() Settings().SystemState = VirtualHandset.SystemState.MSCST_NORMOP)
        Handset.EndMove()
        ' Once the down move reaches the lower limit, the box is back in normal operation at
        ' position 0.
        Assert.Equal(0, Position())
    End Sub
End Class
