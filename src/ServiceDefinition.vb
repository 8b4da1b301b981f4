''' <summary>
''' Pairs a service name with a status text as two independent read-write values; neither is
''' checked, and an unset one reads back as Nothing.
''' </summary>
Public Class ServiceDefinition
    Private _servicename
    Private _servicestatus

    Public Property ServiceName() As String
        Get
            Return _servicename
        End Get
        Set(ByVal Value As String)
            _servicename = Value
        End Set
    End Property
    Public Property ServiceStatus() As String
        Get
            Return _servicestatus
        End Get
        Set(ByVal Value As String)
            _servicestatus = Value
        End Set
    End Property
End Class
