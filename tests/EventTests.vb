Imports Microsoft.FlightSimulator.SimConnect
Imports Xunit

Public Class EventTests
    Inherits SimTest

    <Fact>
    Public Sub SystemEventsAreRelayed()
        Connect()
        ' Connect itself can raise events, such as simConnected, into Raised, so clearing here
        ' leaves only what the calls below cause and keeps the order check exact.
        Raised.Clear()

        Simulator.RaiseSystemEvent("Paused")
        Simulator.RaiseSystemEvent("Unpaused")
        Simulator.RaiseSystemEvent("Sim", 1)
        Simulator.RaiseSystemEvent("Sim", 0)
        Simulator.RaiseSystemEvent("SimStop")
        Simulator.RaiseSystemEvent("ACSelected")
        Simulator.RaiseSystemEvent("CrashReset")
        Simulator.RaiseSystemEvent("FlightPlanLoaded", 0, "KSEA-KPDX.pln")
        ' Every assertion in these tests on Raised or Messages follows a MaualReceive call, so the
        ' system events queued above are handled before Raised is read.
        Main.MaualReceive()

        ' Eight events give seven entries, so one of SimStop, ACSelected and CrashReset adds
        ' nothing to Raised, and the remaining entries must appear in the order the events were
        ' raised.
        Assert.Equal({"SimIsPaused True", "SimIsPaused False", "SimIsRunning True", "SimIsRunning False", "simCrashed", "LocationChanged", "FlightPlanLoaded KSEA-KPDX.pln"}, Raised)
    End Sub

    <Fact>
    Public Sub MenuItemAndTextMenuAreRelayed()
        Connect()
        Raised.Clear()

        Simulator.SelectMenuItem("MelteVik")
        ' The menu text is sent with vbNullChar between the entries, and the check below expects
        ' the sim to receive exactly that string.
        Main.SendTextMenu("Choose" & vbNullChar & "One" & vbNullChar & "Two")
        Simulator.PickMenuLine(2)
        Main.MaualReceive()

        Assert.Equal("Choose" & vbNullChar & "One" & vbNullChar & "Two", Simulator.Menu)
        Assert.Equal({"MenuRequest", "MenuPress 2"}, Raised)
    End Sub

    <Fact>
    Public Sub MappedAircraftEventsAndTimeReachTheSim()
        ' Without mapAircraftEvents, SendEvents(0) fails with an unrecognized ID, as the next test
        ' shows.
        Connect(mapAircraftEvents:=True)

        Main.SendEvents(0)
        Main.SendEvents(11)
        Main.SendTime(0)
        Main.MaualReceive()

        ' SendEvents(0), SendEvents(11) and SendTime(0) give three sim events in call order, each
        ' with data 0, and none of them logs an exception message.
        Assert.Equal({"ENGINE1_FAILURE 0", "JETWAY 0", "REFRESH_SCENERY 0"}, SimEvents())
        Assert.DoesNotContain(Messages, Function(m) m.StartsWith("Exception Error"))
    End Sub

    <Fact>
    Public Sub UnmappedAircraftEventGivesUnrecognizedId()
        Connect()

        Main.SendEvents(0)
        Main.MaualReceive()

        Assert.Empty(Simulator.Events)
        Assert.Equal("Exception Error: Unrecognized ID", Messages.Last())
    End Sub

    <Fact>
    Public Sub MenuHotkeyComesFromTheSettingsFile()
        ' The file is written into LoggingPath before Connect so that its MenuHotkey entry applies
        ' to this connection, and it sits among other keys such as Volume.
        IO.File.WriteAllLines(IO.Path.Combine(LoggingPath, "settings.ini"), {"Volume=3", "MenuHotkey=KEY_F9+CTRL_L"})
        Connect()
        Raised.Clear()

        Simulator.PressKeys("KEY_F9+CTRL_L")
        Main.MaualReceive()
        Assert.Equal({"MenuRequest"}, Raised)

        Raised.Clear()
        ' Once the file sets a hotkey, the default combination no longer raises MenuRequest.
        Simulator.PressKeys("KEY_MENU_2+ALT_L")
        Main.MaualReceive()
        Assert.Empty(Raised)
    End Sub

    <Fact>
    Public Sub MenuHotkeyDefaultsWithoutSettingsFile()
        Connect()
        Raised.Clear()

        ' With no settings file, KEY_MENU_2+ALT_L is the combination that raises MenuRequest.
        Simulator.PressKeys("KEY_MENU_2+ALT_L")
        Main.MaualReceive()

        Assert.Equal({"MenuRequest"}, Raised)
    End Sub

    <Fact>
    Public Sub PrintAndScrollMessagesAreShown()
        Connect()

        Main.SendPrintMessage("Printed")
        Main.SendScrollMessage("Scrolled")

        ' No MaualReceive is needed here, because both texts are already in Simulator.Texts once
        ' the send calls return.
        Assert.Equal({"Printed", "Scrolled"}, Simulator.Texts)
    End Sub
End Class
