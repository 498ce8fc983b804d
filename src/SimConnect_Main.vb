' Wraps one managed SimConnect session with the simulator. connect opens the session and registers
' data definitions, system-event subscriptions and client-data areas through the helper objects;
' after that, replies arrive only when Recieve pumps ReceiveMessage, either on the form timer or
' through MaualReceive. The Recv handlers turn each reply into a typed event such as
' sendGeneralData or SimIsPaused, and every text message from the helper objects is funnelled into
' sendSimconnectMessage. Recieve_Open does the setup that needs an open link (weather mode, event
' mappings and the add-on menu) and only then marks the session connected. The public methods push
' data back into the simulator, and most of them expect fsx_simconnect to be set, so they belong
' between connect and DisposeConnection.
Imports System.IO
Imports Microsoft.FlightSimulator.SimConnect
Imports System.Runtime.InteropServices
Imports System.Threading
Imports MelteVik.SimConnectStructs
Imports MelteVik.SimConnectEnums

Public Class SimConnect_Main
    ' General Sim Data
    Private WithEvents mTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' The live session. Nothing is the "not connected" state that almost every method checks; it
    ''' is set only in connect and cleared only in DisposeConnection, so closeConnection alone
    ''' leaves it assigned.
    ''' </summary>
    Public fsx_simconnect As Microsoft.FlightSimulator.SimConnect.SimConnect = Nothing

    ''' <summary>
    ''' Helper objects that own the data definitions and requests for their areas; their sendData
    ''' text events are re-raised as sendSimconnectMessage by the handlers at the end of the class.
    ''' </summary>
    Private WithEvents mSimconnectBaseData As New SimConnect_BaseData
    Private WithEvents mSimconnectInstruments As New SimConnect_Instruments
    Private WithEvents mSimconnectEnvironment As New SimConnect_Environment
    Private WithEvents mSimconnectWx As New SimConnect_Wx_Main
    Private WithEvents mSimconnectComms As New SimConnect_Comms
    Private WithEvents mSimconnectOtherAircraft As New SimConnect_OtherAircraft

    ''' <summary>
    ''' Last latitude and longitude from REQUEST_ENVIRONMENT and last indicated altitude from
    ''' REQUEST_INSTRUMENTS, narrowed to Single.
    ''' </summary>
    Private LVLatitude As Single = 0.0F
    Private LVLongitude As Single = 0.0F
    Private LVAltitude As Single = 0.0F
    ''' <summary>
    ''' Follows the Paused/Unpaused system events received in Recieve_EventMethod.
    ''' </summary>
    Private SimPaused As Boolean = False
    ''' <summary>
    ''' Flipped each time SendEvents sends the jetway toggle (id 11), so it tracks whether an odd
    ''' number of toggles has been sent.
    ''' </summary>
    Private FSXHasExited As Boolean = False

    Private wasCrashed As Boolean
    ''' <summary>
    ''' Becomes True in Recieve_Open or on the first REQUEST_GENERAL reply that carries a title. It
    ''' goes back to False in closeConnection, and RequestConnectedStatus reports it.
    ''' </summary>
    Private IsConnected As Boolean
    Private titleString As String
    Private activationContextHelper As SimConnect_ActivationContextHelper
    ''' <summary>
    ''' Raised with True when the session opens (or the first general data arrives) and with False
    ''' from closeConnection, but only on an actual change of IsConnected.
    ''' </summary>
    Public Event simConnected(ByVal value As Boolean)
    Public Event simCrashed()
    Public Event LocationChanged()
    Public Event MenuRequest()
    Public Event MenuPress(ByVal value As Integer)
    Public Event FlightPlanLoaded(ByVal fpFileName As String)
    Public Event SimIsRunning(ByVal Value As Boolean)
    Public Event SimIsPaused(ByVal Value As Boolean)
    Public Event sendSimconnectMessage(ByVal value As String)
    Public Event sendWeatherData(ByVal value As StructWeather)
    ''' <summary>
    ''' Carries the raw rgbData array from the cloud-state reply, unconverted.
    ''' </summary>
    Public Event sendCloudState(ByVal value As Object())
    Public Event sendControlData(ByVal value As ControlSurfacesData)
    Public Event sendEnvironmentData(ByVal value As SimObjectPositionData)
    Public Event sendEngineData(ByVal value As EngineStatusData)
    Public Event sendInstrumentData(ByVal value As FlightDynamicsData)
    Public Event sendLightingData(ByVal value As LightsData)
    Public Event sendGeneralData(ByVal value As AircraftStateData)
    Public Event sendPayloadData(ByVal value As PayloadStationsData)
    Public Event sendCofGData(ByVal value As CenterOfGravityData)
    Public Event sendCommsData(ByVal value As ComRadiosData)
    Public Event sendLocalAC(ByVal value As AircraftConfiguration)
    Public Event sendAmbient(ByVal value As AmbientWindData)

    ''' <summary>
    ''' Timer interval in milliseconds, so messages are pumped about twice a second: 1000 / 500 = 2.
    ''' </summary>
    Private VisualRefreshRate As Integer = 500

    ''' <summary>
    ''' These three flags are copied from connect's arguments. Recieve_Open reads CustomModeRequired
    ''' and mMapAircraftEvents, and ManualRecieve decides whether the timer starts.
    ''' </summary>
    Private CustomModeRequired As Boolean = False
    Private ManualRecieve As Boolean = False
    Private mMapAircraftEvents As Boolean = False

    ''' <summary>
    ''' Object id of the thermal last created by SendThermaltoFS, filled in from the
    ''' assigned-object-id reply; -1 means there is no thermal to remove.
    ''' </summary>
    Private CurrentThermalID As Integer = -1
    ''' <summary>
    ''' Last REQUEST_CONTROLS sample. Until one arrives every deflection is zero, so the SendRotation
    ''' methods send unconditionally.
    ''' </summary>
    Private defaultAircraftControlsStruct As ControlDeflectionData

    ''' <summary>
    ''' Default menu hotkey. RegisterMenuInput may replace it from the settings file before SetupMenu
    ''' maps it.
    ''' </summary>
    Private InputCommand As String = "KEY_MENU_2+ALT_L"
    ''' <summary>
    ''' Only stores settings. No connection is made here, so connect must be called before any other
    ''' method that talks to the simulator.
    ''' </summary>
    Sub New(ByVal loggingPath As String, ByVal appCodeName As String)
        fsx_simconnect = Nothing
        mLoggingPath = loggingPath
        mAppCodeName = appCodeName
        ' Field initialisers run before the constructor body, so VisualRefreshRate already holds
        ' 500 here.
        mTimer.Interval = VisualRefreshRate
    End Sub

#Region "Client specific code for the timer"

    ''' <summary>
    ''' Runs on the UI thread of the Windows Forms timer, so every SimConnect handler and every
    ''' event this class raises in timer mode also runs on that thread.
    ''' </summary>
    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mTimer.Tick
        Recieve()

    End Sub
#End Region

