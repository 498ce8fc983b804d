' Stand-in for the simulator's managed SimConnect client. It reaches no simulator: each session
' works on the simulated sim held by Simulator, and ReceiveMessage delivers its replies on the
' caller's thread.
Imports System.Runtime.InteropServices

Public Class SimConnect
    Implements IDisposable

    Public Const SIMCONNECT_UNUSED As UInteger = UInteger.MaxValue
    Public Const SIMCONNECT_OBJECT_ID_USER As UInteger = 0
    Public Const SIMCONNECT_GROUP_PRIORITY_HIGHEST As UInteger = 1
    Public Const SIMCONNECT_GROUP_PRIORITY_STANDARD As UInteger = 1900000000
    Public Const SIMCONNECT_CLIENTDATAOFFSET_AUTO As UInteger = UInteger.MaxValue

    Public Delegate Sub RecvOpenEventHandler(sender As SimConnect, data As SIMCONNECT_RECV_OPEN)
    Public Delegate Sub RecvQuitEventHandler(sender As SimConnect, data As SIMCONNECT_RECV)
    Public Delegate Sub RecvExceptionEventHandler(sender As SimConnect, data As SIMCONNECT_RECV_EXCEPTION)
    Public Delegate Sub RecvEventEventHandler(sender As SimConnect, data As SIMCONNECT_RECV_EVENT)
    Public Delegate Sub RecvEventFilenameEventHandler(sender As SimConnect, data As SIMCONNECT_RECV_EVENT_FILENAME)
    Public Delegate Sub RecvSimobjectDataEventHandler(sender As SimConnect, data As SIMCONNECT_RECV_SIMOBJECT_DATA)
    Public Delegate Sub RecvSimobjectDataBytypeEventHandler(sender As SimConnect, data As SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE)
    Public Delegate Sub RecvWeatherObservationEventHandler(sender As SimConnect, data As SIMCONNECT_RECV_WEATHER_OBSERVATION)
    Public Delegate Sub RecvCloudStateEventHandler(sender As SimConnect, data As SIMCONNECT_RECV_CLOUD_STATE)
    Public Delegate Sub RecvAssignedObjectIdEventHandler(sender As SimConnect, data As SIMCONNECT_RECV_ASSIGNED_OBJECT_ID)

    Public Event OnRecvOpen As RecvOpenEventHandler
    Public Event OnRecvQuit As RecvQuitEventHandler
    Public Event OnRecvException As RecvExceptionEventHandler
    Public Event OnRecvEvent As RecvEventEventHandler
    Public Event OnRecvEventFilename As RecvEventFilenameEventHandler
    Public Event OnRecvSimobjectData As RecvSimobjectDataEventHandler
    Public Event OnRecvSimobjectDataBytype As RecvSimobjectDataBytypeEventHandler
    Public Event OnRecvWeatherObservation As RecvWeatherObservationEventHandler
    Public Event OnRecvCloudState As RecvCloudStateEventHandler
    Public Event OnRecvAssignedObjectId As RecvAssignedObjectIdEventHandler

    Friend ReadOnly SystemEvents As New Dictionary(Of String, UInteger)
    ''' <summary>Menu item text: its event ID and data.</summary>
    Friend ReadOnly MenuItems As New Dictionary(Of String, UInteger())
    Friend MenuEvent As UInteger
    Private ReadOnly pending As New List(Of Action)
    Private ReadOnly definitions As New Dictionary(Of UInteger, List(Of KeyValuePair(Of String, SIMCONNECT_DATATYPE)))
    Private ReadOnly structs As New Dictionary(Of UInteger, Type)
    ''' <summary>Active data requests: request ID to definition ID.</summary>
    Private ReadOnly requests As New Dictionary(Of UInteger, UInteger)
    Private ReadOnly clientEvents As New Dictionary(Of UInteger, String)
    ''' <summary>Key combination: input group, down event, down data, up event, up data.</summary>
    Private ReadOnly inputs As New Dictionary(Of String, UInteger())
    Private ReadOnly inputGroupsOn As New HashSet(Of UInteger)
    Private ReadOnly clientAreas As New Dictionary(Of UInteger, String)
    ''' <summary>Client data definition: offset and size of each entry.</summary>
    Private ReadOnly clientDefinitions As New Dictionary(Of UInteger, List(Of Integer()))
    Private closed As Boolean

    ''' <summary>
    ''' Every argument is ignored. The simulator signals the given window or wait handle when
    ''' messages arrive, but this stub signals nothing, so the open reply appears only when
    ''' ReceiveMessage is polled.
    ''' </summary>
    Public Sub New(name As String, hWnd As IntPtr, userEventWin32 As UInteger, eventHandle As Threading.WaitHandle, configIndex As UInteger)
        If Not Simulator.Running Then Throw New COMException("Error HRESULT E_FAIL has been returned from a call to a COM component.", &H80004005)
        Simulator.Sessions.Add(Me)
        pending.Add(Sub() RaiseEvent OnRecvOpen(Me, New SIMCONNECT_RECV_OPEN()))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        closed = True
        Simulator.Sessions.Remove(Me)
        If Simulator.MenuOwner Is Me Then Simulator.MenuOwner = Nothing
    End Sub

    ''' <summary>Raises every pending message, then one sample for each active data request.</summary>
    Public Sub ReceiveMessage()
        ' The simulator sends each request's data according to its period and flags. This stub
        ' instead sends one sample for each active request on every call, read at the time of the
        ' call.
        Do While pending.Count > 0 AndAlso Not closed
            Dim message As Action = pending(0)
            pending.RemoveAt(0)
            message()
        Loop
        If closed Then Return
        For Each request As KeyValuePair(Of UInteger, UInteger) In requests.ToList()
            RaiseEvent OnRecvSimobjectData(Me, New SIMCONNECT_RECV_SIMOBJECT_DATA With {.dwRequestID = request.Key, .dwData = {Read(request.Value, SIMCONNECT_OBJECT_ID_USER)}})
        Next
    End Sub

    Private Shared Function ID(value As [Enum]) As UInteger
        Return Convert.ToUInt32(value)
    End Function

    Private Sub Fail(code As SIMCONNECT_EXCEPTION)
        pending.Add(Sub() RaiseEvent OnRecvException(Me, New SIMCONNECT_RECV_EXCEPTION With {.dwException = code}))
    End Sub

    Friend Sub SendEvent(eventId As UInteger, data As UInteger, Optional fileName As String = Nothing)
        If fileName Is Nothing Then
            pending.Add(Sub() RaiseEvent OnRecvEvent(Me, New SIMCONNECT_RECV_EVENT With {.uEventID = eventId, .dwData = data}))
        Else
            pending.Add(Sub() RaiseEvent OnRecvEventFilename(Me, New SIMCONNECT_RECV_EVENT_FILENAME With {.uEventID = eventId, .dwData = data, .szFileName = fileName}))
        End If
    End Sub

    Friend Sub PressKeys(combination As String)
        Dim input As UInteger() = Nothing
        If inputs.TryGetValue(combination, input) AndAlso inputGroupsOn.Contains(input(0)) Then
            SendEvent(input(1), input(2))
            SendEvent(input(3), input(4))
        End If
    End Sub

    Friend Sub Quit()
        pending.Add(Sub()
                        RaiseEvent OnRecvQuit(Me, New SIMCONNECT_RECV())
                        closed = True
                    End Sub)
    End Sub

