Imports Microsoft.FlightSimulator.SimConnect
Imports Xunit

Public Class EventTests
    Inherits SimTest

    <Fact>
    Public Sub SystemEventsAreRelayed()
        Connect()
        Raised.Clear()

        Simulator.RaiseSystemEvent("Paused")
        Simulator.RaiseSystemEvent("Unpaused")
        Simulator.RaiseSystemEvent("Sim", 1)
        Simulator.RaiseSystemEvent("Sim", 0)
        Simulator.RaiseSystemEvent("SimStop")
        Simulator.RaiseSystemEvent("ACSelected")
        Simulator.RaiseSystemEvent("CrashReset")
        Simulator.RaiseSystemEvent("FlightPlanLoaded", 0, "KSEA-KPDX.pln")
        Main.MaualReceive()

        Assert.Equal({"SimIsPaused True", "SimIsPaused False", "SimIsRunning True", "SimIsRunning False", "simCrashed", "LocationChanged", "FlightPlanLoaded KSEA-KPDX.pln"}, Raised)
    End Sub

    <Fact>
    Public Sub MenuItemAndTextMenuAreRelayed()
        Connect()
        Raised.Clear()

        Simulator.SelectMenuItem("MelteVik")
        Main.SendTextMenu("Choose" & vbNullChar & "One" & vbNullChar & "Two")
        Simulator.PickMenuLine(2)
        Main.MaualReceive()

        Assert.Equal("Choose" & vbNullChar & "One" & vbNullChar & "Two", Simulator.Menu)
        Assert.Equal({"MenuRequest", "MenuPress 2"}, Raised)
    End Sub

    <Fact>
    Public Sub PrintAndScrollMessagesAreShown()
        Connect()

        Main.SendPrintMessage("Printed")
        Main.SendScrollMessage("Scrolled")

        Assert.Equal({"Printed", "Scrolled"}, Simulator.Texts)
    End Sub
End Class
