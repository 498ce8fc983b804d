' Declares two SimConnect data definitions on a connection the caller supplies, then subscribes to
' both for the user aircraft. One definition holds radio-navigation values and altitude, the other
' holds flight-control deflections. RegisterDataDefinitions must run before RequestInstrumentData,
' because the requests refer to the definition IDs it fills. Status and access-denied messages
' leave through the sendData event as plain strings.
Imports Microsoft.FlightSimulator.SimConnect
Public Class SimConnect_Instruments
    ''' <summary>
    ''' Carries readable status text and is raised only from RequestInstrumentData.
    ''' </summary>
    Public Event sendData(ByVal value As String)
    Friend Sub RegisterDataDefinitions(ByVal simConnection As SimConnect)
        ' Fields are appended in call order. That order and each data type (FLOAT32 is 4 bytes,
        ' FLOAT64 is 8, INT32 is 4) must match the field layout of FlightDynamicsData, or values
        ' are unpacked into the wrong fields.
        simConnection.AddToDataDefinition(SimConnectEnums.DEFINITIONS.FlightDynamics, "ADF RADIAL:1", "degrees", SIMCONNECT_DATATYPE.FLOAT32, Nothing, SimConnect.SIMCONNECT_UNUSED)
        simConnection.AddToDataDefinition(SimConnectEnums.DEFINITIONS.FlightDynamics, "NAV OBS:1", "degrees", SIMCONNECT_DATATYPE.FLOAT32, Nothing, SimConnect.SIMCONNECT_UNUSED)
        simConnection.AddToDataDefinition(SimConnectEnums.DEFINITIONS.FlightDynamics, "NAV OBS:2", "degrees", SIMCONNECT_DATATYPE.FLOAT32, Nothing, SimConnect.SIMCONNECT_UNUSED)
        simConnection.AddToDataDefinition(SimConnectEnums.DEFINITIONS.FlightDynamics, "INDICATED ALTITUDE", "feet", SIMCONNECT_DATATYPE.FLOAT64, Nothing, SimConnect.SIMCONNECT_UNUSED)
        ' Unlike the OBS and radial values above, this bearing is requested in radians.
        simConnection.AddToDataDefinition(SimConnectEnums.DEFINITIONS.FlightDynamics, "NAV RELATIVE BEARING TO STATION:2", "radians", SIMCONNECT_DATATYPE.FLOAT32, Nothing, SimConnect.SIMCONNECT_UNUSED)
        ' These bool simvars arrive as 32-bit integers, where nonzero means true.
        simConnection.AddToDataDefinition(SimConnectEnums.DEFINITIONS.FlightDynamics, "Nav Has Nav:2", "bool", SIMCONNECT_DATATYPE.INT32, Nothing, SimConnect.SIMCONNECT_UNUSED)
        simConnection.AddToDataDefinition(SimConnectEnums.DEFINITIONS.FlightDynamics, "NAV HAS DME:2", "bool", SIMCONNECT_DATATYPE.INT32, Nothing, SimConnect.SIMCONNECT_UNUSED)
        simConnection.AddToDataDefinition(SimConnectEnums.DEFINITIONS.FlightDynamics, "NAV HAS LOCALIZER:2", "bool", SIMCONNECT_DATATYPE.INT32, Nothing, SimConnect.SIMCONNECT_UNUSED)
        simConnection.AddToDataDefinition(SimConnectEnums.DEFINITIONS.FlightDynamics, "NAV HAS GLIDE_SLOPE:2", "bool", SIMCONNECT_DATATYPE.INT32, Nothing, SimConnect.SIMCONNECT_UNUSED)
        ' Binds the definition to the struct after all of its fields are added.
        simConnection.RegisterDataDefineStruct(Of SimConnectStructs.FlightDynamicsData)(SimConnectEnums.DEFINITIONS.FlightDynamics)

        ' The second definition follows the same ordering rule, with all four deflections as
        ' 64-bit values in radians.
        simConnection.AddToDataDefinition(SimConnectEnums.DEFINITIONS.ControlDeflection, "AILERON RIGHT DEFLECTION", "radians", SIMCONNECT_DATATYPE.FLOAT64, Nothing, SimConnect.SIMCONNECT_UNUSED)
        simConnection.AddToDataDefinition(SimConnectEnums.DEFINITIONS.ControlDeflection, "AILERON LEFT DEFLECTION", "radians", SIMCONNECT_DATATYPE.FLOAT64, Nothing, SimConnect.SIMCONNECT_UNUSED)
        simConnection.AddToDataDefinition(SimConnectEnums.DEFINITIONS.ControlDeflection, "RUDDER DEFLECTION", "radians", SIMCONNECT_DATATYPE.FLOAT64, Nothing, SimConnect.SIMCONNECT_UNUSED)
        simConnection.AddToDataDefinition(SimConnectEnums.DEFINITIONS.ControlDeflection, "ELEVATOR DEFLECTION", "radians", SIMCONNECT_DATATYPE.FLOAT64, Nothing, SimConnect.SIMCONNECT_UNUSED)
        simConnection.RegisterDataDefineStruct(Of SimConnectStructs.ControlDeflectionData)(SimConnectEnums.DEFINITIONS.ControlDeflection)
    End Sub

    Friend Sub RequestInstrumentData(ByVal simConnection As SimConnect)

        Try
            ' Instruments are sent on a per-second period and controls on a per-frame period. A
            ' limit of 0 keeps both requests running, and the interval arguments thin the sends.
            simConnection.RequestDataOnSimObject(SimConnectEnums.DATA_REQUESTS.REQUEST_INSTRUMENTS, SimConnectEnums.DEFINITIONS.FlightDynamics, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 1, 0)
            simConnection.RequestDataOnSimObject(SimConnectEnums.DATA_REQUESTS.REQUEST_CONTROLS, SimConnectEnums.DEFINITIONS.ControlDeflection, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SIM_FRAME, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 10, 0)
            RaiseEvent sendData("Sim instruments connected")

        Catch e As Exception
            ' Only the access-denied case is reported, and any other exception ends the method
            ' without raising an event.
            If InStr(e.Message, "User denied entry", CompareMethod.Text) > 0 Then
                RaiseEvent sendData("Error: SimConnect access denied. Please allow FSUIPC(MSFS) to access SimConnect when prompted.")
                If Not simConnection Is Nothing Then
                    simConnection = Nothing
                End If
            End If
        End Try
    End Sub
End Class
