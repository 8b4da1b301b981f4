Imports System
Imports System.Data
Imports System.IO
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
Partial Public NotInheritable Class LDAP_User_Logon

	Public galdapServerName As String
	Public galddomain As String
	Public galdusername As String
	Public galdpassword As String

	Sub GetAllLastLogonSafe()


		Try

			GetAllLastLogon()


		Catch ex As Exception

			showmessage(ex.Message)

		End Try

	End Sub

	Sub GetLastLogonSafe()


		Try

			GetLastLogon()

		Catch ex As Exception

			showmessage(ex.Message)

		End Try

	End Sub

	Private Sub GetLastLogon()

		Dim ldapServerName As String = galdapServerName
		Dim ldapdomain As String = galddomain
		Dim ldapusername As String = galdusername
		Dim ldappassword As String = galdpassword

		Dim Findusercommand As OdbcCommand
		Dim Mydbconnection As New OdbcConnection(MyConString)
		Dim SQLcmdstr As String
		Dim glastname As String
		Dim gfirstname As String
		Dim gcommonname As String
		Dim gdisplayname As String
		Dim gdistinguishedname As String
		Dim gLastLogon As Int64
		Dim gLastLogoff As Int64

		Dim gdn As String
		Dim gobjectGUID As String
		Dim mydateobj As New DateTime
		Dim mydatestring As String
		Dim mydatestring2 As String
		Dim mybytes As Byte()

		Findusercommand = New OdbcCommand()
		Dim oRoot As DirectoryEntry = New DirectoryEntry("LDAP://" & ldapServerName & "/" & ldapdomain, ldapusername, ldappassword)

		Dim oSearcher As DirectorySearcher = New DirectorySearcher(oRoot)

		Dim SearchResults As SearchResultCollection = Nothing
		Dim searchresult As SearchResult = Nothing

		Try

			oSearcher.PropertiesToLoad.Add("givenName")
			oSearcher.PropertiesToLoad.Add("sn")
			oSearcher.PropertiesToLoad.Add("cn")
			oSearcher.PropertiesToLoad.Add("displayName")
			oSearcher.PropertiesToLoad.Add("dn")
			oSearcher.PropertiesToLoad.Add("distinguishedname")
			oSearcher.PropertiesToLoad.Add("LastLogon")
			oSearcher.PropertiesToLoad.Add("LastLogoff")
			oSearcher.PropertiesToLoad.Add("objectGUID")

			' Specifies the Referral chasing option for the query
			' SearchScope = The scope to be used for a Directory search.
			' ReferralChasingOption: The referral chasing option. The default is ReferralChasingOption.subordinate

			oSearcher.ReferralChasing = DirectoryServices.ReferralChasingOption.None

			'Gets or sets a value indicating whether the search will use cached results.

			'Namespace: System.DirectoryServices
			'        Assembly:  System.DirectoryServices.dll

			oSearcher.CacheResults = False

			'  Specifies the directory server page size
			oSearcher.PageSize = 50

			oSearcher.PropertyNamesOnly = True

			'Does not return values only attribute names . if false both attribute name and value 
			'Set to True to return the names of the properties in the source array that have values and to not return the property values. If True, both properties defined for the search and those defined for each search result are loaded without values. Set to false to return the names and values of the properties in the source array that have values. The default is false.

			oSearcher.CacheResults = True
			'CacheResults	Gets or sets a value indicating whether the search will use cached results.

			Try
				'Opens the database.
				Mydbconnection.Open()
			Catch asqlEx As OdbcException
				'catches errors and displays a message to the user.
				showmessage(asqlEx.Message)
				'leaves the search if an error occurs and displays the error to the user.
				GoTo cleanup
			End Try

			oSearcher.Filter = "(&(objectCategory=person)(objectClass=user)(!useraccountcontrol:1.2.840.113556.1.4.803:=2))"
			If pingsystem(ldapServerName) = False Then

				oSearcher.Dispose()
				oRoot.Dispose()
				Findusercommand.Dispose()
				oSearcher = Nothing
				oRoot = Nothing
				Mydbconnection.Close()
				Mydbconnection = Nothing
				Findusercommand = Nothing
				Exit Sub
			End If
			SearchResults = oSearcher.FindAll()

			For Each searchresult In SearchResults

				gfirstname = CType(searchresult.GetDirectoryEntry.Properties("givenName").Value, String)
				glastname = CType(searchresult.GetDirectoryEntry.Properties("sn").Value, String)
				gcommonname = CType(searchresult.GetDirectoryEntry.Properties("cn").Value, String)
				gdisplayname = CType(searchresult.GetDirectoryEntry.Properties("displayName").Value, String)
				gdistinguishedname = CType(searchresult.GetDirectoryEntry.Properties("distinguishedname").Value, String)
				gdn = CType(searchresult.GetDirectoryEntry.Properties("dn").Value, String)

				gLastLogon = 0
				glastlogoff = 0
				mydatestring = "0"
				mydatestring2 = "0"
				Try
					If searchresult.GetDirectoryEntry.Properties("LastLogon").Count > 0 Then

						gLastLogon = searchresult.GetDirectoryEntry.Properties("LastLogon")(0).HighPart * 4294967296 + (searchresult.GetDirectoryEntry.Properties("LastLogon")(0).LowPart And &HFFFFFFFFL)

					End If
				Catch ex As Exception

					showmessage(ex.Message)

				End Try

				Try
					If searchresult.GetDirectoryEntry.Properties("LastLogoff").Count > 0 Then

						glastlogoff = searchresult.GetDirectoryEntry.Properties("LastLogoff")(0).HighPart * 4294967296 + (searchresult.GetDirectoryEntry.Properties("LastLogoff")(0).LowPart And &HFFFFFFFFL)

					End If
				Catch ex As Exception

					showmessage(ex.Message)

				End Try

				mydateobj = DateTime.FromFileTime(gLastLogon)
				mydatestring = mydateobj.ToString("yyyy-MM-dd HH:mm:ss")
				mydateobj = DateTime.FromFileTime(glastlogoff)
				mydatestring2 = mydateobj.ToString("yyyy-MM-dd HH:mm:ss")
				mybytes = CType(searchresult.GetDirectoryEntry.Properties("objectGUID").Value, Byte())
				gobjectGUID = ConvertToOctetString(mybytes)

				SQLcmdstr = "INSERT INTO ad_logons2 (objectGUID2,distinguishedname2,givenname2,sn2,cn2,displayname2,dn2,LastLogon2,LastLogoff2,LogonServer2,LogoffServer2) VALUES (?,?,?,?,?,?,?,'" & mydatestring & "','" & mydatestring2 & "',?,?)"
				'new lastlogon computer info
				Findusercommand.Connection = Mydbconnection
				Findusercommand.CommandText = SQLcmdstr
				Findusercommand.Parameters.Clear()
				Findusercommand.Parameters.AddWithValue("objectGUID2", If(gobjectGUID, ""))
				Findusercommand.Parameters.AddWithValue("distinguishedname2", If(gdistinguishedname, ""))
				Findusercommand.Parameters.AddWithValue("givenname2", If(gfirstname, ""))
				Findusercommand.Parameters.AddWithValue("sn2", If(glastname, ""))
				Findusercommand.Parameters.AddWithValue("cn2", If(gcommonname, ""))
				Findusercommand.Parameters.AddWithValue("displayname2", If(gdisplayname, ""))
				Findusercommand.Parameters.AddWithValue("dn2", If(gdn, ""))
				Findusercommand.Parameters.AddWithValue("LogonServer2", If(ldapServerName, ""))
				Findusercommand.Parameters.AddWithValue("LogoffServer2", If(ldapServerName, ""))
				Try

					Findusercommand.ExecuteNonQuery()

				Catch mysqlex As OdbcException
					'catches errors and displays a message to the user.
					Dim myposition As Integer = mysqlex.Message.IndexOf("duplicate")
					If myposition = -1 Then
						showmessage(mysqlex.Message)
					Else
						SQLcmdstr = "UPDATE ad_logons2 set LastLogon2='" & mydatestring & "', LogonServer2=? WHERE objectGUID2=? AND LastLogon2<'" & mydatestring & "'"
						'existing, newer, lastlogon computer info
						Findusercommand.CommandText = SQLcmdstr
						Findusercommand.Parameters.Clear()
						Findusercommand.Parameters.AddWithValue("LogonServer2", If(ldapServerName, ""))
						Findusercommand.Parameters.AddWithValue("objectGUID2", If(gobjectGUID, ""))
						Try
							Findusercommand.ExecuteNonQuery()
						Catch mysqlex2 As OdbcException
							'catches errors and displays a message to the user.

							showmessage(mysqlex2.Message)

						End Try


						SQLcmdstr = "UPDATE ad_logons2 set LastLogoff2='" & mydatestring2 & "', LogoffServer2=? WHERE objectGUID2=? AND LastLogoff2<'" & mydatestring2 & "'"
						'existing, newer, lastlogoff computer info
						Findusercommand.CommandText = SQLcmdstr
						Findusercommand.Parameters.Clear()
						Findusercommand.Parameters.AddWithValue("LogoffServer2", If(ldapServerName, ""))
						Findusercommand.Parameters.AddWithValue("objectGUID2", If(gobjectGUID, ""))
						Try
							Findusercommand.ExecuteNonQuery()
						Catch mysqlex2 As OdbcException
							'catches errors and displays a message to the user.

							showmessage(mysqlex2.Message)

						End Try

					End If
				End Try
			Next

		Catch generalex As Exception

			showmessage("Error during LDAP processing of server " + ldapServerName + ": " + generalex.Message)

		End Try
