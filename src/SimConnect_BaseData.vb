' Registers two data layouts and a pause notification with a SimConnect session, and asks the
' simulator to stream aircraft state for the user's aircraft. DefineBaseData must run once on a
' connection before RequestBaseData, because the request refers to the AircraftState definition by
' its enum ID. Failures are reported to listeners through the sendData event as text. Option
' Compare Text makes the InStr check on the exception message case-insensitive.
Option Compare Text
Public Class SimConnect_BaseData
    Public Event sendData(ByVal value As String)

    ''' <summary>
    ''' Builds the AircraftState and LocationStuct definitions one variable at a time, binds each to
    ''' its structure, then maps the Pause event. SimConnect appends variables to a definition in
    ''' call order, so calling this twice on one connection would add duplicate entries.
    ''' </summary>
    Friend Sub DefineBaseData(ByVal sCon As Microsoft.FlightSimulator.SimConnect.SimConnect)
        ' SimConnect fills the registered structure field by field in the order and sizes given
        ' here. Any reordering, insertion or type change below must be mirrored in
        ' SimConnectStructs.AircraftStateData, or later fields will read shifted bytes.
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.AircraftState, "TITLE", "", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.STRING256, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.AircraftState, "VERTICAL SPEED", "feet/minute", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.AircraftState, "SIM ON GROUND", "bool", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.AircraftState, "SURFACE TYPE", "number", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.AircraftState, "SIMULATION RATE", "number", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.AircraftState, "EXTERNAL SYSTEM STATE", "Enum", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.AircraftState, "SIMULATION TIME", "Seconds", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.AircraftState, "ZULU TIME", "Seconds", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.AircraftState, "GROUND VELOCITY", "Knots", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.AircraftState, "GROUND ALTITUDE", "Meters", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.AircraftState, "ATC HEAVY", "Bool", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        ' String variables take no unit, so Nothing is passed, and STRING32 fixes a 32-byte slot
        ' in the returned block.
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.AircraftState, "EXTERNAL SYSTEM EVENT", Nothing, Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.STRING32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.RegisterDataDefineStruct(Of SimConnectStructs.AircraftStateData)(SimConnectEnums.DEFINITIONS.AircraftState)

        ' This definition is independent of AircraftState. VERTICAL SPEED appears again here as
        ' FLOAT64 rather than FLOAT32, so the two structures must declare that field with
        ' different sizes.
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocationStuct, "PLANE LATITUDE", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocationStuct, "PLANE LONGITUDE", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocationStuct, "PLANE ALTITUDE", "feet", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocationStuct, "PLANE HEADING DEGREES TRUE", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocationStuct, "VERTICAL SPEED", "feet/minute", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocationStuct, "PLANE PITCH DEGREES", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.LocationStuct, "PLANE BANK DEGREES", "degrees", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.RegisterDataDefineStruct(Of SimConnectStructs.LocationStruct)(SimConnectEnums.DEFINITIONS.LocationStuct)

        ' Binds the simulator's "Pause" event to the client ID EVENT_PAUSE_ON and adds it to
        ' GROUP3. False leaves the event unmaskable, and setting a priority on the group is what
        ' turns on delivery of its notifications to this client.
        sCon.MapClientEventToSimEvent(SimConnectEnums.EVENT_ID.EVENT_PAUSE_ON, "Pause")
        sCon.AddClientEventToNotificationGroup(SimConnectEnums.GROUP_ID.GROUP3, SimConnectEnums.EVENT_ID.EVENT_PAUSE_ON, False)
        sCon.SetNotificationGroupPriority(SimConnectEnums.GROUP_ID.GROUP3, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_GROUP_PRIORITY_STANDARD)
    End Sub

    ''' <summary>
    ''' Starts a repeating transfer of AircraftState under the REQUEST_GENERAL ID, so results arrive
    ''' later as data messages tagged with that ID rather than as a return value. Origin 0 starts at
    ''' once, interval 1 skips one period between sends (about every two seconds), and limit 0 sets
    ''' no end.
    ''' </summary>
    Friend Sub RequestBaseData(ByVal sCon As Microsoft.FlightSimulator.SimConnect.SimConnect)
        Try
            sCon.RequestDataOnSimObject(SimConnectEnums.DATA_REQUESTS.REQUEST_GENERAL, SimConnectEnums.DEFINITIONS.AircraftState, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_OBJECT_ID_USER, Microsoft.FlightSimulator.SimConnect.SIMCONNECT_PERIOD.SECOND, Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 1, 0)
        Catch exSimConnect As Exception
            ' Only an exception whose message contains this text is reported. Any other exception
            ' is caught and dropped without notice.
            If InStr(exSimConnect.Message, "The address is not valid or not accessible.") > 0 Then
                RaiseEvent sendData("Simconnect error requesting base data")
                If Not (sCon Is Nothing) Then
                    ' sCon is passed ByVal, so this clears only this method's copy of the
                    ' reference and leaves the caller's connection object as it was.
                    sCon = Nothing
                End If
            End If
        End Try
    End Sub
End Class
