' Imports IAS log lines from a text file into two database tables over ODBC, picking up where the
' previous run stopped. Sync_IAS works on a .tmp copy of the file named by srcfile. It looks up in
' iasimported how many lines were already consumed for this file and computer, skips them, and on
' a first run creates the iaslogs and iasdblogs tables. Each remaining line becomes an INSERT
' built by ias_log or iasdb_log, which use ias_resolve and ias_resolvedb to turn attribute numbers
' or field positions into column names and some coded values into labels. The consumed count is
' then written back to iasimported, and srcfile must be set before Sync_IAS_safe is called.
Imports System.Data.Odbc
Imports System.Management
Imports System.IO
Public Class IAS_Sync
    ''' <summary>
    ''' Path of the log file to import. Together with the computer name it is the key under which
    ''' progress is stored in iasimported, and the working copy sits beside it with .tmp appended.
    ''' </summary>
    Public srcfile As String = ""
    Public numerrors As Integer = 0

    ''' <summary>
    ''' Runs the import and turns any exception that escapes Sync_IAS into a message through
    ''' showmessage, so it does not reach the caller.
    ''' </summary>
    Public Sub Sync_IAS_safe()
        Try
            Sync_IAS()
        Catch ex As Exception
            showmessage(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maps an attribute number, given as text, to a column-style name. For Service-Type (6),
    ''' Packet-Type (4136) and Reason-Code (4142) it also rewrites the caller's value in place to a
    ''' label. Numbers 107 to 255 give "Ascend Special #" plus the number, and a number without an
    ''' entry, or text that is not a number, gives Unknown. Example: ostr 6 with ostr2 2 returns
    ''' Service-Type and sets ostr2 to Framed.
    ''' </summary>
    Private Function ias_resolve(ByVal ostr As String, ByRef ostr2 As String) As String
        Dim nstr As String
        ' nstr and tmp both start as the original text, so a result still equal to tmp at the end
        ' means no entry matched.
        nstr = ostr
        Dim tmp As String
        tmp = ostr
        Try
            ' An empty number or value becomes 9999, which has no entry, so an empty number
            ' resolves to Unknown. Because ostr2 is ByRef, an empty value also comes back to the
            ' caller as 9999.
            If ostr = "" Then ostr = "9999"
            If ostr2 = "" Then ostr2 = "9999"
            Dim myint As Long = 0
            ' CInt throws for text that is not a number, which jumps to the Catch below with nstr
            ' still equal to tmp, so the result is Unknown.
            myint = CInt(ostr)
            Dim myint2 As Long = 0
            If myint = 1 Then
                nstr = "User-Name"
            End If
            If myint = 4 Then
                nstr = "NAS-IP-Address"
            End If
            If myint = 5 Then
                nstr = "NAS-Port"
            End If
            If myint = 6 Then
                nstr = "Service-Type"
                ' The value is converted only inside the branches that label it, so a non-numeric
                ' value for any other attribute raises nothing.
                myint2 = CInt(ostr2)
                If myint2 = 1 Then
                    ostr2 = "Login"
                End If
                If myint2 = 2 Then
                    ostr2 = "Framed"
                End If
                If myint2 = 3 Then
                    ostr2 = "Callback Login"
                End If
                If myint2 = 4 Then
                    ostr2 = "Callback Framed"
                End If
                If myint2 = 5 Then
                    ostr2 = "Outbound"
                End If
                If myint2 = 6 Then
                    ostr2 = "Administrative"
                End If
                If myint2 = 7 Then
                    ostr2 = "NAS Prompt"
                End If
                If myint2 = 8 Then
                    ostr2 = "Authenticate Only"
                End If
                If myint2 = 9 Then
                    ostr2 = "Callback NAS Prompt"
                End If
            End If
            If myint = 7 Then
                nstr = "Framed-Protocol"
            End If
            If myint = 8 Then
                nstr = "Framed-IP-Address"
            End If
            If myint = 9 Then
                nstr = "Framed-IP-Netmask"
            End If
            If myint = 10 Then
                nstr = "Framed-Routing"
            End If
            If myint = 11 Then
                nstr = "Filter-Id"
            End If
            If myint = 12 Then
                nstr = "Framed-MTU"
            End If
            If myint = 13 Then
                nstr = "Framed-Compression"
            End If
            If myint = 14 Then
                nstr = "Login-IP-Host"
            End If
            If myint = 15 Then
                nstr = "Login-Service"
            End If
            If myint = 16 Then
                nstr = "Login-TCP-Port"
            End If
            If myint = 18 Then
                nstr = "Reply-Message"
            End If
            If myint = 19 Then
                nstr = "Callback-Number"
            End If
            If myint = 20 Then
                nstr = "Callback-Id"
            End If
            If myint = 22 Then
                nstr = "Framed-Route"
            End If
            If myint = 23 Then
                nstr = "Framed-IPX-Network"
            End If
            If myint = 25 Then
                nstr = "Class"
            End If
            If myint = 26 Then
                nstr = "Vendor-Specific"
            End If
            If myint = 27 Then
                nstr = "Session-Timeout"
            End If
            If myint = 28 Then
                nstr = "Idle-Timeout"
            End If
            If myint = 29 Then
                nstr = "Termination-Action"
            End If
            If myint = 30 Then
                nstr = "Called-Station-Id"
            End If
            If myint = 31 Then
                nstr = "Calling-Station-Id"
            End If
            If myint = 32 Then
                nstr = "NAS-Identifier"
            End If
            If myint = 34 Then
                nstr = "Login-LAT-Service"
            End If
            If myint = 35 Then
                nstr = "Login-LAT-Node"
            End If
            If myint = 36 Then
                nstr = "Login-LAT-Group"
            End If
            If myint = 37 Then
                nstr = "Framed-AppleTalk-Link"
            End If
            If myint = 38 Then
                nstr = "Framed-AppleTalk-Network"
            End If
            If myint = 39 Then
                nstr = "Framed-AppleTalk-Zone"
            End If
            If myint = 40 Then
                nstr = "Acct-Status-Type"
            End If
            If myint = 41 Then
                nstr = "Acct-Delay-Time"
            End If
            If myint = 42 Then
                nstr = "Acct-Input-Octets"
            End If
            If myint = 43 Then
                nstr = "Acct-Output-Octets"
            End If
            If myint = 44 Then
                nstr = "Acct-Session-Id"
            End If
            If myint = 45 Then
                nstr = "Acct-Authentic"
            End If
            If myint = 46 Then
                nstr = "Acct-Session-Time"
            End If
            If myint = 47 Then
                nstr = "Acct-Input-Packets"
            End If
            If myint = 48 Then
                nstr = "Acct-Output-Packets"
            End If
            If myint = 49 Then
                nstr = "Acct-Terminate-Clause"
            End If
            If myint = 50 Then
                nstr = "Acct-Multi-Ssn-Id"
            End If
            If myint = 51 Then
                nstr = "Acct-Link-Count"
            End If
            If myint = 55 Then
                nstr = "Event-Timestamp"
            End If
            If myint = 61 Then
                nstr = "NAS-Port-Type"
            End If
            If myint = 62 Then
                nstr = "Port-Limit"
            End If
            If myint = 63 Then
                nstr = "Login-LAT-Port"
            End If
            If myint = 64 Then
                nstr = "Tunnel-Type"
            End If
            If myint = 65 Then
                nstr = "Tunnel-Medium-Type"
            End If
            If myint = 66 Then
                nstr = "Tunnel-Client-Endpt"
            End If
            If myint = 67 Then
                nstr = "Tunnel-Server-Endpt"
            End If
            If myint = 68 Then
                nstr = "Acct-Tunnel-Conn"
            End If
            If myint = 75 Then
                nstr = "Password-Retry"
            End If
            If myint = 76 Then
                nstr = "Prompt"
            End If
            If myint = 77 Then
                nstr = "Connect-Info"
            End If
            If myint = 78 Then
                nstr = "Configuration-Token"
            End If
            If myint = 81 Then
                nstr = "Tunnel-Pvt-Group-ID"
            End If
            If myint = 82 Then
                nstr = "Tunnel-Assignment-ID"
            End If
            If myint = 83 Then
                nstr = "Tunnel-Preference"
            End If
            If myint = 85 Then
                nstr = "Acct-Interim-Interval"
            End If
            ' The whole range 107 to 255 resolves to a numbered name. Sync_IAS leaves this range
            ' out of the iaslogs columns, and ias_log drops names containing Ascend, so these
            ' attributes are not stored.
            If myint >= 107 And myint <= 255 Then
                nstr = "Ascend Special #" & CStr(myint)
            End If
            If myint = 4100 Then
                nstr = "Saved-RADIUS-Framed-Route"
            End If
            If myint = 4108 Then
                nstr = "Client-IP-Address"
            End If
            If myint = 4116 Then
                nstr = "NAS-Manufacturer"
            End If
            If myint = 4121 Then
                nstr = "MS-CHAP-Error"
            End If
            If myint = 4127 Then
                nstr = "Authentication-Type"
            End If
            If myint = 4128 Then
                nstr = "Client-Friendly-Name"
            End If
            If myint = 4129 Then
                nstr = "SAM-Account-Name"
            End If
            If myint = 4130 Then
                nstr = "Fully-Qualified-User-Name"
            End If
            If myint = 4132 Then
                nstr = "EAP-Friendly-Name"
            End If
            If myint = 4136 Then
                nstr = "Packet-Type"
                myint2 = CInt(ostr2)
                If myint2 = 1 Then
                    ostr2 = "Accept-Request"
                End If
                If myint2 = 2 Then
                    ostr2 = "Access-Accept"
                End If
                If myint2 = 3 Then
                    ostr2 = "Access-Reject"
                End If
                If myint2 = 4 Then
                    ostr2 = "Accounting-Request"
                End If
            End If
            If myint = 4142 Then
                nstr = "Reason-Code"
                ' Only the listed reason codes get a label; any other number stays as its numeric
                ' text.
                myint2 = CInt(ostr2)
                If myint2 = 0 Then
                    ostr2 = "IAS_SUCCESS"
                End If
                If myint2 = 1 Then
                    ostr2 = "IAS_INTERNAL_ERROR"
                End If
                If myint2 = 2 Then
                    ostr2 = "IAS_ACCESS_DENIED"
                End If
                If myint2 = 3 Then
                    ostr2 = "IAS_MALFORMED_REQUEST"
                End If
                If myint2 = 4 Then
                    ostr2 = "IAS_GLOBAL_CATALOG_UNAVAILABLE"
                End If
                If myint2 = 5 Then
                    ostr2 = "IAS_DOMAIN_UNAVAILABLE"
                End If
                If myint2 = 6 Then
                    ostr2 = "IAS_SERVER_UNAVAILABLE"
                End If
                If myint2 = 7 Then
                    ostr2 = "IAS_NO_SUCH_DOMAIN"
                End If
                If myint2 = 8 Then
                    ostr2 = "IAS_NO_SUCH_USER"
                End If
                If myint2 = 16 Then
                    ostr2 = "IAS_AUTH_FAILURE"
                End If
                If myint2 = 17 Then
                    ostr2 = "IAS_CHANGE_PASSWORD_FAILURE"
                End If
                If myint2 = 18 Then
                    ostr2 = "IAS_UNSUPPORTED_AUTH_TYPE"
                End If
                If myint2 = 32 Then
                    ostr2 = "IAS_LOCAL_USERS_ONLY"
                End If
                If myint2 = 33 Then
                    ostr2 = "IAS_PASSWORD_MUST_CHANGE"
                End If
                If myint2 = 34 Then
                    ostr2 = "IAS_ACCOUNT_DISABLED"
                End If
                If myint2 = 35 Then
                    ostr2 = "IAS_ACCOUNT_EXPIRED"
                End If
                If myint2 = 36 Then
                    ostr2 = "IAS_ACCOUNT_LOCKED_OUT"
                End If
                If myint2 = 37 Then
                    ostr2 = "IAS_INVALID_LOGON_HOURS"
                End If
                If myint2 = 38 Then
                    ostr2 = "IAS_ACCOUNT_RESTRICTION"
                End If
                If myint2 = 48 Then
                    ostr2 = "IAS_NO_POLICY_MATCH"
                End If
                If myint2 = 64 Then
                    ostr2 = "IAS_DIALIN_LOCKED_OUT"
                End If
                If myint2 = 65 Then
                    ostr2 = "IAS_DIALIN_DISABLED"
                End If
                If myint2 = 66 Then
                    ostr2 = "IAS_INVALID_AUTH_TYPE"
                End If
                If myint2 = 67 Then
                    ostr2 = "IAS_INVALID_CALLING_STATION"
                End If
                If myint2 = 68 Then
                    ostr2 = "IAS_INVALID_DIALIN_HOURS"
                End If
                If myint2 = 69 Then
                    ostr2 = "IAS_INVALID_CALLED_STATION"
                End If
                If myint2 = 70 Then
                    ostr2 = "IAS_INVALID_PORT_TYPE"
                End If
                If myint2 = 71 Then
                    ostr2 = "IAS_INVALID_RESTRICTION"
                End If
                If myint2 = 80 Then
                    ostr2 = "IAS_NO_RECORD"
                End If
                If myint2 = 96 Then
                    ostr2 = "IAS_SESSION_TIMEOUT"
                End If
                If myint2 = 97 Then
                    ostr2 = "IAS_UNEXPECTED_REQUEST"
                End If
            End If
            If myint = 4149 Then
                nstr = "NP-Policy-Name"
            End If
            ' A number without an entry leaves nstr equal to the original text and is reported as
            ' Unknown, the word the callers test for to drop the attribute.
            If nstr = tmp Then
                nstr = "Unknown"
            End If
        Catch ex As Exception
            ' A failure converting the number lands here with nstr unchanged. A failure converting
            ' the value of a labelled attribute also lands here, but nstr already holds the name,
            ' so the name is kept and the value is returned unlabelled. Example: ostr 6 with ostr2
            ' abc gives Service-Type and abc.
            If nstr = tmp Then
                nstr = "Unknown"
            End If
        End Try
        Return nstr
    End Function
    ''' <summary>
    ''' Maps a field position in a database-format line to its column name. For Packet-Type (5),
    ''' Service-Type (23), Authentication-Type (24) and Reason-Code (26) it rewrites the caller's
    ''' value to a label. An empty value at those positions makes CInt throw, and the Catch keeps
    ''' the name already set with the value left empty. Position 0, or any position above 60, gives
    ''' Unknown. Example: position 24 with value 4 returns Authentication-Type and sets the value to
    ''' MS-CHAP v2.
    ''' </summary>
    Private Function ias_resolvedb(ByVal ostr As Long, ByRef ostr2 As String) As String
        Dim nstr As String
        nstr = ostr.ToString
        Dim tmp As String
        ' tmp holds the position as text, the same as nstr's starting value, so an unmatched
        ' position can be recognised at the end.
        tmp = ostr
        Try
            Dim myint As Long = 0
            Dim myint2 As Long = 0
            myint = ostr
            If myint = 1 Then
                nstr = "ComputerName"
            End If
            If myint = 2 Then
                nstr = "ServiceName"
            End If
            If myint = 3 Then
                nstr = "Record-Date"
            End If
            If myint = 4 Then
                nstr = "Record-Time"
            End If
            If myint = 5 Then
                nstr = "Packet-Type"
                myint2 = CInt(ostr2)
                If myint2 = 1 Then
                    ostr2 = "Accept-Request"
                End If
                If myint2 = 2 Then
                    ostr2 = "Access-Accept"
                End If
                If myint2 = 3 Then
                    ostr2 = "Access-Reject"
                End If
                If myint2 = 4 Then
                    ostr2 = "Accounting-Request"
                End If
            End If
            If myint = 6 Then
                nstr = "User-Name"
            End If
            If myint = 7 Then
                nstr = "Fully-Qualified-User-Name"
            End If
            If myint = 8 Then
                nstr = "Called-Station-Id"
            End If
            If myint = 9 Then
                nstr = "Calling-Station-Id"
            End If
            If myint = 10 Then
                nstr = "Callback-Number"
            End If
            If myint = 11 Then
                nstr = "Framed-IP-Address"
            End If
            If myint = 12 Then
                nstr = "NAS-Identifier"
            End If
            If myint = 13 Then
                nstr = "NAS-IP-Address"
            End If
            If myint = 14 Then
                nstr = "NAS-Port"
            End If
            If myint = 15 Then
                nstr = "Client-Vendor"
            End If
            If myint = 16 Then
                nstr = "Client-IP-Address"
            End If
            If myint = 17 Then
                nstr = "Client-Friendly-Name"
            End If
            If myint = 18 Then
                nstr = "Event-Timestamp"
            End If
            If myint = 19 Then
                nstr = "Port-Limit"
            End If
            If myint = 20 Then
                nstr = "NAS-Port-Type"
            End If
            If myint = 21 Then
                nstr = "Connect-Info"
            End If
            If myint = 22 Then
                nstr = "Framed-Protocol"
            End If
            If myint = 23 Then
                nstr = "Service-Type"
                myint2 = CInt(ostr2)
                If myint2 = 1 Then
                    ostr2 = "Login"
                End If
                If myint2 = 2 Then
                    ostr2 = "Framed"
                End If
                If myint2 = 3 Then
                    ostr2 = "Callback Login"
                End If
                If myint2 = 4 Then
                    ostr2 = "Callback Framed"
                End If
                If myint2 = 5 Then
                    ostr2 = "Outbound"
                End If
                If myint2 = 6 Then
                    ostr2 = "Administrative"
                End If
                If myint2 = 7 Then
                    ostr2 = "NAS Prompt"
                End If
                If myint2 = 8 Then
                    ostr2 = "Authenticate Only"
                End If
                If myint2 = 9 Then
                    ostr2 = "Callback NAS Prompt"
                End If
            End If
            If myint = 24 Then
                nstr = "Authentication-Type"
                myint2 = CInt(ostr2)
                If myint2 = 1 Then
                    ostr2 = "PAP"
                End If
                If myint2 = 2 Then
                    ostr2 = "CHAP"
                End If
                If myint2 = 3 Then
                    ostr2 = "MS-CHAP v1"
                End If
                If myint2 = 4 Then
                    ostr2 = "MS-CHAP v2"
                End If
                If myint2 = 5 Then
                    ostr2 = "EAP"
                End If
                If myint2 = 7 Then
                    ostr2 = "None"
                End If
                If myint2 = 8 Then
                    ostr2 = "Custom"
                End If
            End If
            If myint = 25 Then
                nstr = "NP-Policy-Name"
            End If
            If myint = 26 Then
                nstr = "Reason-Code"
                myint2 = CInt(ostr2)
                If myint2 = 0 Then
                    ostr2 = "IAS_SUCCESS"
                End If
                If myint2 = 1 Then
                    ostr2 = "IAS_INTERNAL_ERROR"
                End If
                If myint2 = 2 Then
                    ostr2 = "IAS_ACCESS_DENIED"
                End If
                If myint2 = 3 Then
                    ostr2 = "IAS_MALFORMED_REQUEST"
                End If
                If myint2 = 4 Then
                    ostr2 = "IAS_GLOBAL_CATALOG_UNAVAILABLE"
                End If
                If myint2 = 5 Then
                    ostr2 = "IAS_DOMAIN_UNAVAILABLE"
                End If
                If myint2 = 6 Then
                    ostr2 = "IAS_SERVER_UNAVAILABLE"
                End If
                If myint2 = 7 Then
                    ostr2 = "IAS_NO_SUCH_DOMAIN"
                End If
                If myint2 = 8 Then
                    ostr2 = "IAS_NO_SUCH_USER"
                End If
                If myint2 = 16 Then
                    ostr2 = "IAS_AUTH_FAILURE"
                End If
                If myint2 = 17 Then
                    ostr2 = "IAS_CHANGE_PASSWORD_FAILURE"
                End If
                If myint2 = 18 Then
                    ostr2 = "IAS_UNSUPPORTED_AUTH_TYPE"
                End If
                If myint2 = 32 Then
                    ostr2 = "IAS_LOCAL_USERS_ONLY"
                End If
                If myint2 = 33 Then
                    ostr2 = "IAS_PASSWORD_MUST_CHANGE"
                End If
                If myint2 = 34 Then
                    ostr2 = "IAS_ACCOUNT_DISABLED"
                End If
                If myint2 = 35 Then
                    ostr2 = "IAS_ACCOUNT_EXPIRED"
                End If
                If myint2 = 36 Then
                    ostr2 = "IAS_ACCOUNT_LOCKED_OUT"
                End If
                If myint2 = 37 Then
                    ostr2 = "IAS_INVALID_LOGON_HOURS"
                End If
                If myint2 = 38 Then
                    ostr2 = "IAS_ACCOUNT_RESTRICTION"
                End If
                If myint2 = 48 Then
                    ostr2 = "IAS_NO_POLICY_MATCH"
                End If
                If myint2 = 64 Then
                    ostr2 = "IAS_DIALIN_LOCKED_OUT"
                End If
                If myint2 = 65 Then
                    ostr2 = "IAS_DIALIN_DISABLED"
                End If
                If myint2 = 66 Then
                    ostr2 = "IAS_INVALID_AUTH_TYPE"
                End If
                If myint2 = 67 Then
                    ostr2 = "IAS_INVALID_CALLING_STATION"
                End If
                If myint2 = 68 Then
                    ostr2 = "IAS_INVALID_DIALIN_HOURS"
                End If
                If myint2 = 69 Then
                    ostr2 = "IAS_INVALID_CALLED_STATION"
                End If
                If myint2 = 70 Then
                    ostr2 = "IAS_INVALID_PORT_TYPE"
                End If
                If myint2 = 71 Then
                    ostr2 = "IAS_INVALID_RESTRICTION"
                End If
                If myint2 = 80 Then
                    ostr2 = "IAS_NO_RECORD"
                End If
                If myint2 = 96 Then
                    ostr2 = "IAS_SESSION_TIMEOUT"
                End If
                If myint2 = 97 Then
                    ostr2 = "IAS_UNEXPECTED_REQUEST"
                End If
            End If
            If myint = 27 Then
                nstr = "Class"
            End If
            If myint = 28 Then
                nstr = "Session-Timeout"
            End If
            If myint = 29 Then
                nstr = "Idle-Timeout"
            End If
            If myint = 30 Then
                nstr = "Termination-Action"
            End If
            If myint = 31 Then
                nstr = "EAP-Friendly-Name"
            End If
            If myint = 32 Then
                nstr = "Acct-Status-Type"
            End If
            If myint = 33 Then
                nstr = "Acct-Delay-Time"
            End If
            If myint = 34 Then
                nstr = "Acct-Input-Octets"
            End If
            If myint = 35 Then
                nstr = "Acct-Output-Octets"
            End If
            If myint = 36 Then
                nstr = "Acct-Session-Id"
            End If
            If myint = 37 Then
                nstr = "Acct-Authentic"
            End If
            If myint = 38 Then
                nstr = "Acct-Session-Time"
            End If
            If myint = 39 Then
                nstr = "Acct-Input-Packets"
            End If
            If myint = 40 Then
                nstr = "Acct-Output-Packets"
            End If
            If myint = 41 Then
                nstr = "Acct-Terminate-Clause"
            End If
            If myint = 42 Then
                nstr = "Acct-Multi-Ssn-Id"
            End If
            If myint = 43 Then
                nstr = "Acct-Link-Count"
            End If
            If myint = 44 Then
                nstr = "Acct-Interim-Interval"
            End If
            If myint = 45 Then
                nstr = "Tunnel-Type"
            End If
            If myint = 46 Then
                nstr = "Tunnel-Medium-Type"
            End If
            If myint = 47 Then
                nstr = "Tunnel-Client-Endpt"
            End If
            If myint = 48 Then
                nstr = "Tunnel-Server-Endpt"
            End If
            If myint = 49 Then
                nstr = "Acct-Tunnel-Conn"
            End If
            If myint = 50 Then
                nstr = "Tunnel-Pvt-Group-ID"
            End If
            If myint = 51 Then
                nstr = "Tunnel-Assignment-ID"
            End If
            If myint = 52 Then
                nstr = "Tunnel-Preference"
            End If
            If myint = 53 Then
                nstr = "MS-Acct-Auth-Type"
            End If
            If myint = 54 Then
                nstr = "MS-Acct-EAP-Type"
            End If
            If myint = 55 Then
                nstr = "MS-RAS-Version"
            End If
            If myint = 56 Then
                nstr = "MS-RAS-Vendor"
            End If
            If myint = 57 Then
                nstr = "MS-CHAP-Error"
            End If
            If myint = 58 Then
                nstr = "MS-CHAP-Domain"
            End If
            If myint = 59 Then
                nstr = "MS-MPPE-Encryption-Types"
            End If
            If myint = 60 Then
                nstr = "MS-MPPE-Encryption-Policy"
            End If
            ' An unmatched position becomes Unknown, which iasdb_log uses to leave that field out
            ' of the insert.
            If nstr = tmp Then
                nstr = "Unknown"
            End If
        Catch ex As Exception
            If nstr = tmp Then
                nstr = "Unknown"
            End If
        End Try
        Return nstr
    End Function

    ''' <summary>
    ''' Imports the lines of srcfile not consumed in earlier runs. It reads a .tmp copy, and the
    ''' count stored for this file and computer says how many lines to skip. Each setup step that
    ''' fails reports a message and returns early, closing what it had opened.
    ''' </summary>
    Private Sub Sync_IAS()
        Dim mystr As String
        Dim j As Integer
        Dim mysql As String
        ' MyConString is the ODBC connection string, defined outside this class.
        Dim myCon As New OdbcConnection(MyConString)
        Dim Mycommand As New OdbcCommand
        Dim MyDR As OdbcDataReader = Nothing
        Dim imported As Integer = 0
        Dim sql As String = ""
        Dim totallines As Long = 0
        Try
            ' A leftover copy from the previous run is removed first, because File.Copy without
            ' the overwrite flag throws when the target exists.
            If System.IO.File.Exists(srcfile & ".tmp") Then
                System.IO.File.Delete(srcfile & ".tmp")
            End If
        Catch ex As Exception
            showmessage("Error removing old tmp file " & srcfile & ".tmp")
            Exit Sub
        End Try
        Try
            System.IO.File.Copy(srcfile, srcfile & ".tmp")
            System.Threading.Thread.Sleep(2000)
        Catch ex As Exception
            showmessage("Error copying to tmp file " & srcfile & ".tmp")
            Exit Sub
        End Try

        Dim FS As StreamReader
        Try
            ' The message names the source path, although the file being opened is the .tmp copy.
            FS = File.OpenText(srcfile & ".tmp")
        Catch ex As Exception
            showmessage("Error opening file " & srcfile)
            Exit Sub
        End Try
        Try
            myCon.Open()
        Catch ex As OdbcException
            showmessage(ex.Message)
            FS.Close()
            Exit Sub
        End Try


        ' Progress is keyed by the source path and the local computer name, so the same path
        ' imported from two computers keeps two separate counts.
        sql = "SELECT numlines from iasimported WHERE filename = '" & mysql_escape_string(srcfile) & "' AND servername='" & mysql_escape_string(My.Computer.Name) & "'"
        Try
            Mycommand.Connection = myCon
            Mycommand.CommandText = sql
            ' This command object is reused for every later statement, and its Connection stays
            ' set to myCon from here on.
            MyDR = Mycommand.ExecuteReader(CommandBehavior.Default)
        Catch ex As OdbcException
            showmessage(ex.Message)
            showmessage("The query was: " & vbCr & sql)
            FS.Close()
            myCon.Close()
            Exit Sub
        End Try


        imported = 0

        ' If several rows match, the last non-null numlines wins. With no row, imported stays 0
        ' and the file is treated as new.
        While MyDR.Read()
            If Not MyDR.IsDBNull(0) Then
                imported = MyDR.GetValue(0)
            End If
        End While
        MyDR.Close()
        If imported > 1 Then
            For j = 0 To imported - 2
                mystr = FS.ReadLine
                totallines = totallines + 1
            Next
            mystr = FS.ReadLine()
        Else
            ' A stored count of 0 or 1 counts as a fresh file. The first line is read and, if the
            ' file is not empty, both tables are created.
            mystr = FS.ReadLine()
            If Not mystr Is Nothing Then
                ' Builds the iaslogs column list: fixed columns for the six leading fields, then
                ' one text column for each name ias_resolve knows among the numbers 0 to 4500.
                mysql = "CREATE TABLE iaslogs (id SERIAL,servername text,NAS_IP_Address text,User_Name text,Record_Date text,Record_Time text,Service_Name text,Computer_Name text,"
                Dim fieldnum As Integer = 0
                Dim rstring As String
                Dim rstring2 As String
                For fieldnum = 0 To 4500
                    ' A dummy value of 1 keeps the value conversion inside ias_resolve from
                    ' failing. The label it produces is not used.
                    rstring2 = "1"

                    rstring = ias_resolve(fieldnum.ToString, rstring2)
                    ' Names from the 107 to 255 range and Unknown are left out. Hyphens and #
                    ' become underscores, the same change ias_log makes when it writes column
                    ' names.
                    If rstring <> fieldnum.ToString And (fieldnum < 107 Or fieldnum > 255) And Not rstring = "Unknown" Then
                        ' The duplicate check is a substring search over the whole statement so
                        ' far. For example, User-Name (1) becomes User_Name, which is already
                        ' among the fixed columns, so it is not added again.
                        If mysql.IndexOf(rstring.Replace("-", "_").Replace("#", "_")) = -1 Then
                            mysql = mysql & mysql_escape_string(rstring.Replace("-", "_").Replace("#", "_")) & " text,"

                        End If
                    End If
                Next

                mysql = mysql & " PRIMARY KEY (id))"


                Mycommand.Connection = myCon
                Mycommand.CommandText = mysql
                Try
                    Mycommand.ExecuteNonQuery()
                Catch ex As Exception
                    ' CREATE TABLE fails when the table already exists. Errors whose text contains
                    ' "exists" are not shown, so a repeated first run goes on to the import.
                    If ex.Message.ToLower.IndexOf("exists") = -1 Then
                        showmessage("Error during table creation: " & ex.Message)
                    End If

                End Try

                ' iasdblogs gets one text column for each named position 1 to 60 from
                ' ias_resolvedb, in position order.
                mysql = "CREATE TABLE iasdblogs (id SERIAL,servername text,"
                fieldnum = 1
                Dim rstring3 As String
                For fieldnum = 1 To 60
                    rstring2 = "1"
                    rstring3 = ias_resolvedb(fieldnum, rstring2)
                    If rstring3 <> fieldnum.ToString And Not rstring3 = "Unknown" Then
                        If mysql.IndexOf(rstring3.Replace("-", "_").Replace("#", "_")) = -1 Then
                            mysql = mysql & mysql_escape_string(rstring3.Replace("-", "_").Replace("#", "_")) & " text,"

                        End If
                    End If
                Next

                mysql = mysql & " PRIMARY KEY (id))"


                Mycommand.Connection = myCon
                Mycommand.CommandText = mysql
                Try
                    Mycommand.ExecuteNonQuery()
                Catch ex As Exception
                    If ex.Message.ToLower.IndexOf("exists") = -1 Then
                        showmessage("Error during table creation: " & ex.Message)
                    End If

                End Try
            End If
        End If


        Try
            ' Counts the line just read, so totallines equals the number of ReadLine calls so far.
            totallines = totallines + 1
        Catch ex As Exception

        End Try
        ' An empty file, or one with no new lines, ends here and leaves iasimported as it was.
        If mystr Is Nothing Then
            Try
                FS.Close()
                myCon.Close()
                Mycommand.Dispose()
                myCon.Dispose()
                Exit Sub
            Catch ex As Exception
                Exit Sub

            End Try

        End If
        sql = ""
        While Not mystr Is Nothing
            ' A line containing a quote-comma-quote sequence is taken as the quoted database
            ' format and goes to iasdb_log. Every other line is parsed by ias_log.
            If mystr.IndexOf(""",""") = -1 Then
                sql = ias_log(mystr)
            Else
                sql = iasdb_log(mystr)
            End If
            Mycommand.CommandText = sql
            Try
                ' A failed insert is reported and skipped. The line still counts as consumed, so
                ' the next run does not retry it.
                Mycommand.ExecuteNonQuery()
            Catch ex As Exception
                showmessage(ex.Message)
            End Try

            ' The read that returns Nothing is counted too, which is why the stored count is one
            ' above the lines consumed.
            mystr = FS.ReadLine()
            totallines = totallines + 1
        End While

        imported = 0
        ' ExecuteNonQuery returns the number of rows updated; 0 means there is no progress row yet
        ' for this file and computer.
        sql = "UPDATE iasimported SET numlines=" & CStr(totallines) & " WHERE filename = '" & mysql_escape_string(srcfile) & "' AND servername='" & mysql_escape_string(My.Computer.Name) & "'"
        Try
            Mycommand.Connection = myCon
            Mycommand.CommandText = sql
            imported = Mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            showmessage(ex.Message)
            showmessage("The query was: " & vbCr & sql)
        End Try

        ' Inserts the progress row when the update matched nothing. This also runs when the update
        ' raised an OdbcException, because imported was reset to 0 before it.
        If imported = 0 Then
            sql = "INSERT INTO iasimported (numlines,filename,servername) VALUES (" & CStr(totallines) & ",'" & mysql_escape_string(srcfile) & "','" & mysql_escape_string(My.Computer.Name) & "')"
            Try
                Mycommand.Connection = myCon
                Mycommand.CommandText = sql
                Mycommand.ExecuteNonQuery()
            Catch ex As OdbcException
                showmessage(ex.Message)
                showmessage("The query was: " & vbCr & sql)
            End Try
        End If


        ' The .tmp copy stays on disk and is deleted at the start of the next run.
        myCon.Close()
        FS.Close()
    End Sub
    ''' <summary>
    ''' Builds an INSERT into iaslogs from one comma-separated line. The first six fields get fixed
    ''' names, and after them fields come in pairs of attribute number and value, resolved through
    ''' ias_resolve. Example: a,b,c,d,e,f,6,2,4136,1 names a to f from NAS-IP-Address to
    ''' Computer-Name, then adds Service-Type Framed and Packet-Type Accept-Request. If something
    ''' throws before the statement is assembled, SELECT 1+1 is returned, which inserts nothing.
    ''' </summary>
    Private Function ias_log(ByVal logline As String) As String
        Dim mysql As String = "SELECT 1+1"

        Dim fieldnum As Integer = 0
        Dim vals As New ArrayList
        Dim v() As String
        Dim insertstring As String = ""

        Try
            ' The loop runs while a comma remains. A last field with no comma after it is kept
            ' only when it is the value half of a pair; within the first six fields it is dropped,
            ' so "a,b" yields only a.
            Do While logline.IndexOf(",") <> -1
                Dim namevalue(1) As String
                Try
                    namevalue(0) = logline.Substring(0, logline.IndexOf(","))
                Catch ex As Exception

                End Try
                Try
                    logline = logline.Substring(logline.IndexOf(",") + 1)
                Catch ex As Exception

                End Try
                ' The first six fields (fieldnum 0 to 5) are single values with fixed names. After
                ' those, each step takes two fields: an attribute number and its value.
                If fieldnum > 5 Then

                    Try
                        If logline.IndexOf(",") <> -1 Then
                            namevalue(1) = logline.Substring(0, logline.IndexOf(","))
                            logline = logline.Substring(logline.IndexOf(",") + 1)

                        Else
                            ' With no comma left, the rest of the line is the value, and clearing
                            ' logline ends the loop.
                            namevalue(1) = logline
                            logline = ""
                        End If

                    Catch ex As Exception

                    End Try
                    Try
                        ' The array element is passed ByRef, so ias_resolve can replace the value
                        ' with its label while it resolves the name.
                        namevalue(0) = ias_resolve(namevalue(0), namevalue(1))
                    Catch ex As Exception

                    End Try
                Else
                    ' For the first six fields, the text just read is the value itself, named by
                    ' its position.
                    namevalue(1) = namevalue(0)

                    If fieldnum = 0 Then
                        namevalue(0) = "NAS-IP-Address"
                    End If
                    If fieldnum = 1 Then
                        namevalue(0) = "User-Name"
                    End If
                    If fieldnum = 2 Then
                        namevalue(0) = "Record-Date"
                    End If
                    If fieldnum = 3 Then
                        namevalue(0) = "Record-Time"
                    End If
                    If fieldnum = 4 Then
                        namevalue(0) = "Service-Name"
                    End If
                    If fieldnum = 5 Then
                        namevalue(0) = "Computer-Name"

                    End If
                End If
                ' Each entry is a two-element array holding the name and then the value, the shape
                ' the assembly loop below reads.
                vals.Add(namevalue)
                fieldnum = fieldnum + 1
            Loop


            ' The column list and the value list are built in step, and each entry ends in a
            ' separator that is trimmed after the loop.
            mysql = "INSERT INTO iaslogs (id,servername,"
            insertstring = "(default,'" & mysql_escape_string(My.Computer.Name) & "','"

            For Each v In vals
                ' Names containing "Unknown" or "Ascend" have no column and are left out. A name
                ' already in the column list is skipped along with its value, so an attribute
                ' repeated in one line keeps its first value.
                If mysql.IndexOf("," & v(0).Replace("-", "_") & ",") = -1 And v(0).IndexOf("Unknown") = -1 And v(0).IndexOf("Ascend") = -1 Then
                    mysql = mysql & mysql_escape_string(v(0).Replace("-", "_")) & ","
                    insertstring = insertstring & mysql_escape_string(v(1)) & "','"
                End If
            Next
            ' Drops the trailing comma from the column list. Example: values x and y give
            ' (default,'host','x','y',' and cutting the last two characters leaves
            ' (default,'host','x','y' before the closing parenthesis. With no entries, only id and
            ' servername are inserted.
            mysql = mysql.Substring(0, mysql.Length - 1) & ") VALUES "
            insertstring = insertstring.Substring(0, insertstring.Length - 2) & ")"
            mysql = mysql & insertstring
        Catch ex As Exception

        End Try

        Return mysql

    End Function
    ''' <summary>
    ''' Builds an INSERT into iasdblogs from one database-format line, naming each field by its
    ''' position, starting at 1, through ias_resolvedb. A quoted field may contain commas, because
    ''' it ends at the next quote-comma pair. Positions that resolve to Unknown are left out of the
    ''' insert. If something throws before the statement is assembled, SELECT 1+1 is returned.
    ''' </summary>
    Private Function iasdb_log(ByVal logline As String) As String
        Dim mysql As String = "SELECT 1+1"

        Dim fieldnum As Integer = 0
        Dim vals As New ArrayList
        Dim v() As String
        Dim insertstring As String = ""

        Try
            fieldnum = 1
            Do While logline.IndexOf(",") <> -1
                Dim namevalue(1) As String
                namevalue(0) = "Unknown"
                namevalue(1) = "Unknown"
                Try
                    namevalue(1) = logline.Substring(0, logline.IndexOf(","))

                    ' An empty field becomes a single space so the first-character test below has
                    ' a character to read. It is turned back into an empty value afterwards.
                    If namevalue(1) = "" Then
                        namevalue(1) = " "

                    End If
                    ' A field starting with a quote is read as a quoted string; any other field
                    ' ends at the next comma.
                    If namevalue(1).Substring(0, 1) = """" Then
                        ' With no quote-comma after it, the quoted field is the last one.
                        If logline.IndexOf(""",") = -1 Then Exit Do
                        ' Takes the text between the opening quote and the next quote-comma, then
                        ' moves past both characters. Example: "a,b",c gives the value a,b and
                        ' leaves c.
                        namevalue(1) = logline.Substring(1, logline.IndexOf(""",") - 1)


                        logline = logline.Substring(logline.IndexOf(""",") + 2)
                    Else
                        logline = logline.Substring(logline.IndexOf(",") + 1)
                    End If

                    If namevalue(1) = " " Then
                        namevalue(1) = ""
                    End If
                Catch ex As Exception

                End Try

                ' ias_resolvedb names the field from its position and may replace the value with a
                ' label through the ByRef element.
                namevalue(0) = ias_resolvedb(fieldnum, namevalue(1))
                vals.Add(namevalue)
                fieldnum = fieldnum + 1
            Loop
            Try
                ' The text after the last comma is the final field, and it is also what remains
                ' after the Exit Do above. If it starts with a quote, its first and last
                ' characters are removed. It is added at the next position number even when empty.
                If logline.Length > 0 Then
                    If logline.Substring(0, 1) = """" Then
                        logline = logline.Substring(1, logline.Length - 2)
                    End If
                    Dim tmp(1) As String
                    tmp(1) = logline
                    tmp(0) = ias_resolvedb(fieldnum, tmp(1))
                    vals.Add(tmp)
                Else
                    Dim tmp(1) As String
                    tmp(1) = logline
                    tmp(0) = ias_resolvedb(fieldnum, tmp(1))
                    vals.Add(tmp)
                End If

            Catch ex As Exception

            End Try

            mysql = "INSERT INTO iasdblogs (id,servername,"
            insertstring = "(default,'" & mysql_escape_string(My.Computer.Name) & "','"

            For Each v In vals
                ' Uses the same assembly as ias_log: a repeated name keeps its first value, and
                ' Unknown and Ascend names are skipped.
                If mysql.IndexOf("," & v(0).Replace("-", "_") & ",") = -1 And v(0).IndexOf("Unknown") = -1 And v(0).IndexOf("Ascend") = -1 Then
                    mysql = mysql & mysql_escape_string(v(0).Replace("-", "_")) & ","
                    insertstring = insertstring & mysql_escape_string(v(1)) & "','"
                End If
            Next
            mysql = mysql.Substring(0, mysql.Length - 1) & ") VALUES "
            insertstring = insertstring.Substring(0, insertstring.Length - 2) & ")"
            mysql = mysql & insertstring
        Catch ex As Exception

        End Try

        Return mysql

    End Function

End Class
