Imports Microsoft.FlightSimulator.SimConnect
Imports Xunit

Public Class WeatherTests
    Inherits SimTest

    <Fact>
    Public Sub SentMetarIsReadBack()
        Connect()

        Main.SendWeather("EGLL 27010KT 9999 SCT030 12/08 Q1015")
        ' The METAR is stored when it is sent, but the reply to RequestWx reaches Metars only when
        ' MaualReceive runs.
        Main.RequestWx("EGLL")
        Main.MaualReceive()

        Assert.Equal({"EGLL 27010KT 9999 SCT030 12/08 Q1015"}, Metars)
    End Sub

    <Fact>
    Public Sub MissingMetarIsNotSent()
        Connect()

        ' Nothing is refused at once, with no MaualReceive, leaving a message and no stored
        ' observation.
        Main.SendWeather(Nothing)

        Assert.Equal(" Empty METAR string, not sending.", Messages.Last())
        Assert.Empty(Simulator.Observations)
    End Sub

    <Fact>
    Public Sub UnknownStationGivesException()
        Connect()

        Main.RequestWx("ZZZZ")
        Main.MaualReceive()

        Assert.Empty(Metars)
        ' An unknown station adds nothing to Metars, and the error is the last message.
        Assert.Equal("Exception Error: Weather Unable to Get Observation", Messages.Last())
    End Sub

    <Fact>
    Public Sub PositionIsAnsweredByTheNearestStation()
        Connect()
        Main.CreateStation("EGLL", "Heathrow", 51.47F, -0.45F, 25.0F)
        Main.CreateStation("LFPG", "Roissy", 49.01F, 2.55F, 119.0F)
        Main.SendWeather("EGLL 27010KT 9999 SCT030 12/08 Q1015")
        Main.SendWeather("LFPG 09005KT CAVOK 15/05 Q1020")

        ' The point (48.9, 2.3) differs from LFPG's values by about 0.11 and 0.25, but from EGLL's
        ' by about 2.57 and 2.75, so LFPG's METAR is the one returned.
        Main.RequestWx(48.9F, 2.3F)
        Main.MaualReceive()

        Assert.Equal({"LFPG 09005KT CAVOK 15/05 Q1020"}, Metars)
    End Sub

    <Fact>
    Public Sub StationsAreCreatedAndDeleted()
        Connect()

        Main.CreateStation("XABC", "Field", 45.0F, 7.0F, 300.0F)
        ' The station keeps its three numeric arguments in call order.
        Assert.Equal({45.0F, 7.0F, 300.0F}, Simulator.Stations("XABC"))
        ' The second create and the second delete of XABC fail; their errors arrive in call order
        ' after MaualReceive, so only the last two messages are compared.
        Main.CreateStation("XABC", "Field", 45.0F, 7.0F, 300.0F)
        Main.DeleteStation("XABC")
        Main.DeleteStation("XABC")
        Main.MaualReceive()

        Assert.Empty(Simulator.Stations)
        Assert.Equal({"Exception Error: Weather Unable to Create Station", "Exception Error: Weather Unable to Remove Station"}, Messages.Skip(Messages.Count - 2))
    End Sub

    <Fact>
    Public Sub ClearWxSetsEachStationCalm()
        Connect()

        ' As the expected keys show, "@BC" becomes "ABC0", "LFP" is padded to "LFP0", and "EGLL"
        ' is kept; the call also switches to Custom mode and sets the rate to 3.
        Main.ClearWx({"@BC", "LFP", "EGLL"}, 3)

        Assert.Equal("Custom", Simulator.WeatherMode)
        Assert.Equal(3UI, Simulator.DynamicRate)
        Assert.Equal({"ABC0", "LFP0", "EGLL"}, Simulator.Observations.Keys)
        ' Each cleared station gets the same calm METAR under its adjusted ID.
        Assert.Equal("ABC0 00000KT 9999 CLR 00/00", Simulator.Observations("ABC0"))
    End Sub

    <Fact>
    Public Sub ModesAndRateReachTheSim()
        Connect()

        ' Each mode or rate call takes effect in the sim at once, with no MaualReceive between
        ' them.
        Main.SetModeTheme("Stormy")
        Assert.Equal("Theme Stormy", Simulator.WeatherMode)
        Main.SetModeGlobal()
        Assert.Equal("Global", Simulator.WeatherMode)
        Main.SetModeServer()
        Assert.Equal("Server", Simulator.WeatherMode)
        Main.SetModeCustom()
        Assert.Equal("Custom", Simulator.WeatherMode)
        Main.SetDynamicRate(5)
        Assert.Equal(5UI, Simulator.DynamicRate)
    End Sub

    <Fact>
    Public Sub CloudStateMarksCloudyStations()
        Connect()
        Main.CreateStation("XCLD", "Cloudy", 10.5F, 20.5F, 0.0F)
        Main.CreateStation("XCLR", "Clear", 10.0F, 20.0F, 0.0F)
        Main.SendWeather("XCLD 00000KT 9999 BKN020 10/05")
        Main.SendWeather("XCLR 00000KT 9999 CLR 10/05")

        ' The box runs from 10 to 11 and from 20 to 21 across a 64 by 64 grid, so XCLD at 10.5,
        ' 20.5 falls in cell (0.5 × 64, 0.5 × 64) = (32, 32).
        Main.RequestCloudState(10.0F, 20.0F, 0.0F, 11.0F, 21.0F, 10000.0F)
        Main.MaualReceive()

        Assert.Equal(64, CloudState.Length)
        Assert.Equal(1, DirectCast(CloudState(32), Byte())(32))
        ' A total of 1 shows that only the BKN station marked a cell, while the CLR station at the
        ' corner left its cell at 0.
        Assert.Equal(1, CloudState.Sum(Function(row) DirectCast(row, Byte()).Sum(Function(cell) CInt(cell))))
    End Sub
End Class
