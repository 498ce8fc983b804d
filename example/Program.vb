Imports MelteVik.SimConnectStructs

''' <summary>
''' Uses the library as a panel program does: connects, pulls the first messages, sends a METAR,
''' reads it back and closes the connection.
''' </summary>
Module Program
    Private WithEvents Sim As New SimConnect_Main(IO.Path.GetTempPath(), "MelteVik Example")

    Sub Main()
        Sim.connect(False, True, False)
        Sim.MaualReceive()
        Sim.SendWeather("EGLL 27010KT 9999 SCT030 12/08 Q1015")
        Sim.RequestWx("EGLL")
        Sim.MaualReceive()
        Sim.closeConnection()
        Sim.DisposeConnection()
    End Sub

    Private Sub Sim_sendSimconnectMessage(value As String) Handles Sim.sendSimconnectMessage
        Console.WriteLine(value)
    End Sub

    Private Sub Sim_simConnected(value As Boolean) Handles Sim.simConnected
        Console.WriteLine("Connected: " & value)
    End Sub

    Private Sub Sim_sendEnvironmentData(value As SimObjectPositionData) Handles Sim.sendEnvironmentData
        Console.WriteLine("Position: " & value.latitude & ", " & value.longitude & ", altitude " & value.altitude & " m")
    End Sub

    Private Sub Sim_sendWeatherData(value As StructWeather) Handles Sim.sendWeatherData
        Console.WriteLine("METAR: " & value.METAR_Str)
    End Sub
End Module
