''' <summary>
''' Stores two command texts and one error text as independent read-write values with no checks; an
''' unset value reads back as Nothing.
''' </summary>
Public Class MySQLCommandDefinition
    ''' <summary>
    ''' Fields lacking an As clause are typed Object; each String property converts on read.
    ''' </summary>
    Private _commandtext1
    Private _errortext1
    Private _commandtext2

    Public Property CommandText1() As String
        Get
            Return _commandtext1
        End Get
        Set(ByVal Value As String)
            _commandtext1 = Value
        End Set
    End Property
    Public Property ErrorText1() As String
        Get
            Return _errortext1
        End Get
        Set(ByVal Value As String)
            _errortext1 = Value
        End Set
    End Property
    Public Property CommandText2() As String
        Get
            Return _commandtext2
        End Get
        Set(ByVal Value As String)
            _commandtext2 = Value
        End Set
    End Property
End Class
