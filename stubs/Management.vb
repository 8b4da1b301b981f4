' Stand-in for System.Management (WMI), whose Mono build throws NotImplementedException: only the members
' the library calls. Each computer is one text file, <computer name>.txt, in the folder that the environment
' variable REPO_WMI_DATA names. Its lines:
'   user=DOMAIN\name and password=text      the account it accepts (no user line: any account)
'   [Win32_Service]                          starts one instance of a class in root\cimv2
'   [root\MicrosoftExchangeV2:Exchange_Mailbox]  the same in another namespace
'   [HKEY_LOCAL_MACHINE\SOFTWARE\...]        a registry key, as StdRegProv reads it
'   Name=value                               a property or registry value; {a,b} is an array
' A computer without a file is unreachable; WQL "SELECT cols FROM class [WHERE prop=value]" is evaluated
' against the file; a scope with no server is the local computer.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace System.Management

    Public Enum ImpersonationLevel
        Impersonate = 3
    End Enum

    Public Class ManagementException
        Inherits SystemException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ' One computer's data file: the account it accepts, its class instances and its registry keys.
    Friend Class WmiComputer
        Private account As String
        Private password As String
        Private instances As New List(Of KeyValuePair(Of String, Dictionary(Of String, Object)))
        Private keys As New Dictionary(Of String, Dictionary(Of String, Object))(StringComparer.OrdinalIgnoreCase)

        ' Reads the file of the computer and checks the account, failing as WMI does. No user means the
        ' account of this process.
        Public Shared Function Connect(ByVal server As String, ByVal user As String, ByVal pass As String) As WmiComputer
            ' A local computer given a user name is checked against its file here. WMI instead
            ' refuses any credentials on a local connection.
            If String.IsNullOrEmpty(server) OrElse server = "." Then server = Environment.MachineName
            Dim folder As String = Environment.GetEnvironmentVariable("REPO_WMI_DATA")
            Dim file As String = Nothing
            If Not String.IsNullOrEmpty(folder) Then file = Path.Combine(folder, server.ToLower() & ".txt")
            If file Is Nothing OrElse Not IO.File.Exists(file) Then
                Throw New COMException("The RPC server is unavailable. (Exception from HRESULT: 0x800706BA)", &H800706BA)
            End If
            Dim computer As New WmiComputer
            Dim values As Dictionary(Of String, Object) = Nothing
            For Each line As String In IO.File.ReadAllLines(file)
                line = line.Trim()
                If line = "" Then Continue For
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    Dim header As String = line.Substring(1, line.Length - 2)
                    values = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    If header.StartsWith("HKEY_", StringComparison.OrdinalIgnoreCase) Then
                        computer.keys(header.TrimEnd("\"c)) = values
                    Else
                        If header.IndexOf(":"c) = -1 Then header = "root\cimv2:" & header
                        computer.instances.Add(New KeyValuePair(Of String, Dictionary(Of String, Object))(header, values))
                    End If
                    Continue For
                End If
                Dim eq As Integer = line.IndexOf("="c)
                If eq < 1 Then Continue For
                Dim name As String = line.Substring(0, eq).Trim()
                Dim text As String = line.Substring(eq + 1).Trim()
                Dim value As Object = text
                If text.StartsWith("{") AndAlso text.EndsWith("}") Then
                    value = Array.ConvertAll(text.Substring(1, text.Length - 2).Split(","c), Function(s As String) s.Trim())
                End If
                If values IsNot Nothing Then
                    values(name) = value
                ElseIf name.ToLower() = "user" Then
                    computer.account = text
                ElseIf name.ToLower() = "password" Then
                    computer.password = text
                End If
            Next
            If String.IsNullOrEmpty(user) Then user = Environment.UserName : pass = computer.password
            If computer.account IsNot Nothing AndAlso (Not String.Equals(user, computer.account, StringComparison.OrdinalIgnoreCase) OrElse pass <> computer.password) Then
                Throw New UnauthorizedAccessException("Access is denied. (Exception from HRESULT: 0x80070005 (E_ACCESSDENIED))")
            End If
            Return computer
        End Function

        ' The instances of a class in a namespace, with the properties asked for (* is every property the file
        ' names for the class; those an instance lacks are null); where is "prop=value" or Nothing.
        Public Function SelectInstances(ByVal nspath As String, ByVal classname As String, ByVal columns As String, ByVal where As String) As List(Of ManagementObject)
            Dim list As New List(Of ManagementObject)
            Dim key As String = (nspath & ":" & classname).Replace("/", "\")
            Dim ofclass As List(Of Dictionary(Of String, Object)) = instances.FindAll(Function(i) String.Equals(i.Key.Replace("/", "\"), key, StringComparison.OrdinalIgnoreCase)).ConvertAll(Function(i) i.Value)
            Dim names As New List(Of String)(columns.Split(","c))
            If columns.Trim() = "*" Then names = ofclass.SelectMany(Function(i) i.Keys).ToList()
            For Each instance As Dictionary(Of String, Object) In ofclass
                Dim value As Object = Nothing
                If where IsNot Nothing Then
                    Dim eq As Integer = where.IndexOf("="c)
                    instance.TryGetValue(where.Substring(0, eq).Trim(), value)
                    If Not String.Equals(Convert.ToString(value), where.Substring(eq + 1).Trim().Trim("'"c, """"c), StringComparison.OrdinalIgnoreCase) Then Continue For
                End If
                Dim props As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For Each col As String In names
                    value = Nothing
                    instance.TryGetValue(col.Trim(), value)
                    props(col.Trim()) = value
                Next
                list.Add(New ManagementObject(props))
            Next
            Return list
        End Function

        ' A registry key's values, or Nothing when the key is missing; keys only named inside longer ones exist too.
        Public Function RegistryKey(ByVal hive As Long, ByVal subkey As String) As Dictionary(Of String, Object)
            Dim name As String = HiveName(hive) & "\" & subkey.TrimEnd("\"c)
            If keys.ContainsKey(name) Then Return keys(name)
            If SubKeys(hive, subkey).Length > 0 Then Return New Dictionary(Of String, Object)
            Return Nothing
        End Function

        Public Function SubKeys(ByVal hive As Long, ByVal subkey As String) As String()
            Dim prefix As String = HiveName(hive) & "\" & subkey.TrimEnd("\"c) & "\"
            Dim names As New List(Of String)
            For Each k As String In keys.Keys
                If Not k.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim child As String = k.Substring(prefix.Length).Split("\"c)(0)
                If Not names.Contains(child) Then names.Add(child)
            Next
            Return names.ToArray()
        End Function

        Private Shared Function HiveName(ByVal hive As Long) As String
            Select Case hive
                Case &H80000000L : Return "HKEY_CLASSES_ROOT"
                Case &H80000001L : Return "HKEY_CURRENT_USER"
                Case &H80000003L : Return "HKEY_USERS"
                Case &H80000005L : Return "HKEY_CURRENT_CONFIG"
            End Select
            Return "HKEY_LOCAL_MACHINE"
        End Function
    End Class

    Public Class ManagementPath
        Public Property Server As String = "."
        Public Property NamespacePath As String = "root\cimv2"
    End Class

    Public Class ConnectionOptions
        Public Property EnablePrivileges As Boolean
        Public Property Impersonation As ImpersonationLevel
        Public Property Username As String
        Public Property Password As String
    End Class

    Public Class ManagementScope
        Public Property Path As New ManagementPath
        Public Property Options As New ConnectionOptions
        Friend Computer As WmiComputer

        Public Sub Connect()
            Computer = WmiComputer.Connect(Path.Server, Options.Username, Options.Password)
        End Sub
    End Class

    Public Class ObjectQuery
        Public Property QueryString As String

        Public Sub New(ByVal query As String)
            QueryString = query
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Private scope As ManagementScope
        Private query As ObjectQuery

        Public Sub New(ByVal queryString As String)
            Me.New(New ManagementScope, New ObjectQuery(queryString))
        End Sub

        Public Sub New(ByVal scope As ManagementScope, ByVal query As ObjectQuery)
            Me.scope = scope
            Me.query = query
        End Sub

        ' Runs the WQL on the scope's computer, connecting first as WMI does when the scope is not connected.
        Public Function [Get]() As ManagementObjectCollection
            ' Only a single prop=value condition is honoured. SelectInstances splits the WHERE at
            ' its first "=", so a clause with AND or OR, which WMI evaluates, here matches only
            ' when the whole rest equals one value.
            Dim m As Match = Regex.Match(query.QueryString, "^\s*select\s+(.+?)\s+from\s+(\w+)(?:\s+where\s+(.+?))?\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New ManagementException("Invalid query ")
            If scope.Computer Is Nothing Then scope.Connect()
            Dim where As String = Nothing
            If m.Groups(3).Success Then where = m.Groups(3).Value
            Return New ManagementObjectCollection(scope.Computer.SelectInstances(scope.Path.NamespacePath, m.Groups(2).Value, m.Groups(1).Value, where))
        End Function

        ''' <summary>
        ''' This does nothing, whereas the System.Management searcher releases its resources on
        ''' Dispose.
        ''' </summary>
        Public Sub Dispose()
        End Sub
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable
        Private items As IList

        Friend Sub New(ByVal items As IList)
            Me.items = items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function

        ''' <summary>
        ''' This has an empty body, whereas the System.Management collection releases its underlying
        ''' objects on Dispose.
        ''' </summary>
        Public Sub Dispose()
        End Sub
    End Class

    Public Class PropertyData
        Public Property Value As Object
    End Class

    Public Class PropertyDataCollection
        Private values As Dictionary(Of String, Object)

        Friend Sub New(ByVal values As Dictionary(Of String, Object))
            Me.values = values
        End Sub

        ' Only the properties an object has; others fail as WMI's "Not found".
        Default Public ReadOnly Property Item(ByVal name As String) As PropertyData
            Get
                If Not values.ContainsKey(name) Then Throw New ManagementException("Not found ")
                Return New PropertyData With {.Value = values(name)}
            End Get
        End Property
    End Class

    Public Class ManagementBaseObject
        Friend values As Dictionary(Of String, Object)

        Friend Sub New(ByVal values As Dictionary(Of String, Object))
            Me.values = values
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Properties(name).Value
            End Get
        End Property

        Public ReadOnly Property Properties As PropertyDataCollection
            Get
                Return New PropertyDataCollection(values)
            End Get
        End Property

        Public Sub SetPropertyValue(ByVal name As String, ByVal value As Object)
            If Not values.ContainsKey(name) Then Throw New ManagementException("Not found ")
            values(name) = value
        End Sub

        Public Sub Dispose()
        End Sub
    End Class

    Public Class ManagementObject
        Inherits ManagementBaseObject

        Friend Sub New(ByVal values As Dictionary(Of String, Object))
            MyBase.New(values)
        End Sub
    End Class

    ' Only the registry provider StdRegProv, with its methods EnumKey and GetStringValue.
    Public Class ManagementClass
        Inherits ManagementObject
        Public Property Scope As New ManagementScope
        Private classname As String

        Public Sub New(ByVal path As String)
            MyBase.New(New Dictionary(Of String, Object))
            classname = path
        End Sub

        Public Function GetMethodParameters(ByVal methodName As String) As ManagementBaseObject
            If Not String.Equals(classname, "StdRegProv", StringComparison.OrdinalIgnoreCase) Then Throw New ManagementException("Invalid class ")
            Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            params("hDefKey") = &H80000002L
            params("sSubKeyName") = Nothing
            Select Case methodName.ToLower()
                Case "enumkey"
                Case "getstringvalue" : params("sValueName") = Nothing
                Case Else : Throw New ManagementException("Invalid method ")
            End Select
            Return New ManagementBaseObject(params)
        End Function

        ' Returns the out-parameters: ReturnValue (0, or 2 for a missing key or value) and sNames or sValue.
        Public Function InvokeMethod(ByVal methodName As String, ByVal inParameters As ManagementBaseObject, ByVal options As Object) As ManagementBaseObject
            Dim inParams As ManagementBaseObject = GetMethodParameters(methodName)
            If Scope.Computer Is Nothing Then Scope.Connect()
            Dim hive As Long = CLng(inParameters("hDefKey"))
            Dim key As Dictionary(Of String, Object) = Scope.Computer.RegistryKey(hive, inParameters("sSubKeyName"))
            Dim out As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            out("ReturnValue") = 2
            If inParams.values.ContainsKey("sValueName") Then
                out("sValue") = Nothing
                If key IsNot Nothing AndAlso key.ContainsKey(inParameters("sValueName")) Then
                    out("sValue") = key(inParameters("sValueName"))
                    out("ReturnValue") = 0
                End If
            Else
                out("sNames") = Nothing
                If key IsNot Nothing Then
                    out("sNames") = Scope.Computer.SubKeys(hive, inParameters("sSubKeyName"))
                    out("ReturnValue") = 0
                End If
            End If
            Return New ManagementBaseObject(out)
        End Function
    End Class

End Namespace
