' Stand-in for the SimConnect client's received-message classes: only the fields that MelteVik reads.

Public Class SIMCONNECT_RECV
End Class

Public Class SIMCONNECT_RECV_OPEN
    Inherits SIMCONNECT_RECV
End Class

Public Class SIMCONNECT_RECV_EXCEPTION
    Inherits SIMCONNECT_RECV
    Public dwException As UInteger
End Class

Public Class SIMCONNECT_RECV_EVENT
    Inherits SIMCONNECT_RECV
    Public uEventID As UInteger
    Public dwData As UInteger
End Class

Public Class SIMCONNECT_RECV_EVENT_FILENAME
    Inherits SIMCONNECT_RECV_EVENT
    Public szFileName As String
End Class

''' <summary>
''' Unlike the managed SimConnect class, this stub has no dwObjectID, dwDefineID or entry-count
''' fields, only the request ID and the data.
''' </summary>
Public Class SIMCONNECT_RECV_SIMOBJECT_DATA
    Inherits SIMCONNECT_RECV
    Public dwRequestID As UInteger
    Public dwData As Object()
End Class

Public Class SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE
    Inherits SIMCONNECT_RECV_SIMOBJECT_DATA
End Class

Public Class SIMCONNECT_RECV_WEATHER_OBSERVATION
    Inherits SIMCONNECT_RECV
    Public dwRequestID As UInteger
    Public szMetar As String
End Class

''' <summary>rgbData holds 64 rows, each a Byte(63) array.</summary>
Public Class SIMCONNECT_RECV_CLOUD_STATE
    Inherits SIMCONNECT_RECV
    Public dwRequestID As UInteger
    Public rgbData As Object()
End Class

Public Class SIMCONNECT_RECV_ASSIGNED_OBJECT_ID
    Inherits SIMCONNECT_RECV
    Public dwRequestID As UInteger
    Public dwObjectID As UInteger
End Class
