' Holds the program's shared state as public module fields, plus a few helpers that read or format
' it. Connection strings, right flags, mail settings, sync switches and per-source connection
' slots are read throughout the program, and many of them are filled by
' SettingsNTT.load_parameters. load_messages fills the notification subject and message fields
' from the notifications table through ODBC, so MyConString must be set before it runs.
' showmessage is the common outlet for errors: it writes to the event log when eventlogmod is
' assigned and otherwise shows a message box. The remaining functions escape text for SQL
' literals, turn status codes into labels and normalise decimal text.
Imports System.Data
Imports System.IO.File

Module Module1
    Public sqlserver As String
    Public sqlusername As String
    Public sqlpassword As String
    Public sqldatabase As String
    Public sqlservertype As String
    ''' <summary>
    ''' When this is set, showmessage writes to this event log instead of opening a message box, so
    ''' a process without a user interface needs it assigned before any database call.
    ''' </summary>
    Public eventlogmod As System.Diagnostics.EventLog
    Public Max_Threads As Integer = 50
    Public nttversion As Boolean = False

    Public pass1 As String = "haha3434"
    Public pass2 As String = "haha1212"

    Public Repusername As String
    Public Repadmin As Boolean
    Public Repemail As String

    'Mail Server
    Public MailServerName As String
    Public mailfrom As String
    Public SMTPAuthenticate As Boolean
    Public SMTPUsername As String
    Public SMTPPassword As String

    'Notification Messages
    Public rejectsubject As String
    Public rejectmessage As String
    Public acceptsubject As String
    Public acceptmessage As String
    Public reviewsubject As String
    Public reviewmessage As String
    Public proposalupdsubject As String
    Public proposalupdmessage As String
    Public closesubject As String
    Public closemessage As String
    Public newrfcsubject As String
    Public newrfcmessage As String
    Public mgrsubject As String
    Public mgrmessage As String
    Public acceptirsubject As String
    Public acceptirmessage As String
    Public rejectirsubject As String
    Public rejectirmessage As String
    Public updateirsubject As String
    Public updateirmessage As String
    Public closeirsubject As String
    Public closeirmessage As String
    Public receiveirsubject As String
    Public receiveirmessage As String
    Public reviewirsubject As String
    Public reviewirmessage As String
    Public kbredirectsubject As String
    Public kbredirectmessage As String
    Public phpsite As String

    Public showdashboardv2 As Boolean = False
    Public reloadtime As Integer = 5000
    Public forcereloadtime As Integer = 24
    Public SysCurrency As String = "USD"
    Public rgt_newreport As Boolean = False
    Public rgt_newproposal As Boolean = False
    Public rgt_commit As Boolean = False
    Public rgt_approve As Boolean = False
    Public rgt_viewincstats As Boolean = False
    Public rgt_viewmailstats As Boolean = False
    Public rgt_viewdiskstats As Boolean = False
    Public rgt_viewwebstats As Boolean = False
    Public rgt_runsync As Boolean = False
    Public rgt_changesync As Boolean = False
    Public rgt_managestaff As Boolean = False
    Public rgt_settings As Boolean = False
    Public rgt_availability As Boolean = False
    Public rgt_inventoryview As Boolean = False
    Public rgt_inventorymanage As Boolean = False
    Public rgt_dependency As Boolean = False
    Public rgt_approverfc As Boolean = False
    Public rgt_approvepr As Boolean = False
    Public rgt_viewkb As Boolean = False
    Public rgt_editkb As Boolean = False

    'licensing
    Public trialdaysleft As Integer = 100000
    Public licensedclients As Integer = 0

    'Sync parameters
    Public UpdateWSUS As Boolean
    Public UpdateNSM As Boolean
    Public UpdateSIM As Boolean
    Public UpdateNSS As Boolean
    Public UpdateADU As Boolean
    Public UpdateADC As Boolean
    Public RunScripts As Boolean
    Public selectedsystem As Integer

    'Connection strings
    Public MyConString As String
    Public MyConString2 As String
    Public npgconstring As String
    Public ServicesString As String
    Public FieldSeparator As String

    'Settings (synch options)
    Public aduser1 As String
    Public aduser2 As String
    Public aduser3 As String
    Public aduser4 As String
    Public aduactive1 As Boolean
    Public aduactive2 As Boolean
    Public aduactive3 As Boolean
    Public aduactive4 As Boolean
    Public adcactive1 As Boolean
    Public adcactive2 As Boolean
    Public adcactive3 As Boolean
    Public adcactive4 As Boolean
    Public adcomputer1 As String
    Public adcomputer2 As String
    Public adcomputer3 As String
    Public adcomputer4 As String

    '=============================
    Public NSMdatabase1 As String
    Public NSMusername1 As String
    Public NSMpassword1 As String
    Public NSMserver1 As String
    Public NSMlocation1 As String
    Public NSMactive1 As Boolean
    Public NSMdatabase2 As String
    Public NSMusername2 As String
    Public NSMpassword2 As String
    Public NSMserver2 As String
    Public NSMlocation2 As String
    Public NSMactive2 As Boolean
    Public NSMdatabase3 As String
    Public NSMusername3 As String
    Public NSMpassword3 As String
    Public NSMserver3 As String
    Public NSMlocation3 As String
    Public NSMactive3 As Boolean
    '=============================
    Public IMdatabase1 As String
    Public IMusername1 As String
    Public IMpassword1 As String
    Public IMserver1 As String
    Public IMlocation1 As String
    Public IMactive1 As Boolean
    Public IMdatabase2 As String
    Public IMusername2 As String
    Public IMpassword2 As String
    Public IMserver2 As String
    Public IMlocation2 As String
    Public IMactive2 As Boolean
    '=============================
    Public WSUSdatabase1 As String
    Public WSUSusername1 As String
    Public WSUSpassword1 As String
    Public WSUSserver1 As String
    Public WSUSlocation1 As String
    Public WSUSactive1 As Boolean
    Public WSUSdatabase2 As String
    Public WSUSusername2 As String
    Public WSUSpassword2 As String
    Public WSUSserver2 As String
    Public WSUSlocation2 As String
    Public WSUSactive2 As Boolean
    '=============================
    Public NSSdatabase1 As String
    Public NSSusername1 As String
    Public NSSpassword1 As String
    Public NSSserver1 As String
    Public NSSlocation1 As String
    Public NSSactive1 As Boolean
    Public NSSdatabase2 As String
    Public NSSusername2 As String
    Public NSSpassword2 As String
    Public NSSserver2 As String
    Public NSSlocation2 As String
    Public NSSactive2 As Boolean
    Public NSSdatabase3 As String
    Public NSSusername3 As String
    Public NSSpassword3 As String
    Public NSSserver3 As String
    Public NSSlocation3 As String
    Public NSSactive3 As Boolean


    ''' <summary>
    ''' Backslashes are doubled before quotes are prefixed, because in the other order the backslash
    ''' added before each quote would itself be doubled. Example: a'b\c becomes a\'b\\c. VB compares
    ''' a string with Nothing as if Nothing were an empty string, so both Nothing and an empty
    ''' string return Nothing.
    ''' </summary>
    Public Function mysql_escape_string(ByVal dirtystring As String) As String
        If dirtystring <> Nothing Then
            Dim tempstr As String
            tempstr = dirtystring
            tempstr = tempstr.Replace("\", "\\")
            tempstr = tempstr.Replace("'", "\'")
            Return tempstr
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Applies the same escaping as mysql_escape_string, then replaces each carriage return
    ''' (Chr(13)) with two backslash characters. That replacement runs after the backslashes are
    ''' doubled, so the inserted backslashes are not doubled again. Line feeds are left as they are.
    ''' </summary>
    Public Function mysql_escape_string2(ByVal dirtystring As String) As String
        'Watch out for - string delimeters
        If dirtystring <> Nothing Then
            Dim tempstr As String
            tempstr = dirtystring
            tempstr = tempstr.Replace("\", "\\")
            tempstr = tempstr.Replace("'", "\'")
            tempstr = tempstr.Replace(Chr(13), "\\")
            Return tempstr
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Maps an RFC status code to a display label. The recognised codes are 0, 1, 2, 3, 5, 6, 7, 8
    ''' and 9, and any other value, including 4 and negatives, returns Unknown. The checks are
    ''' separate If statements, but because the codes are distinct at most one of them matches.
    ''' </summary>
    Public Function return_rfc_status(ByVal changestatus As Integer) As String
        Dim tempstring As String
        tempstring = "Unknown"
        If changestatus = 0 Then
            tempstring = "Mgr Approved (new)"
        End If
        If changestatus = 1 Then
            tempstring = "IT Approved"
        End If
        If changestatus = 2 Then
            tempstring = "IT Rejected"
        End If
        If changestatus = 3 Then
            tempstring = "IT Closed"
        End If
        If changestatus = 5 Then
            tempstring = "Customer Reopened"
        End If
        If changestatus = 6 Then
            tempstring = "Awaiting Close"
        End If
        If changestatus = 7 Then
            tempstring = "Customer Closed"
        End If
        If changestatus = 8 Then
            tempstring = "Mgr Rejected"
        End If
        If changestatus = 9 Then
            tempstring = "Pending Mgr approval"
        End If
        Return tempstring
    End Function
    ''' <summary>
    ''' Follows the same pattern as return_rfc_status, but with labels for incident reports. Code 1
    ''' reads IT Confirmed and code 9 reads New Report, and codes 13 and 16 add KB-article variants
    ''' of IT Closed and Awaiting Close. Codes 4, 10, 11, 12, 14, 15 and any others return Unknown.
    ''' </summary>
    Public Function return_ir_status(ByVal changestatus As Integer) As String
        Dim tempstring As String
        tempstring = "Unknown"
        If changestatus = 0 Then
            tempstring = "Mgr Approved (new)"
        End If
        If changestatus = 1 Then
            tempstring = "IT Confirmed"
        End If
        If changestatus = 2 Then
            tempstring = "IT Rejected"
        End If
        If changestatus = 3 Then
            tempstring = "IT Closed"
        End If
        If changestatus = 13 Then
            tempstring = "IT Closed with KB Article #"
        End If
        If changestatus = 5 Then
            tempstring = "Customer Reopened"
        End If
        If changestatus = 6 Then
            tempstring = "Awaiting Close"
        End If
        If changestatus = 16 Then
            tempstring = "Awaiting Close with KB Article #"
        End If
        If changestatus = 7 Then
            tempstring = "Customer Closed"
        End If
        If changestatus = 8 Then
            tempstring = "Mgr Rejected"
        End If
        If changestatus = 9 Then
            tempstring = "New Report"
        End If
        Return tempstring
    End Function

    ''' <summary>
    ''' Rewrites the culture-formatted text of a decimal so that a dot is the decimal mark and no
    ''' grouping character remains. If the first comma comes before the first dot, commas count as
    ''' grouping and are removed: 1,234.5 becomes 1234.5, and 12.5 (no comma, so IndexOf gives -1)
    ''' stays 12.5. Otherwise dots count as grouping and commas as decimal marks: 1.234,5 becomes
    ''' 1234.5 and 12,5 becomes 12.5. With neither character present, both indexes are -1, the else
    ''' branch runs and nothing changes.
    ''' </summary>
    Public Function validate_numeric(ByVal numfield As Decimal) As String
        Dim tempstring As String
        tempstring = numfield.ToString

        If tempstring <> Nothing Then
            If tempstring.IndexOf(",") < tempstring.IndexOf(".") Then
                tempstring = tempstring.Replace(",", "")
            Else
                tempstring = tempstring.Replace(".", "")
                tempstring = tempstring.Replace(",", ".")
            End If
        Else
            tempstring = "0"
        End If
        Return tempstring
    End Function
    ''' <summary>
    ''' Opens its own ODBC connection with MyConString and reads every notification row in id order.
    ''' Ids 1 to 14 each fill one subject/message pair, other ids are ignored, and if an id appears
    ''' twice the later row overwrites the earlier one. If the connection cannot open, the error
    ''' goes to showmessage and all fields keep their previous values.
    ''' </summary>
    Public Sub load_messages()
        'open connection to db
        Dim Con1 As New Odbc.OdbcConnection(MyConString)
        Dim cmd As Odbc.OdbcCommand
        Dim MyReader As Odbc.OdbcDataReader
        cmd = New Odbc.OdbcCommand
        Try
            Con1.Open()
        Catch myerror As Odbc.OdbcException
            showmessage(myerror.Message)
            Exit Sub
        End Try
        cmd.Connection = Con1
        cmd.CommandText = "SELECT notificationid,subject,message from notifications order by notificationid"
        ' Only Open is guarded, so an error from ExecuteReader or Read propagates to the caller.
        MyReader = cmd.ExecuteReader
        Do While MyReader.Read
            ' GetValue returns Object, so this comparison and the string assignments below rely on
            ' VB's late-bound conversion of the column values.
            If MyReader.GetValue(0) = 1 Then
                acceptsubject = MyReader.GetValue(1)
                acceptmessage = MyReader.GetValue(2)
            End If
            If MyReader.GetValue(0) = 2 Then
                rejectsubject = MyReader.GetValue(1)
                rejectmessage = MyReader.GetValue(2)
            End If
            If MyReader.GetValue(0) = 3 Then
                reviewsubject = MyReader.GetValue(1)
                reviewmessage = MyReader.GetValue(2)
            End If
            If MyReader.GetValue(0) = 4 Then
                proposalupdsubject = MyReader.GetValue(1)
                proposalupdmessage = MyReader.GetValue(2)
            End If
            If MyReader.GetValue(0) = 5 Then
                closesubject = MyReader.GetValue(1)
                closemessage = MyReader.GetValue(2)
            End If
            If MyReader.GetValue(0) = 6 Then
                newrfcsubject = MyReader.GetValue(1)
                newrfcmessage = MyReader.GetValue(2)
            End If
            If MyReader.GetValue(0) = 7 Then
                mgrsubject = MyReader.GetValue(1)
                mgrmessage = MyReader.GetValue(2)
            End If
            If MyReader.GetValue(0) = 8 Then
                acceptirsubject = MyReader.GetValue(1)
                acceptirmessage = MyReader.GetValue(2)
            End If
            If MyReader.GetValue(0) = 9 Then
                rejectirsubject = MyReader.GetValue(1)
                rejectirmessage = MyReader.GetValue(2)
            End If
            If MyReader.GetValue(0) = 10 Then
                updateirsubject = MyReader.GetValue(1)
                updateirmessage = MyReader.GetValue(2)
            End If
            If MyReader.GetValue(0) = 11 Then
                closeirsubject = MyReader.GetValue(1)
                closeirmessage = MyReader.GetValue(2)
            End If
            If MyReader.GetValue(0) = 12 Then
                receiveirsubject = MyReader.GetValue(1)
                receiveirmessage = MyReader.GetValue(2)
            End If
            If MyReader.GetValue(0) = 13 Then
                reviewirsubject = MyReader.GetValue(1)
                reviewirmessage = MyReader.GetValue(2)
            End If
            If MyReader.GetValue(0) = 14 Then
                kbredirectsubject = MyReader.GetValue(1)
                kbredirectmessage = MyReader.GetValue(2)
            End If
        Loop
        MyReader.Close()
        MyReader = Nothing
        cmd.Dispose()
        cmd = Nothing
        Con1.Close()
        Con1.Dispose()
        Con1 = Nothing
    End Sub
    ''' <summary>
    ''' Serves as the single outlet for error and status text. When eventlogmod is assigned, the
    ''' text is written as an event-log entry prefixed with Sync Service:. Otherwise MsgBox shows a
    ''' modal box, which holds the calling thread until the user closes it.
    ''' </summary>
    Public Sub showmessage(ByVal msg As String)
        If eventlogmod Is Nothing Then
            MsgBox(msg)
        Else
            eventlogmod.WriteEntry("Sync Service: " & msg)
        End If

    End Sub


End Module
