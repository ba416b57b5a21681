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
    Private ReadOnly Port As String = "SIM" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly Box As SimulatedControlBox

    Public Sub New()
        Environment.SetEnvironmentVariable(SimulatedControlBox.PORT_VARIABLE, Port)
        Box = SimulatedControlBox.OnPort(Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Handset.Disconnect()
    End Sub

    Private Function Settings() As VirtualHandset.ControlUnitSettings
        Dim s As New VirtualHandset.ControlUnitSettings()
        Assert.Equal(0, Handset.GetAllSettings(s))
        Return s
    End Function

    Private Function Position() As Integer
        Return Settings().CurrentPosition(0)
    End Function

    Private Shared Sub WaitFor(ByVal Condition As Func(Of Boolean))
        Dim deadline As Date = Now.AddSeconds(15)
        Do Until Condition()
            Assert.True(Now < deadline, "timed out")
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>Waits until the position holds still and returns it.</summary>
    Private Function Halted() As Integer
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
        Assert.Equal(0, Handset.Connect(Port))
        Assert.True(Handset.IsConnected())
        Assert.Equal(-10, Handset.Connect(Port))
        Assert.Equal(New Version(2, 1), Settings().FirmwareVersion)
        ' The port is held: a second handset cannot open it
        Assert.Equal(-20, New VirtualHandset().Connect(Port))
        Assert.Equal(0, Handset.Disconnect())
        Assert.Equal(-5, Handset.Disconnect())
        Assert.Equal(-20, Handset.Connect("COM_NONE"))
        Assert.False(Handset.IsConnected())
    End Sub

    <Fact>
    Public Sub MovesUpAndDownAndStops()
        Assert.Equal(0, Handset.Connect(Port))
        Assert.Equal(0, Handset.BeginMove(VirtualHandset.MovingDirection.Upwards))
        WaitFor(Function() Position() > 1300)
        Assert.Equal(0, Handset.EndMove())
        Dim top As Integer = Halted()
        Assert.InRange(top, 1301, 5999)

        Handset.BeginMove(VirtualHandset.MovingDirection.Downwards)
        WaitFor(Function() Position() < top - 200)
        Assert.Equal(0, Handset.StopMovement())
        Dim bottom As Integer = Halted()
        Assert.InRange(bottom, 1, top - 201)
        Dim moves As VirtualHandset.Moves = Settings().NumberOfMoves(0)
        Assert.Equal(1, moves.MovesUpwards)
        Assert.Equal(1, moves.MovesDownwards)
        Assert.Equal(-20, Handset.BeginMove(VirtualHandset.MovingDirection.Upwards, CType(5, VirtualHandset.MotorGroup)))
    End Sub

    <Fact>
    Public Sub MovesToMemorySlotsAndPositions()
        Assert.Equal(0, Handset.Connect(Port))
        Assert.Equal(0, Handset.WriteMemoryPosition(VirtualHandset.MotorGroup.MotorGroup1, VirtualHandset.MemoNumber.Memo2, 2200))
        Assert.Equal(0, Handset.AutoMoveToMemoryPosition(VirtualHandset.MemoNumber.Memo2))
        WaitFor(Function() Position() = 2200)

        Handset.WriteMemoryPosition(VirtualHandset.MotorGroup.MotorGroup1, VirtualHandset.MemoNumber.Memo1, 1500)
        Assert.Equal(0, Handset.BeginMove(VirtualHandset.MemoNumber.Memo1))
        WaitFor(Function() Position() = 1500)
        Handset.EndMove()

        Assert.Equal(0, Handset.BeginMoveToPosition(1900))
        WaitFor(Function() Position() = 1900)
        Handset.EndMove()
        Assert.Equal(0, Handset.AutoMoveToPosition(1100))
        WaitFor(Function() Position() = 1100)
    End Sub
End Class
