Imports System.Data.Odbc

Partial Public NotInheritable Class SyncEngineClass

    ' Polls every directory of table ldap: users into ad_users, e-mail addresses into emailaddresses2
    ' (then merged), or else computers into ad_computers.
    Private Sub sync_ldap(ByVal users As Boolean, ByVal emails As Boolean)
        Dim myconnection As New OdbcConnection(MyConString)
        Dim mycommand As New OdbcCommand
        Dim myreader As OdbcDataReader
        Dim decryptpassword As New LicenseCrypt(pass2)
        Dim myldap As ldapquery
        Dim ldaplist As New ArrayList

        Try
            myconnection.Open()
        Catch OdbcExcp As OdbcException
            showmessage(OdbcExcp.Message)
            Exit Sub
        End Try

        mycommand.Connection = myconnection
        Try
            If users Then
                mycommand.CommandText = "DELETE FROM ad_users"
                mycommand.ExecuteNonQuery()
            End If
            If emails Then
                mycommand.CommandText = "DELETE FROM emailaddresses2"
                mycommand.ExecuteNonQuery()
            End If
            If Not users And Not emails Then
                mycommand.CommandText = "DELETE FROM ad_computers"
                mycommand.ExecuteNonQuery()
            End If
            mycommand.CommandText = "SELECT servername,domainname,username,password FROM ldap"
            myreader = mycommand.ExecuteReader
            While myreader.Read
                myldap = New ldapquery
                myldap.ldapServerName = Convert.ToString(myreader.GetValue(0))
                myldap.ldapdomain = Convert.ToString(myreader.GetValue(1))
                myldap.ldapusername = Convert.ToString(myreader.GetValue(2))
                myldap.ldappassword = Convert.ToString(myreader.GetValue(3))
                Try
                    myldap.ldappassword = decryptpassword.DoDecoding(myldap.ldappassword)
                Catch e As Exception
                End Try
                ldaplist.Add(myldap)
            End While
            myreader.Close()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try
        myconnection.Close()

        For Each myldap In ldaplist
            If users Then
                myldap.GetAllUsersSafe()
            End If
            If emails Then
                myldap.GetAllEmailsSafe()
            End If
            If Not users And Not emails Then
                myldap.GetAllComputersSafe()
            End If
        Next
        If emails Then
            merge_ad_emails()
        End If
    End Sub

End Class
