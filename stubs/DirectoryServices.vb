' Stand-in for System.DirectoryServices (the Windows directory client), in place of Mono's own version,
' which refuses the library's filters and gives every value as a String. Only the members the library
' calls, over Mono's Novell.Directory.Ldap against an LDAP server (here slapd, see stubs/slapd).
' - Paths: "LDAP://server[:port]/DN"; every search runs over the whole subtree below DN.
' - Credentials: a user name holding "=" is the bind DN; any other name ("name", "DOMAIN\name" or
'   "name@domain") is looked up anonymously as sAMAccountName below the server's naming contexts, and
'   the DN found is bound with the password; a named account with an empty password is refused as a
'   wrong password is. A failed connect or bind raises the LdapException, whose Message is the error text.
' - Values come as the Windows client gives them, typed by the syntax the server's schema names for
'   the attribute: Octet String as Byte(), Large Integer (1.2.840.113556.1.4.906) as an object with
'   HighPart and LowPart, Integer as Integer, Boolean as Boolean, others as String. Value is the only
'   value, or an Object() when there are several. Property names are matched without regard to case.
' - Filters in the Windows client's form "(!attr=value)" are sent as "(!(attr=value))".
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices

    Public Enum ReferralChasingOption
        None = 0
        External = 64
    End Enum

    Public Class DirectoryEntry
        Implements IDisposable

        Friend server As String
        Friend port As Integer = LdapConnection.DEFAULT_PORT
        Friend dn As String = ""
        Friend username As String
        Friend password As String
        Private loaded As PropertyCollection
        ' Attribute syntaxes per server, read once from its schema as the Windows client does.
        Private Shared syntaxes As New Dictionary(Of String, LdapSchema)

        Public Sub New(ByVal path As String, ByVal username As String, ByVal password As String)
            Dim rest As String = path.Substring(path.IndexOf("://") + 3)
            Dim slash As Integer = rest.IndexOf("/")
            If slash >= 0 Then
                dn = rest.Substring(slash + 1)
                rest = rest.Substring(0, slash)
            End If
            If rest.Contains(":") Then
                port = CInt(rest.Substring(rest.IndexOf(":") + 1))
                rest = rest.Substring(0, rest.IndexOf(":"))
            End If
            server = rest
            Me.username = username
            Me.password = password
        End Sub

        Public ReadOnly Property Properties As PropertyCollection
            Get
                If loaded Is Nothing Then
                    Dim con As LdapConnection = Bind()
                    Try
                        loaded = New PropertyCollection
                        For Each attr As LdapAttribute In con.Read(dn).getAttributeSet()
                            loaded.Add(attr.Name, Typed(attr, Syntax(con, attr.Name)))
                        Next
                    Finally
                        Release(con)
                    End Try
                End If
                Return loaded
            End Get
        End Property

        ' A connection bound with the entry's credentials.
        Friend Function Bind() As LdapConnection
            Dim con As New LdapConnection
            con.Connect(server, port)
            Try
                Dim name As String = BindDN(con)
                ' A named account with no password is refused, as the Windows client's secure bind
                ' refuses it; Novell would send it as an anonymous bind.
                If Not String.IsNullOrEmpty(name) AndAlso String.IsNullOrEmpty(password) Then
                    Throw New LdapException(LdapException.resultCodeToString(LdapException.INVALID_CREDENTIALS), LdapException.INVALID_CREDENTIALS, "")
                End If
                con.Bind(LdapConnection.Ldap_V3, name, password)
            Catch
                Release(con)
                Throw
            End Try
            Return con
        End Function

        ' Disconnects. Novell's reader thread may end on the server's close while Disconnect stops it,
        ' and Disconnect then fails with a NullReferenceException after the connection is closed.
        Friend Shared Sub Release(ByVal con As LdapConnection)
            Try
                con.Disconnect()
            Catch ex As NullReferenceException
            End Try
        End Sub

        Private Function BindDN(ByVal con As LdapConnection) As String
            If username Is Nothing OrElse username = "" OrElse username.Contains("=") Then Return username
            Dim name As String = username.Substring(username.IndexOf("\") + 1).Split("@"c)(0)
            For Each context As String In con.Read("", New String() {"namingContexts"}).getAttribute("namingContexts").StringValueArray
                Dim found As LdapSearchResults = con.Search(context, LdapConnection.SCOPE_SUB, "(sAMAccountName=" & name & ")", New String() {LdapConnection.NO_ATTRS}, False)
                If found.hasMore() Then Return found.next().DN
            Next
            Return username
        End Function

        Private Function Syntax(ByVal con As LdapConnection, ByVal name As String) As String
            Dim key As String = server.ToLower & ":" & port
            SyncLock syntaxes
                If Not syntaxes.ContainsKey(key) Then syntaxes(key) = con.FetchSchema(con.GetSchemaDN())
                Dim schema As LdapAttributeSchema = syntaxes(key).getAttributeSchema(name)
                If schema Is Nothing Then Return ""
                Return schema.SyntaxString
            End SyncLock
        End Function

        Private Shared Function Typed(ByVal attr As LdapAttribute, ByVal syntax As String) As ArrayList
            Dim values As New ArrayList
            If syntax = "1.3.6.1.4.1.1466.115.121.1.40" Then
                For Each raw As SByte() In attr.ByteValueArray
                    Dim bytes(raw.Length - 1) As Byte
                    Buffer.BlockCopy(raw, 0, bytes, 0, raw.Length)
                    values.Add(bytes)
                Next
                Return values
            End If
            For Each text As String In attr.StringValueArray
                Select Case syntax
                    Case "1.2.840.113556.1.4.906"
                        values.Add(New LargeInteger(CLng(text)))
                    Case "1.3.6.1.4.1.1466.115.121.1.27"
                        values.Add(CInt(text))
                    Case "1.3.6.1.4.1.1466.115.121.1.7"
                        values.Add(text = "TRUE")
                    Case Else
                        values.Add(text)
                End Select
            Next
            Return values
        End Function

        Public Sub Close()
            loaded = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    ' A 64-bit value split as the Windows client gives it: two signed 32-bit halves.
    Public Class LargeInteger
        Public HighPart As Integer
        Public LowPart As Integer

        Public Sub New(ByVal value As Long)
            Dim bytes As Byte() = BitConverter.GetBytes(value)
            LowPart = BitConverter.ToInt32(bytes, 0)
            HighPart = BitConverter.ToInt32(bytes, 4)
        End Sub
    End Class

    Public Class PropertyCollection
        Private byname As New Dictionary(Of String, PropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

        Friend Sub Add(ByVal name As String, ByVal values As ArrayList)
            byname(name) = New PropertyValueCollection(values)
        End Sub

        ' An attribute the entry lacks gives an empty collection, whose Value is Nothing.
        Default Public ReadOnly Property Item(ByVal name As String) As PropertyValueCollection
            Get
                If byname.ContainsKey(name) Then Return byname(name)
                Return New PropertyValueCollection(New ArrayList)
            End Get
        End Property
    End Class

    Public Class PropertyValueCollection
        Inherits CollectionBase

        Friend Sub New(ByVal values As ArrayList)
            InnerList.AddRange(values)
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                Return InnerList(index)
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                If Count = 0 Then Return Nothing
                If Count = 1 Then Return InnerList(0)
                Return InnerList.ToArray()
            End Get
        End Property
    End Class

    Public Class DirectorySearcher
        Implements IDisposable

        Private root As DirectoryEntry
        Public PropertiesToLoad As New Specialized.StringCollection
        Public PropertyNamesOnly As Boolean
        ' Results are always read whole before FindAll returns.
        Public CacheResults As Boolean = True
        Public Filter As String = "(objectClass=*)"
        Public ReferralChasing As ReferralChasingOption = ReferralChasingOption.External
        ' One search returns every result; the server's size limit is lifted in its configuration.
        Public PageSize As Integer

        Public Sub New(ByVal searchRoot As DirectoryEntry)
            root = searchRoot
        End Sub

        Public Function FindAll() As SearchResultCollection
            Dim attrs As String() = Nothing
            Dim found As New List(Of SearchResult)
            Dim con As LdapConnection = root.Bind()
            Dim constraints As New LdapSearchConstraints
            Try
                If PropertiesToLoad.Count > 0 Then
                    ReDim attrs(PropertiesToLoad.Count - 1)
                    PropertiesToLoad.CopyTo(attrs, 0)
                End If
                constraints.MaxResults = 0
                constraints.ReferralFollowing = ReferralChasing <> ReferralChasingOption.None
                Dim results As LdapSearchResults = con.Search(root.dn, LdapConnection.SCOPE_SUB, StandardFilter(Filter), attrs, PropertyNamesOnly, constraints)
                While results.hasMore()
                    found.Add(New SearchResult(root, results.next().DN))
                End While
            Finally
                DirectoryEntry.Release(con)
            End Try
            Return New SearchResultCollection(found)
        End Function

        ' The Windows client takes "(!attr=value)"; LDAP servers want "(!(attr=value))".
        Private Shared Function StandardFilter(ByVal text As String) As String
            Dim i As Integer = text.IndexOf("(!")
            While i >= 0
                If text.Chars(i + 2) <> "("c Then
                    Dim close As Integer = text.IndexOf(")", i)
                    text = text.Substring(0, i + 2) & "(" & text.Substring(i + 2, close - i - 1) & ")" & text.Substring(close + 1)
                End If
                i = text.IndexOf("(!", i + 2)
            End While
            Return text
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            root = Nothing
        End Sub
    End Class

    Public Class SearchResultCollection
        Implements IEnumerable, IDisposable

        Private results As List(Of SearchResult)

        Friend Sub New(ByVal found As List(Of SearchResult))
            results = found
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return results.GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            results.Clear()
        End Sub
    End Class

    Public Class SearchResult
        Private root As DirectoryEntry
        Private dn As String

        Friend Sub New(ByVal searchRoot As DirectoryEntry, ByVal entrydn As String)
            root = searchRoot
            dn = entrydn
        End Sub

        ' A new entry for the result, on the search's server with the search's credentials.
        Public Function GetDirectoryEntry() As DirectoryEntry
            Return New DirectoryEntry("LDAP://" & root.server & ":" & root.port & "/" & dn, root.username, root.password)
        End Function
    End Class

End Namespace
