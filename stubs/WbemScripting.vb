' Stand-in for the WMI scripting object WbemScripting.SWbemLocator (a COM class on Windows), which
' CreateObject finds here by its ProgId attribute: ConnectServer and InstancesOf over the same per-computer
' data files as the System.Management stand-in (folder in REPO_WMI_DATA), for the Exchange_Mailbox instances.
Imports System.Management
Imports System.Runtime.InteropServices

Namespace WbemScripting

    <ProgId("WbemScripting.SWbemLocator")>
    Public Class SWbemLocator
        Public Function ConnectServer(ByVal strServer As String, ByVal strNamespace As String, ByVal strUser As String, ByVal strPassword As String) As SWbemServices
            Return New SWbemServices(WmiComputer.Connect(strServer, strUser, strPassword), strNamespace)
        End Function
    End Class

    Public Class SWbemSecurity
        Public Property ImpersonationLevel As Integer
    End Class

    Public Class SWbemServices
        Public ReadOnly Property Security_ As New SWbemSecurity
        Private computer As WmiComputer
        Private nspath As String

        Friend Sub New(ByVal computer As WmiComputer, ByVal nspath As String)
            Me.computer = computer
            Me.nspath = nspath
        End Sub

        Public Function InstancesOf(ByVal strClass As String) As SWbemObjectSet
            Dim items As New List(Of SWbemObject)
            For Each instance As ManagementObject In computer.SelectInstances(nspath, strClass, "*", Nothing)
                items.Add(New SWbemObject(instance))
            Next
            Return New SWbemObjectSet(items)
        End Function
    End Class

    Public Class SWbemObjectSet
        Inherits ManagementObjectCollection

        Friend Sub New(ByVal items As List(Of SWbemObject))
            MyBase.New(items)
        End Sub
    End Class

    ' An Exchange_Mailbox instance, with the properties the code reads.
    Public Class SWbemObject
        Private instance As ManagementObject

        Friend Sub New(ByVal instance As ManagementObject)
            Me.instance = instance
        End Sub

        Public ReadOnly Property Size As Object
            Get
                Return instance("Size")
            End Get
        End Property

        Public ReadOnly Property MailboxDisplayName As Object
            Get
                Return instance("MailboxDisplayName")
            End Get
        End Property

        Public ReadOnly Property TotalItems As Object
            Get
                Return instance("TotalItems")
            End Get
        End Property
    End Class

End Namespace