#Region "Data definitions"
    Private Function Definition(defineId As UInteger) As List(Of KeyValuePair(Of String, SIMCONNECT_DATATYPE))
        If Not definitions.ContainsKey(defineId) Then definitions(defineId) = New List(Of KeyValuePair(Of String, SIMCONNECT_DATATYPE))
        Return definitions(defineId)
    End Function

    Private Shared Function Size(type As SIMCONNECT_DATATYPE) As Integer
        Select Case type
            Case SIMCONNECT_DATATYPE.FLOAT64 : Return 8
            Case SIMCONNECT_DATATYPE.STRING32 : Return 32
            Case SIMCONNECT_DATATYPE.STRING256 : Return 256
            Case Else : Return 4
        End Select
    End Function

    ''' <summary>The marshalled bytes of a structure, at least minimum bytes long.</summary>
    Private Shared Function ToBytes(data As Object, minimum As Integer) As Byte()
        Dim count As Integer = Marshal.SizeOf(data)
        Dim bytes(Math.Max(count, minimum) - 1) As Byte
        Dim buffer As IntPtr = Marshal.AllocHGlobal(count)
        Try
            Marshal.StructureToPtr(data, buffer, False)
            Marshal.Copy(buffer, bytes, 0, count)
        Finally
            Marshal.FreeHGlobal(buffer)
        End Try
        Return bytes
    End Function

    ''' <summary>
    ''' Units, epsilon and datum ID are ignored, and any non-empty name is accepted, whereas the
    ''' simulator rejects unknown variable names with NAME_UNRECOGNIZED.
    ''' </summary>
    Public Sub AddToDataDefinition(defineId As [Enum], datumName As String, unitsName As String, datumType As SIMCONNECT_DATATYPE, epsilon As Single, datumId As UInteger)
        If String.IsNullOrEmpty(datumName) Then
            Fail(SIMCONNECT_EXCEPTION.NAME_UNRECOGNIZED)
        Else
            Definition(ID(defineId)).Add(New KeyValuePair(Of String, SIMCONNECT_DATATYPE)(datumName, datumType))
        End If
    End Sub

    Public Sub RegisterDataDefineStruct(Of T)(defineId As [Enum])
        structs(ID(defineId)) = GetType(T)
    End Sub

    ''' <summary>Packs the object's current sim values in definition order into the registered struct.</summary>
    Private Function Read(defineId As UInteger, objectId As UInteger) As Object
        Dim bytes As New List(Of Byte)
        For Each entry As KeyValuePair(Of String, SIMCONNECT_DATATYPE) In Definition(defineId)
            Dim value As Object = Simulator.GetVar(entry.Key, objectId)
            Select Case entry.Value
                Case SIMCONNECT_DATATYPE.INT32 : bytes.AddRange(BitConverter.GetBytes(CInt(value)))
                Case SIMCONNECT_DATATYPE.FLOAT32 : bytes.AddRange(BitConverter.GetBytes(CSng(value)))
                Case SIMCONNECT_DATATYPE.FLOAT64 : bytes.AddRange(BitConverter.GetBytes(CDbl(value)))
                Case Else
                    Dim field(Size(entry.Value) - 1) As Byte
                    Dim ansi As Byte() = System.Text.Encoding.Default.GetBytes(CStr(If(value, "")))
                    Array.Copy(ansi, field, Math.Min(ansi.Length, field.Length - 1))
                    bytes.AddRange(field)
            End Select
        Next
        Dim type As Type = structs(defineId)
        Dim count As Integer = Math.Max(bytes.Count, Marshal.SizeOf(type))
        bytes.AddRange(New Byte(count - bytes.Count - 1) {})
        Dim buffer As IntPtr = Marshal.AllocHGlobal(count)
        Try
            Marshal.Copy(bytes.ToArray(), 0, buffer, count)
            Return Marshal.PtrToStructure(buffer, type)
        Finally
            Marshal.FreeHGlobal(buffer)
        End Try
    End Function

    ''' <summary>
    ''' Only the request and definition IDs are kept. Object ID, period, flags, origin, interval and
    ''' limit are ignored, so a request always reads the user aircraft and is never stopped, not
    ''' even by SIMCONNECT_PERIOD.NEVER.
    ''' </summary>
    Public Sub RequestDataOnSimObject(requestId As [Enum], defineId As [Enum], objectId As UInteger, period As SIMCONNECT_PERIOD, flags As SIMCONNECT_DATA_REQUEST_FLAG, origin As UInteger, interval As UInteger, limit As UInteger)
        requests(ID(requestId)) = ID(defineId)
    End Sub

    ''' <summary>Answers once for each aircraft within the radius of the user aircraft, the user's included.</summary>
    Public Sub RequestDataOnSimObjectType(requestId As [Enum], defineId As [Enum], radiusMeters As UInteger, type As SIMCONNECT_SIMOBJECT_TYPE)
        ' The object type is ignored, so every entry in Simulator.Aircraft within the radius
        ' answers, and its values are read when the request is made rather than when the reply is
        ' delivered.
        For Each objectId As UInteger In Simulator.Aircraft.Keys.ToList()
            If Simulator.DistanceFromUser(objectId) <= radiusMeters Then
                Dim data As New SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE With {.dwRequestID = ID(requestId), .dwData = {Read(ID(defineId), objectId)}}
                pending.Add(Sub() RaiseEvent OnRecvSimobjectDataBytype(Me, data))
            End If
        Next
    End Sub

    ''' <summary>Each definition entry's bytes of the marshalled object become that sim value.</summary>
    Public Sub SetDataOnSimObject(defineId As [Enum], objectId As UInteger, flags As SIMCONNECT_DATA_SET_FLAG, data As Object)
        Dim entries As List(Of KeyValuePair(Of String, SIMCONNECT_DATATYPE)) = Definition(ID(defineId))
        Dim bytes As Byte() = ToBytes(data, entries.Sum(Function(e) Size(e.Value)))
        Dim offset As Integer = 0
        For Each entry As KeyValuePair(Of String, SIMCONNECT_DATATYPE) In entries
            Select Case entry.Value
                Case SIMCONNECT_DATATYPE.INT32 : Simulator.SetVar(entry.Key, BitConverter.ToInt32(bytes, offset), objectId)
                Case SIMCONNECT_DATATYPE.FLOAT32 : Simulator.SetVar(entry.Key, BitConverter.ToSingle(bytes, offset), objectId)
                Case SIMCONNECT_DATATYPE.FLOAT64 : Simulator.SetVar(entry.Key, BitConverter.ToDouble(bytes, offset), objectId)
                Case Else : Simulator.SetVar(entry.Key, System.Text.Encoding.Default.GetString(bytes, offset, Size(entry.Value)).Split(ChrW(0))(0), objectId)
            End Select
            offset += Size(entry.Value)
        Next
    End Sub
#End Region

#Region "Events, input, menus and texts"
    Public Sub SubscribeToSystemEvent(eventId As [Enum], systemEventName As String)
        SystemEvents(systemEventName) = ID(eventId)
    End Sub

    Public Sub MapClientEventToSimEvent(eventId As [Enum], eventName As String)
        If clientEvents.ContainsKey(ID(eventId)) Then
            Fail(SIMCONNECT_EXCEPTION.EVENT_ID_DUPLICATE)
        Else
            clientEvents(ID(eventId)) = eventName
        End If
    End Sub

    ''' <summary>Records the mapped sim event and its data on the sim.</summary>
    Public Sub TransmitClientEvent(objectId As UInteger, eventId As [Enum], data As UInteger, groupId As [Enum], flags As SIMCONNECT_EVENT_FLAG)
        If clientEvents.ContainsKey(ID(eventId)) Then
            Simulator.Events.Add(New KeyValuePair(Of String, UInteger)(clientEvents(ID(eventId)), data))
        Else
            Fail(SIMCONNECT_EXCEPTION.UNRECOGNIZED_ID)
        End If
    End Sub

    ''' <summary>
    ''' The body is empty because the stub keeps no notification groups, so adding an event to a
    ''' group never makes it reach the client as it does in the simulator.
    ''' </summary>
    Public Sub AddClientEventToNotificationGroup(groupId As [Enum], eventId As [Enum], maskable As Boolean)
    End Sub

    Public Sub SetNotificationGroupPriority(groupId As [Enum], priority As UInteger)
    End Sub

    Public Sub SetInputGroupPriority(groupId As [Enum], priority As UInteger)
    End Sub

    ''' <summary>
    ''' Maskable is ignored, and PressKeys queues the down and up events together, whereas the
    ''' simulator sends them as the key goes down and then up.
    ''' </summary>
    Public Sub MapInputEventToClientEvent(groupId As [Enum], inputDefinition As String, downEventId As [Enum], downValue As UInteger, upEventId As [Enum], upValue As UInteger, maskable As Boolean)
        inputs(inputDefinition) = {ID(groupId), ID(downEventId), downValue, ID(upEventId), upValue}
    End Sub

    Public Sub SetInputGroupState(groupId As [Enum], state As UInteger)
        If state <> 0 Then inputGroupsOn.Add(ID(groupId)) Else inputGroupsOn.Remove(ID(groupId))
    End Sub

    Public Sub MenuAddItem(menuItem As String, menuEventId As [Enum], data As UInteger)
        MenuItems(menuItem) = {ID(menuEventId), data}
    End Sub

    Public Sub Text(type As SIMCONNECT_TEXT_TYPE, timeSeconds As Single, eventId As [Enum], data As Object)
        If type = SIMCONNECT_TEXT_TYPE.MENU Then
            Simulator.Menu = CStr(data)
            Simulator.MenuOwner = Me
            MenuEvent = ID(eventId)
        Else
            Simulator.Texts.Add(CStr(data))
        End If
    End Sub

    Public Sub CameraSetRelative6DOF(deltaX As Single, deltaY As Single, deltaZ As Single, pitch As Single, bank As Single, heading As Single)
        Simulator.Camera = {deltaX, deltaY, deltaZ, pitch, bank, heading}
    End Sub
