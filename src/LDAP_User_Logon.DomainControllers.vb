Imports System.Data.Odbc
Imports System.DirectoryServices

Partial Public NotInheritable Class LDAP_User_Logon

	' Last logons are kept per domain controller: ask each one and keep every user's newest logon.
	Private Sub GetAllLastLogon()
		Dim Mydbconnection As New OdbcConnection(MyConString)
		Dim Findusercommand As New OdbcCommand
		Dim oRoot As DirectoryEntry = New DirectoryEntry("LDAP://" & galdapServerName & "/" & galddomain, galdusername, galdpassword)
		Dim oSearcher As DirectorySearcher = New DirectorySearcher(oRoot)
		Dim SearchResults As SearchResultCollection
		Dim dclist As New ArrayList
		Dim dcname As String
		Dim servername As String = galdapServerName

		Try
			Mydbconnection.Open()
		Catch asqlEx As OdbcException
			showmessage(asqlEx.Message)
			Exit Sub
		End Try
		Findusercommand.Connection = Mydbconnection
		' ad_logons2 is emptied once, before any controller is listed or asked, not once per
		' controller.
		Findusercommand.CommandText = "DELETE FROM ad_logons2"
		Findusercommand.ExecuteNonQuery()
		Mydbconnection.Close()

		oSearcher.PropertiesToLoad.Add("dNSHostName")
		oSearcher.ReferralChasing = ReferralChasingOption.None
		' 1.2.840.113556.1.4.803 is Active Directory's bitwise-AND matching rule, so a computer
		' matches when bit 8192 is set in its userAccountControl.
		oSearcher.Filter = "(&(objectCategory=computer)(userAccountControl:1.2.840.113556.1.4.803:=8192))"
		SearchResults = oSearcher.FindAll()
		For Each searchresult As SearchResult In SearchResults
			dcname = Convert.ToString(searchresult.GetDirectoryEntry.Properties("dNSHostName").Value)
			' A result without a dNSHostName is skipped, so it is never queried.
			If dcname <> "" Then dclist.Add(dcname)
		Next
		SearchResults.Dispose()
		oSearcher.Dispose()
		oRoot.Dispose()

		' The shared field galdapServerName is pointed at each controller before GetLastLogon
		' runs. The saved name is then put back after the last one.
		For Each dcname In dclist
			galdapServerName = dcname
			GetLastLogon()
		Next
		galdapServerName = servername
	End Sub

End Class
