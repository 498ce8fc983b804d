' Defines one large position and environment layout for the user's aircraft, streams it from the
' simulator, and asks for weather observations at a given point. DefineEnvironmentData must run on
' a connection before RequestEnvironmentData, because the request uses the SimObjectPosition ID.
' RequestWeatherObservation depends on no definition and can be called on its own with
' coordinates. Option Compare Text makes the error-message matching in the Catch blocks
' case-insensitive.
Option Compare Text
Public Class SimConnect_Environment
    Public Event sendData(ByVal value As String)
    ''' <summary>
    ''' Adds twenty-three variables to SimObjectPosition in a fixed order and binds them to
    ''' SimObjectPositionData. Field order, count and sizes in that structure must follow these
    ''' calls exactly, including the mix of FLOAT64, FLOAT32, INT32 and STRING32.
    ''' </summary>
    Friend Sub DefineEnvironmentData(ByVal sCon As Microsoft.FlightSimulator.SimConnect.SimConnect)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "PLANE LATITUDE", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "PLANE LONGITUDE", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        ' Altitudes in this layout are requested in meters, unlike the feet used for PLANE
        ' ALTITUDE in the base data's location layout. Code that reads both must not mix the two.
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "PLANE ALTITUDE", "meters", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "PLANE ALT ABOVE GROUND", "meters", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "PLANE PITCH DEGREES", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "PLANE BANK DEGREES", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "PLANE HEADING DEGREES TRUE", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "VERTICAL SPEED", "feet/minute", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "PLANE HEADING DEGREES MAGNETIC", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "AMBIENT WIND DIRECTION", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "GROUND VELOCITY", "Knots", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "GROUND ALTITUDE", "meters", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "AMBIENT WIND VELOCITY", "knots", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "SIMULATION TIME", "Seconds", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        ' Both string variables take Nothing for units and occupy 32-byte slots, which shifts the
        ' offset of every field after them.
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "EXTERNAL SYSTEM EVENT", Nothing, Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.STRING32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "ATC ID", Nothing, Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.STRING32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "SIMULATION RATE", "number", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "AMBIENT PRESSURE", "inHg", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "GEAR HANDLE POSITION", "bool", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "FLAPS HANDLE INDEX", "number", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "LIGHT LANDING ON", "bool", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "CAMERA STATE", "Enum", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.SimObjectPosition, "CAMERA SUBSTATE", "Enum", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        ' The registration comes after all AddToDataDefinition calls, so the structure covers the
        ' full variable list.
        sCon.RegisterDataDefineStruct(Of SimConnectStructs.SimObjectPositionData)(SimConnectEnums.DEFINITIONS.SimObjectPosition)
    End Sub

    ''' <summary>
    ''' Streams SimObjectPosition under REQUEST_ENVIRONMENT with the same period, interval and limit
    ''' as the other data requests.
    ''' </summary>
    Friend Sub RequestEnvironmentData(ByVal sCon As Microsoft.FlightSimulator.SimConnect.SimConnect)
        Try
            sCon.RequestDataOnSimObject(SimConnectEnums.DATA_REQUESTS.REQUEST_ENVIRONMENT, SimConnectEnums.DEFINITIONS.SimObjectPosition, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_OBJECT_ID_USER, Microsoft.FlightSimulator.SimConnect.SIMCONNECT_PERIOD.SECOND, Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 1, 0)
        Catch exSimConnect As Exception
            ' This handler raises no sendData event, so a matching failure here leaves listeners
            ' without a message. It clears only the local ByVal reference.
            If InStr(exSimConnect.Message, "The address is not valid or not accessible.") > 0 Then
                If Not (sCon Is Nothing) Then
                    sCon = Nothing
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Requests an interpolated weather observation at the given point under REQUEST_WEATHER. The
    ''' reply comes back asynchronously with that request ID.
    ''' </summary>
    Friend Sub RequestWeatherObservation(ByVal sCon As Microsoft.FlightSimulator.SimConnect.SimConnect, latitude As Single, longitude As Single, altitude As Single)
        Try
            ' A Single compared with Nothing is compared with 0, so an exact 0.0 for latitude or
            ' longitude skips the request. For example, a call at latitude 0.0 on the equator with
            ' longitude 10.5 sends nothing and raises no event. Altitude is not checked.
            If Not (latitude = Nothing) And Not (longitude = Nothing) Then
                sCon.WeatherRequestInterpolatedObservation(SimConnectEnums.DATA_REQUESTS.REQUEST_WEATHER, latitude, longitude, altitude)
                ' The event is raised only after the request call returns without throwing.
                RaiseEvent sendData("Requested weather")
            End If
        Catch exSimConnect As Exception
            ' Only exceptions containing this message text raise sendData. All others are caught
            ' and ignored.
            If InStr(exSimConnect.Message, "The address is not valid or not accessible.") > 0 Then
                RaiseEvent sendData("Simconnect error requesting comms")
                If Not (sCon Is Nothing) Then
                    sCon = Nothing
                End If
            End If
        End Try
    End Sub


End Class
