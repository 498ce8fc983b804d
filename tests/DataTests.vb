Imports Microsoft.FlightSimulator.SimConnect
Imports MelteVik.SimConnectStructs
Imports Xunit

Public Class DataTests
    Inherits SimTest

    <Fact>
    Public Sub DataStreamsCarryTheSimValues()
        Simulator.SetVar("TITLE", "Cessna 172")
        Simulator.SetVar("VERTICAL SPEED", 1.5)
        Simulator.SetVar("SIM ON GROUND", 7)
        Simulator.SetVar("ADF RADIAL:1", 90.0)
        Simulator.SetVar("HSI STATION IDENT", 4500.0)
        Simulator.SetVar("PLANE LATITUDE", 47.25)
        Simulator.SetVar("PLANE LONGITUDE", 11.5)
        Simulator.SetVar("PLANE ALTITUDE", 600.0)
        Simulator.SetVar("COM ACTIVE FREQUENCY:1", 118.3)
        Simulator.SetVar("COM STANDBY FREQUENCY:1", 121.5)

        Connect()

        Assert.Equal("Cessna 172", General.title)
        Assert.Equal(1.5F, General.gForce)
        Assert.Equal(7, General.exitPctOpen)
        Assert.Equal(90.0F, Instruments.groundSpeed)
        Assert.Equal(4500.0, Instruments.indicatedAltitude)
        Assert.Equal(47.25, Environment.latitude)
        Assert.Equal(11.5, Environment.longitude)
        Assert.Equal(600.0, Environment.altitude)
        Assert.Equal(118.3, Comms.com1frequency)
        Assert.Equal(121.5, Comms.com2frequency)
    End Sub

    <Fact>
    Public Sub SetLocationPlacesTheUserAircraft()
        Connect()

        Main.SetLocation(47.25, 11.5, 3000.0, 270.0, 120.0, 1, 100, 12)

        Assert.Equal(47.25, Simulator.GetVar("PLANE LATITUDE"))
        Assert.Equal(11.5, Simulator.GetVar("PLANE LONGITUDE"))
        Assert.Equal(3000.0, Simulator.GetVar("PLANE ALTITUDE"))
        Assert.Equal({"Pause " & UInteger.MaxValue}, SimEvents())
    End Sub

    <Fact>
    Public Sub CameraMoveReachesTheSim()
        Connect()

        Main.SendCameraMove(New PositionDeltaData With {.DeltaX = 1, .DeltaY = 2, .DeltaZ = 3, .RotationX = 4, .RotationY = 5, .RotationZ = 6})

        Assert.Equal({1.0F, 2.0F, 3.0F, 4.0F, 5.0F, 6.0F}, Simulator.Camera)
    End Sub

    <Fact>
    Public Sub ThermalReplacesThePreviousOneOnceItsIdCameBack()
        Connect()

        Main.SendThermaltoFS(600, 1000, 5000, 1000.0F, 0.5F, 47.0F, 11.0F)
        Main.SendThermaltoFS(600, 1000, 5000, 1000.0F, 0.5F, 47.1F, 11.0F)
        Assert.Equal(2, Simulator.Thermals.Count)

        Main.MaualReceive()
        Main.SendThermaltoFS(900, 2000, 4000, 500.0F, 0.5F, 47.2F, 11.0F)

        Assert.Equal(2, Simulator.Thermals.Count)
        Dim newest As Single() = Simulator.Thermals.Values.Last()
        Assert.Equal({47.2F, 11.0F, 2000.0F, 500.0F, 2000.0F}, newest.Take(5))
        Assert.Equal(CSng(900 / 60 * 0.3048F), newest(5))
        Assert.Equal(400.0F, newest(9))
    End Sub
End Class
