' Copies Active Directory search results into database tables over an ODBC connection, one result
' per call. Each of the three classes gets a SearchResult in oresult and an OdbcConnection in
' MyConnection, and the computer class also gets dnsdomain. The caller must set these before
' running the class's single process method. Attribute values become strings, with a missing value
' stored as an empty string, and are inserted through a parameterized INSERT. Each method waits
' while the connection reports Executing, then runs the command. Some errors are ignored or
' retried by their message text, and the rest go to showmessage.
Option Strict Off
Option Explicit On 
Imports System
Imports System.DirectoryServices
Imports System.Data
Imports System.Data.Odbc
Imports Npgsql
Imports System.Management
Imports System.Text

''' <summary>
''' Writes the user entry in oresult as one row of ad_users through MyConnection; the fields must be
''' set before process_users is called.
''' </summary>
<Serializable(), AttributeUsage(AttributeTargets.All, Inherited:=True, AllowMultiple:=False)> _
Public NotInheritable Class LDAP_Process_Users

    ''' <summary>
    ''' Directory search result to be stored; every attribute is read through its DirectoryEntry.
    ''' </summary>
    Public oresult As SearchResult
    ''' <summary>
    ''' Connection the INSERT runs on; it must be open when process_users executes the command.
    ''' </summary>
    Public MyConnection As OdbcConnection

    Public Sub process_users()

        Dim proxyemailaddress As String
        Dim allemailaddresses As String
        Dim objGivenname As String
        Dim objSurname As String
        Dim objCommonName As String
        Dim objdisplayname As String
        Dim objEmailAddress As String
        Dim objManagerAddress As String
        Dim objDepartment As String
        Dim objDistinguishedName As String
        Dim objmsexchhidefromaddresslists As String
        Dim objsamaccountname As String
        Dim sqlstring As String
        Dim MyCommand2 As New OdbcCommand

        allemailaddresses = Nothing

        For Each proxyemailaddress In oresult.GetDirectoryEntry().Properties("proxyAddresses")
            If proxyemailaddress.ToLower.IndexOf("smtp:") <> -1 Then
                proxyemailaddress = proxyemailaddress.Substring(proxyemailaddress.ToLower.IndexOf("smtp:") + 5)
                If allemailaddresses = Nothing Then
                    allemailaddresses = proxyemailaddress
                Else
                    allemailaddresses = allemailaddresses & " " & proxyemailaddress
                End If
            End If
        Next

        ' A user whose cn is empty gets no row, but the command is still disposed below.
        If Not (oresult.GetDirectoryEntry().Properties("cn").Value = "") Then
            ' Convert.ToString turns a missing attribute (Nothing) into an empty string, so absent
            ' attributes are stored as "" rather than NULL.
            objGivenname = Convert.ToString(oresult.GetDirectoryEntry().Properties("givenName").Value)
            objSurname = Convert.ToString(oresult.GetDirectoryEntry().Properties("sn").Value)
            objCommonName = Convert.ToString(oresult.GetDirectoryEntry().Properties("cn").Value)
            objdisplayname = Convert.ToString(oresult.GetDirectoryEntry().Properties("displayName").Value)
            objEmailAddress = Convert.ToString(oresult.GetDirectoryEntry().Properties("mail").Value)
            objManagerAddress = Convert.ToString(oresult.GetDirectoryEntry().Properties("manager").Value)
            objDepartment = Convert.ToString(oresult.GetDirectoryEntry().Properties("department").Value)
            objDistinguishedName = Convert.ToString(oresult.GetDirectoryEntry().Properties("distinguishedname").Value)
            objmsexchhidefromaddresslists = Convert.ToString(oresult.GetDirectoryEntry().Properties("msExchHideFromAddressLists").Value)
            objsamaccountname = Convert.ToString(oresult.GetDirectoryEntry().Properties("sAMAccountname").Value)

            ' ODBC binds "?" placeholders by position, so the parameters added below must stay in
            ' the same order as the column list, whatever names they are given.
            sqlstring = ("INSERT INTO ad_users (givenname,sn,cn,displayname,mail,manager,department,dn,msexchhidefromaddresslists,sAMAccountname) VALUES (?,?,?,?,?,?,?,?,?,?)")

            MyCommand2.Connection = MyConnection
            MyCommand2.CommandText = sqlstring
            ' The command object is new for this call, but clearing keeps the ten parameters the
            ' only ones bound.
            MyCommand2.Parameters.Clear()
            MyCommand2.Parameters.AddWithValue("givenname", objGivenname)
            MyCommand2.Parameters.AddWithValue("sn", objSurname)
            MyCommand2.Parameters.AddWithValue("cn", objCommonName)
            MyCommand2.Parameters.AddWithValue("displayname", objdisplayname)
            MyCommand2.Parameters.AddWithValue("mail", objEmailAddress)
            MyCommand2.Parameters.AddWithValue("manager", objManagerAddress)
            MyCommand2.Parameters.AddWithValue("department", objDepartment)
            MyCommand2.Parameters.AddWithValue("dn", objDistinguishedName)
            MyCommand2.Parameters.AddWithValue("msexchhidefromaddresslists", objmsexchhidefromaddresslists)
            MyCommand2.Parameters.AddWithValue("sAMAccountname", objsamaccountname)

            ' Spins without sleeping until the shared connection stops reporting Executing, so
            ' this INSERT does not start while another command is still running on it.
            While MyConnection.State = ConnectionState.Executing
            End While

            Try
                MyCommand2.ExecuteNonQuery()
            Catch ex As Exception
                ' Errors whose message mentions "executing" are dropped silently, so that row is
                ' lost without notice; all other errors go to showmessage.
                If (ex.Message.ToLower.IndexOf("executing") = -1) Then
                    showmessage(ex.Message)
                End If
            End Try
        End If

        MyCommand2.Dispose()
        MyCommand2 = Nothing

    End Sub

