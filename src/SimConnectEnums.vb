' Defines the integer IDs that the SimConnect wrapper classes pass to the simulator:
' data-definition IDs, request IDs, client event and group IDs, light bit flags and client-data
' IDs. An enum member with no explicit value counts up from 0, so its position sets its ID. The
' wrapper classes register a definition under a DEFINITIONS ID and then request data with a
' DATA_REQUESTS ID, and the reply comes back carrying that request ID.
Option Explicit On
Option Strict On

Public Class SimConnectEnums
    ''' <summary>
    ''' Each member is a data-definition ID numbered from 0 in declaration order, so inserting a
    ''' member moves every member below it to a new ID.
    ''' </summary>
    Public Enum DEFINITIONS
        ''' <summary>Aircraft info</summary>
        AircraftState
        FlightDynamics
        ''' <summary>Planemove</summary>
        SimObjectPosition
        ''' <summary>Aircraft external info (animations,...)</summary>
        ControlSurfaces
        ComRadios
        RotationZ

        LocalAircraftConfig
        AmbientWind
        TrafficDefinition
        ViewDefinition
        RotationX
        RotationY
        PositionDelta
        ControlDeflection

        LocationStuct


    End Enum

    ''' <summary>
    ''' Replies from the simulator carry one of these IDs, numbered 0 to 10, which is how a reply is
    ''' matched to the call that asked for it.
    ''' </summary>
    Public Enum DATA_REQUESTS
        REQUEST_GENERAL
        REQUEST_INSTRUMENTS
        REQUEST_ENVIRONMENT
        REQUEST_WEATHER
        REQUEST_COMMS
        REQUEST_AIRCRAFT
        REQUEST_PS
        REQUEST_AMBIENT
        REQUEST_SENDTHERMAL
        REQUEST_CONTROLS
        REQUEST_CLOUD_STATE
    End Enum



    ''' <summary>
    ''' Sixteen members take IDs 0 to 15. EVENT_ID starts at 16 so the two sets never share a value.
    ''' </summary>
    Enum AIRCRAFT_EVENTS
        KEY_TOGGLE_ENGINE1_FAILURE
        KEY_TOGGLE_ENGINE2_FAILURE
        KEY_TOGGLE_ENGINE3_FAILURE
        KEY_TOGGLE_ENGINE4_FAILURE
        KEY_TOGGLE_STATIC_PORT_BLOCKAGE
        KEY_TOGGLE_PITOT_BLOCKAGE
        KEY_TOGGLE_ELECTRICAL_FAILURE
        KEY_TOGGLE_VACUUM_FAILURE
        KEY_TOGGLE_HYDRAULIC_FAILURE
        KEY_TOGGLE_TOTAL_BRAKE_FAILURE
        KEY_TOGGLE_AIRCRAFT_EXIT
        KEY_TOGGLE_JETWAY
        KEY_SMOKE_ON
        KEY_SMOKE_OFF
        KEY_HEADING_BUG_INC
        KEY_HEADING_BUG_DEC
    End Enum

    Enum GENERAL_EVENTS
        ' Past the last EVENT_ID, so it shares no client event ID with AIRCRAFT_EVENTS.
        KEY_REFRESH_SCENERY = 35

    End Enum

    Enum GROUP_ID
        GROUP0
        GROUP1
        GROUP2
        GROUP3
    End Enum

    Enum INPUT_ID
        INPUT0
    End Enum

    ''' <summary>
    ''' The numbers are explicit and run on from AIRCRAFT_EVENTS: 16 to 34 with no gaps.
    ''' </summary>
    Public Enum EVENT_ID
        EVENT_PAUSED = 16
        EVENT_UNPAUSED = 17
        EVENT_TEXT = 18
        EVENT_SIMSTART = 19
        EVENT_LOCATIONCHANGED = 20
        EVENT_SIM = 21
        EVENT_CRASHRESET = 22
        EVENT_SIMSTOP = 23
        EVENT_FLIGHTLOADED = 24
        EVENT_FLIGHTPLANLOADED = 25
        EVENT_MENUREQUEST = 26
        EVENT_MENUPRESS = 27
        EVENT_MENUHOTKEY = 28
        EVENT_TIME_YEAR_SET = 29
        EVENT_TIME_DAY_SET = 30
        EVENT_TIME_HOUR_SET = 31
        EVENT_TIME_MINUTE_SET = 32
        EVENT_PAUSE_ON = 33
        EVENT_NULL = 34


    End Enum

    Public Enum UPEVENT
        ''' <summary>
        ''' The value -1 sits outside every other range defined here.
        ''' </summary>
        ANYTHING = -1
    End Enum

    ''' <summary>
    ''' Each light has its own bit, so a set of lights is combined with Or. For example, Nav Or
    ''' Beacon Or Strobe = 1 + 2 + 16 = 19.
    ''' </summary>
    Public Enum LIGHT_STATES
        None = 0
        Nav = 1
        Beacon = 2
        Landing = 4
        Taxi = 8
        Strobe = &H10
        Panel = &H20
        Recognition = &H40
        Wing = &H80
        Logo = &H100
        Cabin = &H200
    End Enum

    ''' <summary>
    ''' These client-data IDs are numbered 0 to 2.
    ''' </summary>
    Public Enum CLIENT_DATA_IDS
        DWCWINDDIR
        DWCWINDSPEED
        PREDICTIVEWINDSHEAR

    End Enum

End Class
