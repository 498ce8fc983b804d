Imports Microsoft.FlightSimulator.SimConnect
Imports Xunit

Public Class ConnectionTests
    Inherits SimTest

    <Fact>
    Public Sub ConnectOpensTheSessionOnReceive()
        Main.connect(False, True, False)
        Assert.Equal({"Connecting to P3D...", "Connected to P3D!"}, Messages.Take(2))
        ' This is still false after connect returns, because the stub raises OnRecvOpen only when
        ' ReceiveMessage runs.
        Assert.False(Main.RequestConnectedStatus())

        Main.MaualReceive()

        Assert.Contains("simConnected True", Raised)
        Assert.True(Main.RequestConnectedStatus())
    End Sub

    <Fact>
    Public Sub ConnectWithoutSimulatorReportsError()
        ' With Running false, the stub's SimConnect constructor throws a COMException, which the
        ' connection code reports as a message instead of throwing.
        Simulator.Running = False

        Connect()

        Assert.StartsWith("Connection Error: ", Messages.Last())
        Assert.Null(Main.fsx_simconnect)
        Assert.False(Main.RequestConnectedStatus())
    End Sub

    <Fact>
    Public Sub ConnectWhileConnectedClosesTheSession()
        Connect()
        Messages.Clear()

        Main.connect(False, True, False)

        Assert.Equal({"Already Connected to P3D...", "Connection Error: SimConnect already connected", "Closing Connection..."}, Messages)
        Assert.Equal("simConnected False", Raised.Last())
        Assert.Null(Main.fsx_simconnect)
    End Sub

    <Fact>
    Public Sub TimerDeliversDataWithoutManualReceive()
        Main.connect(False, False, False)
        Simulator.SetVar("TITLE", "Delivered by the timer")

        ' Nothing in this test calls ReceiveMessage directly. The loop pumps this thread's
        ' messages with DoEvents between 20 ms sleeps and gives up after ten seconds.
        Dim until As Date = Date.Now.AddSeconds(10)
        Do While General.title <> "Delivered by the timer" AndAlso Date.Now < until
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop

        Assert.Equal("Delivered by the timer", General.title)
    End Sub

    <Fact>
    Public Sub CustomModeRequestSetsCustomWeather()
        Connect(customMode:=True)

        Assert.Equal("Custom", Simulator.WeatherMode)
    End Sub

    <Fact>
    Public Sub QuitReportsDisconnected()
        Connect()

        ' Quit only queues OnRecvQuit, and the stub delivers it and marks the session closed on
        ' the next receive.
        Simulator.Quit()
        Main.MaualReceive()

        Assert.Equal("simConnected False", Raised.Last())
        Assert.False(Main.RequestConnectedStatus())
    End Sub
End Class