End Class

''' <summary>
''' Writes one emailaddresses2 row for each SMTP proxy address of the entry in oresult, repeating
''' the entry's other attributes on every row.
''' </summary>
<Serializable(), AttributeUsage(AttributeTargets.All, Inherited:=True, AllowMultiple:=False)> _
Public NotInheritable Class LDAP_Process_Emails

    Public oresult As SearchResult
    Public MyConnection As OdbcConnection

    Public Sub process_emails()
        Dim email As String
        Dim objectProperty As Object
        Dim objCommonName As String
        Dim objdisplayname As String
        Dim dn As String
        Dim objmsexchhidefromaddresslists As String
        Dim objSurname As String
        Dim objDistinguishedName As String
        Dim objGivenname As String
        Dim folderpathname As String
        Dim objectClass As String
        Dim objectClass2 As String
        Dim sqlstring As String
        Dim MyCommand2 As New OdbcCommand

        ' If proxyAddresses cannot be read, the method returns at once and inserts nothing.
        Try
            objectProperty = oresult.GetDirectoryEntry().Properties("proxyAddresses")
        Catch
            Exit Sub
        End Try

        ' Any exception other than an OdbcException from the insert leaves the loop, so later
        ' addresses of this entry are not stored, and it is reported with a prefix.
        Try

            For Each email In objectProperty
                ' The match ignores case, and the address is the text after the first "smtp:". For
                ' "SMTP:" at index 0, Substring(5) keeps everything after the prefix. Entries
                ' without the marker produce no row.
                If email.ToLower.IndexOf("smtp:") <> -1 Then
                    email = email.Substring(email.ToLower.IndexOf("smtp:") + 5)
                    objectClass2 = ""
                    ' Only the last value enumerated from objectClass is kept, so a multi-valued
                    ' class list is stored as a single value.
                    For Each objectClass In oresult.GetDirectoryEntry().Properties("objectClass").Value
                        objectClass2 = Convert.ToString(objectClass)
                    Next
                    ' Fields are reset for every address, so a failed read below leaves "" instead
                    ' of a value from an earlier pass.
                    objGivenname = ""
                    objSurname = ""
                    objCommonName = ""
                    objdisplayname = ""
                    objDistinguishedName = ""
                    dn = ""
                    folderpathname = ""
                    objmsexchhidefromaddresslists = ""

                    ' Each attribute is read in its own Try, so one unreadable attribute does not
                    ' stop the row from being inserted.
                    Try
                        objGivenname = Convert.ToString(oresult.GetDirectoryEntry().Properties("givenName").Value)
                    Catch ex As Exception

                    End Try

                    Try
                        objSurname = Convert.ToString(oresult.GetDirectoryEntry().Properties("sn").Value)
                    Catch ex As Exception

                    End Try

                    Try
                        objCommonName = Convert.ToString(oresult.GetDirectoryEntry().Properties("cn").Value)
                    Catch ex As Exception

                    End Try

                    Try
                        objdisplayname = Convert.ToString(oresult.GetDirectoryEntry().Properties("displayName").Value)
                    Catch ex As Exception

                    End Try

                    Try
                        objDistinguishedName = Convert.ToString(oresult.GetDirectoryEntry().Properties("distinguishedname").Value)
                    Catch ex As Exception

                    End Try

                    Try
                        dn = Convert.ToString(oresult.GetDirectoryEntry().Properties("dn").Value)
                    Catch ex As Exception

                    End Try

                    Try
                        folderpathname = Convert.ToString(oresult.GetDirectoryEntry().Properties("folderPathname").Value)
                    Catch ex As Exception

                    End Try

                    Try
                        objmsexchhidefromaddresslists = Convert.ToString(oresult.GetDirectoryEntry().Properties("msExchHideFromAddressLists").Value)
                    Catch ex As Exception

                    End Try

                    ' Column order here must match the order of the AddWithValue calls, because
                    ' ODBC binds by position.
                    sqlstring = ("INSERT INTO emailaddresses2 (objectclass2,distinguishedname2,givenname2,sn2,cn2,displayname2,dn2,msexchhidefromaddresslists2,folderpathname2,emailaddress2) VALUES (?,?,?,?,?,?,?,?,?,?)")

                    MyCommand2.Connection = MyConnection
                    MyCommand2.CommandText = sqlstring
                    MyCommand2.Parameters.Clear()
                    MyCommand2.Parameters.AddWithValue("objectclass2", objectClass2)
                    MyCommand2.Parameters.AddWithValue("distinguishedname2", objDistinguishedName)
                    MyCommand2.Parameters.AddWithValue("givenname2", objGivenname)
                    MyCommand2.Parameters.AddWithValue("sn2", objSurname)
                    MyCommand2.Parameters.AddWithValue("cn2", objCommonName)
                    MyCommand2.Parameters.AddWithValue("displayname2", objdisplayname)
                    MyCommand2.Parameters.AddWithValue("dn2", dn)
                    MyCommand2.Parameters.AddWithValue("msexchhidefromaddresslists2", objmsexchhidefromaddresslists)
                    MyCommand2.Parameters.AddWithValue("folderpathname2", folderpathname)
                    MyCommand2.Parameters.AddWithValue("emailaddress2", email)

