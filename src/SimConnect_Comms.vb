' Defines the COM radio variables for a SimConnect session and asks the simulator to stream them
' for the user's aircraft. DefineCommsData must run before RequestCommsData on the same
' connection. Errors of one known kind are reported through sendData.
Option Compare Text
Public Class SimConnect_Comms
    Public Event sendData(ByVal value As String)
    ''' <summary>
    ''' The seven variables are added in order and bound to ComRadiosData, whose fields must match
    ''' this order and these data types one for one.
    ''' </summary>
    Friend Sub DefineCommsData(ByVal sCon As Microsoft.FlightSimulator.SimConnect.SimConnect)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.ComRadios, "COM ACTIVE FREQUENCY:1", "MHz (BCD16)", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.ComRadios, "COM STANDBY FREQUENCY:1", "MHz (BCD16)", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.FLOAT64, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.ComRadios, "COM RECEIVE:1", "Bool", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.ComRadios, "COM STANDBY", "Bool", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.ComRadios, "COM TRANSMIT:1", "Bool", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.ComRadios, "COM AVAILABLE:1", "bool", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.AddToDataDefinition(SimConnectEnums.DEFINITIONS.ComRadios, "COM RECEIVE ALL", "bool", Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATATYPE.INT32, 0.0, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_UNUSED)
        sCon.RegisterDataDefineStruct(Of SimConnectStructs.ComRadiosData)(SimConnectEnums.DEFINITIONS.ComRadios)
    End Sub

    ''' <summary>
    ''' Starts a repeating transfer under REQUEST_COMMS, with period SECOND, interval 1 and no
    ''' limit. The data then arrives as messages carrying that request ID.
    ''' </summary>
    Friend Sub RequestCommsData(ByVal sCon As Microsoft.FlightSimulator.SimConnect.SimConnect)
        Try
            sCon.RequestDataOnSimObject(SimConnectEnums.DATA_REQUESTS.REQUEST_COMMS, SimConnectEnums.DEFINITIONS.ComRadios, Microsoft.FlightSimulator.SimConnect.SimConnect.SIMCONNECT_OBJECT_ID_USER, Microsoft.FlightSimulator.SimConnect.SIMCONNECT_PERIOD.SECOND, Microsoft.FlightSimulator.SimConnect.SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 1, 0)
        Catch exSimConnect As Exception
            ' Exceptions whose message lacks this text are swallowed. Clearing sCon only affects
            ' the local ByVal copy.
            If InStr(exSimConnect.Message, "The address is not valid or not accessible.") > 0 Then
                RaiseEvent sendData("Simconnect error requesting comms")
                If Not (sCon Is Nothing) Then
                    sCon = Nothing
                End If
            End If
        End Try
    End Sub

End Class
