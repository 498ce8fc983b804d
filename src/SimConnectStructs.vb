Imports System.Runtime.InteropServices

Imports Microsoft.FlightSimulator.SimConnect

Imports System.Runtime

''' <summary>
''' Declares, inside one containing class, value types whose field layouts mirror fixed binary
''' records for the SimConnect managed API, plus two process-wide Shared strings. Every structure
''' except AmbientWindData and StructWeather uses Sequential layout with Pack 1, so each field
''' starts right after the previous one and a record's size is the plain sum of its field sizes.
''' Booleans marshal as 4-byte values and fixed strings as ANSI ByValTStr buffers, and both count
''' toward those sums at their marshaled size, not their managed size. The only state is the two
''' Shared fields; the record types have no behaviour, and they stay correct only while each
''' structure's field order and types match the definition that describes the same record.
''' </summary>
Public Class SimConnectStructs

    ''' <summary>
    ''' Sequential with Pack:=1 lays fields out in declaration order with no padding. Here that is 7
    ''' Doubles, 56 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
    Public Structure LocationStruct
        ''' <summary>
        ''' Offsets follow declaration order at 8 bytes apart, so heading starts at byte 24 and bank
        ''' at byte 48.
        ''' </summary>
        Public latitude As Double
        Public longitude As Double
        Public altitude As Double

        Public heading As Double
        Public speed As Double
        Public pitch As Double
        Public bank As Double

    End Structure

    ''' <summary>
    ''' Field order and sizes must match the definition registered for this struct.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
    Structure AircraftStateData
        ' this is how you declare a fixed size string
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> _
        Public title As String
        ''' <summary>
        ''' The ANSI ByValTStr buffer takes exactly 256 bytes, and marshaling always writes a
        ''' terminating null, so at most 255 characters of title survive. The next field therefore
        ''' starts at offset 256.
        ''' </summary>
        Public gForce As Single
        Public exitPctOpen As Integer
        Public electronics As Boolean
        Public avionics As Boolean
        Public numStations As Integer
        ''' <summary>
        ''' Working through the 4-byte fields after title gives weight an offset of 256 + 5 × 4 =
        ''' 276. With Pack 1 it stays there and is not moved to an 8-byte boundary.
        ''' </summary>
        Public weight As Double
        Public simdatetime_day As Integer
        Public simdatetime_month As Integer
        Public simdatetime_year As Integer
        Public simdatetime_time As Integer
        ''' <summary>
        ''' After the four date and time Integers this 32-byte buffer starts at offset 300, so the
        ''' whole record is 332 bytes. Longer strings are cut to 31 characters.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> _
        Public ATCID As String

    End Structure

    ''' <summary>
    ''' Each rotation struct is one Double, 8 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
    Structure RotationXData
        Public RotationX As Double

    End Structure
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
    Structure RotationYData
        Public RotationY As Double

    End Structure
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
    Structure RotationZData
        Public RotationZ As Double

    End Structure
    ''' <summary>
    ''' These 13 fields pair one-to-one, in order, with the 13 AddToDataDefinition calls on
    ''' LocalAircraftConfig. Reordering either side misaligns every later field.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
    Structure AircraftConfiguration
        ''' <summary>
        ''' The five Doubles fill bytes 0 to 39, and the 4-byte Boolean that follows puts LAC_weight
        ''' at offset 44.
        ''' </summary>
        Public LAC_latitude As Double
        Public LAC_longitude As Double
        Public LAC_trueheading As Double
        Public LAC_groundaltitude As Double
        Public LAC_altitude As Double
        ''' <summary>
        ''' A Boolean field marshals as a 4-byte BOOL by default, which is why its definition entry
        ''' is INT32.
        ''' </summary>
        Public LAC_simonground As Boolean
        Public LAC_weight As Double
        Public LAC_wingSpan As Double
        ''' <summary>
        ''' The three 32-byte string buffers sit back to back at offsets 60, 92 and 124. Each keeps
        ''' at most 31 characters, because one byte is reserved for the null.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> _
        Public LAC_ATCID As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> _
        Public LAC_ATC_TYPE As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> _
        Public LAC_ATC_MODEL As String

        Public LAC_GroundSpeed As Single
        ''' <summary>
        ''' Byte is a single unsigned byte at offset 160, which makes the record 161 bytes long.
        ''' With Pack 1 no trailing padding is added to round that up.
        ''' </summary>
        Public LAC_EngineType As Byte


    End Structure
    ''' <summary>
    ''' This structure has no StructLayout attribute, so it gets the default sequential layout with
    ''' default packing. Its two 4-byte Integers give 8 bytes with no padding in either case.
    ''' </summary>
    Structure AmbientWindData
        Public AmbWindDir As Integer
        Public AmbWindSpd As Integer
    End Structure
    ''' <summary>
    ''' Six Singles, 24 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
    Structure PositionDeltaData
        ' dx, dy ,dz, pitch, yaw ,roll (change in meters)
        Public DeltaX As Single
        Public DeltaY As Single
        Public DeltaZ As Single


        ''' <summary>
        ''' The rotation Singles follow the three deltas, so they start at byte 12.
        ''' </summary>
        Public RotationX As Single
        Public RotationY As Single
        Public RotationZ As Single
    End Structure
    ''' <summary>
    ''' Four Doubles give 32 bytes: right aileron at 0, left at 8, rudder at 16 and elevator at 24.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
   Structure ControlDeflectionData

        Public aileronRightDeflection As Double

        Public aileronLeftDeflection As Double

        Public rudderDeflection As Double


        Public elevatorDeflection As Double

    End Structure
    ''' <summary>
    ''' Ten 4-byte Booleans and one Integer give 44 bytes. Changing any Boolean to another marshal
    ''' type would change that count.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
   Structure LightsData

        Public strobeOn As Boolean

        Public panelOn As Boolean

        Public landingOn As Boolean

        Public taxiOn As Boolean

        Public beaconOn As Boolean

        Public navOn As Boolean

        Public logoOn As Boolean

        Public wingOn As Boolean

        Public recognitionOn As Boolean

        Public cabinOn As Boolean

        ''' <summary>
        ''' The ten Booleans before it put this Integer at offset 40.
        ''' </summary>
        Public lightsStates As Integer

    End Structure

    ''' <summary>
    ''' Three Singles, a Double, a Single and four 4-byte Booleans give 40 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
    Structure FlightDynamicsData
        Public groundSpeed As Single
        Public airspeedTrue As Single
        Public airspeedIndicated As Single
        ''' <summary>
        ''' This Double follows three Singles, so it starts at byte 12. Pack 1 keeps it unaligned
        ''' there, and verticalSpeed then starts at 20.
        ''' </summary>
        Public indicatedAltitude As Double
        Public verticalSpeed As Single
        ''' <summary>
        ''' The four Booleans take bytes 24 to 39, 4 bytes each.
        ''' </summary>
        Public stallWarning As Boolean
        Public overspeedWarning As Boolean
        Public simOnGround As Boolean
        Public ParkingBrake As Boolean


    End Structure

    ''' <summary>
    ''' Two Integers, four 4-byte Booleans and eight Integers give 56 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
    Structure EngineStatusData

        Public numEngines As Integer

        Public engineType As Integer

        ''' <summary>
        ''' With two Integers before it, the first engine Boolean starts at offset 8, and the four
        ''' Booleans end at byte 23.
        ''' </summary>
        Public engine1Running As Boolean

        Public engine2Running As Boolean

        Public engine3Running As Boolean

        Public engine4Running As Boolean

        ''' <summary>
        ''' The eight Integers from here to the end occupy bytes 24 to 55.
        ''' </summary>
        Public hydraulic1pressure As Integer

        Public hydraulic2pressure As Integer

        Public hydraulic3pressure As Integer

        Public hydraulic4pressure As Integer

        Public engineThrottleLeverPosn1 As Integer

        Public engineThrottleLeverPosn2 As Integer

        Public engineThrottleLeverPosn3 As Integer

        Public engineThrottleLeverPosn4 As Integer

    End Structure

    ''' <summary>
    ''' Four Doubles (32 bytes), six Singles (24), two Integers (8), two Doubles (16), two 32-byte
    ''' strings (64) and seven 4-byte fields (28) give 172 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
    Structure SimObjectPositionData
        Public latitude As Double
        Public longitude As Double
        Public altitude As Double
        Public altitudeAboveGround As Double
        Public heading As Single
        Public pitch As Single
        Public bank As Single
        Public windSpeed As Single
        Public windDirection As Single
        Public magVar As Single
        Public timeOfDay As Integer
        Public groundaltitude As Integer

        ''' <summary>
        ''' The Doubles and Singles before it total 56 bytes and the two Integers add 8, so
        ''' trueheading starts at offset 64.
        ''' </summary>
        Public trueheading As Double
        Public TotalWeight As Double
        ''' <summary>
        ''' The strings start at offset 80 and 112. Each holds at most 31 characters.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> _
         Public ATCID As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> _
         Public ATCMODEL As String
        ''' <summary>
        ''' This Boolean sits at offset 144, right after the second string buffer.
        ''' </summary>
        Public SimOnGround As Boolean
        Public GroundVelocity As Single
        Public SurfaceType As Integer
        Public SlewActive As Boolean
        Public EngineType As Integer
        Public EngineNumber As Integer
        Public SimulationRate As Integer


    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
    Structure ControlSurfacesData

        ''' <summary>
        ''' A VB Long is 8 bytes, not 4.
        ''' </summary>
        Public brakePosition As Long

        ''' <summary>
        ''' Because the Long takes 8 bytes, this Integer starts at offset 8 rather than 4.
        ''' </summary>
        Public numFlapSettings As Integer

        Public flapsPosn As Integer

        Public aileronDeflection As Double

        Public rudderDeflection As Double

        Public elevatorDeflection As Double


        ''' <summary>
        ''' The three Doubles end at byte 40, so the three 4-byte Booleans cover bytes 40 to 51, and
        ''' the record is 52 bytes.
        ''' </summary>
        Public gearPosn As Boolean

        Public gearRetractable As Boolean

        Public flapsAvailable As Boolean

    End Structure

    ''' <summary>
    ''' The fields are numbered 00 through 60, which makes 61 Singles and 244 bytes in all.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
    Structure PayloadStationsData
        ''' <summary>
        ''' Station n sits at byte offset 4 × n. For example, station 10 starts at byte 40 and
        ''' station 60 at byte 240.
        ''' </summary>
        Public payloadStationweight00 As Single
        Public payloadStationweight01 As Single
        Public payloadStationweight02 As Single
        Public payloadStationweight03 As Single
        Public payloadStationweight04 As Single
        Public payloadStationweight05 As Single
        Public payloadStationweight06 As Single
        Public payloadStationweight07 As Single
        Public payloadStationweight08 As Single
        Public payloadStationweight09 As Single
        Public payloadStationweight10 As Single
        Public payloadStationweight11 As Single
        Public payloadStationweight12 As Single
        Public payloadStationweight13 As Single
        Public payloadStationweight14 As Single
        Public payloadStationweight15 As Single
        Public payloadStationweight16 As Single
        Public payloadStationweight17 As Single
        Public payloadStationweight18 As Single
        Public payloadStationweight19 As Single
        Public payloadStationweight20 As Single
        Public payloadStationweight21 As Single
        Public payloadStationweight22 As Single
        Public payloadStationweight23 As Single
        Public payloadStationweight24 As Single
        Public payloadStationweight25 As Single
        Public payloadStationweight26 As Single
        Public payloadStationweight27 As Single
        Public payloadStationweight28 As Single
        Public payloadStationweight29 As Single
        Public payloadStationweight30 As Single
        Public payloadStationweight31 As Single
        Public payloadStationweight32 As Single
        Public payloadStationweight33 As Single
        Public payloadStationweight34 As Single
        Public payloadStationweight35 As Single
        Public payloadStationweight36 As Single
        Public payloadStationweight37 As Single
        Public payloadStationweight38 As Single
        Public payloadStationweight39 As Single
        Public payloadStationweight40 As Single
        Public payloadStationweight41 As Single
        Public payloadStationweight42 As Single
        Public payloadStationweight43 As Single
        Public payloadStationweight44 As Single
        Public payloadStationweight45 As Single
        Public payloadStationweight46 As Single
        Public payloadStationweight47 As Single
        Public payloadStationweight48 As Single
        Public payloadStationweight49 As Single
        Public payloadStationweight50 As Single
        Public payloadStationweight51 As Single
        Public payloadStationweight52 As Single
        Public payloadStationweight53 As Single
        Public payloadStationweight54 As Single
        Public payloadStationweight55 As Single
        Public payloadStationweight56 As Single
        Public payloadStationweight57 As Single
        Public payloadStationweight58 As Single
        Public payloadStationweight59 As Single
        Public payloadStationweight60 As Single
    End Structure

    ''' <summary>
    ''' Two Doubles, 16 bytes, with CofGPercLat at offset 8.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
    Structure CenterOfGravityData
        'Axis
        'Latitude
        Public CofGPerc As Double
        Public CofGPercLat As Double

    End Structure

    ''' <summary>
    ''' Two Doubles (16 bytes), three 4-byte Booleans (12) and two Integers (8) give 36 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)> _
    Structure ComRadiosData

        Public com1frequency As Double

        Public com2frequency As Double

        ''' <summary>
        ''' The Booleans start at offset 16, right after the two frequencies.
        ''' </summary>
        Public comreceiveall As Boolean

        Public com1transmit As Boolean

        Public com2transmit As Boolean

        Public com1status As Integer

        Public com2status As Integer

    End Structure
    ''' <summary>
    ''' This struct is not marshaled and has no layout attribute. Its strings are ordinary managed
    ''' strings.
    ''' </summary>
    Structure StructWeather
        ''' <summary>
        ''' Both fields start as Nothing in a default instance, so readers must allow for a missing
        ''' value.
        ''' </summary>
        Public METAR_Str As String
        Public ICAO As String
    End Structure
    ''' <summary>
    ''' These Shared fields hold one value for the whole process, not one per instance.
    ''' </summary>
    Public Shared mLoggingPath As String
    ''' <summary>
    ''' Like mLoggingPath, this is Nothing until something assigns it, and any later assignment
    ''' replaces the value for every caller.
    ''' </summary>
    Public Shared mAppCodeName As String
End Class