#Region "Connection Code"
    ''' <summary>
    ''' Scans the subfolders of the simulator's install directory under ProgramFiles. For each
    ''' folder whose path holds the vendor text, it reads the executable's file version, and it
    ''' keeps the folder with the highest build number.
    ''' </summary>
    Private Sub GetInstallations()
        Dim folder As String = Nothing
        Dim highestBuild As Integer = 0

        Dim di As New DirectoryInfo(Environment.GetEnvironmentVariable("ProgramFiles") + "\Lockheed Martin\Prepar3D v5\")
        For Each di2 As DirectoryInfo In di.GetDirectories()
            Dim path As String = di2.FullName

            ' InStr with CompareMethod.Text matches without regard to case; a result above 0 means
            ' the text was found.
            If InStr(path, "Lockheed Martin", CompareMethod.Text) > 0 Then
                Dim vi As FileVersionInfo = FileVersionInfo.GetVersionInfo(path & "\Prepar3D.exe")
                '"7.2.10340.4"
                Dim fsxver As String = vi.FileVersion
                ' Anything from "(" onward is dropped, and the third dot-separated field is taken
                ' as the build, so the version string shown gives build 10340. A version with
                ' fewer than three fields would make versionFields(2) throw.
                Dim versionParts As String() = fsxver.Split("("c)
                titleString = versionParts(0).Trim
                Dim versionFields As String() = titleString.Split("."c)
                Dim build As Integer = CInt(versionFields(2))
                ' Strictly-greater comparison: of two folders with the same build, the first one
                ' scanned is kept.
                If highestBuild < build Then
                    highestBuild = build
                    folder = path
                End If
            End If
        Next

        ' The activation-context helper is created only if at least one matching installation was
        ' found.
        If folder IsNot Nothing Then
            activationContextHelper = New SimConnect_ActivationContextHelper
        End If
    End Sub

    ''' <summary>
    ''' Opens the session and registers everything with it. Startup setup that depends on an open
    ''' link is deferred to Recieve_Open, which fires on a later Recieve call.
    ''' </summary>
    Public Sub connect(ByVal CustomModeReq As Boolean, ByVal manualReceive As Boolean, ByVal mapAircraftEvents As Boolean)
        Try

            ' Only reports status. The branch that matters is the same test just below.
            If fsx_simconnect Is Nothing Then
                RaiseEvent sendSimconnectMessage("Connecting to P3D...")
            Else
                RaiseEvent sendSimconnectMessage("Already Connected to P3D...")
            End If

            If fsx_simconnect Is Nothing Then
                ' No window handle is passed, so SimConnect does not post window messages, and
                ' replies are picked up only by polling ReceiveMessage.
                fsx_simconnect = New Microsoft.FlightSimulator.SimConnect.SimConnect("DraroFenSimPanel Data", IntPtr.Zero, 1042, Nothing, 0)
                RaiseEvent sendSimconnectMessage("Connected to P3D!")


                ' Runs before the flags are stored. This is harmless because no handler runs until
                ' Recieve is next called, and by then the flags are set.
                RequestDatas()
                CustomModeRequired = CustomModeReq
                ManualRecieve = manualReceive
                mMapAircraftEvents = mapAircraftEvents
                ' In manual mode the caller must call MaualReceive or Recieve regularly, or no
                ' data, events or connection notice will arrive.
                If ManualRecieve = False Then mTimer.Start()
            Else
                ' This throw goes to the Catch below, so calling connect on a live session closes
                ' and disposes that session.
                Throw New System.Exception("SimConnect already connected")
            End If
        Catch ex As Exception
            RaiseEvent sendSimconnectMessage("Connection Error: " & ex.Message)
            ' Closes before disposing so that listeners still get simConnected(False) while the
            ' object exists; DisposeConnection then resets fsx_simconnect to Nothing so that
            ' connect can start fresh.
            closeConnection()
            DisposeConnection()
        End Try
    End Sub

    ''' <summary>
    ''' Stops polling and reports the disconnect but keeps the SimConnect object. Call
    ''' DisposeConnection afterwards to release it and allow a new connect.
    ''' </summary>
    Public Sub closeConnection()
        If fsx_simconnect IsNot Nothing Then
            RaiseEvent sendSimconnectMessage("Closing Connection...")
            ' The IsConnected guard makes a repeated close raise simConnected(False) only once.
            If IsConnected Then
                IsConnected = False
                RaiseEvent simConnected(IsConnected)
            End If
        End If

        If mTimer IsNot Nothing Then mTimer.Stop()
    End Sub

    ''' <summary>
    ''' Releases the native session. After this, every method guarded by a Nothing check does
    ''' nothing.
    ''' </summary>
    Public Sub DisposeConnection()
        If fsx_simconnect IsNot Nothing Then
            fsx_simconnect.Dispose()
            fsx_simconnect = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Attaches the lifecycle handlers, has each helper define its data layout, subscribes to
    ''' system events, starts the periodic data requests, and then attaches the data handlers. The
    ''' managed wrapper raises these events only inside ReceiveMessage, so attaching handlers after
    ''' the requests still catches the first replies.
    ''' </summary>
    Private Sub RequestDatas()
        AddHandler fsx_simconnect.OnRecvOpen, New Microsoft.FlightSimulator.SimConnect.SimConnect.RecvOpenEventHandler(AddressOf Recieve_Open)
        AddHandler fsx_simconnect.OnRecvQuit, New Microsoft.FlightSimulator.SimConnect.SimConnect.RecvQuitEventHandler(AddressOf Recieve_Quit)
        AddHandler fsx_simconnect.OnRecvException, New Microsoft.FlightSimulator.SimConnect.SimConnect.RecvExceptionEventHandler(AddressOf Recieve_Exception)

        ' The definitions must be registered before the matching Request calls below, because a
        ' request names a definition id that must already exist.
        mSimconnectBaseData.DefineBaseData(fsx_simconnect)
        mSimconnectInstruments.RegisterDataDefinitions(fsx_simconnect)
        mSimconnectEnvironment.DefineEnvironmentData(fsx_simconnect)
        mSimconnectComms.DefineCommsData(fsx_simconnect)
        mSimconnectOtherAircraft.RegisterDataDefinitions(fsx_simconnect)

        'Events
        fsx_simconnect.SubscribeToSystemEvent(EVENT_ID.EVENT_PAUSED, "Paused")
        fsx_simconnect.SubscribeToSystemEvent(EVENT_ID.EVENT_UNPAUSED, "Unpaused")
        ' Each system event name is bound to an EVENT_ID; the notifications come back through
        ' Recieve_EventMethod, except SimStart and FlightPlanLoaded, which carry a file name and
        ' arrive at Recieve_Event_Filename.
        fsx_simconnect.SubscribeToSystemEvent(EVENT_ID.EVENT_SIMSTART, "SimStart")
        fsx_simconnect.SubscribeToSystemEvent(EVENT_ID.EVENT_LOCATIONCHANGED, "ACSelected")
        fsx_simconnect.SubscribeToSystemEvent(EVENT_ID.EVENT_SIM, "Sim")
        fsx_simconnect.SubscribeToSystemEvent(EVENT_ID.EVENT_CRASHRESET, "CrashReset")
        fsx_simconnect.SubscribeToSystemEvent(EVENT_ID.EVENT_SIMSTOP, "SimStop")
        fsx_simconnect.SubscribeToSystemEvent(EVENT_ID.EVENT_FLIGHTLOADED, "FlightLoaded")
        fsx_simconnect.SubscribeToSystemEvent(EVENT_ID.EVENT_FLIGHTPLANLOADED, "FlightPlanLoaded")

        ' The helpers start their periodic data requests here. Replies arrive in
        ' Recieve_DataRequests, keyed by DATA_REQUESTS id.
        mSimconnectBaseData.RequestBaseData(fsx_simconnect)
        mSimconnectInstruments.RequestInstrumentData(fsx_simconnect)
        mSimconnectEnvironment.RequestEnvironmentData(fsx_simconnect)
        mSimconnectComms.RequestCommsData(fsx_simconnect)

        AddHandler fsx_simconnect.OnRecvSimobjectDataBytype, New Microsoft.FlightSimulator.SimConnect.SimConnect.RecvSimobjectDataBytypeEventHandler(AddressOf Recieve_BytypeData)
        AddHandler fsx_simconnect.OnRecvSimobjectData, New Microsoft.FlightSimulator.SimConnect.SimConnect.RecvSimobjectDataEventHandler(AddressOf Recieve_DataRequests)
        AddHandler fsx_simconnect.OnRecvWeatherObservation, New Microsoft.FlightSimulator.SimConnect.SimConnect.RecvWeatherObservationEventHandler(AddressOf recieve_Observation)
        AddHandler fsx_simconnect.OnRecvCloudState, New Microsoft.FlightSimulator.SimConnect.SimConnect.RecvCloudStateEventHandler(AddressOf recieve_CloudState)
        AddHandler fsx_simconnect.OnRecvEvent, New Microsoft.FlightSimulator.SimConnect.SimConnect.RecvEventEventHandler(AddressOf Recieve_EventMethod)
        AddHandler fsx_simconnect.OnRecvEventFilename, New Microsoft.FlightSimulator.SimConnect.SimConnect.RecvEventFilenameEventHandler(AddressOf Recieve_Event_Filename)

        ' Needed so the id of a thermal created by SendThermaltoFS can be captured for later
        ' removal.
        AddHandler fsx_simconnect.OnRecvAssignedObjectId, New Microsoft.FlightSimulator.SimConnect.SimConnect.RecvAssignedObjectIdEventHandler(AddressOf Recieve_AssignedObjectId)
        ' configure P3Dv1 DWC, dejawind and PWS interfaces
        fsx_simconnect.MapClientDataNameToID("DWCWINDDIR", CLIENT_DATA_IDS.DWCWINDDIR)
        ' Each named client-data area is created with 4 bytes, enough for one Integer, and flagged
        ' read-only for other clients. SendExternalData is the writer.
        fsx_simconnect.CreateClientData(CLIENT_DATA_IDS.DWCWINDDIR, 4, SIMCONNECT_CREATE_CLIENT_DATA_FLAG.READ_ONLY)
        fsx_simconnect.MapClientDataNameToID("DWCWINDSPEED", CLIENT_DATA_IDS.DWCWINDSPEED)
        fsx_simconnect.CreateClientData(CLIENT_DATA_IDS.DWCWINDSPEED, 4, SIMCONNECT_CREATE_CLIENT_DATA_FLAG.READ_ONLY)
        fsx_simconnect.MapClientDataNameToID("PREDICTIVEWINDSHEAR", CLIENT_DATA_IDS.PREDICTIVEWINDSHEAR)
        fsx_simconnect.CreateClientData(CLIENT_DATA_IDS.PREDICTIVEWINDSHEAR, 4, SIMCONNECT_CREATE_CLIENT_DATA_FLAG.READ_ONLY)
        ' Three one-entry definitions, each 4 bytes at an automatic offset. SendExternalData pairs
        ' them with the three areas above, one definition per area, so each write covers exactly
        ' one Integer.
        fsx_simconnect.AddToClientDataDefinition(DEFINITIONS.TrafficDefinition, SimConnect.SIMCONNECT_CLIENTDATAOFFSET_AUTO, 4, 0, 0)
        fsx_simconnect.AddToClientDataDefinition(DEFINITIONS.ViewDefinition, SimConnect.SIMCONNECT_CLIENTDATAOFFSET_AUTO, 4, 0, 0)
        fsx_simconnect.AddToClientDataDefinition(DEFINITIONS.PositionDelta, SimConnect.SIMCONNECT_CLIENTDATAOFFSET_AUTO, 4, 0, 0)
    End Sub

    ''' <summary>
    ''' Binds the client event ids used by SendTime and SetLocation to simulator key events. It runs
    ''' from Recieve_Open, so those transmits work only after the session has opened.
    ''' </summary>
    Private Sub MapEvents()
        If Not fsx_simconnect Is Nothing Then
            fsx_simconnect.MapClientEventToSimEvent(GENERAL_EVENTS.KEY_REFRESH_SCENERY, "REFRESH_SCENERY")
            fsx_simconnect.MapClientEventToSimEvent(EVENT_ID.EVENT_TIME_YEAR_SET, "ZULU_YEAR_SET")
            fsx_simconnect.MapClientEventToSimEvent(EVENT_ID.EVENT_TIME_DAY_SET, "ZULU_DAY_SET")
            fsx_simconnect.MapClientEventToSimEvent(EVENT_ID.EVENT_TIME_HOUR_SET, "ZULU_HOURS_SET")
            fsx_simconnect.MapClientEventToSimEvent(EVENT_ID.EVENT_TIME_MINUTE_SET, "ZULU_MINUTES_SET")
        End If
    End Sub

    ''' <summary>
    ''' Maps the failure, exit and jetway toggles used by SendEvents. This happens only when connect
    ''' was given mapAircraftEvents True; otherwise the ids sent by SendEvents have no simulator
    ''' event bound.
    ''' </summary>
    Private Sub MapAircraftEvents()
        If Not fsx_simconnect Is Nothing Then
            fsx_simconnect.MapClientEventToSimEvent(AIRCRAFT_EVENTS.KEY_TOGGLE_ENGINE1_FAILURE, "ENGINE1_FAILURE")

            fsx_simconnect.MapClientEventToSimEvent(AIRCRAFT_EVENTS.KEY_TOGGLE_ENGINE2_FAILURE, "ENGINE2_FAILURE")

            fsx_simconnect.MapClientEventToSimEvent(AIRCRAFT_EVENTS.KEY_TOGGLE_ENGINE3_FAILURE, "ENGINE3_FAILURE")

            fsx_simconnect.MapClientEventToSimEvent(AIRCRAFT_EVENTS.KEY_TOGGLE_ENGINE4_FAILURE, "ENGINE4_FAILURE")

            fsx_simconnect.MapClientEventToSimEvent(AIRCRAFT_EVENTS.KEY_TOGGLE_STATIC_PORT_BLOCKAGE, "STATIC_PORT_BLOCKAGE")

            fsx_simconnect.MapClientEventToSimEvent(AIRCRAFT_EVENTS.KEY_TOGGLE_PITOT_BLOCKAGE, "PITOT_BLOCKAGE")

            fsx_simconnect.MapClientEventToSimEvent(AIRCRAFT_EVENTS.KEY_TOGGLE_ELECTRICAL_FAILURE, "ELECTRICAL_FAILURE")

            fsx_simconnect.MapClientEventToSimEvent(AIRCRAFT_EVENTS.KEY_TOGGLE_VACUUM_FAILURE, "VACUUM_FAILURE")

            fsx_simconnect.MapClientEventToSimEvent(AIRCRAFT_EVENTS.KEY_TOGGLE_HYDRAULIC_FAILURE, "HYDRAULIC_FAILURE")

            fsx_simconnect.MapClientEventToSimEvent(AIRCRAFT_EVENTS.KEY_TOGGLE_TOTAL_BRAKE_FAILURE, "TOTAL_BRAKE_FAILURE")

            fsx_simconnect.MapClientEventToSimEvent(AIRCRAFT_EVENTS.KEY_TOGGLE_AIRCRAFT_EXIT, "AIRCRAFTEXIT_")

            fsx_simconnect.MapClientEventToSimEvent(AIRCRAFT_EVENTS.KEY_TOGGLE_JETWAY, "JETWAY")


        End If
    End Sub