cleanup:
		Try
			If Not IsNothing(SearchResults) Then
				SearchResults.Dispose()
			End If

			If Not IsNothing(oSearcher) Then
				oSearcher.Dispose()
			End If

			If Not IsNothing(oRoot) Then
				oRoot.Dispose()
			End If

			SearchResults = Nothing
			searchresult = Nothing
			oSearcher = Nothing
			oRoot = Nothing

			If Not IsNothing(Mydbconnection) Then
				'Checks if the connection is open.
				If Mydbconnection.State = ConnectionState.Open Then
					'closes the database connection
					Mydbconnection.Close()
					Mydbconnection.Dispose()
				End If
			End If

			If Not IsNothing(Findusercommand) Then

				Findusercommand.Dispose()

			End If

			Findusercommand = Nothing
			Mydbconnection = Nothing

			ldapServerName = vbNullString
			ldapusername = vbNullString
			ldapdomain = vbNullString
			ldappassword = vbNullString
			mybytes = Nothing
		Catch exgc As Exception

			showmessage("Error during GC for GetLastLogon: " + exgc.Message)

		End Try


	End Sub

	Private Function ConvertToOctetString(ByVal value As Byte()) As String
		Dim octetString As String = ""
		Dim stringBuilder As StringBuilder = Nothing

		Try

			stringBuilder = New StringBuilder((value.GetUpperBound(0) + 1) * 2)
			For i As Integer = 0 To value.GetUpperBound(0)
				stringBuilder.Append(value(i).ToString("x2"))
			Next
		Catch ex As Exception

			showmessage("Error during LDAP GUID Octet-to-String conversion: " + ex.Message)

		End Try

		If Not IsNothing(stringBuilder) Then
			octetString = stringBuilder.ToString()
		End If
		stringBuilder = Nothing
		Return octetString
	End Function

	Private Function pingsystem(ByVal sysname As String) As Boolean

		Dim mypingresult As Boolean = False

		Try

			If My.Computer.Network.Ping(sysname) = True Then
				mypingresult = True
			Else
				mypingresult = False
			End If

		Catch ex As Exception
			mypingresult = False
		End Try


		Return mypingresult

	End Function

End Class
