' Stand-in for Npgsql 2's large-object API (NpgsqlTypes.LargeObjectManager and LargeObject), which no
' served Npgsql has: only the members SettingsNTT calls, handing on to Npgsql 4.1's NpgsqlLargeObjectManager.
Imports Npgsql

Namespace NpgsqlTypes

    Public Class LargeObjectManager
        Public Const READWRITE As Integer = &H60000
        Private manager As NpgsqlLargeObjectManager

        Public Sub New(ByVal connection As NpgsqlConnection)
            manager = New NpgsqlLargeObjectManager(connection)
        End Sub

        Public Function Open(ByVal oid As Integer, ByVal mode As Integer) As LargeObject
            Return New LargeObject(manager.OpenReadWrite(CUInt(oid)))
        End Function
    End Class

    Public Class LargeObject
        Private lostream As NpgsqlLargeObjectStream

        Friend Sub New(ByVal stream As NpgsqlLargeObjectStream)
            lostream = stream
        End Sub

        Public Function Size() As Integer
            Return CInt(lostream.Length)
        End Function

        ' Reads up to count bytes from the current position.
        Public Function Read(ByVal count As Integer) As Byte()
            Dim buffer(count - 1) As Byte
            Dim total As Integer = 0
            Dim got As Integer
            Do While total < count
                got = lostream.Read(buffer, total, count - total)
                If got = 0 Then Exit Do
                total += got
            Loop
            If total < count Then ReDim Preserve buffer(total - 1)
            Return buffer
        End Function

        Public Sub Close()
            lostream.Close()
        End Sub
    End Class

End Namespace