#End Region

#Region "Client data"
    Public Sub MapClientDataNameToID(clientDataName As String, clientDataId As [Enum])
        If String.IsNullOrEmpty(clientDataName) Then
            Fail(SIMCONNECT_EXCEPTION.NAME_UNRECOGNIZED)
        Else
            clientAreas(ID(clientDataId)) = clientDataName
        End If
    End Sub

    Public Sub CreateClientData(clientDataId As [Enum], size As UInteger, flags As SIMCONNECT_CREATE_CLIENT_DATA_FLAG)
        If clientAreas.ContainsKey(ID(clientDataId)) Then
            Simulator.ClientData(clientAreas(ID(clientDataId))) = New Byte(CInt(size) - 1) {}
        Else
            Fail(SIMCONNECT_EXCEPTION.UNRECOGNIZED_ID)
        End If
    End Sub

    Public Sub AddToClientDataDefinition(defineId As [Enum], offset As UInteger, sizeOrType As UInteger, epsilon As Single, datumId As UInteger)
        If Not clientDefinitions.ContainsKey(ID(defineId)) Then clientDefinitions(ID(defineId)) = New List(Of Integer())
        Dim entries As List(Of Integer()) = clientDefinitions(ID(defineId))
        If offset = SIMCONNECT_CLIENTDATAOFFSET_AUTO Then offset = CUInt(entries.Sum(Function(e) e(1)))
        entries.Add({CInt(offset), CInt(sizeOrType)})
    End Sub

    ''' <summary>Writes each definition entry's bytes of the marshalled data into the named area.</summary>
    Public Sub SetClientData(clientDataId As [Enum], defineId As [Enum], flags As SIMCONNECT_CLIENT_DATA_SET_FLAG, reserved As UInteger, data As Object)
        If Not clientAreas.ContainsKey(ID(clientDataId)) OrElse Not clientDefinitions.ContainsKey(ID(defineId)) Then
            Fail(SIMCONNECT_EXCEPTION.UNRECOGNIZED_ID)
            Return
        End If
        Dim area As Byte() = Simulator.ClientData(clientAreas(ID(clientDataId)))
        Dim bytes As Byte() = ToBytes(data, 0)
        Dim position As Integer = 0
        For Each entry As Integer() In clientDefinitions(ID(defineId))
            Array.Copy(bytes, position, area, entry(0), entry(1))
            position += entry(1)
        Next
    End Sub
#End Region

#Region "Weather"
    ''' <summary>
    ''' Any non-empty text is stored under its first word and the seconds are ignored, whereas the
    ''' simulator checks the METAR format and reports WEATHER_INVALID_METAR for malformed text.
    ''' </summary>
    Public Sub WeatherSetObservation(seconds As UInteger, metar As String)
        If String.IsNullOrEmpty(metar) Then
            Fail(SIMCONNECT_EXCEPTION.WEATHER_INVALID_METAR)
        Else
            Simulator.Observations(metar.Split(" "c)(0)) = metar
        End If
    End Sub

    Private Sub Observe(requestId As [Enum], station As String)
        Dim metar As String = Nothing
        If station IsNot Nothing AndAlso Simulator.Observations.TryGetValue(station, metar) Then
            pending.Add(Sub() RaiseEvent OnRecvWeatherObservation(Me, New SIMCONNECT_RECV_WEATHER_OBSERVATION With {.dwRequestID = ID(requestId), .szMetar = metar}))
        Else
            Fail(SIMCONNECT_EXCEPTION.WEATHER_UNABLE_TO_GET_OBSERVATION)
        End If
    End Sub

    Public Sub WeatherRequestObservationAtStation(requestId As [Enum], icao As String)
        Observe(requestId, icao)
    End Sub

    ''' <summary>Answers the METAR of the nearest station that has one.</summary>
    Public Sub WeatherRequestObservationAtNearestStation(requestId As [Enum], lat As Single, lon As Single)
        Dim nearest As String = Nothing
        Dim best As Double = Double.MaxValue
        For Each station As KeyValuePair(Of String, Single()) In Simulator.Stations
            Dim metres As Double = Simulator.Distance(lat, lon, station.Value(0), station.Value(1))
            If Simulator.Observations.ContainsKey(station.Key) AndAlso metres < best Then
                nearest = station.Key
                best = metres
            End If
        Next
        Observe(requestId, nearest)
    End Sub

    ''' <summary>
    ''' Altitude is ignored and nothing is interpolated: the answer is the nearest station's METAR
    ''' exactly as stored.
    ''' </summary>
    Public Sub WeatherRequestInterpolatedObservation(requestId As [Enum], lat As Single, lon As Single, alt As Single)
        WeatherRequestObservationAtNearestStation(requestId, lat, lon)
    End Sub

    Public Sub WeatherCreateStation(requestId As [Enum], icao As String, name As String, lat As Single, lon As Single, alt As Single)
        If Simulator.Stations.ContainsKey(icao) Then
            Fail(SIMCONNECT_EXCEPTION.WEATHER_UNABLE_TO_CREATE_STATION)
        Else
            Simulator.Stations(icao) = {lat, lon, alt}
        End If
    End Sub

    Public Sub WeatherRemoveStation(requestId As [Enum], icao As String)
        If Not Simulator.Stations.Remove(icao) Then Fail(SIMCONNECT_EXCEPTION.WEATHER_UNABLE_TO_REMOVE_STATION)
    End Sub

    Public Sub WeatherSetModeCustom()
        Simulator.WeatherMode = "Custom"
    End Sub

    Public Sub WeatherSetModeGlobal()
        Simulator.WeatherMode = "Global"
    End Sub

    ''' <summary>
    ''' Port and seconds are ignored, and no weather server is contacted.
    ''' </summary>
    Public Sub WeatherSetModeServer(port As UInteger, seconds As UInteger)
        Simulator.WeatherMode = "Server"
    End Sub

    Public Sub WeatherSetModeTheme(themeName As String)
        Simulator.WeatherMode = "Theme " & themeName
    End Sub

    Public Sub WeatherSetDynamicUpdateRate(rate As UInteger)
        Simulator.DynamicRate = rate
    End Sub

    ''' <summary>64 rows of 64 cells over the box; a cell is 1 where a station in it reports cloud.</summary>
    Public Sub WeatherRequestCloudState(requestId As [Enum], minLat As Single, minLon As Single, minAlt As Single, maxLat As Single, maxLon As Single, maxAlt As Single, flags As UInteger)
        ' Altitude bounds and flags are ignored. A cell holds 1 when a station's METAR has a FEW,
        ' SCT, BKN or OVC group, not the cloud density the simulator reports.
        Dim rows(63) As Object
        For row As Integer = 0 To 63
            rows(row) = New Byte(63) {}
        Next
        For Each station As KeyValuePair(Of String, Single()) In Simulator.Stations
            Dim metar As String = Nothing
            Dim lat As Single = station.Value(0), lon As Single = station.Value(1)
            If Simulator.Observations.TryGetValue(station.Key, metar) AndAlso lat >= minLat AndAlso lat <= maxLat AndAlso lon >= minLon AndAlso lon <= maxLon AndAlso
               metar.Split(" "c).Any(Function(word) {"FEW", "SCT", "BKN", "OVC"}.Any(Function(cover) word.StartsWith(cover))) Then
                Dim row As Integer = Math.Min(63, CInt(Math.Floor((lat - minLat) / (maxLat - minLat) * 64)))
                Dim column As Integer = Math.Min(63, CInt(Math.Floor((lon - minLon) / (maxLon - minLon) * 64)))
                DirectCast(rows(row), Byte())(column) = 1
            End If
        Next
        pending.Add(Sub() RaiseEvent OnRecvCloudState(Me, New SIMCONNECT_RECV_CLOUD_STATE With {.dwRequestID = ID(requestId), .rgbData = rows}))
    End Sub

    ''' <summary>Keeps the thermal under a new object ID and answers that ID.</summary>
    Public Sub WeatherCreateThermal(requestId As [Enum], lat As Single, lon As Single, alt As Single, radius As Single, height As Single, coreRate As Single, coreTurbulence As Single, sinkRate As Single, sinkTurbulence As Single, coreSize As Single, coreTransitionSize As Single, sinkLayerSize As Single, sinkTransitionSize As Single)
        Dim objectId As UInteger = 1
        Do While Simulator.Aircraft.ContainsKey(objectId) OrElse Simulator.Thermals.ContainsKey(objectId)
            objectId += 1UI
        Loop
        Simulator.Thermals(objectId) = {lat, lon, alt, radius, height, coreRate, coreTurbulence, sinkRate, sinkTurbulence, coreSize, coreTransitionSize, sinkLayerSize, sinkTransitionSize}
        pending.Add(Sub() RaiseEvent OnRecvAssignedObjectId(Me, New SIMCONNECT_RECV_ASSIGNED_OBJECT_ID With {.dwRequestID = ID(requestId), .dwObjectID = objectId}))
    End Sub

    Public Sub WeatherRemoveThermal(objectId As UInteger)
        Simulator.Thermals.Remove(objectId)
    End Sub
#End Region
End Class
