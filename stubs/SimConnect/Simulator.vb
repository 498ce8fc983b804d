' Stand-in for a running flight simulator: the simulated sim's state that the SimConnect stand-in
' reads and changes, and the sim side's actions (events, keys, menus, quit) that tests call.

Public NotInheritable Class Simulator
    ''' <summary>False makes New SimConnect fail as when no simulator answers.</summary>
    Public Shared Running As Boolean
    ''' <summary>Sim variables by object ID, then by variable name ("PLANE LATITUDE").</summary>
    Public Shared ReadOnly Aircraft As New Dictionary(Of UInteger, Dictionary(Of String, Object))
    ''' <summary>Sim events transmitted by clients: event name and data.</summary>
    Public Shared ReadOnly Events As New List(Of KeyValuePair(Of String, UInteger))
    Public Shared ReadOnly Texts As New List(Of String)
    Public Shared Menu As String
    ''' <summary>METAR by station.</summary>
    Public Shared ReadOnly Observations As New Dictionary(Of String, String)
    ''' <summary>Latitude, longitude and altitude by station.</summary>
    Public Shared ReadOnly Stations As New Dictionary(Of String, Single())
    Public Shared WeatherMode As String
    Public Shared DynamicRate As UInteger
    ''' <summary>The values given to WeatherCreateThermal, from latitude on, by object ID.</summary>
    Public Shared ReadOnly Thermals As New Dictionary(Of UInteger, Single())
    ''' <summary>Client data areas by name.</summary>
    Public Shared ReadOnly ClientData As New Dictionary(Of String, Byte())
    ''' <summary>The six values of the last CameraSetRelative6DOF.</summary>
    Public Shared Camera As Single()
    Friend Shared ReadOnly Sessions As New List(Of SimConnect)
    Friend Shared MenuOwner As SimConnect

    Shared Sub New()
        Reset()
    End Sub

    Public Shared Sub Reset()
        Running = True
        Aircraft.Clear()
        Aircraft(SimConnect.SIMCONNECT_OBJECT_ID_USER) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Events.Clear()
        Texts.Clear()
        Menu = Nothing
        Observations.Clear()
        Stations.Clear()
        WeatherMode = Nothing
        DynamicRate = 0
        Thermals.Clear()
        ClientData.Clear()
        Camera = Nothing
        Sessions.Clear()
        MenuOwner = Nothing
    End Sub

    Public Shared Function GetVar(name As String, Optional objectId As UInteger = SimConnect.SIMCONNECT_OBJECT_ID_USER) As Object
        Dim value As Object = Nothing
        If Aircraft.ContainsKey(objectId) Then Aircraft(objectId).TryGetValue(name, value)
        Return value
    End Function

    Public Shared Sub SetVar(name As String, value As Object, Optional objectId As UInteger = SimConnect.SIMCONNECT_OBJECT_ID_USER)
        If Not Aircraft.ContainsKey(objectId) Then Aircraft(objectId) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Aircraft(objectId)(name) = value
    End Sub

    ''' <summary>Great-circle distance in metres between two points given in degrees.</summary>
    Friend Shared Function Distance(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double
        Dim r As Double = Math.PI / 180
        Dim a As Double = Math.Sin((lat2 - lat1) * r / 2) ^ 2 + Math.Cos(lat1 * r) * Math.Cos(lat2 * r) * Math.Sin((lon2 - lon1) * r / 2) ^ 2
        Return 2 * 6371000 * Math.Asin(Math.Sqrt(a))
    End Function

    ''' <summary>Distance in metres from the user aircraft to an aircraft.</summary>
    Friend Shared Function DistanceFromUser(objectId As UInteger) As Double
        Return Distance(CDbl(GetVar("PLANE LATITUDE")), CDbl(GetVar("PLANE LONGITUDE")), CDbl(GetVar("PLANE LATITUDE", objectId)), CDbl(GetVar("PLANE LONGITUDE", objectId)))
    End Function

    ''' <summary>Raises a system event ("Paused", "Sim") on every session subscribed to it.</summary>
    Public Shared Sub RaiseSystemEvent(name As String, Optional data As UInteger = 0, Optional fileName As String = Nothing)
        For Each session As SimConnect In Sessions
            Dim id As UInteger
            If session.SystemEvents.TryGetValue(name, id) Then session.SendEvent(id, data, fileName)
        Next
    End Sub

    ''' <summary>Presses and releases a key combination such as "KEY_MENU_2+ALT_L".</summary>
    Public Shared Sub PressKeys(combination As String)
        For Each session As SimConnect In Sessions
            session.PressKeys(combination)
        Next
    End Sub

    Public Shared Sub SelectMenuItem(text As String)
        For Each session As SimConnect In Sessions
            Dim item As UInteger() = Nothing
            If session.MenuItems.TryGetValue(text, item) Then session.SendEvent(item(0), item(1))
        Next
    End Sub

    ''' <summary>Picks line n of the menu shown by Text.</summary>
    Public Shared Sub PickMenuLine(line As UInteger)
        If MenuOwner IsNot Nothing Then MenuOwner.SendEvent(MenuOwner.MenuEvent, line)
    End Sub

    Public Shared Sub Quit()
        For Each session As SimConnect In Sessions
            session.Quit()
        Next
    End Sub
End Class
