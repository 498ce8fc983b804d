' Handles data about the user's aircraft and the aircraft around it. RegisterDataDefinitions
' builds the LocalAircraftConfig definition, which maps onto
' SimConnectStructs.AircraftConfiguration, and adds three separate one-variable rotation
' definitions. RequestAircraftData then asks for LocalAircraftConfig data from every aircraft
' within a radius. The definition has to be registered on the same connection before the request
' that names it. If the request fails because an assembly could not be loaded, the failure is
' reported through sendData as a message to the user.
Imports System



Imports Microsoft.FlightSimulator.SimConnect


Public Class SimConnect_OtherAircraft

    ''' <summary>
    ''' SimConnect packs the variables in the order they are added here. That order and each data
    ''' type must match the field layout of the struct registered at the end, or every field after
    ''' the first mismatch is read wrongly.
    ''' </summary>
    Friend Sub RegisterDataDefinitions(ByVal fsx_simconnect As SimConnect)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocalAircraftConfig, "PLANE LATITUDE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocalAircraftConfig, "PLANE LONGITUDE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocalAircraftConfig, "PLANE HEADING DEGREES TRUE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocalAircraftConfig, "GROUND ALTITUDE", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocalAircraftConfig, "PLANE ALTITUDE", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        ' With INT32 and "bool" units, the variable arrives as an integer flag rather than a
        ' floating-point value.
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocalAircraftConfig, "SIM ON GROUND", "bool", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocalAircraftConfig, "TOTAL WEIGHT", "pounds", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocalAircraftConfig, "WING SPAN", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        ' The three ATC strings are fixed 32-character fields and have no units, which is why
        ' Nothing is passed for the unit name.
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocalAircraftConfig, "ATC ID", Nothing, SIMCONNECT_DATATYPE.STRING32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocalAircraftConfig, "ATC TYPE", Nothing, SIMCONNECT_DATATYPE.STRING32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocalAircraftConfig, "ATC MODEL", Nothing, SIMCONNECT_DATATYPE.STRING32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        ' This is the only FLOAT32 entry, so the matching struct field must be a 4-byte Single,
        ' not a Double.
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocalAircraftConfig, "GROUND VELOCITY", "knots", SIMCONNECT_DATATYPE.FLOAT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocalAircraftConfig, "ENGINE TYPE", "number", SIMCONNECT_DATATYPE.INT32, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        ' Binds the definition to the struct type so that received data can be converted into it.
        ' This call comes after the last variable is added.
        fsx_simconnect.RegisterDataDefineStruct(Of SimConnectStructs.AircraftConfiguration)(SimConnectEnums.DEFINITIONS.LocalAircraftConfig)
        ' Each rotation axis gets its own definition ID holding one FLOAT64 value, and no struct
        ' is registered for them in this method.
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.RotationX, "ROTATION VELOCITY BODY X", "radians per second", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.RotationY, "ROTATION VELOCITY BODY Y", "radians per second", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
        fsx_simconnect.AddToDataDefinition(SimConnectEnums.DEFINITIONS.RotationZ, "ROTATION VELOCITY BODY Z", "radians per second", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, SimConnect.SIMCONNECT_UNUSED)
    End Sub

    ''' <summary>
    ''' Sends one request for data on all aircraft. Replies arrive later, tagged REQUEST_AIRCRAFT,
    ''' and are read elsewhere.
    ''' </summary>
    Friend Sub RequestAircraftData(ByVal fsx_simconnect As SimConnect)




        Try
            ' 50000 is the radius in metres. Every aircraft within it of the user aircraft
            ' returns data tagged REQUEST_AIRCRAFT.
            fsx_simconnect.RequestDataOnSimObjectType(SimConnectEnums.DATA_REQUESTS.REQUEST_AIRCRAFT, SimConnectEnums.DEFINITIONS.LocalAircraftConfig, 50000, SIMCONNECT_SIMOBJECT_TYPE.AIRCRAFT)
        Catch ex As Exception
            ' The case-insensitive match catches any exception whose message contains "assembly".
            ' Any other exception is caught and produces no message.
            If InStr(ex.Message, "assembly", CompareMethod.Text) > 0 Then

                RaiseEvent sendData("Please delete your ""SimConnect.dll"" file and restart the application")
                If fsx_simconnect IsNot Nothing Then
                    fsx_simconnect = Nothing
                End If
                Return
            End If
        End Try


    End Sub

  
    ''' <summary>
    ''' Sends text for the user. In this class it is raised only when the aircraft request fails
    ''' with an assembly-related error.
    ''' </summary>
    Event sendData(ByVal value As String)


End Class