fix:
                    ' Jump target for the retry below; the connection wait runs again before each
                    ' new attempt.
                    While MyConnection.State = ConnectionState.Executing
                    End While

                    Try
                        MyCommand2.ExecuteNonQuery()
                    Catch ex As OdbcException
                        ' Retries only when the message contains both "executing" and "busy" and
                        ' does not contain "duplicate". Any other OdbcException, such as a
                        ' duplicate-key error, is shown and the loop moves to the next address. A
                        ' message that keeps matching retries with no limit.
                        If Not ex.Message.ToLower.IndexOf("executing") = -1 And ex.Message.ToLower.IndexOf("duplicate") = -1 And Not ex.Message.ToLower.IndexOf("busy") = -1 Then
                            GoTo fix
                        End If
                        showmessage(ex.Message)
                    End Try
                End If
            Next
        Catch ex As Exception
            showmessage("Error during LDAP email processing: " & ex.Message)
        End Try

        ' MyCommand2 is created at declaration, so it is still set here even after the outer
        ' Catch.
        If Not MyCommand2 Is Nothing Then
            MyCommand2.Dispose()
        End If
        MyCommand2 = Nothing

    End Sub

End Class

''' <summary>
''' Writes the computer entry in oresult as one ad_computers row, filling in the DNS host name when
''' the directory lacks a usable one.
''' </summary>
<Serializable(), AttributeUsage(AttributeTargets.All, Inherited:=True, AllowMultiple:=False)> _
Public NotInheritable Class LDAP_Process_Comps

    Public oresult As SearchResult
    Public MyConnection As OdbcConnection
    ''' <summary>
    ''' Domain in distinguished-name form, such as "DC=ad,DC=local", used only to build a fallback
    ''' host name.
    ''' </summary>
    Public dnsdomain As String

    Public Sub process_comps()
        Dim sqlstring As String = ""
        Dim MyCommand2 As New OdbcCommand
        Dim compname As String = ""
        Dim dnshostname As String = ""
        Dim dnssuffix As String = ""
        Dim objGUIDstring As String = ""
        Dim serial As Long
        Dim OS As String = ""
        Dim OSServicePack As String = ""
        Dim USNCreated As String = ""

        ' Each read is wrapped separately, so a failure leaves that value as "" and the remaining
        ' reads still run.
        Try
            compname = Convert.ToString(oresult.GetDirectoryEntry().Properties("name").Value)
        Catch ex As Exception
        End Try

        Try
            dnshostname = Convert.ToString(oresult.GetDirectoryEntry().Properties("dNSHostName").Value)
        Catch ex As Exception
        End Try

        Try
            OS = Convert.ToString(oresult.GetDirectoryEntry().Properties("operatingSystem").Value)
        Catch ex As Exception
        End Try

        Try
            OSServicePack = Convert.ToString(oresult.GetDirectoryEntry().Properties("operatingSystemServicePack").Value)
        Catch ex As Exception
        End Try

        ' When dNSHostName is missing or empty, the host name is built from the name attribute.
        ' For example, dnsdomain "DC=ad,DC=local" becomes "dc=ad.local" and then "ad.local", and
        ' name "PC01" gives "pc01.ad.local".
        If dnshostname = Nothing Or dnshostname = "" Then
            dnssuffix = dnsdomain.ToLower.Replace(",dc=", ".")
            dnssuffix = dnssuffix.Replace("dc=", "")
            dnshostname = compname.ToLower & "." & dnssuffix
        Else
            ' A value of one character is treated as unusable and replaced the same way.
            If dnshostname.Length < 2 Then
                dnssuffix = dnsdomain.ToLower.Replace(",dc=", ".")
                dnssuffix = dnssuffix.Replace("dc=", "")
                dnshostname = compname.ToLower & "." & dnssuffix
            End If

        End If

        ' If objectGUID is absent or not a byte array, the conversion throws and objectGUID is
        ' stored as "".
        Try
            Dim objGUID As Byte()
            objGUID = oresult.GetDirectoryEntry().Properties("objectGUID").Value
            objGUIDstring = ConvertToOctetString(objGUID)
        Catch ex As Exception
        End Try

        Try

            ' uSNCreated is a large integer split into two 32-bit halves, so the value is
            ' HighPart * 2^32 + LowPart, with LowPart read as unsigned. For example, HighPart 1
            ' and LowPart 5 give 4294967301. If the read fails, USNCreated stays "".
            serial = CLng(oresult.GetDirectoryEntry().Properties("uSNCreated")(0).HighPart * 4294967296 + (oresult.GetDirectoryEntry().Properties("uSNCreated")(0).LowPart And &HFFFFFFFFL))
            USNCreated = Convert.ToString((serial))
        Catch ex As Exception
        End Try

        Try

            sqlstring = "INSERT INTO ad_computers (name,dNSHostName,operatingSystem,operatingSystemServicePack,USNCreated,objectGUID) VALUES (?,?,?,?,?,?)"

        Catch ex As Exception
            showmessage("Error during LDAP poll for AD Computer Accounts: " & ex.Message)
        End Try

        ' The insert runs even when the attribute reads above failed, so a row may hold only empty
        ' strings.
        MyCommand2.Connection = MyConnection
        MyCommand2.CommandText = sqlstring
        MyCommand2.Parameters.Clear()
        MyCommand2.Parameters.AddWithValue("name", compname)
        MyCommand2.Parameters.AddWithValue("dNSHostName", dnshostname)
        MyCommand2.Parameters.AddWithValue("operatingSystem", OS)
        MyCommand2.Parameters.AddWithValue("operatingSystemServicePack", OSServicePack)
        MyCommand2.Parameters.AddWithValue("USNCreated", USNCreated)
        MyCommand2.Parameters.AddWithValue("objectGUID", objGUIDstring)

