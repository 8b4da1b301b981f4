' Collects inventory and health data from Windows machines over WMI and turns it into SQL rows for
' a repository database. Callers set public fields first: target name, optional DNS name,
' credentials, monitoring level, CommandList, connection and DataTables. Then they call a *_safe
' wrapper or a public method. The main methods only add MySQLCommandDefinition entries to
' CommandList, while the methods ending in _old or _Old run statements at once over ODBC through
' run_query or their own connection. Each WMI path follows the same order: ping, connect a
' ManagementScope, check that the remote CSName equals the expected name, then read registry
' uninstall keys, disks, services or network adapters. Several methods set swmiswsysname to
' Nothing on exit, so it must be set again before each run.
Imports System.IO
Imports Microsoft.Win32
Imports System.Data.Odbc
Imports System.Management
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Math
Imports System.Net.Mail
''' <summary>
''' All per-run input and output lives in public fields rather than parameters, so one instance
''' serves one target at a time. Two calls sharing an instance would overwrite each other's target
''' name, credentials and result message.
''' </summary>
<System.SerializableAttribute(), _
 System.AttributeUsageAttribute(System.AttributeTargets.All, Inherited:=True, AllowMultiple:=False)> _
 Public NotInheritable Class WMI_Methods2

    Private Const CdoPR_EMS_AB_ASSOC_NT_ACCOUNT As Integer = -2144927486
    ''' <summary>
    ''' Target host for the software, availability and name checks. It is compared
    ''' case-insensitively with the remote CSName, and several methods reset it to Nothing when they
    ''' finish.
    ''' </summary>
    Public swmiswsysname As String
    ''' <summary>
    ''' Alternate address that only check_availability uses when the plain name does not answer a
    ''' ping. That method clears it whenever the fallback is not taken.
    ''' </summary>
    Public swmiswdnsname As String
    ''' <summary>
    ''' Credentials go into the ManagementScope only when both are non-empty (VB treats Nothing and
    ''' "" as equal here) and the target is not the local machine. WMI rejects explicit credentials
    ''' on local connections.
    ''' </summary>
    Public swmiswusername, swmiswpassword As String
    ''' <summary>
    ''' Result channel for the software scan. It is reset to Nothing at the start of a scan and
    ''' afterwards holds the last failure reason from a connection error, StopWMI or StopWMIOld.
    ''' </summary>
    Public swmilist_software_wmi As String
    ''' <summary>
    ''' check_availability reads the exact strings "DISK" (skip services even when ServiceCount &gt;
    ''' 0) and "SERVICE" (skip the disk step). Any other value runs both steps.
    ''' </summary>
    Public MonitoringLevel As String
    ''' <summary>
    ''' Queue of MySQLCommandDefinition entries that the non-Old methods append to, in the order the
    ''' statements should apply. The caller must create it, because this class only calls Add on it.
    ''' </summary>
    Public CommandList As ArrayList
    ''' <summary>
    ''' Set by the caller. A value above zero turns on service collection in check_availability,
    ''' unless MonitoringLevel is "DISK".
    ''' </summary>
    Public ServiceCount As Integer = 0
    ''' <summary>
    ''' Exchange target read by list_mailboxes. When wmitry_exusername is Nothing, the connection
    ''' uses the current process credentials instead of this pair.
    ''' </summary>
    Public wmitry_cComputerName As String
    Public wmitry_exusername, wmitry_expassword As String
    ''' <summary>
    ''' Open ODBC connection used only by list_software_wmi_old; the caller owns opening and closing
    ''' it.
    ''' </summary>
    Public swMyConnection As OdbcConnection
    ''' <summary>
    ''' Must be instantiated by the caller. prepare_datatables gives them their columns,
    ''' list_mailboxes fills dt1 and dt2, and save_to_mysql writes dt1.
    ''' </summary>
    Public dt1, dt2, dt3, dt4 As DataTable


    ''' <summary>
    ''' Day number cached by sync_up_generic. Zero means not fetched yet, so the first call queries
    ''' the server and later calls on the same instance reuse that value.
    ''' </summary>
    Public currentdate As Integer = 0

    Private Declare Ansi Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidA" (ByVal lpSystemName As String, ByVal Sid As Byte, ByVal name As String, ByVal cbName As Long, ByVal ReferencedDomainName As String, ByVal cbReferencedDomainName As Long, ByVal peUse As Integer) As Long

    ''' <summary>
    ''' Turns any exception from the scan into a message, so callers never see it thrown. They read
    ''' swmilist_software_wmi and CommandList instead.
    ''' </summary>
    Public Sub list_software_wmi_safe()
        Try
            list_software_wmi()
        Catch ex As Exception
            showmessage(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Same registry scan as list_software_wmi, but every statement runs at once on swMyConnection
    ''' through run_query. Failures are recorded with StopWMIOld, which takes the connection and
    ''' this method's command. Every exit path disposes swmycommand2 before returning.
    ''' </summary>
    Private Sub list_software_wmi_old()

        Dim swsoftwarekey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\"
        Dim swmycommand2 As New OdbcCommand
        Dim swregProv As ManagementClass
        Dim swgetsoftware As ManagementBaseObject
        Dim swsubkeys() As String
        Dim swsubkeyloop As String
        Dim swSoftwareDisplayName As String
        Dim swPingstatus As Boolean = False
        Dim scope As ManagementScope
        Dim cs_test As String
        Try
            ' Stale scan-error rows for this system go first. A scan that then succeeds leaves no
            ' old error, and a failure here stops before any WMI work.
            swmycommand2.CommandText = "DELETE FROM softwarescan WHERE systemscanned='" & mysql_escape_string(swmiswsysname) & "'"
            run_query(swMyConnection, swmycommand2)
        Catch ex As Exception
            showmessage("Error during initial deletion of old entries: " & ex.Message)
            If swmycommand2 IsNot Nothing Then
                swmycommand2.Dispose()
            End If
            swmycommand2 = Nothing
            Exit Sub
        End Try
        ' Cleared so that a message left by an earlier target is not read as this run's result.
        swmilist_software_wmi = Nothing
        Try
            ' Ping throws on unresolvable names. Those cases are treated as "no reply", the same
            ' as a timeout.
            swPingstatus = My.Computer.Network.Ping(swmiswsysname)
        Catch ex As Exception
            swPingstatus = False
        End Try

        If swPingstatus = False Then
            StopWMIOld(swmiswsysname, swMyConnection, swmycommand2, "Ping to " & swmiswsysname & " failed.")
            If swmycommand2 IsNot Nothing Then
                swmycommand2.Dispose()
            End If
            swmycommand2 = Nothing
            Exit Sub
        End If
        ' StdRegProv is reached through the root\default namespace, unlike the other checks in
        ' this class, which use root\cimv2.
        scope = New ManagementScope()
        scope.Path.Server = swmiswsysname
        scope.Path.NamespacePath = "root\default"
        scope.Options.EnablePrivileges = True
        scope.Options.Impersonation = ImpersonationLevel.Impersonate

        ' All three tests are evaluated (And does not short-circuit). An empty username or
        ' password counts as unset, so the connection falls back to the current user.
        If swmiswusername <> Nothing And swmiswpassword <> Nothing And swmiswsysname.ToLower <> My.Computer.Name.ToLower Then
            scope.Options.Username = swmiswusername
            scope.Options.Password = swmiswpassword
        End If
        Try
            scope.Connect()
        Catch ex As Exception
            swmilist_software_wmi = "Error during connection with " & swmiswsysname & ": " & ex.Message
            StopWMIOld(swmiswsysname, swMyConnection, swmycommand2, ex.Message)
            scope = Nothing
            If swmycommand2 IsNot Nothing Then
                swmycommand2.Dispose()
            End If
            swmycommand2 = Nothing
            Exit Sub
        End Try
        Try
            ' validate_comp_name_Old returns the lowercased remote name on a match, or an error
            ' sentence otherwise. An exception there becomes Nothing, which the next test reports
            ' as "could not be verified".
            cs_test = validate_comp_name_Old(swMyConnection, swmycommand2).ToLower
        Catch ex As Exception
            cs_test = Nothing
        End Try
        If cs_test Is Nothing Then
            StopWMIOld(swmiswsysname, swMyConnection, swmycommand2, swmiswsysname & ": Systemname could not be verified")
            scope = Nothing
            If swmycommand2 IsNot Nothing Then
                swmycommand2.Dispose()
            End If
            swmycommand2 = Nothing
            Exit Sub
        End If
        ' A reachable host whose CSName differs from the requested name is rejected. This keeps
        ' software from being filed under the wrong system when a name or IP resolves to another
        ' machine.
        If cs_test <> swmiswsysname.ToLower Then
            StopWMIOld(swmiswsysname, swMyConnection, swmycommand2, swmiswsysname & ": Systemname does not match")
            scope = Nothing
            If swmycommand2 IsNot Nothing Then
                swmycommand2.Dispose()
            End If
            swmycommand2 = Nothing
            Exit Sub
        End If

        swregProv = Nothing
        Try
            ' The class object only becomes usable on the remote machine once its Scope is set to
            ' the already connected scope.
            swregProv = New ManagementClass("stdRegProv")
            swregProv.Scope = scope
            swgetsoftware = Nothing
        Catch ex As Exception
            scope = Nothing
            If swregProv IsNot Nothing Then
                swregProv.Dispose()
            End If
            swregProv = Nothing
            showmessage("Error during WMI Class assignment: " & ex.Message)
            If swmycommand2 IsNot Nothing Then
                swmycommand2.Dispose()
            End If
            swmycommand2 = Nothing
            Exit Sub
        End Try
        Try
            swgetsoftware = swregProv.GetMethodParameters("EnumKey")
        Catch ex As Exception
            StopWMIOld(swmiswsysname, swMyConnection, swmycommand2, ex.Message)
            swgetsoftware = Nothing
            If swregProv IsNot Nothing Then
                swregProv.Dispose()
            End If
            swregProv = Nothing
            scope = Nothing
            If swmycommand2 IsNot Nothing Then
                swmycommand2.Dispose()
            End If
            swmycommand2 = Nothing
            Exit Sub
        End Try
        Try
            ' The Integer literal &H80000002 is negative (-2147483646), while Hex gives
            ' "80000002", and converting "&H80000002" to Long yields 2147483650. The round trip
            ' turns the negative value into the unsigned hive handle that hDefKey expects.
            swgetsoftware.SetPropertyValue("hDefKey", CType("&H" & Hex(&H80000002), Long))
            swgetsoftware.SetPropertyValue("sSubKeyName", swsoftwarekey)
        Catch ex As Exception
            StopWMIOld(swmiswsysname, swMyConnection, swmycommand2, ex.Message)
            swgetsoftware = Nothing
            If swregProv IsNot Nothing Then
                swregProv.Dispose()
            End If
            swregProv = Nothing
            scope = Nothing
            showmessage("Error during registry connection: " & ex.Message)
            If swmycommand2 IsNot Nothing Then
                swmycommand2.Dispose()
            End If
            swmycommand2 = Nothing
            Exit Sub
        End Try

        Try
            ' The output's sNames property holds the subkey names under the uninstall key. Each
            ' name is appended to swsoftwarekey to address one installed product.
            swsubkeys = swregProv.InvokeMethod("EnumKey", swgetsoftware, Nothing).Properties("sNames").Value
        Catch ex As Exception
            StopWMIOld(swmiswsysname, swMyConnection, swmycommand2, ex.Message)
            If swgetsoftware IsNot Nothing Then
                swgetsoftware.Dispose()
            End If
            swgetsoftware = Nothing
            If swregProv IsNot Nothing Then
                swregProv.Dispose()
            End If
            swregProv = Nothing
            scope = Nothing
            showmessage("Error during registry read: " & ex.Message)
            If swmycommand2 IsNot Nothing Then
                swmycommand2.Dispose()
            End If
            swmycommand2 = Nothing
            Exit Sub
        End Try
        ' Each subkey needs two WMI round trips: one reads DisplayName, and a second reads
        ' Publisher only when DisplayName is missing or empty.
        For Each swsubkeyloop In swsubkeys
            Try
                swgetsoftware = swregProv.GetMethodParameters("GetStringValue")
                swgetsoftware.SetPropertyValue("hDefKey", CType("&H" & Hex(&H80000002), Long))
                swgetsoftware.SetPropertyValue("sSubKeyName", swsoftwarekey & swsubkeyloop)
                swgetsoftware.SetPropertyValue("sValueName", "DisplayName")
            Catch ex As Exception
                showmessage("Error during reading registry parameters: " & ex.Message)
                If swgetsoftware IsNot Nothing Then
                    swgetsoftware.Dispose()
                End If
                swgetsoftware = Nothing
                If swregProv IsNot Nothing Then
                    swregProv.Dispose()
                End If
                swregProv = Nothing
                scope = Nothing
                If swmycommand2 IsNot Nothing Then
                    swmycommand2.Dispose()
                End If
                swmycommand2 = Nothing
                Exit Sub
            End Try

            Try
                ' The output object replaces the input parameters in the same variable, so the
                ' next subkey must build fresh parameters with GetMethodParameters.
                swgetsoftware = swregProv.InvokeMethod("GetStringValue", swgetsoftware, Nothing)
            Catch ex As Exception
                StopWMIOld(swmiswsysname, swMyConnection, swmycommand2, ex.Message)
                If swgetsoftware IsNot Nothing Then
                    swgetsoftware.Dispose()
                End If
                swgetsoftware = Nothing
                If swregProv IsNot Nothing Then
                    swregProv.Dispose()
                End If
                swregProv = Nothing
                scope = Nothing
                showmessage("Error during reading registry string:" & ex.Message)
                If swmycommand2 IsNot Nothing Then
                    swmycommand2.Dispose()
                End If
                swmycommand2 = Nothing
                Exit Sub
            End Try
            swSoftwareDisplayName = Nothing
            Try
                swSoftwareDisplayName = CType(swgetsoftware("sValue"), String)
            Catch ex As Exception
                showmessage("Error during evaluation of registry value: " & ex.Message)
                If swgetsoftware IsNot Nothing Then
                    swgetsoftware.Dispose()
                End If
                swgetsoftware = Nothing
                If swregProv IsNot Nothing Then
                    swregProv.Dispose()
                End If
                swregProv = Nothing
                scope = Nothing
                If swmycommand2 IsNot Nothing Then
                    swmycommand2.Dispose()
                End If
                swmycommand2 = Nothing
                Exit Sub
            End Try

            ' If the Publisher read fails, the name stays Nothing and the subkey is skipped at the
            ' next test rather than aborting the scan. Example: a key with neither value yields no
            ' row.
            If swSoftwareDisplayName = Nothing Or swSoftwareDisplayName = "" Then
                Try
                    swgetsoftware = swregProv.GetMethodParameters("GetStringValue")
                    swgetsoftware.SetPropertyValue("hDefKey", CType("&H" & Hex(&H80000002), Long))
                    swgetsoftware.SetPropertyValue("sSubKeyName", swsoftwarekey & swsubkeyloop)
                    swgetsoftware.SetPropertyValue("sValueName", "Publisher")
                    swgetsoftware = swregProv.InvokeMethod("GetStringValue", swgetsoftware, Nothing)

                    swSoftwareDisplayName = CType(swgetsoftware("sValue"), String)
                Catch ex As Exception
                    showmessage("WMI Processing Error 10 with " & swmiswsysname)
                End Try

            End If
            swgetsoftware = Nothing

            ' Because Nothing equals "" in VB string comparison, this one test skips both an
            ' absent value and an empty string.
            If swSoftwareDisplayName <> "" Then
                Try
                    swmycommand2.CommandText = "INSERT INTO software2 (id2,discovered2,system2,software2) VALUES (default,now(),'" & mysql_escape_string(swmiswsysname) & "','" & mysql_escape_string(swSoftwareDisplayName) & "')"
                    run_query(swMyConnection, swmycommand2)
                Catch ex As Exception
                    ' run_query already catches OdbcException, including duplicate-key errors, so
                    ' only other exception types reach this handler. Any that lack "duplicate" in
                    ' the message end the whole scan.
                    If ex.Message.ToLower.IndexOf("duplicate") = -1 Then
                        showmessage("Error during item insert, query was: " & swmycommand2.CommandText & vbCr & ex.Message)
                        If swgetsoftware IsNot Nothing Then
                            swgetsoftware.Dispose()
                        End If
                        swgetsoftware = Nothing
                        If swregProv IsNot Nothing Then
                            swregProv.Dispose()
                        End If
                        swregProv = Nothing
                        scope = Nothing
                        If swmycommand2 IsNot Nothing Then
                            swmycommand2.Dispose()
                        End If
                        swmycommand2 = Nothing
                        Exit Sub
                    End If
                End Try

            End If

            ' Cleanup after a full pass. Clearing swmiswsysname means the caller must assign the
            ' next target before calling again.
            swsubkeyloop = Nothing
        Next
        swsubkeys = Nothing
        If swgetsoftware IsNot Nothing Then
            swgetsoftware.Dispose()
        End If
        swgetsoftware = Nothing
        If swregProv IsNot Nothing Then
            swregProv.Dispose()
        End If
        swregProv = Nothing
        scope = Nothing
        swmiswsysname = Nothing
        swsoftwarekey = Nothing
        swsubkeyloop = Nothing
        swSoftwareDisplayName = Nothing
        swsubkeys = Nothing
        If swmycommand2 IsNot Nothing Then
            swmycommand2.Dispose()
        End If
        swmycommand2 = Nothing

    End Sub
    ''' <summary>
    ''' Registry scan of the target's uninstall keys that records each product name as a queued
    ''' INSERT into software2, rather than running SQL. The order is fixed: queue the softwarescan
    ''' cleanup, ping, connect to root\default, verify the CSName, enumerate subkeys, then read each
    ''' subkey's names. Failures after the cleanup queue a softwarescan error row through StopWMI
    ''' and set swmilist_software_wmi.
    ''' </summary>
    Private Sub list_software_wmi()

        Dim swsoftwarekey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\"
        Dim swregProv As ManagementClass
        Dim swgetsoftware As ManagementBaseObject
        Dim swsubkeys() As String
        Dim swsubkeyloop As String
        Dim swSoftwareDisplayName As String
        Dim tempsetting As MySQLCommandDefinition
        Dim swPingstatus As Boolean = False
        Dim scope As ManagementScope
        Dim cs_test As String
        Try
            tempsetting = New MySQLCommandDefinition
            ' Queued before anything else, so in CommandList it comes before any error row that
            ' StopWMI adds later in this run.
            tempsetting.CommandText1 = "DELETE FROM softwarescan WHERE systemscanned='" & mysql_escape_string(swmiswsysname) & "'"
            CommandList.Add(tempsetting)
        Catch ex As Exception
            showmessage("Error during initial deletion of old entries: " & ex.Message)

            Exit Sub
        End Try
        swmilist_software_wmi = Nothing
        Try
            swPingstatus = My.Computer.Network.Ping(swmiswsysname)
        Catch ex As Exception
            swPingstatus = False
        End Try

        If swPingstatus = False Then
            ' No WMI connection is tried after a failed ping. The only output is the queued error
            ' row and the message in swmilist_software_wmi.
            StopWMI(swmiswsysname, "Ping to " & swmiswsysname & " failed.")

            Exit Sub
        End If
        scope = New ManagementScope()

        scope.Path.Server = swmiswsysname
        scope.Path.NamespacePath = "root\default"
        scope.Options.EnablePrivileges = True
        scope.Options.Impersonation = ImpersonationLevel.Impersonate
        If swmiswusername <> Nothing And swmiswpassword <> Nothing And swmiswsysname.ToLower <> My.Computer.Name.ToLower Then
            scope.Options.Username = swmiswusername
            scope.Options.Password = swmiswpassword
        End If
        Try
            scope.Connect()
        Catch ex As Exception
            ' This message is immediately overwritten by StopWMI with the bare exception text, so
            ' the field ends up holding ex.Message.
            swmilist_software_wmi = "Error during connection with " & swmiswsysname & ": " & ex.Message
            StopWMI(swmiswsysname, ex.Message)
            scope = Nothing

            Exit Sub
        End Try
        Try
            ' validate_comp_name opens its own root\cimv2 connection. On a match it also queues
            ' iphistory and machistory statements, so a verified software scan adds those entries
            ' to CommandList too.
            cs_test = validate_comp_name().ToLower
        Catch ex As Exception
            cs_test = Nothing
        End Try
        If cs_test Is Nothing Then
            StopWMI(swmiswsysname, swmiswsysname & ": Systemname could not be verified")
            scope = Nothing

            Exit Sub
        End If
        ' The returned value is either the lowercased matching name or an error sentence.
        ' Comparing it with the lowercased target separates the two cases.
        If cs_test <> swmiswsysname.ToLower Then
            StopWMI(swmiswsysname, swmiswsysname & ": Systemname does not match")
            scope = Nothing

            Exit Sub
        End If

        swregProv = Nothing
        Try
            swregProv = New ManagementClass("stdRegProv")
            swregProv.Scope = scope
            swgetsoftware = Nothing
        Catch ex As Exception
            scope = Nothing
            If swregProv IsNot Nothing Then
                swregProv.Dispose()
            End If
            swregProv = Nothing
            showmessage("Error during WMI Class assignment: " & ex.Message)

            Exit Sub
        End Try
        Try
            swgetsoftware = swregProv.GetMethodParameters("EnumKey")
        Catch ex As Exception
            StopWMI(swmiswsysname, ex.Message)
            swgetsoftware = Nothing
            If swregProv IsNot Nothing Then
                swregProv.Dispose()
            End If
            swregProv = Nothing
            scope = Nothing

            Exit Sub
        End Try
        Try
            swgetsoftware.SetPropertyValue("hDefKey", CType("&H" & Hex(&H80000002), Long))
            swgetsoftware.SetPropertyValue("sSubKeyName", swsoftwarekey)
        Catch ex As Exception
            StopWMI(swmiswsysname, ex.Message)
            swgetsoftware = Nothing
            If swregProv IsNot Nothing Then
                swregProv.Dispose()
            End If
            swregProv = Nothing
            scope = Nothing
            showmessage("Error during registry connection: " & ex.Message)

            Exit Sub
        End Try

        Try
            ' EnumKey failure, for example when the key is absent or access is denied, is logged
            ' as a scan error row. No partial software list is produced.
            swsubkeys = swregProv.InvokeMethod("EnumKey", swgetsoftware, Nothing).Properties("sNames").Value
        Catch ex As Exception
            StopWMI(swmiswsysname, ex.Message)
            If swgetsoftware IsNot Nothing Then
                swgetsoftware.Dispose()
            End If
            swgetsoftware = Nothing
            If swregProv IsNot Nothing Then
                swregProv.Dispose()
            End If
            swregProv = Nothing
            scope = Nothing
            showmessage("Error during registry read: " & ex.Message)

            Exit Sub
        End Try
        For Each swsubkeyloop In swsubkeys
            Try
                swgetsoftware = swregProv.GetMethodParameters("GetStringValue")
                swgetsoftware.SetPropertyValue("hDefKey", CType("&H" & Hex(&H80000002), Long))
                swgetsoftware.SetPropertyValue("sSubKeyName", swsoftwarekey & swsubkeyloop)
                swgetsoftware.SetPropertyValue("sValueName", "DisplayName")
            Catch ex As Exception
                showmessage("Error during reading registry parameters: " & ex.Message)
                If swgetsoftware IsNot Nothing Then
                    swgetsoftware.Dispose()
                End If
                swgetsoftware = Nothing
                If swregProv IsNot Nothing Then
                    swregProv.Dispose()
                End If
                swregProv = Nothing
                scope = Nothing

                Exit Sub
            End Try

            Try
                swgetsoftware = swregProv.InvokeMethod("GetStringValue", swgetsoftware, Nothing)
            Catch ex As Exception
                StopWMI(swmiswsysname, ex.Message)
                If swgetsoftware IsNot Nothing Then
                    swgetsoftware.Dispose()
                End If
                swgetsoftware = Nothing
                If swregProv IsNot Nothing Then
                    swregProv.Dispose()
                End If
                swregProv = Nothing
                scope = Nothing
                showmessage("Error during reading registry string:" & ex.Message)

                Exit Sub
            End Try
            swSoftwareDisplayName = Nothing
            Try
                ' A missing DisplayName value leaves sValue Nothing, which converts to a Nothing
                ' string rather than throwing.
                swSoftwareDisplayName = CType(swgetsoftware("sValue"), String)
            Catch ex As Exception
                showmessage("Error during evaluation of registry value: " & ex.Message)
                If swgetsoftware IsNot Nothing Then
                    swgetsoftware.Dispose()
                End If
                swgetsoftware = Nothing
                If swregProv IsNot Nothing Then
                    swregProv.Dispose()
                End If
                swregProv = Nothing
                scope = Nothing

                Exit Sub
            End Try

            If swSoftwareDisplayName = Nothing Or swSoftwareDisplayName = "" Then
                Try
                    swgetsoftware = swregProv.GetMethodParameters("GetStringValue")
                    swgetsoftware.SetPropertyValue("hDefKey", CType("&H" & Hex(&H80000002), Long))
                    swgetsoftware.SetPropertyValue("sSubKeyName", swsoftwarekey & swsubkeyloop)
                    swgetsoftware.SetPropertyValue("sValueName", "Publisher")
                    swgetsoftware = swregProv.InvokeMethod("GetStringValue", swgetsoftware, Nothing)

                    swSoftwareDisplayName = CType(swgetsoftware("sValue"), String)
                Catch ex As Exception
                    showmessage("WMI Processing Error 10 with " & swmiswsysname)
                End Try

            End If
            swgetsoftware = Nothing

            ' Nothing and "" both fail this test, so only subkeys that yield a name produce an
            ' INSERT.
            If swSoftwareDisplayName <> "" Then
                Try
                    tempsetting = New MySQLCommandDefinition
                    ' Each product becomes one software2 row with a server-generated id and the
                    ' current time. Both the system name and the product name go through
                    ' mysql_escape_string.
                    tempsetting.CommandText1 = "INSERT INTO software2 (id2,discovered2,system2,software2) VALUES (default,now(),'" & mysql_escape_string(swmiswsysname) & "','" & mysql_escape_string(swSoftwareDisplayName) & "')"
                    CommandList.Add(tempsetting)
                Catch ex As Exception
                    ' Building and adding the definition rarely fails. The duplicate test mirrors
                    ' the direct-execution variant, since no SQL runs at this point.
                    If ex.Message.ToLower.IndexOf("duplicate") = -1 Then
                        showmessage("Error during item insert, query was: " & tempsetting.CommandText1 & vbCr & ex.Message)
                        If swgetsoftware IsNot Nothing Then
                            swgetsoftware.Dispose()
                        End If
                        swgetsoftware = Nothing
                        If swregProv IsNot Nothing Then
                            swregProv.Dispose()
                        End If
                        swregProv = Nothing
                        scope = Nothing

                        Exit Sub
                    End If
                End Try

            End If

            swsubkeyloop = Nothing
        Next
        swsubkeys = Nothing
        If swgetsoftware IsNot Nothing Then
            swgetsoftware.Dispose()
        End If
        swgetsoftware = Nothing
        If swregProv IsNot Nothing Then
            swregProv.Dispose()
        End If
        swregProv = Nothing
        scope = Nothing
        swmiswsysname = Nothing
        swsoftwarekey = Nothing
        swsubkeyloop = Nothing
        swSoftwareDisplayName = Nothing
        swsubkeys = Nothing

    End Sub
    ''' <summary>
    ''' Records a scan failure. The message goes into swmilist_software_wmi for the caller, and a
    ''' softwarescan row is queued with the system name taken from the field swmiswsysname.
    ''' </summary>
    Public Sub StopWMI(ByVal swmisysname As String, ByVal ermessage As String)
        Dim tempsetting As MySQLCommandDefinition
        tempsetting = New MySQLCommandDefinition
        swmilist_software_wmi = ermessage
        tempsetting.CommandText1 = "INSERT INTO softwarescan (systemscanned,errorreason) VALUES ('" & mysql_escape_string(swmiswsysname) & "','" & mysql_escape_string(ermessage) & "')"
        CommandList.Add(tempsetting)
    End Sub
    ''' <summary>
    ''' Writes the failure row only when software holds no rows for the system. If the count fails,
    ''' swsoftwarecount stays 0 and the row is still written.
    ''' </summary>
    Public Sub StopWMIOld(ByVal swmisysname As String, ByRef swmimyconnection2 As OdbcConnection, ByRef swmimycommand2 As OdbcCommand, ByVal ermessage As String)
        Dim swsoftwarecount As Integer = 0
        swmilist_software_wmi = ermessage
        swmimycommand2.Connection = swmimyconnection2
        swmimycommand2.CommandText = "SELECT COUNT(*) FROM software WHERE system='" & mysql_escape_string(swmiswsysname) & "'"

        Do While True
            ' Spins without sleeping until the shared connection leaves the Executing state, so
            ' this command is not issued while another is still running on it.
            Do While swmimyconnection2.State = ConnectionState.Executing
            Loop
            Try
                ' ExecuteScalar returns an Object that is converted to Integer implicitly. When
                ' the count query fails, swsoftwarecount keeps its initial 0.
                swsoftwarecount = swmimycommand2.ExecuteScalar
            Catch exodbc As OdbcException
                ' Only errors that mention both "executing" and "busy" are retried. Continue Do
                ' re-enters the outer loop, repeating the wait and the query.
                If exodbc.Message.ToLower.IndexOf("executing") <> -1 And exodbc.Message.ToLower.IndexOf("busy") <> -1 Then
                    Continue Do
                End If
                If exodbc.Message.ToLower.IndexOf("duplicate") = -1 Then
                    showmessage(exodbc.Message)
                End If
            End Try
            Exit Do
        Loop
        swmimycommand2.Connection = swmimyconnection2
        swmimycommand2.CommandText = "INSERT INTO softwarescan (systemscanned,errorreason) VALUES ('" & mysql_escape_string(swmiswsysname) & "','" & mysql_escape_string(ermessage) & "')"

        Do While True
            Do While swmimyconnection2.State = ConnectionState.Executing
            Loop
            Try
                ' The failure row is skipped when the software table already holds rows for this
                ' system. Example: a count of 12 means no softwarescan row, and a count of 0
                ' inserts one.
                If swsoftwarecount = 0 Then
                    swmimycommand2.ExecuteNonQuery()
                End If
            Catch ex2 As OdbcException
                If ex2.Message.ToLower.IndexOf("executing") <> -1 And ex2.Message.ToLower.IndexOf("duplicate") = -1 And ex2.Message.ToLower.IndexOf("busy") <> -1 Then
                    Continue Do
                End If
                If ex2.Message.ToLower.IndexOf("duplicate") = -1 Then
                    showmessage(ex2.Message)
                End If
            End Try
            Exit Do
        Loop

    End Sub
    ''' <summary>
    ''' Binds the command to the connection and runs it once, retrying only busy/executing errors.
    ''' Duplicate-key errors are swallowed silently, and other ODBC errors are shown but not
    ''' rethrown, so callers cannot tell success from failure. Non-ODBC exceptions propagate to the
    ''' caller.
    ''' </summary>
    Private Sub run_query(ByRef swconn As OdbcConnection, ByRef swcomm As OdbcCommand)
        swcomm.Connection = swconn

        Do While True
            Do While swconn.State = ConnectionState.Executing
            Loop
            Try
                swcomm.ExecuteNonQuery()
            Catch exodbc As OdbcException
                If exodbc.Message.ToLower.IndexOf("executing") <> -1 And exodbc.Message.ToLower.IndexOf("duplicate") = -1 And exodbc.Message.ToLower.IndexOf("busy") <> -1 Then
                    Continue Do
                End If
                If exodbc.Message.ToLower.IndexOf("duplicate") = -1 Then
                    showmessage("Error during query execution, query was: " & vbCr & swcomm.CommandText & vbCr & exodbc.Message)
                End If
            End Try
            Exit Do
        Loop
    End Sub
    ''' <summary>
    ''' Same execution and retry rules as run_query, but it reports whether the statement failed
    ''' with a duplicate error. Example: inserting a MAC already in machistory returns True, and the
    ''' caller then runs an UPDATE; a fresh MAC inserts and returns False.
    ''' </summary>
    Private Function run_query2(ByRef swconn As OdbcConnection, ByRef swcomm As OdbcCommand) As Boolean
        Dim rvalue As Boolean = False
        swcomm.Connection = swconn
        Do While True
            Do While swconn.State = ConnectionState.Executing
            Loop
            Try
                swcomm.ExecuteNonQuery()
            Catch exodbc As OdbcException
                If exodbc.Message.ToLower.IndexOf("executing") <> -1 And exodbc.Message.ToLower.IndexOf("duplicate") = -1 And exodbc.Message.ToLower.IndexOf("busy") <> -1 Then
                    Continue Do
                End If
                If exodbc.Message.ToLower.IndexOf("duplicate") = -1 Then
                    showmessage("Error during query execution, query was: " & vbCr & swcomm.CommandText & vbCr & exodbc.Message)
                End If
                If exodbc.Message.ToLower.IndexOf("duplicate") <> -1 Then
                    rvalue = True
                End If
            End Try
            Exit Do
        Loop
        Return rvalue
    End Function
    ''' <summary>
    ''' Tries one root\default connection and returns 0 on success or 999 on any failure. Unlike the
    ''' scan methods, it applies the given credentials to every non-local target, even empty ones.
    ''' </summary>
    Public Function test_wmi_credentials(ByVal swsysname As String, ByVal swusername As String, ByVal swpassword As String) As Integer
        Dim i As Integer
        Dim scope As ManagementScope
        scope = New ManagementScope
        scope.Path.Server = swsysname
        scope.Path.NamespacePath = "root\default"
        scope.Options.EnablePrivileges = True
        scope.Options.Impersonation = ImpersonationLevel.Impersonate
        If swsysname.ToLower <> My.Computer.Name.ToLower Then
            scope.Options.Username = swusername
            scope.Options.Password = swpassword
        End If
        Try
            scope.Connect()
            i = 0
            scope = Nothing
        Catch ex As Exception

            i = 999
            scope = Nothing
            Return i
        End Try
        Return i
    End Function
    ''' <summary>
    ''' Gives the caller-created tables their column layout; list_mailboxes and sync_up_generic
    ''' depend on dt1's column order. Calling it twice makes the first Columns.Add throw on the
    ''' duplicate name, and the catch then leaves every later table without its new columns.
    ''' </summary>
    Public Sub prepare_datatables()
        Try
            dt1.Columns.Add(New DataColumn("Servername", GetType(String)))
            dt1.Columns.Add(New DataColumn("Username", GetType(String)))
            dt1.Columns.Add(New DataColumn("Storage allocation in MB", GetType(Integer)))

            dt1.Columns.Add(New DataColumn("Number of items", GetType(Integer)))


            dt2.Columns.Add(New DataColumn("Server", GetType(String)))
            dt2.Columns.Add(New DataColumn("Storage allocation in MB", GetType(Integer)))
            dt3.Columns.Add(New DataColumn("Server", GetType(String)))
            dt3.Columns.Add(New DataColumn("Mailbox", GetType(String)))
            dt3.Columns.Add(New DataColumn("Error", GetType(String)))
            dt4.Columns.Add(New DataColumn("Server", GetType(String)))
            dt4.Columns.Add(New DataColumn("Folder", GetType(String)))
            dt4.Columns.Add(New DataColumn("Storage allocation in MB", GetType(Integer)))
        Catch ex As Exception
            showmessage("Error during DT preparation: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Turns any exception from the mailbox scan into a message, so callers never see it thrown.
    ''' </summary>
    Public Sub list_mailboxes_safe()
        Try
            list_mailboxes()
        Catch ex As Exception
            showmessage(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reads Exchange mailboxes through late-bound WMI scripting objects. For each mailbox it adds
    ''' one dt1 row (server, display name, size in MB, item count) and keeps a running total per
    ''' server in dt2. It reads the target and credentials from the wmitry_* fields and needs
    ''' prepare_datatables to have run first.
    ''' </summary>
    Private Sub list_mailboxes()
        Dim swmcomputer As String
        Dim swmusername, swmpassword As String
        Dim sw_wmi_query As Object
        Dim swm_locator As Object
        Dim swm_objWMIService_mbx As Object
        Dim colItems As Object
        Dim objItem As Object
        Dim mailboxsize_mb As Integer
        Dim tempobj As DataRow()

        swmcomputer = wmitry_cComputerName
        swmusername = wmitry_exusername
        swmpassword = wmitry_expassword
        Try

            sw_wmi_query = "winmgmts:{impersonationLevel=impersonate}!//" & swmcomputer & "/root/MicrosoftExchangeV2"
            ' A Nothing username selects the moniker path, which connects with the current
            ' credentials. Any other value, including "", goes through SWbemLocator.ConnectServer
            ' with the given pair.
            If (swmusername Is Nothing) Then
                ' Connect to the default namespace using current credentials
                swm_objWMIService_mbx = GetObject(sw_wmi_query)
            Else
                ' Connect to the default namespace on the named computer using specified credentials
                swm_locator = CreateObject("WbemScripting.SWbemLocator")
                ' Connect using WMI and the connection arguments
                swm_objWMIService_mbx = swm_locator.ConnectServer(swmcomputer, "root/MicrosoftExchangeV2", swmusername, swmpassword)
                ' Make the proxy impersonate
                swm_objWMIService_mbx.Security_.ImpersonationLevel = 3
            End If

            If Err.Number <> 0 Then
                showmessage("ERROR: Unable to connect to the WMI namespace on server " & swmcomputer)

                Return
            End If
            colItems = swm_objWMIService_mbx.InstancesOf("Exchange_Mailbox")
            If colItems.count > 0 Then
                For Each objItem In colItems

                    ' Assigning the Double quotient to an Integer rounds to the nearest even
                    ' number. Example: a Size of 1536 becomes 1.5 and stores 2, while 2560 becomes
                    ' 2.5 and also stores 2.
                    mailboxsize_mb = objItem.Size / 1024
                    'Line up values
                    dt1.Rows.Add(New String() {swmcomputer, objItem.MailboxDisplayName, mailboxsize_mb, objItem.TotalItems})
                    'Select correct server item in #2
                    tempobj = dt2.Select("Server='" & swmcomputer & "'")
                    'If first then create
                    If tempobj Is Nothing Or tempobj.Length = 0 Then
                        If swmcomputer <> Nothing Then
                            dt2.Rows.Add({swmcomputer, mailboxsize_mb})
                        End If
                        'Else add
                    Else
                        tempobj(0).BeginEdit()
                        ' Running total per server. Example: mailboxes of 100 MB and 250 MB on the
                        ' same server leave 350 in column 1.
                        tempobj(0)(1) = tempobj(0)(1) + mailboxsize_mb
                        tempobj(0).EndEdit()
                        dt2.AcceptChanges()
                    End If
                Next
            End If
        Catch ex As Exception
            showmessage("Error during mailbox processing of " & swmcomputer & ":" & vbCr & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes dt1 into exmailboxes. Deletion is True, so rows already stored for the current day
    ''' are removed before the new rows go in.
    ''' </summary>
    Public Sub save_to_mysql()

        sync_up_generic("exmailboxes", True, dt1)

    End Sub
    ''' <summary>
    ''' Opens its own connection and copies each DataTable row as one INSERT. checkdate comes first
    ''' and is built from the server's current day number. On the first row it deletes that day's
    ''' rows for the table. When the server reports an unknown column, it adds that column as
    ''' varchar(255) and retries the same row.
    ''' </summary>
    Private Sub sync_up_generic(ByVal desttable1 As String, ByVal Deletion As Boolean, ByRef dtnss1 As DataTable)
        Dim MyConnection As OdbcConnection
        MyConnection = New OdbcConnection(MyConString)
        Dim tempsql As New OdbcCommand
        Dim sqlinsert As String
        Dim sqlcolumns, sqldate As String
        Dim row As Integer
        Dim quotechar As String = "`"
        Dim swmyreader As OdbcDataReader
        Dim column As Integer
        Dim sqlinsert2, tempsql2 As String
        Dim datatypename As String = "varchar(255)"
        Dim swused As Boolean = False

        Try
            MyConnection.Open()
        Catch ex As OdbcException
            showmessage(ex.Message)
            Exit Sub
        End Try
        ' The day number comes from TO_DAYS on MySQL, or the Julian day text from
        ' TO_CHAR(now(),'J') on PostgreSQL. The insert at 835 and the delete at 844 turn it back
        ' into a timestamp with the matching function.
        tempsql2 = "SELECT TO_DAYS(NOW())"

        If sqlservertype = "PostgreSQL" Then
            tempsql2 = "SELECT TO_CHAR(now(),'J')"
        End If

        ' For an Integer, Nothing means 0, so the lookup runs only until a nonzero day has been
        ' cached.
        If currentdate = Nothing Then
            Try
                tempsql.Connection = MyConnection
                tempsql.CommandText = tempsql2
                swmyreader = tempsql.ExecuteReader(CommandBehavior.SingleResult)
            Catch exodbc As OdbcException
                showmessage("Error retrieving current date from repository server!")
                currentdate = Nothing
                MyConnection.Close()
                Exit Sub
            End Try

            Do While swmyreader.Read
                If swmyreader.IsDBNull(0) = False Then
                    currentdate = swmyreader.GetValue(0)
                End If
            Loop
            swmyreader.Close()
        End If
        Try
            For row = 0 To dtnss1.Rows.Count - 1
                ' Example on MySQL: a cached value N becomes FROM_DAYS(N) concatenated with '
                ' 00:00:00', so every row of one run shares the same midnight checkdate.
                sqlinsert = " values (CONCAT(FROM_DAYS(" & currentdate & "),' 00:00:00'),"
                If sqlservertype = "PostgreSQL" Then
                    sqlinsert = " values (TO_TIMESTAMP('" & currentdate & "','J'),"

                End If
                sqlcolumns = "(checkdate,"

                ' swused limits the delete to one execution per call, on the first row. An empty
                ' DataTable therefore deletes nothing and inserts nothing.
                If Deletion = True And swused = False Then
                    tempsql.Connection = MyConnection
                    tempsql2 = "DELETE FROM " & desttable1 & " WHERE mailserver='" & dtnss1.Rows(row)(0) & "' AND to_days(checkdate)=" & currentdate

                    ' This assignment replaces the previous one, so the delete removes every row
                    ' of the table for the current day, across all mail servers.
                    tempsql2 = "DELETE FROM " & desttable1 & " WHERE to_days(checkdate)=" & currentdate

                    If sqlservertype = "PostgreSQL" Then
                        tempsql2 = "DELETE FROM " & desttable1 & " WHERE TO_CHAR(checkdate,'J')='" & currentdate & "'"
                    End If
                    ' Backslashes are doubled because MySQL treats them as escape characters
                    ' inside string literals.
                    tempsql.CommandText = tempsql2.Replace("\", "\\")
                    Try
                        tempsql.ExecuteNonQuery()
                    Catch exodbc As Exception
                        showmessage("An error has occured during the deletion of old values: " & exodbc.Message)
                        MyConnection.Close()
                        Exit Sub
                    End Try
                    swused = True

                End If

                'Go through columns (fields)
                For column = 0 To dtnss1.Columns.Count - 1
                    If dtnss1.Columns(column).DataType.ToString = "System.DateTime" Then
                        sqldate = ""
                        sqldate = sqldate & dtnss1.Rows(row)(column)
                        If (sqlservertype = "MySQL") Then
                            ' A dot in the formatted text is taken as day.month.year with a
                            ' 24-hour clock. Otherwise the text is parsed as month/day/year with
                            ' an AM/PM marker.
                            If sqldate.IndexOf(".") <> -1 Then
                                sqlinsert = sqlinsert & "STR_TO_DATE('" & sqldate & "','%d.%m.%Y %H:%i:%s')" & ","
                            Else
                                sqlinsert = sqlinsert & "STR_TO_DATE('" & sqldate & "','%m/%d/%Y %h:%i:%s %p')" & ","
                            End If

                        End If
                        If sqlservertype = "PostgreSQL" Then
                            If sqldate.IndexOf(".") <> -1 Then
                                sqlinsert = sqlinsert & "'" & sqldate & "'::timestamp without time zone,"
                            Else
                                sqlinsert = sqlinsert & "'" & sqldate & "'::timestamp without time zone,"

                            End If
                        End If
                        showmessage(sqlinsert)
                    Else
                        ' Non-date values become quoted strings with embedded single quotes
                        ' doubled; numbers also arrive quoted and rely on the server to convert
                        ' them.
                        sqlinsert = sqlinsert & "'" & Convert.ToString(dtnss1.Rows(row)(column)).Replace("'", "''") & "',"

                    End If

                    'Add column name to sqlcolumns
                    sqlcolumns = sqlcolumns & quotechar & dtnss1.Columns(column).ColumnName & quotechar & ","

                Next
                ' Strips the trailing comma left by the column loop and closes the VALUES list.
                sqlinsert = sqlinsert.Substring(0, sqlinsert.Length - 1) & ")"
                sqlcolumns = sqlcolumns.Substring(0, sqlcolumns.Length - 1) & ")"

                ' Replaces the column list built from the DataTable with fixed names. The table's
                ' columns must therefore be, in order, server, display name, size and item count,
                ' as prepare_datatables creates them for dt1.
                sqlcolumns = "(checkdate,mailserver,displayname,mailboxsize,totalitems)"


                sqlinsert2 = "Insert into " & desttable1 & " " & sqlcolumns & " " & sqlinsert
                ' Boolean cells were rendered as 'True' or 'False'. They become 1 and 0 for the
                ' database.
                sqlinsert2 = sqlinsert2.Replace("'True'", "1")
                sqlinsert2 = sqlinsert2.Replace("'False'", "0")
                sqlinsert2 = sqlinsert2.Replace("\", "\\")
                'Insert row in database
                Do While True

                    Try
                        tempsql.Connection = MyConnection
                        tempsql.CommandText = sqlinsert2
                        tempsql.ExecuteNonQuery()
                        Exit Do
                    Catch ex As OdbcException
                        Dim errormes, tempstring2 As String
                        Dim tempint1, tempint2 As Integer
                        errormes = ex.Message
                        ' Compares the 17 characters after the first "]" with " Unknown column '".
                        ' A message too short for that Substring throws inside this handler, and
                        ' the outer Catch then abandons all remaining rows.
                        If ex.Message.Substring(ex.Message.IndexOf("]") + 1, 17) = " Unknown column '" Then
                            tempstring2 = "ALTER TABLE " & desttable1 & " ADD COLUMN `"
                            ' The new column's name is the text between the first two single
                            ' quotes of the message. Example: "Unknown column 'totalitems' in
                            ' 'field list'" produces ALTER TABLE exmailboxes ADD COLUMN
                            ' `totalitems` varchar(255), and the insert is retried.
                            tempint1 = ex.Message.IndexOf("'") + 1
                            tempint2 = ex.Message.IndexOf("'", tempint1)
                            tempstring2 = tempstring2 & ex.Message.Substring(tempint1, tempint2 - tempint1)
                            tempstring2 = tempstring2 & "` " & datatypename & ";"
                            tempsql.CommandText = tempstring2
                            tempsql.ExecuteNonQuery()

                            Continue Do
                        ElseIf ex.Message.IndexOf("column ") <> -1 And ex.Message.IndexOf("adjusted") = -1 Then
                            tempstring2 = "ALTER TABLE " & desttable1 & " ADD COLUMN `"
                            tempint1 = ex.Message.IndexOf(Chr(34)) + 1
                            If tempint1 < 1 Then
                                tempint1 = ex.Message.IndexOf("'"c) + 1
                                tempint2 = ex.Message.IndexOf("'"c, tempint1)
                            Else
                                tempint2 = ex.Message.IndexOf(Chr(34), tempint1)
                            End If

                            ' If no quoted name is found, control falls through to Exit Do, so the
                            ' row is dropped without any message.
                            If tempint1 > 0 And tempint2 > 0 Then
                                tempstring2 = tempstring2 & ex.Message.Substring(tempint1, tempint2 - tempint1)
                                tempstring2 = tempstring2 & "` " & datatypename & ";"
                                tempsql.CommandText = tempstring2
                                tempsql.ExecuteNonQuery()


                                tempsql.Connection = MyConnection
                                Continue Do

                            End If
                        ElseIf ex.Message.IndexOf("adjusted") = -1 Then
                            showmessage("An error has occured: " & errormes)
                            showmessage("The query was: " & sqlinsert2)
                        End If
                    End Try
                    Exit Do
                Loop

            Next
        Catch ex As Exception
            showmessage("Error during database insert of mailbox data: " & ex.Message)
        End Try


        ' Releases the command and connection on every path that reaches the end. The early Exit
        ' Sub paths close the connection themselves.
        If tempsql IsNot Nothing Then
            tempsql.Dispose()
        End If
        If MyConnection IsNot Nothing Then
            If MyConnection.State = ConnectionState.Open Then
                MyConnection.Close()

            End If
            MyConnection.Dispose()
        End If
        swmyreader = Nothing
        tempsql = Nothing
        MyConnection = Nothing
    End Sub
    ''' <summary>
    ''' Turns any exception from the availability check into a message, so callers never see it
    ''' thrown.
    ''' </summary>
    Public Sub check_availability_safe()
        Try
            check_availability()
        Catch ex As Exception
            showmessage(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Availability check for one system whose results are only queued in CommandList. It first
    ''' queues a delete of the system's availability rows, then pings, connects to root\cimv2 and
    ''' verifies the CSName. Each failure queues a fresh availability row with the reason through
    ''' SystemDown, so a row exists only for a system found down. When the system is up, disk
    ''' free-space statistics and/or service states are queued, depending on MonitoringLevel and
    ''' ServiceCount.
    ''' </summary>
    Private Sub check_availability()
        Dim swPingstatus As Boolean = False
        Dim swquery As ObjectQuery = Nothing
        Dim swsearcher As ManagementObjectSearcher = Nothing
        Dim swResults As ManagementObjectCollection = Nothing
        Dim obj As ManagementObject = Nothing
        Dim cs_test As String = ""
        Dim scope As ManagementScope
        Dim driveletter As String = ""
        Dim driveletter_space As String = ""
        Dim ServiceName, ServiceStatus As String

        ServiceName = ""
        ServiceStatus = ""
        Dim checkservices As Boolean = False
        Dim tempobj As MySQLCommandDefinition
        Try
            tempobj = New MySQLCommandDefinition
            ' Availability rows use the upper-cased system name. The same form is used by
            ' SystemDown and every other statement in this check.
            tempobj.CommandText1 = "DELETE FROM availability WHERE system='" & mysql_escape_string(swmiswsysname.ToUpper) & "'"
            CommandList.Add(tempobj)
        Catch ex As Exception
            showmessage(ex.Message)
        End Try

        Try
            If ServiceCount > 0 Then
                checkservices = True
            End If
            ' "DISK" overrides ServiceCount, so disk-only monitoring never queries services even
            ' for systems that have monitors configured.
            If MonitoringLevel = "DISK" Then
                checkservices = False
            End If
        Catch ex As Exception
            showmessage(ex.Message)

        End Try
        swmilist_software_wmi = Nothing
        Try
            swPingstatus = My.Computer.Network.Ping(swmiswsysname)
        Catch ex As Exception
            swPingstatus = False
        End Try
        ' The DNS name is tried only after the plain name fails. In every other case the field is
        ' cleared, so the scope below uses the plain name and a later run needs the field set
        ' again.
        If swPingstatus = False And swmiswdnsname IsNot Nothing Then
            Try
                swPingstatus = My.Computer.Network.Ping(swmiswdnsname)
            Catch ex As Exception
                swPingstatus = False
            End Try
        Else
            swmiswdnsname = Nothing
        End If
        If swPingstatus = False Then
            SystemDown(swmiswsysname, swmiswsysname, "Ping failed")
            GoTo Skip1
        End If
        Try
            scope = New ManagementScope()
            scope.Path.Server = swmiswsysname
            ' Connects through the DNS name only when that name is the one that answered the ping.
            If swmiswdnsname IsNot Nothing Then
                scope.Path.Server = swmiswdnsname
            End If
            scope.Path.NamespacePath = "root\cimv2"
            scope.Options.EnablePrivileges = True
            scope.Options.Impersonation = ImpersonationLevel.Impersonate
            ' The local-machine test uses the plain system name even when the connection goes
            ' through the DNS name.
            If swmiswusername <> Nothing And swmiswpassword <> Nothing And swmiswsysname.ToLower <> My.Computer.Name.ToLower Then
                scope.Options.Username = swmiswusername
                scope.Options.Password = swmiswpassword
            End If
            scope.Connect()

            swquery = New ObjectQuery("SELECT CSName FROM Win32_OperatingSystem")
            swsearcher = New ManagementObjectSearcher(scope, swquery)
            swResults = swsearcher.Get
        Catch ex As Exception
            SystemDown(swmiswsysname, swmiswsysname, "WMI connection failed: " & ex.Message)
            GoTo Skip1
        End Try

        If swResults IsNot Nothing Then
            Try
                For Each obj In swResults
                    cs_test = obj("csname").ToString.ToLower
                    ' A different CSName means another machine answers at this name or address.
                    ' That counts as down, and the check stops before any disk or service data is
                    ' queued.
                    If cs_test <> swmiswsysname.ToLower Then
                        SystemDown(swmiswsysname, swmiswsysname, "System " & cs_test & " is using the IP of " & swmiswsysname)
                        GoTo Skip1
                    End If
                Next
            Catch ex As Exception
                ' cs_test may still be "" here, in which case the message reads "System  is not
                ' replying to WMI".
                SystemDown(swmiswsysname, swmiswsysname, "System " & cs_test & " is not replying to WMI")

                GoTo Skip1
            End Try
        End If
        ' Service-only monitoring skips straight to the service step. Disk rows and the
        ' systems.lastseen update are then not queued.
        If MonitoringLevel = "SERVICE" Then
            GoTo Skip0
        End If
        Try
            ' DriveType=3 limits the query to local fixed disks, so removable, network and optical
            ' drives produce no rows.
            swquery = New ObjectQuery("SELECT DeviceID,FreeSpace FROM Win32_LogicalDisk WHERE DriveType=3")
            swsearcher = New ManagementObjectSearcher(scope, swquery)
            swResults = swsearcher.Get
        Catch ex As Exception
            SystemDown(swmiswsysname, swmiswsysname, "System " & cs_test & " is not replying to WMI")

            GoTo Skip1
        End Try
        Try
            If swResults IsNot Nothing Then

                For Each obj In swResults

                    driveletter = ""
                    driveletter_space = ""
                    Try
                        driveletter = obj("DeviceID").ToString.ToLower
                        ' Free space is used as unquoted numeric text in the SQL that follows,
                        ' while the drive ID is upper-cased and escaped.
                        driveletter_space = obj("FreeSpace").ToString.ToLower
                        tempobj = New MySQLCommandDefinition
                        Try
                            ' A first sighting stores the same free space as both the current and
                            ' the maximum value, with the current time in both date columns.
                            tempobj.CommandText1 = "INSERT INTO disk_stats_fact (name,drivename,cur_free_space,cur_checkdate,max_free_space,max_checkdate) VALUES ('" & mysql_escape_string(swmiswsysname.ToUpper) & "','" & mysql_escape_string(driveletter.ToUpper) & "'," & driveletter_space & ",now()," & driveletter_space & ",now())"

                        Catch ex As Exception
                            showmessage("Error inserting drive space for " & swmiswsysname.ToUpper & ": " & ex.Message)

                        End Try
                        ' The INSERT is paired with ErrorText1 "duplicate" and a CommandText2
                        ' UPDATE of the current values for the same name and drive. This way an
                        ' existing disk row is refreshed instead of duplicated.
                        tempobj.ErrorText1 = "duplicate"
                        Try
                            tempobj.CommandText2 = "UPDATE disk_stats_fact SET cur_checkdate=now(),cur_free_space=" & driveletter_space & " WHERE name='" & mysql_escape_string(swmiswsysname.ToUpper) & "' AND drivename='" & mysql_escape_string(driveletter.ToUpper) & "'"
                            CommandList.Add(tempobj)
                            tempobj = New MySQLCommandDefinition
                            ' Raises the stored maximum only when the new free space exceeds it.
                            ' Example: with a stored maximum of 500, a reading of 700 sets the
                            ' maximum to 700, while 300 updates only the current value.
                            tempobj.CommandText1 = "UPDATE disk_stats_fact SET max_checkdate=now(),max_free_space=" & driveletter_space & " WHERE max_free_space<" & driveletter_space & " AND name='" & mysql_escape_string(swmiswsysname.ToUpper) & "' AND drivename='" & mysql_escape_string(driveletter.ToUpper) & "'"

                            CommandList.Add(tempobj)
                        Catch ex As Exception
                            showmessage("Error updating drive space for " & swmiswsysname.ToUpper & ": " & ex.Message)
                        End Try

                        Try
                            tempobj = New MySQLCommandDefinition
                            ' Queued once per disk, so a machine with three fixed disks queues
                            ' three identical lastseen updates. A machine with no fixed disk
                            ' queues none.
                            tempobj.CommandText1 = "UPDATE systems SET lastseen=now() WHERE upper(name)='" & mysql_escape_string(swmiswsysname.ToUpper) & "'"
                            CommandList.Add(tempobj)
                        Catch ex As Exception
                            showmessage("Error updating lastseen for " & swmiswsysname.ToUpper & ": " & ex.Message)
                        End Try

                    Catch ex As Exception
                        showmessage("General error 1 scanning drive space on " & swmiswsysname.ToUpper & ": " & ex.Message)
                    End Try

                    ' Each WMI object is disposed as soon as its disk has been processed. The
                    ' outer cleanup only handles the last object still referenced.
                    Try
                        If obj IsNot Nothing Then
                            obj.Dispose()

                        End If
                        obj = Nothing
                    Catch ex As Exception
                    End Try
                Next
            End If
        Catch ex As Exception
            showmessage("General error 2 scanning drive space on " & swmiswsysname.ToUpper & ": " & ex.Message)
        End Try
' Also the direct target for "SERVICE" monitoring. checkservices was fixed before the ping and
' decides whether anything happens here.
Skip0:
        If checkservices = True Then
            Try
                swquery = New ObjectQuery("SELECT DisplayName,State FROM Win32_Service")
                swsearcher = New ManagementObjectSearcher(scope, swquery)
                swResults = swsearcher.Get
            Catch ex As Exception
                showmessage("Error during service collection queryon " & swmiswsysname.ToUpper & ": " & ex.Message)
                GoTo Skip1
            End Try
            Try
                tempobj = New MySQLCommandDefinition
                ' The delete is queued only after the service query succeeded, so a failed query
                ' keeps the previous service snapshot in service_stats.
                tempobj.CommandText1 = "DELETE FROM service_stats WHERE systemname='" & mysql_escape_string(swmiswsysname.ToUpper) & "'"
                CommandList.Add(tempobj)
            Catch ex As Exception
                showmessage("Error removing service history for " & swmiswsysname.ToUpper & ": " & ex.Message)
                GoTo Skip1
            End Try
            Try

                If swResults IsNot Nothing Then

                    For Each obj In swResults

                        ServiceName = ""
                        ServiceStatus = ""

                        Try
                            ServiceName = obj("DisplayName").ToString
                            ServiceStatus = obj("State").ToString
                            Try
                                tempobj = New MySQLCommandDefinition
                                ' One row per service with the current time, holding its display
                                ' name and state as reported by WMI.
                                tempobj.CommandText1 = "INSERT INTO service_stats (checkdate,systemname,servicename,servicestatus) VALUES (now(),'" & mysql_escape_string(swmiswsysname.ToUpper) & "','" & mysql_escape_string(ServiceName) & "','" & mysql_escape_string(ServiceStatus) & "')"
                                CommandList.Add(tempobj)
                            Catch ex As Exception
                                showmessage("ODBC Error inserting service states for " & swmiswsysname.ToUpper & ": " & ex.Message)
                            End Try
                        Catch ex As Exception
                            showmessage("General error 2 inserting service states for " & swmiswsysname.ToUpper & ": " & ex.Message)
                        End Try
                    Next
                End If
            Catch ex As Exception
                showmessage("General error 1 scanning services on " & swmiswsysname.ToUpper & ": " & ex.Message)

            End Try

        End If

' Every path ends here. It releases the WMI objects and clears swmiswsysname, so the caller must
' assign the next system before calling again.
Skip1:
        scope = Nothing
        swquery = Nothing
        If swsearcher IsNot Nothing Then
            swsearcher.Dispose()
        End If
        swsearcher = Nothing
        If swResults IsNot Nothing Then
            swResults.Dispose()
        End If
        swResults = Nothing
        If obj IsNot Nothing Then
            obj.Dispose()

        End If
        obj = Nothing
        swmiswsysname = Nothing

    End Sub
    ''' <summary>
    ''' Same availability flow as check_availability, but statements run at once on a private ODBC
    ''' connection, between a BEGIN TRANSACTION and a COMMIT TRANSACTION sent as plain SQL. Service
    ''' collection depends on a count of service_monitor rows rather than ServiceCount. For each
    ''' disk, a count decides between INSERT and UPDATE.
    ''' </summary>
    Private Sub check_availability_old()

        Dim swPingstatus As Boolean = False
        Dim swquery As ObjectQuery = Nothing
        Dim swsearcher As ManagementObjectSearcher = Nothing
        Dim swResults As ManagementObjectCollection = Nothing
        Dim obj As ManagementObject = Nothing
        Dim cs_test As String = ""
        Dim scope As ManagementScope
        Dim driveletter As String = ""
        Dim driveletter_space As String = ""
        Dim driveletterc As Integer = 0
        Dim ServiceName, ServiceStatus As String
        Dim swmyconnection2 As OdbcConnection
        Dim swmycommand2 As New OdbcCommand
        swmyconnection2 = New OdbcConnection(MyConString)
        swPingstatus = False
        Try
            swmyconnection2.Open()
            swmycommand2.Connection = swmyconnection2
        Catch ex As OdbcException
            showmessage(ex.Message)
            GoTo Skip1
        End Try
        ServiceName = ""
        ServiceStatus = ""
        Dim checkservices As Boolean = False
        Dim ServCount As Integer = 0
        Try
            swmycommand2.Connection = swmyconnection2
            ' A failure to start the transaction is only reported, and the statements below still
            ' run.
            swmycommand2.CommandText = "BEGIN TRANSACTION"
            swmycommand2.ExecuteNonQuery()
        Catch ex As Exception
            showmessage("Availaibility Check: SQL transaction setup failed: " & ex.Message)
        End Try
        Try
            swmycommand2.Connection = swmyconnection2
            swmycommand2.CommandText = "DELETE FROM availability WHERE system='" & mysql_escape_string(swmiswsysname.ToUpper) & "'"
            swmycommand2.ExecuteNonQuery()
        Catch ex As OdbcException
            showmessage(ex.Message)
        End Try
        Try
            swmycommand2.Connection = swmyconnection2
            ' A count above zero means monitors are configured for this system, matching
            ' upper-cased names. "DISK" still overrides it.
            swmycommand2.CommandText = "SELECT count(*) FROM service_monitor WHERE upper(systemname)='" & mysql_escape_string(swmiswsysname.ToUpper) & "'"
            ServCount = swmycommand2.ExecuteScalar
            If ServCount > 0 Then
                checkservices = True
            End If
            If MonitoringLevel = "DISK" Then
                checkservices = False
            End If
        Catch ex As OdbcException
            showmessage(ex.Message)
        End Try
        swmilist_software_wmi = Nothing
        Try
            swPingstatus = My.Computer.Network.Ping(swmiswsysname)
        Catch ex As Exception
            swPingstatus = False
        End Try

        If swPingstatus = False Then
            ' On a failed ping nothing else is queried. SystemDownOld writes the row and commits,
            ' then control falls through to Skip1.
            SystemDownOld(swmiswsysname, swmyconnection2, swmycommand2, swmiswsysname, "Ping failed")

        Else
            Try
                scope = New ManagementScope()
                scope.Path.Server = swmiswsysname
                scope.Path.NamespacePath = "root\cimv2"
                scope.Options.EnablePrivileges = True
                scope.Options.Impersonation = ImpersonationLevel.Impersonate
                If swmiswusername <> Nothing And swmiswpassword <> Nothing And swmiswsysname.ToLower <> My.Computer.Name.ToLower Then
                    scope.Options.Username = swmiswusername
                    scope.Options.Password = swmiswpassword
                End If
                scope.Connect()

                swquery = New ObjectQuery("SELECT CSName FROM Win32_OperatingSystem")
                swsearcher = New ManagementObjectSearcher(scope, swquery)
                swResults = swsearcher.Get
            Catch ex As Exception
                SystemDownOld(swmiswsysname, swmyconnection2, swmycommand2, swmiswsysname, "WMI connection failed: " & ex.Message)
                GoTo Skip1
            End Try

            If swResults IsNot Nothing Then
                Try
                    For Each obj In swResults
                        cs_test = obj("csname").ToString.ToLower
                        If cs_test <> swmiswsysname.ToLower Then
                            SystemDownOld(swmiswsysname, swmyconnection2, swmycommand2, swmiswsysname, "System " & cs_test & " is using the IP of " & swmiswsysname)
                            GoTo Skip1
                        End If
                    Next
                Catch ex As Exception
                    SystemDownOld(swmiswsysname, swmyconnection2, swmycommand2, swmiswsysname, "System " & cs_test & " is not replying to WMI")
                    GoTo Skip1
                End Try
            End If
            If MonitoringLevel = "SERVICE" Then
                GoTo Skip0
            End If
            Try
                swquery = New ObjectQuery("SELECT DeviceID,FreeSpace FROM Win32_LogicalDisk WHERE DriveType=3")
                swsearcher = New ManagementObjectSearcher(scope, swquery)
                swResults = swsearcher.Get
            Catch ex As Exception
                SystemDownOld(swmiswsysname, swmyconnection2, swmycommand2, swmiswsysname, "System " & cs_test & " is not replying to WMI")
                GoTo Skip1
            End Try
            Try
                If swResults IsNot Nothing Then

                    For Each obj In swResults

                        driveletter = ""
                        driveletter_space = ""
                        Try
                            driveletter = obj("DeviceID").ToString.ToLower
                            driveletter_space = obj("FreeSpace").ToString.ToLower
                            Try
                                swmycommand2.Connection = swmyconnection2
                                swmycommand2.CommandText = "SELECT count(*) FROM disk_stats_fact WHERE name='" & mysql_escape_string(swmiswsysname.ToUpper) & "' AND drivename='" & mysql_escape_string(driveletter.ToUpper) & "'"
                                ' The count decides whether the disk needs a first INSERT or
                                ' updates of the current and maximum values. A failed count
                                ' abandons the remaining disks and the services.
                                driveletterc = swmycommand2.ExecuteScalar
                            Catch ex As OdbcException
                                showmessage("Error scanning drive space on " & swmiswsysname.ToUpper & ": " & ex.Message)
                                GoTo Skip1
                            End Try

                            If driveletterc = 0 Then
                                Try
                                    swmycommand2.Connection = swmyconnection2
                                    swmycommand2.CommandText = "INSERT INTO disk_stats_fact (name,drivename,cur_free_space,cur_checkdate,max_free_space,max_checkdate) VALUES ('" & mysql_escape_string(swmiswsysname.ToUpper) & "','" & mysql_escape_string(driveletter.ToUpper) & "'," & driveletter_space & ",now()," & driveletter_space & ",now())"
                                    swmycommand2.ExecuteNonQuery()
                                Catch ex As OdbcException
                                    showmessage("Error inserting drive space for " & swmiswsysname.ToUpper & ": " & ex.Message)
                                    ' After a failed insert, control still reaches the lastseen
                                    ' update at Skip2, so the system is marked as seen.
                                    GoTo Skip2
                                End Try
                            Else
                                Try
                                    swmycommand2.Connection = swmyconnection2
                                    swmycommand2.CommandText = "UPDATE disk_stats_fact SET cur_checkdate=now(),cur_free_space=" & driveletter_space & " WHERE name='" & mysql_escape_string(swmiswsysname.ToUpper) & "' AND drivename='" & mysql_escape_string(driveletter.ToUpper) & "'"
                                    swmycommand2.ExecuteNonQuery()
                                    ' Raises the maximum only when the new reading is larger, as
                                    ' in check_availability.
                                    swmycommand2.CommandText = "UPDATE disk_stats_fact SET max_checkdate=now(),max_free_space=" & driveletter_space & " WHERE max_free_space<" & driveletter_space & " AND name='" & mysql_escape_string(swmiswsysname.ToUpper) & "' AND drivename='" & mysql_escape_string(driveletter.ToUpper) & "'"
                                    swmycommand2.ExecuteNonQuery()
                                Catch ex As OdbcException
                                    showmessage("Error updating drive space for " & swmiswsysname.ToUpper & ": " & ex.Message)
                                End Try
                            End If
Skip2:
                            Try
                                swmycommand2.Connection = swmyconnection2
                                swmycommand2.CommandText = "UPDATE systems SET lastseen=now() WHERE upper(name)='" & mysql_escape_string(swmiswsysname.ToUpper) & "'"
                                swmycommand2.ExecuteNonQuery()
                            Catch ex As OdbcException
                                showmessage("Error updating lastseen for " & swmiswsysname.ToUpper & ": " & ex.Message)
                            End Try

                        Catch ex As Exception
                            showmessage("General error 1 scanning drive space on " & swmiswsysname.ToUpper & ": " & ex.Message)
                        End Try
                        Try
                            If obj IsNot Nothing Then
                                obj.Dispose()

                            End If
                            obj = Nothing
                        Catch ex As Exception
                        End Try
                    Next
                End If
            Catch ex As Exception
                showmessage("General error 2 scanning drive space on " & swmiswsysname.ToUpper & ": " & ex.Message)
            End Try
Skip0:
            If checkservices = True Then
                Try
                    swquery = New ObjectQuery("SELECT DisplayName,State FROM Win32_Service")
                    swsearcher = New ManagementObjectSearcher(scope, swquery)
                    swResults = swsearcher.Get
                Catch ex As Exception
                    showmessage("Error during service collection queryon " & swmiswsysname.ToUpper & ": " & ex.Message)
                    GoTo Skip1
                End Try
                Try
                    swmycommand2.Connection = swmyconnection2
                    swmycommand2.CommandText = "DELETE FROM service_stats WHERE systemname='" & mysql_escape_string(swmiswsysname.ToUpper) & "'"
                    swmycommand2.ExecuteNonQuery()
                Catch ex As OdbcException
                    showmessage("Error removing service history for " & swmiswsysname.ToUpper & ": " & ex.Message)
                    ' If the old service rows cannot be deleted, no new ones are inserted. This
                    ' keeps two snapshots from mixing in service_stats.
                    GoTo Skip1
                End Try
                Try

                    If swResults IsNot Nothing Then

                        For Each obj In swResults

                            ServiceName = ""
                            ServiceStatus = ""

                            Try
                                ServiceName = obj("DisplayName").ToString
                                ServiceStatus = obj("State").ToString
                                Try
                                    swmycommand2.Connection = swmyconnection2
                                    swmycommand2.CommandText = "INSERT INTO service_stats (checkdate,systemname,servicename,servicestatus) VALUES (now(),'" & mysql_escape_string(swmiswsysname.ToUpper) & "','" & mysql_escape_string(ServiceName) & "','" & mysql_escape_string(ServiceStatus) & "')"
                                    swmycommand2.ExecuteNonQuery()
                                Catch ex As OdbcException
                                    showmessage("ODBC Error inserting service states for " & swmiswsysname.ToUpper & ": " & ex.Message)
                                End Try
                            Catch ex As Exception
                                showmessage("General error 2 inserting service states for " & swmiswsysname.ToUpper & ": " & ex.Message)
                            End Try
                        Next
                    End If
                Catch ex As Exception
                    showmessage("General error 1 scanning services on " & swmiswsysname.ToUpper & ": " & ex.Message)

                End Try

            End If
        End If
' Reached on success and on most failure paths, so the commit and the disposal of the connection
' and command always run here.
Skip1:
        Try
            swmycommand2.Connection = swmyconnection2
            swmycommand2.CommandText = "COMMIT TRANSACTION"
            swmycommand2.ExecuteNonQuery()
        Catch ex As Exception
            showmessage("Availaibility Check: SQL transaction commit failed: " & ex.Message)
        End Try
        scope = Nothing
        swquery = Nothing
        If swsearcher IsNot Nothing Then
            swsearcher.Dispose()
        End If
        swsearcher = Nothing
        If swResults IsNot Nothing Then
            swResults.Dispose()
        End If
        swResults = Nothing
        If obj IsNot Nothing Then
            obj.Dispose()

        End If
        obj = Nothing
        swmiswsysname = Nothing
        If swmyconnection2 IsNot Nothing Then
            If swmyconnection2.State = ConnectionState.Open Then
                swmyconnection2.Close()
            End If
            swmyconnection2.Dispose()
        End If
        swmyconnection2 = Nothing
        If swmycommand2 IsNot Nothing Then
            swmycommand2.Dispose()
        End If
        swmycommand2 = Nothing

    End Sub
    ''' <summary>
    ''' Writes the down row with the upper-cased name and reason, then commits the transaction
    ''' opened by check_availability_old. Failures of either statement are only shown.
    ''' </summary>
    Public Sub SystemDownOld(ByVal swmisysname As String, ByRef swmimyconnection2 As OdbcConnection, ByRef swmimycommand2 As OdbcCommand, ByVal availsysname As String, ByVal ermessage As String)

        Try
            swmimycommand2.Connection = swmimyconnection2
            swmimycommand2.CommandText = "INSERT INTO availability (lastcheck,system,error) VALUES (now(),'" & mysql_escape_string(availsysname.ToUpper) & "','" & mysql_escape_string(ermessage) & "')"
            swmimycommand2.ExecuteNonQuery()
        Catch ex As OdbcException
            showmessage(ex.Message)
        End Try
        Try
            swmimycommand2.CommandText = "COMMIT TRANSACTION"
            swmimycommand2.ExecuteNonQuery()
        Catch ex As Exception
            showmessage("System Down: SQL transaction commit failed: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Queues the down row for check_availability. The Catch handles only OdbcException, so a
    ''' missing CommandList throws NullReferenceException to the caller.
    ''' </summary>
    Public Sub SystemDown(ByVal swmisysname As String, ByVal availsysname As String, ByVal ermessage As String)
        Dim tempsql As MySQLCommandDefinition
        Try
            tempsql = New MySQLCommandDefinition
            tempsql.CommandText1 = "INSERT INTO availability (lastcheck,system,error) VALUES (now(),'" & mysql_escape_string(availsysname.ToUpper) & "','" & mysql_escape_string(ermessage) & "')"
            CommandList.Add(tempsql)
        Catch ex As OdbcException
            showmessage(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Checks that the machine reached as swmiswsysname reports the same CSName. It returns that
    ''' name lowercased on a match, or an error sentence otherwise, and never Nothing. On a match it
    ''' also queues a 30-day cleanup of iphistory, one iphistory row per adapter address and one
    ''' machistory insert-or-update per MAC address.
    ''' </summary>
    Public Function validate_comp_name() As String
        Dim swquery As ObjectQuery = Nothing
        Dim swsearcher As ManagementObjectSearcher = Nothing
        Dim swResults As ManagementObjectCollection = Nothing
        Dim obj As ManagementObject = Nothing
        Dim cs_test As String = ""
        Dim scope As ManagementScope = Nothing
        Dim compisok As String = "Systemname could not be read through WMI"
        Dim swipaddress() As String = Nothing
        Dim swMACAddress As String = Nothing
        Dim tempsql As MySQLCommandDefinition

        Dim tempstring1 As String

        scope = New ManagementScope()
        scope.Path.Server = swmiswsysname
        scope.Path.NamespacePath = "root\cimv2"
        scope.Options.EnablePrivileges = True
        scope.Options.Impersonation = ImpersonationLevel.Impersonate
        If swmiswusername <> Nothing And swmiswpassword <> Nothing And swmiswsysname.ToLower <> My.Computer.Name.ToLower Then
            scope.Options.Username = swmiswusername
            scope.Options.Password = swmiswpassword
        End If
        Try
            scope.Connect()
        Catch ex As Exception

            scope = Nothing
            compisok = "Systemname could not be read through WMI"
            GoTo Skip1
        End Try
        Try


            swquery = New ObjectQuery("SELECT csname FROM Win32_OperatingSystem")
            swsearcher = New ManagementObjectSearcher(scope, swquery)
            swResults = swsearcher.Get
        Catch ex As Exception
            scope = Nothing
            If swquery IsNot Nothing Then
                swquery = Nothing
            End If
            If swsearcher IsNot Nothing Then
                swsearcher.Dispose()
            End If
            swsearcher = Nothing
            If swResults IsNot Nothing Then
                swResults.Dispose()
            End If
            swResults = Nothing
            compisok = "General error during WMI query"
            GoTo Skip1
        End Try
        Try
            ' With several results the last one decides. An empty collection leaves the default
            ' error sentence in compisok.
            For Each obj In swResults


                cs_test = obj("csname").ToString.ToLower

                If cs_test <> swmiswsysname.ToLower Then
                    compisok = "Systemname could not be read through WMI"

                Else
                    compisok = cs_test.ToLower
                End If
                If obj IsNot Nothing Then
                    obj.Dispose()

                End If
                obj = Nothing
            Next
        Catch ex As Exception
            compisok = "Systemname could not be read through WMI"
        End Try
        ' compisok equals cs_test only on a match. When nothing was read, cs_test is "" and
        ' compisok still holds the default sentence, so no history is queued.
        If compisok = cs_test.ToLower Then
            Try


                swquery = New ObjectQuery("Select IPAddress,MACAddress from Win32_NetworkAdapterConfiguration")
                swsearcher = New ManagementObjectSearcher(scope, swquery)
                swResults = swsearcher.Get
            Catch ex As Exception
                scope = Nothing
                If swquery IsNot Nothing Then
                    swquery = Nothing
                End If
                If swsearcher IsNot Nothing Then
                    swsearcher.Dispose()
                End If
                swsearcher = Nothing
                If swResults IsNot Nothing Then
                    swResults.Dispose()
                End If
                swResults = Nothing

                GoTo Skip1
            End Try
            Try
                tempsql = New MySQLCommandDefinition
                ' Queued before the new addresses, so entries older than 30 days are pruned and
                ' this run's addresses are kept.
                tempsql.CommandText1 = "DELETE FROM iphistory WHERE upper(systemname)='" & mysql_escape_string(swmiswsysname.ToUpper) & "' AND checkdate<now()-interval '30 days'"
                CommandList.Add(tempsql)
            Catch ex As Exception
                showmessage("Error during iphistory cleanup:" & ex.Message)
            End Try
            Try

                For Each obj In swResults

                    If obj IsNot Nothing Then
                        ' IPAddress is an array that can hold several addresses per adapter.
                        ' Adapters without IP configuration return Nothing and are skipped.
                        swipaddress = CType(obj("IPAddress"), String())
                        If swipaddress IsNot Nothing Then
                            For Each tempstring1 In swipaddress

                                Try
                                    tempsql = New MySQLCommandDefinition
                                    tempsql.CommandText1 = "INSERT INTO iphistory (systemname,ipaddress,checkdate) VALUES ('" & mysql_escape_string(swmiswsysname.ToUpper) & "','" & mysql_escape_string(tempstring1) & "',now())"
                                    CommandList.Add(tempsql)
                                Catch ex As Exception
                                    showmessage("Error during iphistory update:" & ex.Message)
                                End Try
                            Next
                        End If
                        swMACAddress = obj("MACAddress")
                        If swMACAddress IsNot Nothing Then
                            Try
                                tempsql = New MySQLCommandDefinition
                                tempsql.CommandText1 = "INSERT INTO machistory (systemname,macaddress,discovered,lastseen) VALUES ('" & mysql_escape_string(swmiswsysname.ToUpper) & "','" & mysql_escape_string(swMACAddress) & "',now(),now())"
                                ' An existing MAC row is meant to be refreshed rather than
                                ' duplicated. The definition therefore carries the INSERT, the
                                ' error text "duplicate" and an UPDATE of lastseen for the same
                                ' system and MAC.
                                tempsql.ErrorText1 = "duplicate"
                                tempsql.CommandText2 = "UPDATE machistory SET lastseen=now() WHERE upper(systemname)='" & mysql_escape_string(swmiswsysname.ToUpper) & "' AND macaddress='" & mysql_escape_string(swMACAddress) & "'"


                                CommandList.Add(tempsql)
                            Catch ex As Exception
                                showmessage("Error during machistory update:" & ex.Message)
                            End Try

                        End If
                    End If
                Next

            Catch ex As Exception

            End Try
        End If
        If swquery IsNot Nothing Then
            swquery = Nothing
        End If
        If swsearcher IsNot Nothing Then
            swsearcher.Dispose()
        End If
        If obj IsNot Nothing Then
            obj.Dispose()

        End If
        If swResults IsNot Nothing Then
            swResults.Dispose()
        End If
        swsearcher = Nothing
        swResults = Nothing
        swquery = Nothing
        obj = Nothing
        scope = Nothing

Skip1:
        Return compisok

    End Function
    ''' <summary>
    ''' Same CSName check as validate_comp_name, but the history statements run at once through
    ''' run_query and run_query2 on the given connection and command. Its result is computed the
    ''' same way: the lowercased name on a match, otherwise an error sentence.
    ''' </summary>
    Public Function validate_comp_name_Old(ByRef swmyconnection As OdbcConnection, ByRef swmimycommand2 As OdbcCommand) As String
        Dim swquery As ObjectQuery = Nothing
        Dim swsearcher As ManagementObjectSearcher = Nothing
        Dim swResults As ManagementObjectCollection = Nothing
        Dim obj As ManagementObject = Nothing
        Dim cs_test As String = ""
        Dim scope As ManagementScope = Nothing
        Dim compisok As String = "Systemname could not be read through WMI"
        Dim swipaddress() As String = Nothing
        Dim swMACAddress As String = Nothing

        Dim tempstring1 As String

        scope = New ManagementScope()
        scope.Path.Server = swmiswsysname
        scope.Path.NamespacePath = "root\cimv2"
        scope.Options.EnablePrivileges = True
        scope.Options.Impersonation = ImpersonationLevel.Impersonate
        If swmiswusername <> Nothing And swmiswpassword <> Nothing And swmiswsysname.ToLower <> My.Computer.Name.ToLower Then
            scope.Options.Username = swmiswusername
            scope.Options.Password = swmiswpassword
        End If
        Try
            scope.Connect()
        Catch ex As Exception

            scope = Nothing
            compisok = "Systemname could not be read through WMI"
            GoTo Skip1
        End Try
        Try


            swquery = New ObjectQuery("SELECT csname FROM Win32_OperatingSystem")
            swsearcher = New ManagementObjectSearcher(scope, swquery)
            swResults = swsearcher.Get
        Catch ex As Exception
            scope = Nothing
            If swquery IsNot Nothing Then
                swquery = Nothing
            End If
            If swsearcher IsNot Nothing Then
                swsearcher.Dispose()
            End If
            swsearcher = Nothing
            If swResults IsNot Nothing Then
                swResults.Dispose()
            End If
            swResults = Nothing
            compisok = "General error during WMI query"
            GoTo Skip1
        End Try
        Try

            For Each obj In swResults


                cs_test = obj("csname").ToString.ToLower

                If cs_test <> swmiswsysname.ToLower Then
                    compisok = "Systemname could not be read through WMI"

                Else
                    compisok = cs_test.ToLower
                End If
                If obj IsNot Nothing Then
                    obj.Dispose()

                End If
                obj = Nothing
            Next
        Catch ex As Exception
            compisok = "Systemname could not be read through WMI"
        End Try
        ' Calling validate_comp_name repeats the whole WMI check and also adds its history
        ' statements to CommandList. That list must exist even on this path, and the block below
        ' runs only when both checks agree.
        If validate_comp_name() = cs_test.ToLower Then
            Try


                swquery = New ObjectQuery("Select IPAddress,MACAddress from Win32_NetworkAdapterConfiguration")
                swsearcher = New ManagementObjectSearcher(scope, swquery)
                swResults = swsearcher.Get
            Catch ex As Exception
                scope = Nothing
                If swquery IsNot Nothing Then
                    swquery = Nothing
                End If
                If swsearcher IsNot Nothing Then
                    swsearcher.Dispose()
                End If
                swsearcher = Nothing
                If swResults IsNot Nothing Then
                    swResults.Dispose()
                End If
                swResults = Nothing

                GoTo Skip1
            End Try
            Try
                ' Uses the caller's command object, so its CommandText is overwritten. The caller
                ' must set the text again before reusing the command.
                swmimycommand2.CommandText = "DELETE FROM iphistory WHERE upper(systemname)='" & mysql_escape_string(swmiswsysname.ToUpper) & "' AND checkdate<now()-interval '30 days'"
                run_query(swmyconnection, swmimycommand2)
            Catch ex As OdbcException
                showmessage("Error during iphistory cleanup:" & ex.Message)
            End Try
            Try
                swmimycommand2.CommandText = "DELETE FROM machistory WHERE upper(systemname)='" & mysql_escape_string(swmiswsysname.ToUpper) & "' AND checkdate<now()-interval '30 days'"

            Catch ex As OdbcException
                showmessage("Error during iphistory cleanup:" & ex.Message)
            End Try

            Try
                For Each obj In swResults

                    If obj IsNot Nothing Then
                        swipaddress = CType(obj("IPAddress"), String())
                        If swipaddress IsNot Nothing Then
                            For Each tempstring1 In swipaddress

                                Try
                                    swmimycommand2.CommandText = "INSERT INTO iphistory (systemname,ipaddress,checkdate) VALUES ('" & mysql_escape_string(swmiswsysname.ToUpper) & "','" & mysql_escape_string(tempstring1) & "',now())"
                                    run_query(swmyconnection, swmimycommand2)
                                Catch ex As OdbcException
                                    showmessage("Error during iphistory update:" & ex.Message)
                                End Try
                            Next
                        End If
                        swMACAddress = obj("MACAddress")
                        If swMACAddress IsNot Nothing Then
                            Try
                                swmimycommand2.CommandText = "INSERT INTO machistory (systemname,macaddress,discovered,lastseen) VALUES ('" & mysql_escape_string(swmiswsysname.ToUpper) & "','" & mysql_escape_string(swMACAddress) & "',now(),now())"
                                ' run_query2 returns True when the INSERT hit a duplicate key.
                                ' Only then is lastseen updated. Example: a MAC already stored
                                ' gets a new lastseen, while a new MAC gets a fresh row.
                                If run_query2(swmyconnection, swmimycommand2) = True Then
                                    swmimycommand2.CommandText = "UPDATE machistory SET lastseen=now() WHERE upper(systemname)='" & mysql_escape_string(swmiswsysname.ToUpper) & "' AND macaddress='" & mysql_escape_string(swMACAddress) & "'"
                                    Try
                                        run_query(swmyconnection, swmimycommand2)
                                    Catch ex3 As Exception

                                    End Try
                                End If
                            Catch ex2 As OdbcException
                                showmessage("Error during machistory update:" & ex2.Message)
                            End Try

                        End If
                    End If
                Next
            Catch ex As Exception

            End Try
        End If
        If swquery IsNot Nothing Then
            swquery = Nothing
        End If
        If swsearcher IsNot Nothing Then
            swsearcher.Dispose()
        End If
        If obj IsNot Nothing Then
            obj.Dispose()

        End If
        If swResults IsNot Nothing Then
            swResults.Dispose()
        End If
        swsearcher = Nothing
        swResults = Nothing
        swquery = Nothing
        obj = Nothing
        scope = Nothing

Skip1:
        Return compisok

    End Function
    ''' <summary>
    ''' Returns the running services of the named system, or Nothing when an exception escapes
    ''' list_services; its early exits also return Nothing.
    ''' </summary>
    Public Function list_services_safe(ByVal systemname As String) As ArrayList
        Dim tempresult As ArrayList
        Try
            tempresult = list_services(systemname)
        Catch ex As Exception
            tempresult = Nothing
            showmessage(ex.Message)
        End Try
        Return tempresult
    End Function
    ''' <summary>
    ''' Builds the list of running services for one system. It looks up credentials in the
    ''' repository, decodes the password, pings the name (then the stored DNS host name), connects
    ''' to root\cimv2 and checks the CSName. Each service whose State is "Running" becomes a
    ''' ServiceDefinition. Exits before the service query return Nothing instead of an empty list.
    ''' </summary>
    Private Function list_services(ByVal systemname As String) As ArrayList
        Dim swlicense As LicenseCrypt
        Dim swarray2 As ArrayList = Nothing
        Dim swmyconnection2 As OdbcConnection
        Dim swPingstatus As Boolean = False
        Dim swsearcher As ManagementObjectSearcher
        swmyconnection2 = New OdbcConnection(MyConString)
        Dim swmycommand As New OdbcCommand
        Dim swQuery As ObjectQuery = Nothing
        Dim tempmonitoring As ServiceDefinition
        Dim swResults As ManagementObjectCollection = Nothing
        Dim swObj As ManagementObject = Nothing
        Dim cs_test As String = ""
        Dim ServiceName, ServiceStatus As String
        Dim swmyreader As OdbcDataReader
        swsearcher = Nothing
        Dim mycommandstring As String = ""
        Dim radminusername As String = ""
        Dim radminpassword As String = ""
        swlicense = New LicenseCrypt(pass2)
        Dim dnshostname As String = ""

        ServiceName = ""
        ServiceStatus = ""
        Try
            swmyconnection2.Open()
            swmycommand.Connection = swmyconnection2
        Catch ex As OdbcException
            showmessage(ex.Message)
            GoTo Skip1
        End Try
        ' The ? placeholder takes the lowercased name. A system qualifies only through an ldap
        ' domain matching its DNS suffix or a systemsadvanced entry, and LIMIT 1 keeps at most one
        ' row.
        mycommandstring = "SELECT distinct(name),ldap.username,ldap.password,systemsadvanced.username,systemsadvanced.password,dnshostname FROM systems left join ldap on lower(substr(dnshostname,position('.' in dnshostname)+1)) =lower(ldap.dnsdomain) LEFT JOIN software on upper(software.system)=upper(systems.name) LEFT JOIN systemsadvanced on upper(systems.name)=upper(systemsadvanced.systemname)  where (ldap.dnsdomain IS NOT NULL OR systemsadvanced.username IS NOT NULL) AND lower(name) = ? order by name LIMIT 1"
        Try
            swmycommand.Connection = swmyconnection2
            swmycommand.CommandText = mycommandstring
            swmycommand.Parameters.AddWithValue("name", systemname.ToLower)
            swmyreader = swmycommand.ExecuteReader(CommandBehavior.SingleResult)
        Catch ex As OdbcException
            showmessage(ex.Message)
            GoTo Skip2
        End Try

        Do While swmyreader.Read
            radminusername = Nothing
            radminpassword = Nothing
            If swmyreader.IsDBNull(1) = False Then
                radminusername = swmyreader.GetValue(1)

            End If
            If swmyreader.IsDBNull(2) = False Then
                radminpassword = swmyreader.GetValue(2)

            End If
            ' systemsadvanced columns are read after the ldap ones, so per-system credentials
            ' override domain credentials whenever they are present.
            If swmyreader.IsDBNull(3) = False Then
                radminusername = swmyreader.GetValue(3)

            End If
            If swmyreader.IsDBNull(4) = False Then
                radminpassword = swmyreader.GetValue(4)

            End If
            If swmyreader.IsDBNull(5) = False Then

                dnshostname = swmyreader.GetValue(5)
            End If
            ' When decoding throws, the value read from the database is kept unchanged and used as
            ' the password.
            Try
                radminpassword = swlicense.DoDecoding(radminpassword)
            Catch ex As Exception
                radminpassword = radminpassword
            End Try

        Loop

        Try
            swPingstatus = My.Computer.Network.Ping(systemname)
        Catch ex As Exception
            swPingstatus = False
        End Try
        ' Falls back to the DNS host name from the repository. With no row found it is "", and
        ' Ping then fails, ending the method with Nothing.
        If swPingstatus = False Then
            Try
                systemname = dnshostname
                swPingstatus = My.Computer.Network.Ping(systemname)
            Catch ex As Exception
                swPingstatus = False
            End Try

        End If
        If swPingstatus = False Then
            showmessage("WMI Connection Failed: Could not ping the system")
            swmyconnection2.Close()
            swmyconnection2.Dispose()
            swmyconnection2 = Nothing
            swmycommand.Dispose()
            swmycommand = Nothing

            GoTo Skip1
        End If
        Dim scope As ManagementScope

        scope = New ManagementScope
        scope.Path.Server = systemname
        scope.Path.NamespacePath = "root\cimv2"
        scope.Options.EnablePrivileges = True
        scope.Options.Impersonation = ImpersonationLevel.Impersonate
        ' Empty credentials count as unset, so a system without stored credentials is queried as
        ' the current user.
        If radminusername <> Nothing And radminpassword <> Nothing And systemname.ToLower <> My.Computer.Name.ToLower Then
            scope.Options.Username = radminusername
            scope.Options.Password = radminpassword
        End If
        Try
            scope.Connect()
        Catch ex As Exception
            showmessage("WMI Connection Failed: " & ex.Message)
            GoTo Skip2

        End Try
        swQuery = New ObjectQuery("SELECT CSName FROM Win32_OperatingSystem")
        swsearcher = New ManagementObjectSearcher(scope, swQuery)
        Try
            swResults = swsearcher.Get
        Catch ex As Exception
            showmessage(ex.Message)
            GoTo Skip2
        End Try
        Try
            For Each swObj In swResults
                cs_test = swObj("csname").ToString.ToLower
                ' The name check is skipped when the fallback replaced systemname with
                ' dnshostname. Example: if the plain name failed to ping and the DNS host name
                ' answered, any CSName is accepted.
                If cs_test <> systemname.ToLower And dnshostname <> systemname Then
                    swmyconnection2.Close()
                    swmyconnection2.Dispose()
                    swmyconnection2 = Nothing
                    swmycommand.Dispose()
                    swmycommand = Nothing
                    ' A mismatch returns Nothing, not an empty list, because swarray2 has not been
                    ' created yet.
                    GoTo Skip1
                End If
                If swObj IsNot Nothing Then
                    swObj.Dispose()

                End If
                swObj = Nothing
            Next
        Catch ex As Exception
            swmyconnection2.Close()
            swmyconnection2.Dispose()
            swmyconnection2 = Nothing
            swmycommand.Dispose()
            swmycommand = Nothing
            GoTo Skip1
        End Try
        Try

            swQuery = Nothing
            If swsearcher IsNot Nothing Then
                swsearcher.Dispose()
            End If
            If swResults IsNot Nothing Then
                swResults.Dispose()
            End If
        Catch ex As Exception
            showmessage("Error during GC 1 of service listing for : " & systemname)
        End Try

        swQuery = New ObjectQuery("SELECT DisplayName,State FROM Win32_Service")
        swsearcher = New ManagementObjectSearcher(scope, swQuery)
        ' This query sits outside any Try, so its failure propagates to list_services_safe.
        swResults = swsearcher.Get
        swarray2 = New ArrayList
        Try

            For Each swObj In swResults

                ServiceName = ""
                ServiceStatus = ""
                Try
                    ServiceName = swObj("DisplayName").ToString
                    ServiceStatus = swObj("State").ToString
                    Try
                        tempmonitoring = New ServiceDefinition
                        tempmonitoring.ServiceName = ServiceName
                        tempmonitoring.ServiceStatus = ServiceStatus
                        ' The comparison ignores case. Stopped and paused services are read but
                        ' left out of the result.
                        If ServiceStatus.ToUpper = "RUNNING" Then

                            swarray2.Add(tempmonitoring)
                        End If
                    Catch ex As OdbcException
                        showmessage("Error scanning services on " & systemname.ToUpper & ": " & ex.Message)

                    End Try

                Catch ex As Exception
                    showmessage("Error scanning services on " & systemname.ToUpper & ": " & ex.Message)
                End Try
                If swObj IsNot Nothing Then
                    swObj.Dispose()

                End If
                swObj = Nothing
            Next

        Catch ex As Exception
            showmessage("General error scanning services on " & systemname.ToUpper & ": " & ex.Message)

        End Try
' Connection and query failures land here with swarray2 still Nothing. Cleanup also clears
' swmiswsysname, although this method works from its parameter.
Skip2:

        Try
            swQuery = Nothing
            If swsearcher IsNot Nothing Then
                swsearcher.Dispose()
            End If
            If swResults IsNot Nothing Then
                swResults.Dispose()
            End If

            scope = Nothing
            swmiswsysname = Nothing

            If swmyconnection2 IsNot Nothing Then
                If swmyconnection2.State = ConnectionState.Open Then
                    swmyconnection2.Close()
                End If
                swmyconnection2.Dispose()
            End If
            swmyconnection2 = Nothing
            If swmycommand IsNot Nothing Then
                swmycommand.Dispose()
            End If
            swmycommand = Nothing
        Catch ex As Exception
            showmessage("Error during final GC in service listing of: " & systemname)
        End Try
Skip1:
        Return swarray2

    End Function

    ''' <summary>
    ''' Creates an instance with all fields at their defaults. CommandList, the DataTables and the
    ''' target fields must be assigned before use.
    ''' </summary>
    Public Sub New()

    End Sub
End Class
