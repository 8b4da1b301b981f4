Imports System
Imports System.Data.Odbc
Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Convert
Imports System.Net.Dns


<Serializable(), _
AttributeUsage( _
    AttributeTargets.All, _
    Inherited:=True, _
    AllowMultiple:=False)> _
Partial Public NotInheritable Class ldapquery
    Inherits Object

    ''' <summary>
    ''' Millisecond tick counter that Pause polls to measure elapsed time.
    ''' </summary>
    Private Declare Function GetTickCount Lib "kernel32" () As Long

    Public ldapServerName As String = ""
    Public ldapdomain As String = ""
    Public ldapusername As String = ""
    Public ldappassword As String = ""


    ''' <summary>
    ''' Each Safe wrapper runs its matching query and hands any exception's message to showmessage
    ''' instead of letting it propagate to the caller.
    ''' </summary>
    Sub GetAllUsersSafe()

        Try

            GetAllUsers()

        Catch ex As Exception

            showmessage(ex.Message)

        End Try

    End Sub

    Sub GetAllComputersSafe()

        Try

            GetAllComputers()

        Catch ex As Exception

            showmessage(ex.Message)

        End Try

    End Sub

    Sub GetAllEmailsSafe()

        Try

            GetAllEmails()

        Catch ex As Exception

            showmessage(ex.Message)

        End Try

    End Sub

    Private Function ConvertToOctetString(ByVal value As Byte()) As String
        ' Two hex characters are reserved per byte, and each byte is written as lowercase hex, so
        ' bytes 0x0A, 0xFF give "0aff"; an empty array has upper bound -1, so the loop is skipped
        ' and "" is returned.
        Dim stringBuilder As StringBuilder = New StringBuilder((value.GetUpperBound(0) + 1) * 2)
        For i As Integer = 0 To value.GetUpperBound(0)
            stringBuilder.Append(value(i).ToString("x2"))
        Next
        Return stringBuilder.ToString()
    End Function
    Sub Pause(ByVal Seconds As Single)
        Dim Duration As Long = CLng(Seconds * 1000)
        Dim StartTime As Long = GetTickCount()
        Dim CurrentTime As Long = GetTickCount()
        ' Busy-waits; masking the difference keeps elapsed time correct across a counter wrap,
        ' e.g. start 4294967290 and current 5 give 11 ms.
        Do Until ((CurrentTime - StartTime) And &HFFFFFFFFL) >= Duration
            'loop to keep the pause going
            CurrentTime = GetTickCount()
        Loop
    End Sub   ' Pause
    ''' <summary>
    ''' Returns "" when the bind and search succeed, otherwise the exception message, so callers
    ''' test for an empty result.
    ''' </summary>
    Function test_ldapcredentials(ByVal testservername, ByVal testdomainname, ByVal testusername, ByVal testpassword) As String

        Dim mystring As String = ""
        Dim oRoot As DirectoryEntry = Nothing
        Dim oSearcher As DirectorySearcher = Nothing

        Dim SearchResults As SearchResultCollection = Nothing

        Try
            oRoot = New DirectoryEntry("LDAP://" & testservername & "/" & testdomainname, testusername, testpassword)
            oSearcher = New DirectorySearcher(oRoot)
            oSearcher.PropertiesToLoad.Add("givenName")
            oSearcher.PropertyNamesOnly = True
            oSearcher.CacheResults = True

            oSearcher.Filter = "(&(objectCategory=person)(objectClass=user))"
            ' Replaces the first filter: enabled accounts (userAccountControl bit 2 clear), not
            ' hidden from address lists, having a mail value.
            oSearcher.Filter = "(&(objectCategory=person)(objectClass=user)(!useraccountcontrol:1.2.840.113556.1.4.803:=2)(!msExchHideFromAddressLists=TRUE)(mail=*))"

            ' The search is where the supplied credentials are first used, so a bad login surfaces
            ' here.
            SearchResults = oSearcher.FindAll()

        Catch ex As Exception

            mystring = ex.Message
            If oSearcher IsNot Nothing Then oSearcher.Dispose()
            If oRoot IsNot Nothing Then oRoot.Dispose()
            Return mystring

        End Try

        ' Cleanup errors are ignored so they cannot turn a successful test into a failure.
        Try

            SearchResults.Dispose()
            SearchResults = Nothing

            oSearcher.Dispose()
            oSearcher = Nothing

            oRoot.Close()
            oRoot.Dispose()
            oRoot = Nothing

        Catch ex As Exception

        End Try

        mystring = ""
        Return mystring
    End Function

End Class
