Imports Microsoft.FlightSimulator.SimConnect
Imports MelteVik.SimConnectStructs

''' <summary>
''' Drives SimConnect_Main as a panel program does, against a fresh simulated sim, and keeps what it
''' raises.
''' </summary>
Public MustInherit Class SimTest
    Implements IDisposable

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to this instance, so every event it raises
    ''' is recorded in the fields.
    ''' </summary>
    Protected WithEvents Main As SimConnect_Main
    ''' <summary>
    ''' A new GUID directory for each test object keeps one test's settings.ini and files away from
    ''' the others.
    ''' </summary>
    Protected ReadOnly LoggingPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
    ''' <summary>
    ''' Text from sendSimconnectMessage is kept in arrival order, so tests read the newest entry
    ''' with Last().
    ''' </summary>
    Protected ReadOnly Messages As New List(Of String)
    ''' <summary>The other events raised, as "name value".</summary>
    Protected ReadOnly Raised As New List(Of String)
    ''' <summary>
    ''' These data fields keep only the latest value received, while the lists below collect every
    ''' value in order.
    ''' </summary>
    Protected General As AircraftStateData
    Protected Instruments As FlightDynamicsData
    Protected Environment As SimObjectPositionData
    Protected Comms As ComRadiosData
    Protected ReadOnly Metars As New List(Of String)
    Protected ReadOnly LocalAircraft As New List(Of AircraftConfiguration)
    Protected ReadOnly Ambient As New List(Of AmbientWindData)
    ''' <summary>
    ''' Each element is a Byte() row, which the cloud test casts before indexing or summing.
    ''' </summary>
    Protected CloudState As Object()

    Protected Sub New()
        ' Simulator is shared, so it is reset before the connection is built so that earlier tests
        ' leave no stations, events or texts behind.
        Simulator.Reset()
        ' The directory is created before SimConnect_Main is given the path and before a test
        ' writes settings.ini into it.
        IO.Directory.CreateDirectory(LoggingPath)
        Main = New SimConnect_Main(LoggingPath, "MelteVik")
    End Sub

    ''' <summary>
    ''' The connection is closed, then disposed, and only then is the directory deleted; True
    ''' removes it together with any files inside.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Main.closeConnection()
        Main.DisposeConnection()
        IO.Directory.Delete(LoggingPath, True)
    End Sub

    Protected Sub Connect(Optional customMode As Boolean = False, Optional mapAircraftEvents As Boolean = False)
        ' The second argument is always True, and the two optional flags are passed through
        ' unchanged.
        Main.connect(customMode, True, mapAircraftEvents)
        ' This call handles the replies to the connection, so events such as simConnected are
        ' already in Raised when the test body starts.
        Main.MaualReceive()
    End Sub

    ''' <summary>The sim events transmitted, as "name data".</summary>
    Protected Function SimEvents() As List(Of String)
        ' Each entry becomes key, space and value, so an ENGINE1_FAILURE event with data 0 reads
        ' "ENGINE1_FAILURE 0".
        Return Simulator.Events.Select(Function(e) e.Key & " " & e.Value).ToList()
    End Function

    Private Sub OnMessage(value As String) Handles Main.sendSimconnectMessage
        Messages.Add(value)
    End Sub

    Private Sub OnConnected(value As Boolean) Handles Main.simConnected
        ' A Boolean joined with & prints as True or False, which gives entries such as
        ' "SimIsPaused True" in the tests.
        Raised.Add("simConnected " & value)
    End Sub

    Private Sub OnCrashed() Handles Main.simCrashed
        Raised.Add("simCrashed")
    End Sub

    Private Sub OnLocationChanged() Handles Main.LocationChanged
        Raised.Add("LocationChanged")
    End Sub

    Private Sub OnMenuRequest() Handles Main.MenuRequest
        Raised.Add("MenuRequest")
    End Sub

    Private Sub OnMenuPress(value As Integer) Handles Main.MenuPress
        Raised.Add("MenuPress " & value)
    End Sub

    Private Sub OnFlightPlanLoaded(value As String) Handles Main.FlightPlanLoaded
        Raised.Add("FlightPlanLoaded " & value)
    End Sub

    Private Sub OnRunning(value As Boolean) Handles Main.SimIsRunning
        Raised.Add("SimIsRunning " & value)
    End Sub

    Private Sub OnPaused(value As Boolean) Handles Main.SimIsPaused
        Raised.Add("SimIsPaused " & value)
    End Sub

    Private Sub OnGeneral(value As AircraftStateData) Handles Main.sendGeneralData
        General = value
    End Sub

    Private Sub OnInstruments(value As FlightDynamicsData) Handles Main.sendInstrumentData
        Instruments = value
    End Sub

    Private Sub OnEnvironment(value As SimObjectPositionData) Handles Main.sendEnvironmentData
        Environment = value
    End Sub

    Private Sub OnComms(value As ComRadiosData) Handles Main.sendCommsData
        Comms = value
    End Sub

    Private Sub OnWeather(value As StructWeather) Handles Main.sendWeatherData
        ' Only the METAR text of each weather reply is kept.
        Metars.Add(value.METAR_Str)
    End Sub

    Private Sub OnLocalAC(value As AircraftConfiguration) Handles Main.sendLocalAC
        LocalAircraft.Add(value)
    End Sub

    Private Sub OnAmbient(value As AmbientWindData) Handles Main.sendAmbient
        Ambient.Add(value)
    End Sub

    Private Sub OnCloudState(value As Object()) Handles Main.sendCloudState
        CloudState = value
    End Sub
End Class
