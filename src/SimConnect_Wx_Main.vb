' Wraps the SimConnect weather calls: asking for METARs and cloud state, injecting METAR
' observations, switching weather modes, creating and removing stations, and reading ambient wind.
' The class keeps no state. Every method is given the connection, and replies come back tagged
' with a DATA_REQUESTS ID such as REQUEST_WEATHER, REQUEST_CLOUD_STATE, REQUEST_PS or
' REQUEST_AMBIENT. Most methods do nothing when the connection is Nothing, and problems meant for
' the user are raised through sendData. RegisterWeatherDefinition must run before
' RequestAmbientData.
Imports System

Imports System.Collections.Generic

Imports System.Runtime.InteropServices

Imports Microsoft.FlightSimulator.SimConnect


Public Class SimConnect_Wx_Main

    Public Event sendData(ByVal value As String)

    'get METAR for given weather icao (can not be empty)
    Public Sub GetMETAR(ByVal fsx_simconnect As SimConnect, ByVal ICAO As String)
        ' Nothing is sent if either argument is Nothing. An empty ICAO string still passes this
        ' check.
        If ICAO IsNot Nothing And fsx_simconnect IsNot Nothing Then
            fsx_simconnect.WeatherRequestObservationAtStation(SimConnectEnums.DATA_REQUESTS.REQUEST_WEATHER, ICAO)
        End If
    End Sub

    'get METAR for given LAT/LON or nearest weatherstation
    Public Sub GetMETAR(ByVal fsx_simconnect As SimConnect, ByVal latitude As Single, ByVal longitude As Single)
        If fsx_simconnect IsNot Nothing Then
            ' The reply uses the same REQUEST_WEATHER ID as the station overload, so its ID alone
            ' does not show which overload made the request.
            fsx_simconnect.WeatherRequestObservationAtNearestStation(SimConnectEnums.DATA_REQUESTS.REQUEST_WEATHER, latitude, longitude)
        End If
    End Sub

    'Get CloudState for bounding box
    Public Sub GetCloudState(ByVal fsx_simconnect As SimConnect, ByVal minLat As Single, ByVal minLon As Single, ByVal minAlt As Single, ByVal maxLat As Single, ByVal maxLon As Single, ByVal maxAlt As Single)
        If fsx_simconnect IsNot Nothing Then
            'square from minimum to maximum
            fsx_simconnect.WeatherRequestCloudState(SimConnectEnums.DATA_REQUESTS.REQUEST_CLOUD_STATE, minLat, minLon, minAlt, maxLat, maxLon, maxAlt, 0)
        End If
    End Sub

    ''' <summary>
    ''' Seconds is passed straight through as the first argument of WeatherSetObservation and
    ''' defaults to 0. A missing connection produces the DLL message, and a METAR of Nothing
    ''' produces the empty-METAR message. An empty string is not Nothing, so it is still sent.
    ''' </summary>
    Public Sub SendWeather(ByVal fsx_simconnect As SimConnect, ByVal szMETAR As String, Optional ByVal Seconds As Integer = 0)
        If szMETAR IsNot Nothing And fsx_simconnect IsNot Nothing Then
            fsx_simconnect.WeatherSetObservation(Seconds, szMETAR)
        Else
            If fsx_simconnect Is Nothing Then
                RaiseEvent sendData("Please delete your ""SimConnect.dll"" file and restart the application")
            Else
                RaiseEvent sendData(" Empty METAR string, not sending.")
            End If
        End If
    End Sub

    Public Sub SetModeCustom(ByVal fsx_simconnect As SimConnect)
        If fsx_simconnect IsNot Nothing Then
            fsx_simconnect.WeatherSetModeCustom()
        End If
    End Sub

    Public Sub SetModeTheme(ByVal fsx_simconnect As SimConnect, ByVal name As String)
        If fsx_simconnect IsNot Nothing Then
            fsx_simconnect.WeatherSetModeTheme(name)
        End If

    End Sub
    Public Sub SetModeGlobal(ByVal fsx_simconnect As SimConnect)
        If fsx_simconnect IsNot Nothing Then
            fsx_simconnect.WeatherSetModeGlobal()
        End If

    End Sub
    Public Sub SetModeServer(ByVal fsx_simconnect As SimConnect)
        If fsx_simconnect IsNot Nothing Then
            fsx_simconnect.WeatherSetModeServer(0, 60)
        End If
    End Sub

    'weather updaterate
    Public Sub SetDynamicRate(ByVal fsx_simconnect As SimConnect, ByVal dynrate As Integer)
        ' There is no null check here, so the caller must pass a live connection.
        fsx_simconnect.WeatherSetDynamicUpdateRate(dynrate)
    End Sub

    'clear all weather and set the specified stations to defaultweather
    Public Sub ClearWx(ByVal fsx_simconnect As SimConnect, ByVal StationList() As String, ByVal dynrate As Integer)
        ' The order is: switch to custom mode, set the update rate, switch to custom mode again,
        ' and only then write observations for each station.
        SetModeCustom(fsx_simconnect)
        fsx_simconnect.WeatherSetDynamicUpdateRate(dynrate)
        SetModeCustom(fsx_simconnect)
        'add defaultweather for all stations in list
        If StationList IsNot Nothing Then
            Dim aprclean As String = Nothing
            ' An empty array has UBound -1, so the loop runs zero times. Every element must be
            ' non-Nothing, or StartsWith throws.
            For i As Long = 0 To UBound(StationList)
                ' A leading "@" becomes "A". For example, "@XY" becomes "AXY", and the length
                ' check below then pads it to "AXY0".
                If StationList(i).StartsWith("@") Then
                    aprclean = "A" & StationList(i).Substring(1)
                Else
                    aprclean = StationList(i)

                End If
                ' Only three-character IDs are padded with "0", so "KLA" becomes "KLA0". Other
                ' lengths are sent unchanged.
                If aprclean.Length = 3 Then
                    aprclean = aprclean & "0"
                End If

                ' Sets each station to a fixed METAR: calm wind, visibility 9999, clear sky, and
                ' temperature and dew point of 00/00.
                fsx_simconnect.WeatherSetObservation(0, aprclean & " 00000KT 9999 CLR 00/00")
            Next
        End If
    End Sub

    Public Sub CreateStation(ByVal fsx_simconnect As SimConnect, ByVal icaoid As String, ByVal name As String, ByVal lat As Single, ByVal lon As Single, ByVal alt As Single)
        ' Creating and removing a station both use REQUEST_PS, so their replies share that ID.
        fsx_simconnect.WeatherCreateStation(SimConnectEnums.DATA_REQUESTS.REQUEST_PS, icaoid, name, lat, lon, alt)
    End Sub

    Public Sub DeleteStation(ByVal fsx_simconnect As SimConnect, ByVal icaoid As String)
        fsx_simconnect.WeatherRemoveStation(SimConnectEnums.DATA_REQUESTS.REQUEST_PS, icaoid)
    End Sub

    ''' <summary>
    ''' Both values are read as INT32, so direction in degrees and speed in knots arrive as whole
    ''' numbers. The struct must list direction first and speed second.
    ''' </summary>
    Friend Sub RegisterWeatherDefinition(ByVal fsx_simconnect As SimConnect)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.AmbientWind, "AMBIENT WIND DIRECTION", "Degrees", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.AmbientWind, "AMBIENT WIND VELOCITY", "knots", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.RegisterDataDefineStruct(Of SimConnectStructs.AmbientWindData)(SimConnectEnums.DEFINITIONS.AmbientWind)
    End Sub

    Friend Sub RequestAmbientData(ByVal fsx_simconnect As SimConnect)

        Try
            ' The radius here is 5000 metres, compared with 50000 for the aircraft request. Each
            ' aircraft inside it returns its own ambient wind under REQUEST_AMBIENT, so one call
            ' can produce several replies.
            fsx_simconnect.RequestDataOnSimObjectType(SimConnectEnums.DATA_REQUESTS.REQUEST_AMBIENT, SimConnectEnums.DEFINITIONS.AmbientWind, 5000, SIMCONNECT_SIMOBJECT_TYPE.AIRCRAFT)
        Catch ex As Exception
            ' Like the aircraft request, only messages containing "assembly" lead to a user
            ' message. Other exceptions are caught and produce no message.
            If InStr(ex.Message, "assembly", CompareMethod.Text) > 0 Then

                RaiseEvent sendData("Please delete your ""SimConnect.dll"" file and restart the application")
                If fsx_simconnect IsNot Nothing Then
                    fsx_simconnect = Nothing
                End If
                Return
            End If
        End Try


    End Sub

End Class