#End Region

#Region "Aircraft Events/Interations"
    ''' <summary>
    ''' Turns a numeric id from 0 to 11 into one of the mapped aircraft toggles and transmits it to
    ''' the user object (id 0) with priority-group flags. Any other id matches no Case and sends
    ''' nothing.
    ''' </summary>
    Public Sub SendEvents(ByVal eventID As Integer)

        ' With no session the call returns quietly, and transmit failures become a
        ' sendSimconnectMessage text, so callers never see an exception.
        If Not fsx_simconnect Is Nothing Then
            Try
                Select Case eventID
                    Case 0
                        fsx_simconnect.TransmitClientEvent(0, AIRCRAFT_EVENTS.KEY_TOGGLE_ENGINE1_FAILURE, 0, GROUP_ID.GROUP0, _
                                                           SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case 1
                        fsx_simconnect.TransmitClientEvent(0, AIRCRAFT_EVENTS.KEY_TOGGLE_ENGINE2_FAILURE, 0, GROUP_ID.GROUP0, _
                                                           SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case 2
                        fsx_simconnect.TransmitClientEvent(0, AIRCRAFT_EVENTS.KEY_TOGGLE_ENGINE3_FAILURE, 0, GROUP_ID.GROUP0, _
                                                           SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case 3
                        fsx_simconnect.TransmitClientEvent(0, AIRCRAFT_EVENTS.KEY_TOGGLE_ENGINE4_FAILURE, 0, GROUP_ID.GROUP0, _
                                                           SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case 6
                        fsx_simconnect.TransmitClientEvent(0, AIRCRAFT_EVENTS.KEY_TOGGLE_ELECTRICAL_FAILURE, 0, GROUP_ID.GROUP0, _
                                                           SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case 8
                        fsx_simconnect.TransmitClientEvent(0, AIRCRAFT_EVENTS.KEY_TOGGLE_HYDRAULIC_FAILURE, 0, GROUP_ID.GROUP0, _
                                                           SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case 9
                        fsx_simconnect.TransmitClientEvent(0, AIRCRAFT_EVENTS.KEY_TOGGLE_TOTAL_BRAKE_FAILURE, 0, GROUP_ID.GROUP0, _
                                                           SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case 4
                        fsx_simconnect.TransmitClientEvent(0, AIRCRAFT_EVENTS.KEY_TOGGLE_STATIC_PORT_BLOCKAGE, 0, GROUP_ID.GROUP0, _
                                                           SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case 5
                        fsx_simconnect.TransmitClientEvent(0, AIRCRAFT_EVENTS.KEY_TOGGLE_PITOT_BLOCKAGE, 0, GROUP_ID.GROUP0, _
                                                           SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    Case 7
                        fsx_simconnect.TransmitClientEvent(0, AIRCRAFT_EVENTS.KEY_TOGGLE_VACUUM_FAILURE, 0, GROUP_ID.GROUP0, _
                                                           SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)


                    Case 10
                        fsx_simconnect.TransmitClientEvent(0, AIRCRAFT_EVENTS.KEY_TOGGLE_AIRCRAFT_EXIT, 0, GROUP_ID.GROUP0, _
                                                           SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)

                    Case 11
                        fsx_simconnect.TransmitClientEvent(0, AIRCRAFT_EVENTS.KEY_TOGGLE_JETWAY, 0, GROUP_ID.GROUP0, _
                                                           SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                        ' Flips FSXHasExited so it mirrors the toggle just sent; the flag is not
                        ' checked against the simulator.
                        If FSXHasExited Then
                            FSXHasExited = False
                        Else
                            FSXHasExited = True
                        End If
                End Select

            Catch ex As Exception
                RaiseEvent sendSimconnectMessage("Send Event Error: " & ex.Message)
            End Try
        End If


    End Sub
#End Region

#Region "Handler for SimConnect Events"
    ' The case statement switching on eRequest may be used to determine 
    ' which Request this is the response for if more than a single 
    ' request is returning the same type of record
    Private Sub Recieve_Open(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As SIMCONNECT_RECV_OPEN)
        ' Fires on the first Recieve after connect. The mapping and menu calls need an open
        ' session, so they are done here and not in connect.
        RaiseEvent sendSimconnectMessage("Connection Successful...")
        ' The weather helper is put into custom mode only when connect was asked for it.
        If CustomModeRequired Then mSimconnectWx.SetModeCustom(fsx_simconnect)
        If mMapAircraftEvents Then MapAircraftEvents()
        MapEvents()

        ' After the menu is set up, IsConnected is set and simConnected(True) is raised, so
        ' listeners are notified only once the event mappings are in place.
        SetupMenu()
        IsConnected = True
        RaiseEvent simConnected(IsConnected)

    End Sub

    ''' <summary>
    ''' The simulator is shutting down: polling stops and listeners are told, but the SimConnect
    ''' object stays assigned until DisposeConnection.
    ''' </summary>
    Private Sub Recieve_Quit(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As SIMCONNECT_RECV)
        closeConnection()
    End Sub

    ' The case statement switching on eRequestCode may be used to determine 
    ' which Request caused this error
    Private Sub Recieve_Exception(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As SIMCONNECT_RECV_EXCEPTION)

        Dim exceptionString As String = "Exception Error: "

        Select Case data.dwException
            ' For NONE only the "Exception Error: " prefix is sent.
            Case SIMCONNECT_EXCEPTION.NONE
                exceptionString = exceptionString & ""
            Case SIMCONNECT_EXCEPTION.ERROR
                exceptionString = exceptionString & "ERROR"
            Case SIMCONNECT_EXCEPTION.SIZE_MISMATCH
                exceptionString = exceptionString & "Size Mismatch"
            Case SIMCONNECT_EXCEPTION.UNRECOGNIZED_ID
                exceptionString = exceptionString & "Unrecognized ID"
            Case SIMCONNECT_EXCEPTION.UNOPENED
                exceptionString = exceptionString & "SIMCONNECT_EXCEPTION_OPEN"
            Case SIMCONNECT_EXCEPTION.VERSION_MISMATCH
                exceptionString = exceptionString & "Version Mistmatch"
            Case SIMCONNECT_EXCEPTION.TOO_MANY_GROUPS
                exceptionString = exceptionString & "SIMCONNECT_EXCEPTION_TOO_MANY_GROUPS"
            Case SIMCONNECT_EXCEPTION.NAME_UNRECOGNIZED
                exceptionString = exceptionString & "Name Unrecognized"
            Case SIMCONNECT_EXCEPTION.TOO_MANY_EVENT_NAMES
                exceptionString = exceptionString & "Too Many Event Names"
            Case SIMCONNECT_EXCEPTION.EVENT_ID_DUPLICATE
                exceptionString = exceptionString & "Event ID Duplicate"
            Case SIMCONNECT_EXCEPTION.TOO_MANY_MAPS
                exceptionString = exceptionString & "Too Many Maps"
            Case SIMCONNECT_EXCEPTION.TOO_MANY_OBJECTS
                exceptionString = exceptionString & "Too Many Objects"
            Case SIMCONNECT_EXCEPTION.TOO_MANY_REQUESTS
                exceptionString = exceptionString & "Too Many Requests"
            Case SIMCONNECT_EXCEPTION.WEATHER_INVALID_PORT
                exceptionString = exceptionString & "Weather Invalid Port"
            Case SIMCONNECT_EXCEPTION.WEATHER_INVALID_METAR
                exceptionString = exceptionString & "Weather Invalid Metar"
            Case SIMCONNECT_EXCEPTION.WEATHER_UNABLE_TO_GET_OBSERVATION
                exceptionString = exceptionString & "Weather Unable to Get Observation"
            Case SIMCONNECT_EXCEPTION.WEATHER_UNABLE_TO_CREATE_STATION
                exceptionString = exceptionString & "Weather Unable to Create Station"
            Case SIMCONNECT_EXCEPTION.WEATHER_UNABLE_TO_REMOVE_STATION
                exceptionString = exceptionString & "Weather Unable to Remove Station"
            Case SIMCONNECT_EXCEPTION.INVALID_DATA_TYPE
                exceptionString = exceptionString & "Invalid Data Type"
            Case SIMCONNECT_EXCEPTION.INVALID_DATA_SIZE
                exceptionString = exceptionString & "Invalid Data Size"
            Case SIMCONNECT_EXCEPTION.DATA_ERROR
                exceptionString = exceptionString & "Data Error"
            Case SIMCONNECT_EXCEPTION.INVALID_ARRAY
                exceptionString = exceptionString & "Invalid Array"
            Case SIMCONNECT_EXCEPTION.CREATE_OBJECT_FAILED
                exceptionString = exceptionString & "Create Object Failed"
            Case SIMCONNECT_EXCEPTION.LOAD_FLIGHTPLAN_FAILED
                exceptionString = exceptionString & "Load Flight Failed"
            Case SIMCONNECT_EXCEPTION.OPERATION_INVALID_FOR_OBJECT_TYPE
                exceptionString = exceptionString & "Invalid Operation to Object Type"
            Case SIMCONNECT_EXCEPTION.ILLEGAL_OPERATION
                exceptionString = exceptionString & "Illegal Operation"
            Case SIMCONNECT_EXCEPTION.ALREADY_SUBSCRIBED
                exceptionString = exceptionString & "Already Subscribed"
            Case SIMCONNECT_EXCEPTION.INVALID_ENUM
                exceptionString = exceptionString & "Invalid Enumeration"
            Case SIMCONNECT_EXCEPTION.DEFINITION_ERROR
                exceptionString = exceptionString & "Definition Error"
            Case SIMCONNECT_EXCEPTION.DUPLICATE_ID
                exceptionString = exceptionString & "Duplicate ID"
            Case SIMCONNECT_EXCEPTION.DATUM_ID
                exceptionString = exceptionString & "Datum ID"
            Case SIMCONNECT_EXCEPTION.OUT_OF_BOUNDS
                exceptionString = exceptionString & "Out of Bounds"
            Case SIMCONNECT_EXCEPTION.ALREADY_CREATED
                exceptionString = exceptionString & "Already Created"
            Case SIMCONNECT_EXCEPTION.OBJECT_OUTSIDE_REALITY_BUBBLE
                exceptionString = exceptionString & "Object Outside Reality Bubble"
            Case SIMCONNECT_EXCEPTION.OBJECT_CONTAINER
                exceptionString = exceptionString & "Object Container"
            Case SIMCONNECT_EXCEPTION.OBJECT_AI
                exceptionString = exceptionString & "Object AI"
            Case SIMCONNECT_EXCEPTION.OBJECT_ATC
                exceptionString = exceptionString & "Object ATC"
            Case SIMCONNECT_EXCEPTION.OBJECT_SCHEDULE
                exceptionString = exceptionString & "Object Schedule"
            ' Codes not listed here, for example newer ones, still produce a message instead of
            ' being dropped.
            Case Else
                exceptionString = exceptionString & "Unknown SimConnect Error"
        End Select

        RaiseEvent sendSimconnectMessage(exceptionString)

    End Sub

    ''' <summary>
    ''' Keeps the id the simulator assigns to a thermal created with REQUEST_SENDTHERMAL, so the
    ''' next SendThermaltoFS can remove it first.
    ''' </summary>
    Private Sub Recieve_AssignedObjectId(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As SIMCONNECT_RECV_ASSIGNED_OBJECT_ID)
        Select Case data.dwRequestID
            Case DATA_REQUESTS.REQUEST_SENDTHERMAL
                CurrentThermalID = CInt(data.dwObjectID)

        End Select
    End Sub

    ''' <summary>
    ''' Dispatches the periodic user-aircraft replies by request id. Each reply carries one struct
    ''' in dwData(0), and it is cast to the type registered for that request; a wrong pairing would
    ''' make the cast fail.
    ''' </summary>
    Private Sub Recieve_DataRequests(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As SIMCONNECT_RECV_SIMOBJECT_DATA)
        Dim simStruct As AircraftStateData
        Select Case data.dwRequestID
            Case DATA_REQUESTS.REQUEST_GENERAL
                simStruct = CType(data.dwData(0), AircraftStateData)
                RaiseEvent sendGeneralData(simStruct)
                ' Fallback connection signal: if Recieve_Open was missed, the first general-data
                ' reply with a non-null title marks the session connected, and only once because
                ' of the IsConnected check.
                If IsConnected = False AndAlso simStruct.title IsNot Nothing Then
                    IsConnected = True
                    RaiseEvent simConnected(IsConnected)
                End If
            Case DATA_REQUESTS.REQUEST_INSTRUMENTS
                Dim instruments As FlightDynamicsData = CType(data.dwData(0), FlightDynamicsData)
                RaiseEvent sendInstrumentData(instruments)
                LVAltitude = CType(instruments.indicatedAltitude, Single)

            Case DATA_REQUESTS.REQUEST_ENVIRONMENT
                Dim environment As SimObjectPositionData = CType(data.dwData(0), SimObjectPositionData)
                RaiseEvent sendEnvironmentData(environment)
                LVLatitude = CType(environment.latitude, Single)
                LVLongitude = CType(environment.longitude, Single)

            Case DATA_REQUESTS.REQUEST_COMMS
                Dim comms As ComRadiosData = CType(data.dwData(0), ComRadiosData)
                RaiseEvent sendCommsData(comms)


            ' Only stored, with no event raised. The SendRotation methods read this sample to
            ' decide whether to push a rotation.
            Case DATA_REQUESTS.REQUEST_CONTROLS
                defaultAircraftControlsStruct = CType(data.dwData(0), ControlDeflectionData)


            ' Replies with ids this class does not handle are reported as text instead of being
            ' ignored.
            Case Else
                RaiseEvent sendSimconnectMessage("Uknown Data request ID: " & data.dwRequestID.ToString())

        End Select
    End Sub

    ''' <summary>
    ''' Handles data-by-type replies (nearby aircraft and ambient wind). Unlike
    ''' Recieve_DataRequests, an unknown id here is dropped without a message.
    ''' </summary>
    Private Sub Recieve_BytypeData(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE)

        Dim NearestAircraftStruct As AircraftConfiguration
        Dim AmbientValStruct As AmbientWindData

        Select Case CType(data.dwRequestID, DATA_REQUESTS)
            Case DATA_REQUESTS.REQUEST_AIRCRAFT
                NearestAircraftStruct = CType(data.dwData(0), AircraftConfiguration)
                RaiseEvent sendLocalAC(NearestAircraftStruct)

            Case DATA_REQUESTS.REQUEST_AMBIENT
                AmbientValStruct = CType(data.dwData(0), AmbientWindData)
                RaiseEvent sendAmbient(AmbientValStruct)
        End Select
    End Sub

    ''' <summary>
    ''' Forwards the cloud-state grid for REQUEST_CLOUD_STATE replies and ignores any other request
    ''' id.
    ''' </summary>
    Private Sub recieve_CloudState(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As SIMCONNECT_RECV_CLOUD_STATE)

        Select Case CType(data.dwRequestID, DATA_REQUESTS)
            Case DATA_REQUESTS.REQUEST_CLOUD_STATE
                RaiseEvent sendCloudState(data.rgbData)
        End Select

    End Sub

    ''' <summary>
    ''' Only METAR_Str is filled in; every other field of the struct keeps its default because it
    ''' was reset to Nothing just above.
    ''' </summary>
    Private Sub recieve_Observation(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As SIMCONNECT_RECV_WEATHER_OBSERVATION)
        Dim SimWxStruct As StructWeather

        Select Case CType(data.dwRequestID, DATA_REQUESTS)
            Case DATA_REQUESTS.REQUEST_WEATHER
                SimWxStruct = Nothing
                SimWxStruct.METAR_Str = data.szMetar
                RaiseEvent sendWeatherData(SimWxStruct)
        End Select
    End Sub

