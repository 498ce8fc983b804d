Imports Microsoft.FlightSimulator.SimConnect
Imports MelteVik.SimConnectStructs
Imports Xunit

Public Class DataTests
    Inherits SimTest

    <Fact>
    Public Sub DataStreamsCarryTheSimValues()
        ' The assertions below pair each sim variable with the field it arrives in, which does not
        ' follow the field names: VERTICAL SPEED 1.5 arrives as General.gForce, and CAMERA STATE 2
        ' arrives as Environment.EngineNumber.
        Simulator.SetVar("TITLE", "Cessna 172")
        Simulator.SetVar("VERTICAL SPEED", 1.5)
        Simulator.SetVar("SIM ON GROUND", 7)
        Simulator.SetVar("ADF RADIAL:1", 90.0)
        Simulator.SetVar("INDICATED ALTITUDE", 4500.0)
        Simulator.SetVar("PLANE LATITUDE", 47.25)
        Simulator.SetVar("PLANE LONGITUDE", 11.5)
        Simulator.SetVar("PLANE ALTITUDE", 600.0)
        Simulator.SetVar("COM ACTIVE FREQUENCY:1", 118.3)
        Simulator.SetVar("COM STANDBY FREQUENCY:1", 121.5)
        Simulator.SetVar("GEAR HANDLE POSITION", 1)
        Simulator.SetVar("CAMERA STATE", 2)
        Simulator.SetVar("CAMERA SUBSTATE", 3)
        Simulator.SetVar("COM AVAILABLE:1", 1)
        Simulator.SetVar("COM RECEIVE ALL", 1)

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
        Assert.Equal(1, Environment.SurfaceType)
        Assert.Equal(2, Environment.EngineNumber)
        Assert.Equal(3, Environment.SimulationRate)
        Assert.Equal(1, Comms.com2status)
    End Sub

    <Fact>
    Public Sub SetLocationPlacesTheUserAircraft()
        Simulator.SetVar("PLANE PITCH DEGREES", 5.0)
        Simulator.SetVar("PLANE BANK DEGREES", -5.0)
        Connect()

        Main.SetLocation(47.25, 11.5, 3000.0, 270.0, 120.0, 1, 100, 12)

        Assert.Equal(47.25, Simulator.GetVar("PLANE LATITUDE"))
        Assert.Equal(11.5, Simulator.GetVar("PLANE LONGITUDE"))
        Assert.Equal(3000.0, Simulator.GetVar("PLANE ALTITUDE"))
        Assert.Equal(270.0, Simulator.GetVar("PLANE HEADING DEGREES TRUE"))
        ' Pitch and bank were set to 5 and -5 before the call, so these zeros show that
        ' SetLocation writes them.
        Assert.Equal(0.0, Simulator.GetVar("PLANE PITCH DEGREES"))
        Assert.Equal(0.0, Simulator.GetVar("PLANE BANK DEGREES"))
        Assert.Equal({"Pause " & UInteger.MaxValue}, SimEvents())
    End Sub

    <Fact>
    Public Sub SetLocationWithYearSetsTheClock()
        Connect()

        Main.SetLocation(47.25, 11.5, 3000.0, 270.0, 120.0, 2024, 100, 12)

        ' SimEvents lists each transmitted event as its name and data. With year 2024 the four
        ' clock events come before the pause, while the test above passes year 1 and gets only the
        ' pause.
        Assert.Equal({"ZULU_YEAR_SET 2024", "ZULU_DAY_SET 100", "ZULU_HOURS_SET 12", "ZULU_MINUTES_SET 0", "Pause " & UInteger.MaxValue}, SimEvents())
    End Sub

    ''' <summary>The user aircraft, one 22 km north and one 111 km north.</summary>
    Private Sub PlaceAircraft()
        ' All three share longitude 11, so distance depends on latitude alone. In
        ' Simulator.Distance, 0.2 degrees gives 6371000 × 0.2π/180 ≈ 22239 m, and 1 degree gives ≈
        ' 111195 m.
        For Each aircraft In {New With {.Id = 0UI, .Lat = 47.0, .Name = "USER"}, New With {.Id = 2UI, .Lat = 47.2, .Name = "NEAR"}, New With {.Id = 3UI, .Lat = 48.0, .Name = "FAR"}}
            Simulator.SetVar("PLANE LATITUDE", aircraft.Lat, aircraft.Id)
            Simulator.SetVar("PLANE LONGITUDE", 11.0, aircraft.Id)
            Simulator.SetVar("ATC ID", aircraft.Name, aircraft.Id)
        Next
    End Sub

    <Fact>
    Public Sub LocalAircraftWithin50KmAreReported()
        PlaceAircraft()
        Simulator.SetVar("PLANE HEADING DEGREES TRUE", 90.0, 2)
        Simulator.SetVar("GROUND VELOCITY", 140.0, 2)
        Simulator.SetVar("ENGINE TYPE", 1, 2)
        Connect()

        Main.Request_LocalAC()
        Main.MaualReceive()

        ' The request's radius keeps USER at 0 m and NEAR at about 22 km, and drops FAR at about
        ' 111 km.
        Assert.Equal({"USER", "NEAR"}, LocalAircraft.Select(Function(a) a.LAC_ATCID))
        Dim near As AircraftConfiguration = LocalAircraft(1)
        Assert.Equal(47.2, near.LAC_latitude)
        Assert.Equal(90.0, near.LAC_trueheading)
        Assert.Equal(140.0F, near.LAC_GroundSpeed)
        Assert.Equal(1, near.LAC_EngineType)
    End Sub

    <Fact>
    Public Sub AmbientWindWithin5000mIsReported()
        Simulator.SetVar("AMBIENT WIND DIRECTION", 270)
        Simulator.SetVar("AMBIENT WIND VELOCITY", 15)
        ' Longitudes are never set, so GetVar gives Nothing, CDbl turns that into 0, and distance
        ' comes from latitude alone. Aircraft 2, 0.02 degrees away, is about 2224 m from the user.
        ' Aircraft 3, 0.1 degrees away, is about 11120 m, beyond 5000 m.
        Simulator.SetVar("PLANE LATITUDE", 47.02, 2)
        Simulator.SetVar("AMBIENT WIND DIRECTION", 180, 2)
        Simulator.SetVar("AMBIENT WIND VELOCITY", 10, 2)
        Simulator.SetVar("PLANE LATITUDE", 47.1, 3)
        Simulator.SetVar("PLANE LATITUDE", 47.0)
        Connect()

        Main.Request_Ambient()
        Main.MaualReceive()

        Assert.Equal({"270/15", "180/10"}, Ambient.Select(Function(a) a.AmbWindDir & "/" & a.AmbWindSpd))
    End Sub

    <Fact>
    Public Sub LightStatesAreSingleBitFlags()
        For Each light As Integer In [Enum].GetValues(GetType(SimConnectEnums.LIGHT_STATES))
            ' x And (x - 1) clears the lowest set bit, so it is zero only for 0 or a single bit: 4
            ' And 3 = 0, but 6 And 5 = 4.
            Assert.Equal(0, light And (light - 1))
        Next
    End Sub

    ''' <summary>
    ''' Sends the same value on all three axes and reads back the X, Y and Z body rotation
    ''' velocities.
    ''' </summary>
    Private Function Rotate(value As Double, wakeTurbulence As Boolean) As Double()
        Main.SendRotationX(New RotationXData With {.RotationX = value}, wakeTurbulence)
        Main.SendRotationY(New RotationYData With {.RotationY = value}, wakeTurbulence)
        Main.SendRotationZ(New RotationZData With {.RotationZ = value}, wakeTurbulence)
        Return {"X", "Y", "Z"}.Select(Function(axis) CDbl(Simulator.GetVar("ROTATION VELOCITY BODY " & axis))).ToArray()
    End Function

    <Fact>
    Public Sub RotationIsHeldBackWhileItsControlIsDeflected()
        Connect()
        Dim axisOf As New Dictionary(Of String, Integer) From {{"ELEVATOR DEFLECTION", 0}, {"RUDDER DEFLECTION", 1}, {"AILERON RIGHT DEFLECTION", 2}, {"AILERON LEFT DEFLECTION", 2}}

        For Each control As KeyValuePair(Of String, Integer) In axisOf
            ' For each control, 0.1 first passes on every axis. After a 0.2 deflection, that
            ' control's axis keeps its previous 0.1 while the others take 0.3 (both ailerons map
            ' to Z). With wakeTurbulence True, all three axes take 0.4.
            Assert.Equal({0.1, 0.1, 0.1}, Rotate(0.1, False))
            Simulator.SetVar(control.Key, 0.2)
            ' The deflection reaches the library only through a data sample, which the stub sends
            ' on receive.
            Main.MaualReceive()
            Dim expected As Double() = {0.3, 0.3, 0.3}
            expected(control.Value) = 0.1
            Assert.Equal(expected, Rotate(0.3, False))
            Assert.Equal({0.4, 0.4, 0.4}, Rotate(0.4, True))
            Simulator.SetVar(control.Key, 0.0)
            Main.MaualReceive()
        Next
    End Sub

    <Fact>
    Public Sub ExternalDataFillsTheClientDataAreas()
        Connect()

        Main.SendExternalData(270, 25, 1)

        ' The first four bytes of each area, read as an Int32, hold one of the three values.
        Assert.Equal({270, 25, 1}, {"DWCWINDDIR", "DWCWINDSPEED", "PREDICTIVEWINDSHEAR"}.Select(Function(area) BitConverter.ToInt32(Simulator.ClientData(area), 0)))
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

        ' The stub numbers thermals from 1 upward, skipping aircraft IDs, so with only the user at
        ' 0 these two get 1 and 2. Their IDs reach the library only on the receive below.
        Main.SendThermaltoFS(600, 1000, 5000, 1000.0F, 0.5F, 47.0F, 11.0F)
        Main.SendThermaltoFS(600, 1000, 5000, 1000.0F, 0.5F, 47.1F, 11.0F)
        Assert.Equal(2, Simulator.Thermals.Count)

        Main.MaualReceive()
        Main.SendThermaltoFS(900, 2000, 4000, 500.0F, 0.5F, 47.2F, 11.0F)

        ' A third thermal after the IDs came back still leaves two, so one earlier thermal was
        ' removed.
        Assert.Equal(2, Simulator.Thermals.Count)
        Dim newest As Single() = Simulator.Thermals.Values.Last()
        Assert.Equal({47.2F, 11.0F, 2000.0F, 500.0F, 2000.0F}, newest.Take(5))
        ' Index 5 is the core rate: 900 / 60 × 0.3048 ≈ 4.572, the feet-per-minute to
        ' metres-per-second conversion. Index 9 is the core size, in the order
        ' WeatherCreateThermal stores the values.
        Assert.Equal(CSng(900 / 60 * 0.3048F), newest(5))
        Assert.Equal(400.0F, newest(9))
    End Sub
End Class