fix:
        ' Busy-wait until the connection leaves the Executing state, then attempt the insert; the
        ' retry below returns here.
        While MyConnection.State = ConnectionState.Executing
        End While

        Try
            MyCommand2.ExecuteNonQuery()
        Catch ex As Exception
            ' Same rule as the e-mail insert: retry only if the message has "executing" and "busy"
            ' but not "duplicate". Every other error is shown once and the row is skipped.
            If Not ex.Message.ToLower.IndexOf("executing") = -1 And ex.Message.ToLower.IndexOf("duplicate") = -1 And Not ex.Message.ToLower.IndexOf("busy") = -1 Then
                GoTo fix
            End If
            showmessage(ex.Message)
        End Try

        MyCommand2.Dispose()
        MyCommand2 = Nothing

    End Sub

    ''' <summary>
    ''' Renders bytes as lowercase hex, two digits per byte in array order. Bytes 0x0A and 0xFF give
    ''' "0aff", and a 16-byte GUID gives 32 characters. A Nothing array throws, and the caller
    ''' catches that.
    ''' </summary>
    Private Function ConvertToOctetString(ByVal value As Byte()) As String
        Dim octetString As New StringBuilder((value.GetUpperBound(0) + 1) * 2)
        For counter As Integer = 0 To value.GetUpperBound(0)
            octetString.Append(value(counter).ToString("x2"))
        Next
        Return octetString.ToString
    End Function

End Class