#End Region

#Region "Menu Functions"
    ''' <summary>
    ''' Registers the add-on menu entry and a hotkey that opens it. RegisterMenuInput runs first so
    ''' that a hotkey from the settings file replaces the default before it is mapped.
    ''' </summary>
    Private Sub SetupMenu()

        RegisterMenuInput()
        ' The hotkey client event is added to GROUP0 as maskable (True), so other clients with
        ' lower priority do not also get it.
        fsx_simconnect.MapClientEventToSimEvent(EVENT_ID.EVENT_MENUHOTKEY, "MENU_ITEM_SELECT_2")
        fsx_simconnect.AddClientEventToNotificationGroup(GROUP_ID.GROUP0, EVENT_ID.EVENT_MENUHOTKEY, True)
        fsx_simconnect.SetNotificationGroupPriority(GROUP_ID.GROUP0, SimConnect.SIMCONNECT_GROUP_PRIORITY_STANDARD)
        ' The same client event fires on key down with data 1 and on key up with data 2, and
        ' Recieve_EventMethod tells the two apart by that value.
        fsx_simconnect.MapInputEventToClientEvent(INPUT_ID.INPUT0, InputCommand, _
                                                  EVENT_ID.EVENT_MENUHOTKEY, 1, _
                                                  EVENT_ID.EVENT_MENUHOTKEY, 2, True)
        ' The input group must be switched on (state 1) or the key mapping never fires; giving it
        ' the highest priority lets it be handled before standard-priority groups.
        fsx_simconnect.SetInputGroupState(INPUT_ID.INPUT0, 1)
        ' Selecting this menu item sends EVENT_MENUREQUEST, which Recieve_EventMethod turns into
        ' the MenuRequest event.
        fsx_simconnect.MenuAddItem(mAppCodeName, EVENT_ID.EVENT_MENUREQUEST, 1)
        fsx_simconnect.SetInputGroupPriority(INPUT_ID.INPUT0, SimConnect.SIMCONNECT_GROUP_PRIORITY_HIGHEST)

    End Sub

    ' Read the menu hotkey from the settings file, if present
    Private Sub RegisterMenuInput()
        ' The settings file is looked up beside the logging path given to the constructor.
        Dim settingsFile As String = System.IO.Path.Combine(mLoggingPath, "settings.ini")
        Dim fileNum As Integer = FreeFile()
        If File.Exists(settingsFile) Then
            Try
                FileOpen(fileNum, settingsFile, OpenMode.Input, OpenAccess.Read, OpenShare.Shared, -1)
                ' The first MenuHotkey line that splits on '=' into exactly two parts supplies InputCommand.
                ' If the file is missing or reading fails, the default in InputCommand stays.
                Do While Not EOF(fileNum)
                    ' Example: the line "MenuHotkey=KEY_M+CTRL_L" splits into two parts and sets
                    ' InputCommand to "KEY_M+CTRL_L" exactly, spaces included. A line with a
                    ' second "=" gives three parts and is skipped, and the search continues.
                    Dim line As String = LineInput(fileNum)
                    If line IsNot Nothing AndAlso line.Length > 1 AndAlso line.Contains("MenuHotkey") Then
                        Dim parts As String() = line.Split("="c)
                        If parts.Length = 2 Then
                            InputCommand = parts(1)
                            Exit Do
                        End If
                    End If
                Loop
                FileClose(fileNum)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Turns the subscribed system events and the menu events into this class's public events.
    ''' Event ids not listed here are ignored.
    ''' </summary>
    Private Sub Recieve_EventMethod(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As SIMCONNECT_RECV_EVENT)
        Select Case CType(data.uEventID, EVENT_ID)
            ' The SimStop system event is reported through simCrashed.
            Case EVENT_ID.EVENT_SIMSTOP
                RaiseEvent simCrashed()
            Case EVENT_ID.EVENT_LOCATIONCHANGED
                RaiseEvent LocationChanged()
            Case EVENT_ID.EVENT_PAUSED
                SimPaused = True
                RaiseEvent SimIsPaused(True)
            Case EVENT_ID.EVENT_UNPAUSED

                SimPaused = False
                RaiseEvent SimIsPaused(False)
            Case EVENT_ID.EVENT_SIM
                ' The Sim event carries 1 while the simulation runs, and any other value is
                ' reported as not running.
                If data.dwData = 1 Then
                    RaiseEvent SimIsRunning(True)
                Else
                    RaiseEvent SimIsRunning(False)
                End If
            Case EVENT_ID.EVENT_MENUREQUEST
                RaiseEvent MenuRequest()
            Case EVENT_ID.EVENT_MENUPRESS
                ' dwData holds the index of the menu line picked from the text menu shown by
                ' SendTextMenu.
                RaiseEvent MenuPress(CInt(data.dwData))
            Case EVENT_ID.EVENT_MENUHOTKEY
                ' Key-up (data 2) is skipped, so one press raises MenuRequest once.
                If data.dwData <> 2 Then RaiseEvent MenuRequest()
        End Select
    End Sub

    ''' <summary>
    ''' SimStart and FlightPlanLoaded arrive with a file name. SimStart is reported as
    ''' LocationChanged, and the flight plan event passes its file name on.
    ''' </summary>
    Private Sub Recieve_Event_Filename(ByVal sender As Microsoft.FlightSimulator.SimConnect.SimConnect, ByVal data As SIMCONNECT_RECV_EVENT_FILENAME)
        Select Case CType(data.uEventID, EVENT_ID)
            Case EVENT_ID.EVENT_SIMSTART
                RaiseEvent LocationChanged()
            Case EVENT_ID.EVENT_FLIGHTPLANLOADED
                RaiseEvent FlightPlanLoaded(data.szFileName)
        End Select
    End Sub

    ' Send text to the FSX screen
    Public Sub SendTextMenu(ByVal menutext As String)

        If Not fsx_simconnect Is Nothing Then
            ' Shows the text as a simulator menu with no timeout (0.0). The user's choice comes
            ' back as EVENT_MENUPRESS and is raised as MenuPress.
            fsx_simconnect.Text(SIMCONNECT_TEXT_TYPE.MENU, 0.0F, EVENT_ID.EVENT_MENUPRESS, menutext)
        End If

    End Sub

    ''' <summary>
    ''' Shows white print text for 60 seconds; SendPrintMessage below makes exactly the same call.
    ''' </summary>
    Public Sub SendScrollMessage(ByVal messagestr As String)
        If Not fsx_simconnect Is Nothing Then
            fsx_simconnect.Text(SIMCONNECT_TEXT_TYPE.PRINT_WHITE, 60.0F, EVENT_ID.EVENT_TEXT, messagestr)
        End If

    End Sub

    Public Sub SendPrintMessage(ByVal messagestr As String)
        If Not fsx_simconnect Is Nothing Then
            fsx_simconnect.Text(SIMCONNECT_TEXT_TYPE.PRINT_WHITE, 60.0F, EVENT_ID.EVENT_TEXT, messagestr)
        End If

    End Sub
#End Region

#Region "Control Surface Functions"

    ''' <summary>
    ''' Entry point for hosts that passed manualReceive True to connect; each call dispatches
    ''' whatever messages are queued.
    ''' </summary>
    Public Sub MaualReceive()
        If Not fsx_simconnect Is Nothing Then
            Recieve()
        End If
    End Sub

    ''' <summary>
    ''' Every SimConnect handler in this class runs inside this call. If it is never called, nothing
    ''' is received, including the open notification.
    ''' </summary>
    Public Sub Recieve()

        If Not fsx_simconnect Is Nothing Then
            Try
                ' Errors from the session, for example after the simulator has gone, are reported
                ' as text, and the timer keeps running.
                fsx_simconnect.ReceiveMessage()
            Catch ex As Exception
                RaiseEvent sendSimconnectMessage("Send Event Error: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Splits the lightsStates bit mask into the ten light flags, from bit 0 for nav up to bit 9
    ''' for cabin. For example, a mask of 5 (binary 101) turns on nav and landing and leaves the
    ''' others off.
    ''' </summary>
    Private Sub MapLightStates(ByRef lights As LightsData)
        Dim statArray As Integer() = New Integer(9) {}
        DisableLights(lights)
        Dim d As Long = lights.lightsStates
        For k As Integer = 0 To statArray.Length - 1 Step 1
            ' Masking with 2^k and dividing by 2^k leaves 0 or 1 for bit k: for d = 5 and k = 2,
            ' (5 And 4) / 4 = 1.
            statArray(k) = CInt((d And CLng(Math.Pow(2, k))) / Math.Pow(2, k))
        Next
        lights.navOn = statArray(0) <> 0

        lights.beaconOn = statArray(1) <> 0
        lights.landingOn = statArray(2) <> 0
        lights.taxiOn = statArray(3) <> 0
        lights.strobeOn = statArray(4) <> 0
        lights.panelOn = statArray(5) <> 0
        lights.recognitionOn = statArray(6) <> 0
        lights.wingOn = statArray(7) <> 0
        lights.logoOn = statArray(8) <> 0
        lights.cabinOn = statArray(9) <> 0
    End Sub

    ''' <summary>
    ''' Clears all ten flags. MapLightStates calls it first and then sets every flag again from the
    ''' mask.
    ''' </summary>
    Private Sub DisableLights(ByRef lights As LightsData)
        lights.beaconOn = False
        lights.cabinOn = False
        lights.landingOn = False
        lights.logoOn = False
        lights.navOn = False
        lights.panelOn = False
        lights.recognitionOn = False
        lights.strobeOn = False
        lights.taxiOn = False
        lights.wingOn = False
    End Sub

    ''' <summary>
    ''' Writes a roll rotation to the user aircraft only while both ailerons are within 0.001 of
    ''' neutral in the last control sample, so an active pilot input is not overridden.
    ''' wakeTurbulence True always sends. Example: deflections 0.0005 and -0.0008 send, while 0.01
    ''' skips.
    ''' </summary>
    Public Sub SendRotationZ(ByVal rotation As RotationZData, ByVal wakeTurbulence As Boolean)
        ' VB gives And priority over Or, so this reads as (both ailerons centred) Or
        ' wakeTurbulence.
        If (Math.Abs(defaultAircraftControlsStruct.aileronLeftDeflection) <= 0.001) And _
            (Math.Abs(defaultAircraftControlsStruct.aileronRightDeflection) <= 0.001) Or _
            wakeTurbulence = True Then
            fsx_simconnect.SetDataOnSimObject(DEFINITIONS.RotationZ, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_DATA_SET_FLAG.DEFAULT, rotation)
        End If
    End Sub

    Public Sub SendRotationX(ByVal rotation As RotationXData, ByVal wakeTurbulence As Boolean)
        ' Comparing with Double.Epsilon means that only an elevator deflection of exactly zero
        ' allows the write; any non-zero sample blocks it unless wakeTurbulence is set.
        If (Math.Abs(defaultAircraftControlsStruct.elevatorDeflection - 0.0) <= Double.Epsilon) Or wakeTurbulence = True Then
            fsx_simconnect.SetDataOnSimObject(DEFINITIONS.RotationX, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_DATA_SET_FLAG.DEFAULT, rotation)
        End If
    End Sub

    Public Sub SendRotationY(ByVal rotation As RotationYData, ByVal wakeTurbulence As Boolean)
        ' Same gate as SendRotationX, applied to the rudder.
        If Math.Abs(defaultAircraftControlsStruct.rudderDeflection - 0.0) <= Double.Epsilon Or wakeTurbulence = True Then
            fsx_simconnect.SetDataOnSimObject(DEFINITIONS.RotationY, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_DATA_SET_FLAG.DEFAULT, rotation)
        End If
    End Sub

    Public Sub SendCameraMove(ByVal delta As PositionDeltaData)
        ' Moves the camera relative to the aircraft by the given offsets and rotations in one
        ' call.
        fsx_simconnect.CameraSetRelative6DOF(delta.DeltaX, delta.DeltaY, delta.DeltaZ, delta.RotationX, delta.RotationY, delta.RotationZ)
    End Sub


    ''' <summary>
    ''' Transmits a REFRESH_SCENERY key event to the user object. The seconds argument is not used
    ''' in the body.
    ''' </summary>
    Public Sub SendTime(ByVal seconds As Integer)

        Try
            fsx_simconnect.TransmitClientEvent(0, GENERAL_EVENTS.KEY_REFRESH_SCENERY, 0, GROUP_ID.GROUP0, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        Catch ex As Exception
            RaiseEvent sendSimconnectMessage("Send Event Error: " & ex.Message)
        End Try


    End Sub


#End Region

#Region "DWC Functions"

    ''' <summary>
    ''' Writes the three Integers into the client-data areas created in RequestDatas, so that other
    ''' add-ons can read them. Each area is paired with the 4-byte definition registered for it, and
    ''' changing either side alone breaks the write.
    ''' </summary>
    Public Sub SendExternalData(ByVal dir As Integer, ByVal speed As Integer, ByVal pws As Integer)
        fsx_simconnect.SetClientData(CLIENT_DATA_IDS.DWCWINDDIR, _
                                         DEFINITIONS.TrafficDefinition, _
                                         SIMCONNECT_CLIENT_DATA_SET_FLAG.DEFAULT, _
                                         0, _
                                         dir)

        fsx_simconnect.SetClientData(CLIENT_DATA_IDS.DWCWINDSPEED, _
                                           DEFINITIONS.ViewDefinition, _
                                           SIMCONNECT_CLIENT_DATA_SET_FLAG.DEFAULT, _
                                           0, _
                                           speed)

        fsx_simconnect.SetClientData(CLIENT_DATA_IDS.PREDICTIVEWINDSHEAR, _
                                          DEFINITIONS.PositionDelta, _
                                          SIMCONNECT_CLIENT_DATA_SET_FLAG.DEFAULT, _
                                          0, _
                                          pws)

    End Sub

    ''' <summary>
    ''' Replaces the current thermal with a new one at lat/lon, so at most one thermal made by this
    ''' class exists at a time. The old one is removed by its assigned id before the new one is
    ''' created.
    ''' </summary>
    Public Sub SendThermaltoFS(ByVal fpm As Integer, ByVal basealt As Integer, ByVal upperalt As Integer, ByVal range As Single, ByVal decay As Single, ByVal lat As Single, ByVal lon As Single)

        ' The id is reset to -1 straight away. The new id is known only when
        ' Recieve_AssignedObjectId handles the reply on a later Recieve.
        If CurrentThermalID <> -1 Then
            fsx_simconnect.WeatherRemoveThermal(CUInt(CurrentThermalID))
            CurrentThermalID = -1
        End If

        ' Climb rate goes from feet per minute to metres per second: 600 fpm / 60 = 10 ft/s, and ×
        ' 0.3048 gives 3.048 m/s, used for both the core and the sink rate. Height is upperalt −
        ' basealt, for example 5000 − 2000 = 3000. The core size is 0.8 × range, and the sink
        ' layer size is 0.1 × range.
        fsx_simconnect.WeatherCreateThermal(DATA_REQUESTS.REQUEST_SENDTHERMAL, lat, lon, basealt, range, CSng(upperalt - basealt), CSng(fpm / 60 * 0.3048F), 0.1F, CSng(fpm / 60 * 0.3048F), 0.3F, range * 0.8F, 0.1F, range * 0.1F, 0.1F)
    End Sub


#End Region

#Region "Misc."

    ''' <summary>
    ''' Sets the simulator clock (optional), moves the user aircraft to the given position with
    ''' wings level, then sends a pause-on event. The time events need MapEvents, which runs in
    ''' Recieve_Open, to have bound their ids.
    ''' </summary>
    Public Sub SetLocation(ByVal lat As Double, ByVal lon As Double, ByVal alt As Double, ByVal hdg As Double, ByVal spd As Double, ByVal year As Integer, ByVal day As Integer, ByVal hour As Integer)
        Dim locStruct As LocationStruct
        locStruct = New LocationStruct
        locStruct.latitude = lat
        locStruct.longitude = lon
        locStruct.altitude = alt
        locStruct.heading = hdg
        locStruct.speed = spd
        locStruct.pitch = 0.0
        locStruct.bank = 0.0
        Dim minute As Integer = 0

        ' A year of 1 skips the whole time block, so position-only moves leave the clock alone.
        ' Minutes are always set to 0.
        If year <> 1 Then
            fsx_simconnect.TransmitClientEvent(0, EVENT_ID.EVENT_TIME_YEAR_SET, CUInt(year), GROUP_ID.GROUP2, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)

            fsx_simconnect.TransmitClientEvent(0, EVENT_ID.EVENT_TIME_DAY_SET, CUInt(day), GROUP_ID.GROUP2, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
            fsx_simconnect.TransmitClientEvent(0, EVENT_ID.EVENT_TIME_HOUR_SET, CUInt(hour), GROUP_ID.GROUP2, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
            fsx_simconnect.TransmitClientEvent(0, EVENT_ID.EVENT_TIME_MINUTE_SET, CUInt(minute), GROUP_ID.GROUP2, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
        End If

        ' Pitch and bank were set to 0 above, so the aircraft is always placed level whatever its
        ' previous attitude was.
        fsx_simconnect.SetDataOnSimObject(DEFINITIONS.LocationStuct, SimConnect.SIMCONNECT_OBJECT_ID_USER, _
                                             SIMCONNECT_DATA_SET_FLAG.DEFAULT, locStruct)
        fsx_simconnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, EVENT_ID.EVENT_PAUSE_ON, UInteger.MaxValue, GROUP_ID.GROUP3, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)

    End Sub

    ''' <summary>
    ''' Asks the other-aircraft helper for a by-type request; the reply comes back through
    ''' Recieve_BytypeData as sendLocalAC.
    ''' </summary>
    Public Sub Request_LocalAC()
        mSimconnectOtherAircraft.RequestAircraftData(fsx_simconnect)
    End Sub

    ''' <summary>
    ''' Registers the weather data definition again on every call before requesting, so the request
    ''' always has a definition to refer to. The reply comes back as sendAmbient.
    ''' </summary>
    Public Sub Request_Ambient()
        mSimconnectWx.RegisterWeatherDefinition(fsx_simconnect)
        mSimconnectWx.RequestAmbientData(fsx_simconnect)

    End Sub

    Public Sub CreateStation(ByVal icaoid As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, ByVal alt As Single)
        mSimconnectWx.CreateStation(fsx_simconnect, icaoid, name, lat, lon, alt)
    End Sub

    Public Sub DeleteStation(ByVal icaoid As String)
        mSimconnectWx.DeleteStation(fsx_simconnect, icaoid)
    End Sub

    Public Sub ClearWx(ByVal StationList As String(), ByVal dynrate As Integer)
        mSimconnectWx.ClearWx(fsx_simconnect, StationList, dynrate)
    End Sub

    Public Sub RequestWx(ByVal ICAO As String)
        ' These guarded overloads do nothing when there is no session. The reply arrives in
        ' recieve_Observation as sendWeatherData.
        If Not mSimconnectWx Is Nothing And Not fsx_simconnect Is Nothing Then
            mSimconnectWx.GetMETAR(fsx_simconnect, ICAO)
        End If
    End Sub


    Public Sub RequestWx(ByVal lat As Single, ByVal lon As Single)
        If Not mSimconnectWx Is Nothing And Not fsx_simconnect Is Nothing Then
            mSimconnectWx.GetMETAR(fsx_simconnect, lat, lon)
        End If
    End Sub

    ''' <summary>
    ''' The reply for the given box arrives in recieve_CloudState and is raised as sendCloudState.
    ''' </summary>
    Public Sub RequestCloudState(ByVal minLat As Single, ByVal minLon As Single, ByVal minAlt As Single, ByVal maxLat As Single, ByVal maxLon As Single, ByVal maxAlt As Single)
        If Not mSimconnectWx Is Nothing And Not fsx_simconnect Is Nothing Then
            mSimconnectWx.GetCloudState(fsx_simconnect, minLat, minLon, minAlt, maxLat, maxLon, maxAlt)
        End If
    End Sub

    ''' <summary>
    ''' Seconds defaults to 0 and is passed unchanged to the weather helper, together with the METAR
    ''' text.
    ''' </summary>
    Public Sub SendWeather(ByVal szMETAR As String, Optional ByVal Seconds As Integer = 0)
        mSimconnectWx.SendWeather(fsx_simconnect, szMETAR, Seconds)
    End Sub

    ''' <summary>
    ''' Unlike RequestWx, these overloads hand fsx_simconnect to the helper even when it is Nothing.
    ''' </summary>
    Public Sub GetMETAR(ByVal ICAO As String)
        mSimconnectWx.GetMETAR(fsx_simconnect, ICAO)
    End Sub

    Public Sub GetMETAR(ByVal latitude As Single, ByVal longitude As Single)
        mSimconnectWx.GetMETAR(fsx_simconnect, latitude, longitude)
    End Sub

    Public Sub SetModeCustom()
        mSimconnectWx.SetModeCustom(fsx_simconnect)
    End Sub

    Public Sub SetModeTheme(ByVal name As String)
        mSimconnectWx.SetModeTheme(fsx_simconnect, name)
    End Sub

    Public Sub SetModeGlobal()
        mSimconnectWx.SetModeGlobal(fsx_simconnect)
    End Sub

    Public Sub SetModeServer()
        mSimconnectWx.SetModeServer(fsx_simconnect)
    End Sub

    Public Sub SetDynamicRate(ByVal dynrate As Integer)
        mSimconnectWx.SetDynamicRate(fsx_simconnect, dynrate)
    End Sub

    ''' <summary>
    ''' Reports IsConnected, which means that the open notification or a titled general-data reply
    ''' has been received, not just that fsx_simconnect exists.
    ''' </summary>
    Public Function RequestConnectedStatus() As Boolean
        Return IsConnected
    End Function

    ''' <summary>
    ''' Each helper's status text is re-raised as sendSimconnectMessage, so listeners have one
    ''' message stream for the whole session.
    ''' </summary>
    Private Sub mSimconnectBaseData_sendData(ByVal value As String) Handles mSimconnectBaseData.sendData
        RaiseEvent sendSimconnectMessage(value)
    End Sub

    Private Sub mSimconnectEnvironment_sendData(ByVal value As String) Handles mSimconnectEnvironment.sendData
        RaiseEvent sendSimconnectMessage(value)
    End Sub

    Private Sub mSimconnectInstruments_SendData(ByVal value As String) Handles mSimconnectInstruments.sendData
        RaiseEvent sendSimconnectMessage(value)
    End Sub

    Private Sub mSimconnectComms_sendData(ByVal value As String) Handles mSimconnectComms.sendData
        RaiseEvent sendSimconnectMessage(value)
    End Sub

    Private Sub mSimconnectWx_sendData(ByVal value As String) Handles mSimconnectWx.sendData
        RaiseEvent sendSimconnectMessage(value)
    End Sub

    Private Sub mSimconnectOtherAircraft_sendData(ByVal value As String) Handles mSimconnectOtherAircraft.sendData
        RaiseEvent sendSimconnectMessage(value)
    End Sub

#End Region

End Class
