Imports System.Data.Odbc
<Serializable(), _
     AttributeUsage(AttributeTargets.All)> _
Partial Public NotInheritable Class SyncEngineClass
    Inherits System.Attribute
    Public destsysname As String
    ''' <summary>
    ''' Set by valid_license to the day count it computed for the checked license, or to 999999 for
    ''' a full version; it stays 0 until valid_license has run.
    ''' </summary>
    Public trialdaysleftpub As Integer = 0
    ''' <summary>
    ''' Set by valid_license to the client count read from mgmlog. It stays 0 when no row matches or
    ''' the stored value can't be converted to a number.
    ''' </summary>
    Public licensedclientspub As Integer = 0
    ''' <summary>
    ''' Turned on by valid_license only when the decoded license text equals "Fullversion+" plus the
    ''' license type plus the server name. Nothing in this class turns it back off.
    ''' </summary>
    Public Fullversion As Boolean = False
    Private Shared CommandListAvail As New ArrayList
    ''' <summary>
    ''' Shared by every instance. software_sync hands WMI_Methods2 a synchronized wrapper around
    ''' this list, replays the queued MySQLCommandDefinition entries through run_command_list, then
    ''' clears it. Two overlapping software_sync calls therefore work on the same list.
    ''' </summary>
    Private Shared CommandListSoft As New ArrayList

    ''' <summary>
    ''' Copies the connection settings into the variables every other method reads.
    ''' insert_trial_license reads sqlserver as Module1.sqlserver, so at least that value is
    ''' module-level, and building a second engine replaces it for the first. MyConString is the
    ''' destination that all ODBC methods here connect to.
    ''' </summary>
    Public Sub New(ByVal sservertype As String, ByVal sservername As String, ByVal susername As String, ByVal spassword As String, ByVal sconstring As String, ByVal sconstring2 As String, ByVal sconstring3 As String, ByRef eventlog1 As System.Diagnostics.EventLog, ByVal maxthreads As Integer, ByVal loadsettings As Boolean)
        MyBase.New()

        sqlservertype = sservertype
        sqlserver = sservername
        sqlusername = susername
        sqlpassword = spassword
        MyConString = sconstring
        MyConString2 = sconstring2
        npgconstring = sconstring3

        ' Anything below two threads is raised to two, so 0, 1 or a negative value all give
        ' Max_Threads = 2.
        If maxthreads < 2 Then
            maxthreads = 2
        End If
        Max_Threads = maxthreads

        ' run_full_sync shows its per-source progress messages only when an event log was given.
        ' Errors go to showmessage either way.
        If eventlog1 Is Nothing Then
            eventlogmod = Nothing
        Else
            eventlogmod = eventlog1
        End If

        ' The settings object is used only for this one load call and is dropped right after it.
        If loadsettings Then 'load settings and command list

            Dim mysettings As New SettingsNTT
            mysettings.load_parameters()
            mysettings = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Any exception from the sync run is reported through showmessage instead of reaching the
    ''' caller; a missing merge-script file is one such case. When that happens, the steps after the
    ''' failing one are not run.
    ''' </summary>
    Public Sub run_full_sync_safe()
        Try
            run_full_sync()
        Catch ex As Exception
            showmessage(ex.Message)
        End Try
    End Sub

    Private Sub run_full_sync()
        ' This connection only reads the three NSM high-water marks and is closed again before any
        ' source is polled. Each later step opens its own connection.
        Dim myconnection As New OdbcConnection(MyConString)
        Dim mycommand As New OdbcCommand
        Dim myreader As OdbcDataReader
        Dim lastnsm3date As String = ""
        Dim lastnsm2date As String = ""
        Dim lastnsmdate As String = ""

        Try
            myconnection.Open()
            mycommand.Connection = myconnection
            If sqlservertype = "PostgreSQL" Then
                mycommand.CommandText = "SELECT set_config('datestyle', 'ISO', true);"
                mycommand.ExecuteNonQuery()
            End If

            'GET MAX DATETIME FOR DISK SPACE ENTRIES FROM NSM FOR QUICKER DISK SPACE MERGE
            mycommand.CommandText = "SELECT max(datetime) FROM nsm_disk"
            myreader = mycommand.ExecuteReader
            ' Each mark falls back to a fixed early timestamp when its table is empty (max returns
            ' NULL) or no row comes back. The first NSM pass then pulls every qualifying status
            ' change after that instant.
            lastnsmdate = "1980-01-01 01:00:00"
            If myreader.Read Then
                If Not myreader.IsDBNull(0) Then
                    lastnsmdate = myreader.GetValue(0)
                End If
            End If
            myreader.Close()

            mycommand.CommandText = "SELECT max(datetime) FROM nsm2_disk"
            myreader = mycommand.ExecuteReader
            lastnsm2date = "1980-01-01 01:00:00"
            If myreader.Read Then
                If Not myreader.IsDBNull(0) Then
                    lastnsm2date = myreader.GetValue(0)
                End If
            End If
            myreader.Close()

            mycommand.CommandText = "SELECT max(datetime) FROM nsm3_disk"
            myreader = mycommand.ExecuteReader
            lastnsm3date = "1980-01-01 01:00:00"
            If myreader.Read Then
                If Not myreader.IsDBNull(0) Then
                    lastnsm3date = myreader.GetValue(0)
                End If
            End If
            myreader.Close()

            ' If any of these reads fails, the error is shown and polling still goes on. Marks not
            ' read by then keep whatever value they held at that point.
            myconnection.Close()
        Catch ex As Exception
            showmessage(ex.Message)
        End Try

        ' Deletion is True only for the first WSUS server. Its rows replace the whole wsus table,
        ' then the second server's rows are appended, so both servers end up in one table. If only
        ' the second server is active, its rows are added to whatever wsus already holds.
        If UpdateWSUS Then
            If eventlogmod Is Nothing Then
            Else
                showmessage("Polling WSUS")
            End If
            If WSUSactive1 = True Then
                sync_up_generic(WSUSserver1, WSUSdatabase1, WSUSusername1, WSUSpassword1, "dbo.tbComputerTarget", "wsus", True)
            End If
            If WSUSactive2 = True Then
                sync_up_generic(WSUSserver2, WSUSdatabase2, WSUSusername2, WSUSpassword2, "dbo.tbComputerTarget", "wsus", False)
            End If
        End If


        ' Devices follow the WSUS pattern: the first server clears insightmanager and the second
        ' appends to it. Each server's CIM_LogicalDisk rows go to their own disk table, which is
        ' cleared first. Destination names starting with "insight" also get spaces stripped from
        ' their values in sync_up_generic.
        If UpdateSIM Then

            If eventlogmod Is Nothing Then
            Else
                showmessage("Polling HP SIM")
            End If
            If IMactive1 Then
                sync_up_generic(IMserver1, IMdatabase1, IMusername1, IMpassword1, "dbo.devices", "insightmanager", True)
            End If

            If IMactive1 Then
                sync_up_generic(IMserver1, IMdatabase1, IMusername1, IMpassword1, "dbo.CIM_LogicalDisk", "insight_disk_space", True)
            End If

            If IMactive2 Then
                sync_up_generic(IMserver2, IMdatabase2, IMusername2, IMpassword2, "dbo.devices", "insightmanager", False)
            End If

            If IMactive2 Then
                sync_up_generic(IMserver2, IMdatabase2, IMusername2, IMpassword2, "dbo.CIM_LogicalDisk", "insight2_disk_space", True)
            End If

        End If

        ' Each NSS server has its own pair of destination tables, and every call clears its table
        ' first, so rows from the three servers never mix.
        If UpdateNSS Then

            If eventlogmod Is Nothing Then
            Else
                showmessage("Polling NSS")
            End If

            If NSSactive1 Then
                sync_up_generic(NSSserver1, NSSdatabase1, NSSusername1, NSSpassword1, "Scan", "nss", True)
            End If

            If NSSactive1 Then
                sync_up_generic(NSSserver1, NSSdatabase1, NSSusername1, NSSpassword1, "Scans", "nss_scans", True)
            End If

            If NSSactive2 Then
                sync_up_generic(NSSserver2, NSSdatabase2, NSSusername2, NSSpassword2, "Scan", "nss2", True)
            End If

            If NSSactive2 Then
                sync_up_generic(NSSserver2, NSSdatabase2, NSSusername2, NSSpassword2, "Scans", "nss2_scans", True)
            End If

            If NSSactive3 Then
                sync_up_generic(NSSserver3, NSSdatabase3, NSSusername3, NSSpassword3, "Scan", "nss3", True)
            End If

            If NSSactive3 Then
                sync_up_generic(NSSserver3, NSSdatabase3, NSSusername3, NSSpassword3, "Scans", "nss3_scans", True)
            End If

        End If

        ' NSM is loaded incrementally. The source is a full query, longer than 35 characters, so
        ' sync_up_generic runs it as written; it is limited to status changes newer than the mark
        ' read above. Deletion is False, so existing rows stay. The marks come from the nsm*_disk
        ' tables, while rows are written to the *_disk_space tables.
        If UpdateNSM Then

            If eventlogmod Is Nothing Then
            Else
                showmessage("Polling NSM")
            End If

            Dim sqlcommand As String
            ' Keeps only checks whose name contains Disk Space and whose explanation mentions free
            ' space. The date condition is appended per server because each server has its own
            ' mark.
            Dim sqlcommandstart As String = "SELECT STATUSCHANGES.CHECKID, STATUSCHANGES.DATETIME, STATUSCHANGES.EXPLANATION,CHECKS.CHECKNAME FROM STATUSCHANGES LEFT OUTER JOIN CHECKS ON CHECKS.CHECKID = STATUSCHANGES.CHECKID WHERE (CHECKS.CHECKNAME LIKE '%Disk Space%') AND (STATUSCHANGES.EXPLANATION LIKE '%free space%')"
            sqlcommand = sqlcommandstart & " AND STATUSCHANGES.DATETIME>'" & lastnsmdate & "'"
            If NSMactive1 Then
                sync_up_generic(NSMserver1, NSMdatabase1, NSMusername1, NSMpassword1, sqlcommand, "nsm_disk_space", False)
            End If
            sqlcommand = sqlcommandstart & " AND STATUSCHANGES.DATETIME>'" & lastnsm2date & "'"
            If NSMactive2 Then
                sync_up_generic(NSMserver2, NSMdatabase2, NSMusername2, NSMpassword2, sqlcommand, "nsm2_disk_space", False)
            End If
            sqlcommand = sqlcommandstart & " AND STATUSCHANGES.DATETIME>'" & lastnsm3date & "'"
            If NSMactive3 Then
                sync_up_generic(NSMserver3, NSMdatabase3, NSMusername3, NSMpassword3, sqlcommand, "nsm3_disk_space", False)
            End If
        End If

        'SYNCHRONIZE ACTIVE DIRECTORY
        If UpdateADU Then
            If eventlogmod Is Nothing Then
            Else
                showmessage("Polling Active Directory Users")
            End If
            sync_ldap(True, False)
        End If
        If UpdateADC Then
            If eventlogmod Is Nothing Then
            Else
                showmessage("Polling Active Directory Computers")
            End If
            sync_ldap(False, False)
        End If

        'RUN FINAL DATA AGGRAGATION AND MERGE JOBS
        If RunScripts Then
            If eventlogmod Is Nothing Then
            Else
                showmessage("Running Merge Scripts")
            End If
            If sqlservertype <> "PostgreSQL" Then
                run_script("final\1updatelastseen.txt")
            Else
                run_script("final\1updatelastseenpg.txt")
            End If
            If sqlservertype <> "PostgreSQL" Then
                run_script("final\2mergedataintosystems.txt")
            Else
                run_script("final\2mergedataintosystemspg.txt")
            End If
            If sqlservertype <> "PostgreSQL" Then
                run_script("final\3mergediskspace.txt")
            Else
                run_script("final\3mergediskspacepg.txt")
            End If
            If sqlservertype <> "PostgreSQL" Then
                run_script("final\4mergediskspace.txt")
            Else
                run_script("final\4mergediskspacepg.txt")
            End If
            If sqlservertype <> "PostgreSQL" Then
                run_script("final\5mergeimdisks.txt")
            Else
                run_script("final\5mergeimdiskspg.txt")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Copies one SQL Server table or query result into a destination table over ODBC, one INSERT
    ''' per row. Destination columns are added when the database reports them missing, and the
    ''' failed row is retried. The whole source is read into memory first, and the destination is
    ''' touched only after that read succeeds.
    ''' </summary>
    Public Sub sync_up_generic(ByVal server1 As String, ByVal database1 As String, ByVal username1 As String, ByVal password1 As String, ByVal srctable1 As String, ByVal desttable1 As String, ByVal Deletion As Boolean)
        Dim mystring As String
        Dim fldprefix As String
        Dim vals As String
        Dim FirstSpace2 As Integer
        Dim dt As DataTable = New DataTable
        Dim i, j As Integer
        Dim tempdate As Date
        Dim temptext As String
        Dim columntype As String = "varchar(255)"
        Dim doublequote As Char = Chr(34)
        Dim itemp As Integer
        Dim tempstring As String
        Dim temptext2 As String
        Dim rowvalues As New ArrayList
        Dim k As Integer

        Dim myconnection As New OdbcConnection(MyConString)
        Dim mycommand As New OdbcCommand
        Dim dbConnection As System.Data.SqlClient.SqlConnection
        Dim da As System.Data.SqlClient.SqlDataAdapter
        Dim connectionString As String
        Dim sqlcommand As String
        Try
            ' Uses SQL Server authentication with the given user and password
            ' (Trusted_Connection=no) and a 60-second connect timeout.
            connectionString = "server=" & server1 & ";Trusted_Connection=no;database=" & database1 & ";User ID=" & username1 & ";Pwd=" & password1 & ";Connect Timeout=60"
            sqlcommand = "SELECT * from " & srctable1
            ' A source longer than 35 characters is taken as a complete SELECT.
            ' "dbo.tbComputerTarget" (20 characters) becomes SELECT * from dbo.tbComputerTarget,
            ' while the NSM query from run_full_sync is used unchanged.
            If srctable1.Length > 35 Then
                sqlcommand = srctable1
            End If
            dbConnection = New System.Data.SqlClient.SqlConnection(connectionString)
            da = New System.Data.SqlClient.SqlDataAdapter(sqlcommand, dbConnection)
            dt.Clear()
            ' Fill opens and closes the SQL Server connection on its own. Every source row is then
            ' held in dt for the insert loop.
            da.Fill(dt)
        Catch ex As Exception
            mystring = ex.ToString()
            showmessage(ex.Message & vbCr & "Server: " & server1 & vbCr & "Database: " & database1)
            ' A failed read jumps past all destination work to cleanup2, so a source that can't be
            ' reached never empties its destination table.
            GoTo cleanup2
        End Try

        Try
            myconnection.Open()
        Catch OdbcExcp As OdbcException
            showmessage(OdbcExcp.Message)
            Exit Sub
        End Try

        ' With Deletion, the destination becomes a snapshot of the source. If the DELETE fails,
        ' the method stops before inserting anything, and the old rows stay in place.
        If (Deletion = True) Then
            Try
                mycommand.Connection = myconnection
                mycommand.CommandText = "DELETE FROM " & desttable1
                mycommand.ExecuteNonQuery()
            Catch ex As Exception
                showmessage("An error has occured: " & ex.Message)
                myconnection.Close()
                Exit Sub
            End Try
        End If

        ' Each row gets its own column list and VALUES list. Every ? written into vals gets
        ' exactly one entry in rowvalues, in the same order. Literals (1, 0, NULL and PostgreSQL
        ' timestamps) get none, so the parameter count matches the markers.
        For i = 0 To dt.Rows.Count - 1
            vals = " values ("
            fldprefix = "("
            rowvalues.Clear()
            For j = 0 To dt.Columns.Count - 1

                ' A DBNull in a date column can't be converted to Date, so the catch falls back to
                ' a fixed early timestamp. On non-PostgreSQL servers a null still sends an empty
                ' string, because temptext is only filled for non-null values.
                If dt.Columns(j).DataType.ToString = "System.DateTime" Then
                    Try
                        tempdate = dt.Rows(i).Item(j)
                    Catch ex As Exception
                        tempdate = "1900-01-01 01:00:00"
                    End Try
                    If sqlservertype <> "PostgreSQL" Then
                        temptext = ""
                        ' The format uses the invariant culture and a 12-hour clock, so 14:05:09
                        ' is sent as 02:05:09 PM. STR_TO_DATE reads it back using %h and %p.
                        If Not IsDBNull(dt.Rows(i).Item(j)) Then temptext = tempdate.ToString("MM/dd/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture)
                        ' A value containing a dot is parsed as day.month.year with a 24-hour
                        ' clock. Anything else is parsed as month/day/year with AM/PM.
                        If temptext.IndexOf(".") <> -1 Then
                            vals += "STR_TO_DATE(?,'%d.%m.%Y %H:%i:%s')" & ","
                        Else
                            vals += "STR_TO_DATE(?,'%m/%d/%Y %h:%i:%s %p')" & ","
                        End If
                        rowvalues.Add(temptext)
                    Else
                        ' PostgreSQL gets an ISO 24-hour literal cast to timestamp without time
                        ' zone. It is written into the SQL text rather than passed as a parameter,
                        ' and nulls arrive here as the fallback timestamp from the catch above.
                        temptext = tempdate.ToString("yyyy-MM-dd HH:mm:ss")
                        If temptext.Length < 5 Then
                            temptext = "1900-01-01 01:00:00"
                        End If
                        If temptext.IndexOf(".") <> -1 Then
                            vals += "'" & temptext & "'" & "::timestamp without time zone" & ","
                        Else
                            vals += "'" & temptext & "'" & "::timestamp without time zone" & ","
                        End If
                    End If
                Else
                    ' Every non-date type goes through ToString, so a DBNull becomes an empty
                    ' string here.
                    temptext2 = dt.Rows(i).Item(j).ToString
                    ' For destinations whose lower-cased name starts with "insight" and is longer
                    ' than seven characters, all spaces are removed from every non-date value.
                    ' insightmanager, insight_disk_space and insight2_disk_space all qualify.
                    If desttable1.Length > 7 Then
                        If desttable1.ToLower.Substring(0, 7) = "insight" Then 'REMOVE SPACES FROM INSIGHT MANAGER UIDs
                            temptext2 = temptext2.Replace(" ", "")
                        End If
                    End If
                    ' Booleans print as True or False and are written as literal 1 or 0. A text
                    ' column whose value is exactly True or False is converted the same way.
                    If temptext2 = "True" Then
                        vals += "1" & ","
                    ElseIf temptext2 = "False" Then
                        vals += "0" & ","
                    ElseIf sqlservertype = "PostgreSQL" And IsDBNull(dt.Rows(i).Item(j)) Then
                        vals += "NULL" & ","
                    Else
                        vals += "?" & ","
                        rowvalues.Add(temptext2)
                    End If
                End If

                ' Source column names are copied as they are and wrapped in FieldSeparator on both
                ' sides.
                fldprefix += FieldSeparator & dt.Columns(j).ColumnName & FieldSeparator & ","
            Next
            ' Drops the trailing comma left by the loop: "(?,?," becomes "(?,?)". The column list
            ' is trimmed the same way.
            vals = vals.Substring(0, vals.Length - 1) & ")"
            fldprefix = fldprefix.Substring(0, fldprefix.Length - 1) & ")"
            If sqlservertype = "PostgreSQL" Then
                ' PostgreSQL destinations get lower-case column names, which match the lower-case
                ' names the ALTER TABLE path below creates.
                fldprefix = fldprefix.ToLower
            End If
            mystring = "Insert into " & desttable1 & " " & fldprefix & " " & vals
' Re-entry point after a missing column has been added. The same statement is sent again with the
' same values rebound.
retrycolumn:
            Try
                mycommand.Connection = myconnection
                mycommand.CommandText = mystring
                mycommand.Parameters.Clear()
                For k = 0 To rowvalues.Count - 1
                    ' ODBC binds ? markers by position, so the @p names play no part; only the
                    ' order of rowvalues matters.
                    mycommand.Parameters.AddWithValue("@p" & k, rowvalues(k))
                Next
                mycommand.ExecuteNonQuery()
                mycommand.Parameters.Clear()
            Catch OdbcExcp As OdbcException
                mycommand.Parameters.Clear()
                tempstring = OdbcExcp.Message
                ' This is the MySQL wording: the 17 characters after the first ] read " Unknown
                ' column '". The name is taken between the first two single quotes. For example,
                ' "[drv] Unknown column 'OSVersion' in 'field list'" gives ALTER TABLE wsus ADD
                ' COLUMN `OSVersion` varchar(255); and the insert is retried.
                If OdbcExcp.Message.Substring(OdbcExcp.Message.IndexOf("]") + 1, 17) = " Unknown column '" Then
                    tempstring = "ALTER TABLE " & desttable1 & " ADD COLUMN `"
                    itemp = OdbcExcp.Message.IndexOf("'") + 1
                    FirstSpace2 = OdbcExcp.Message.IndexOf("'", itemp)
                    tempstring = tempstring & OdbcExcp.Message.Substring(itemp, FirstSpace2 - itemp)
                    tempstring = tempstring & "` " & columntype & ";"
                    mycommand.CommandText = tempstring
                    mycommand.ExecuteNonQuery()
                    GoTo retrycolumn
                ElseIf OdbcExcp.Message.IndexOf("column ") <> -1 And OdbcExcp.Message.IndexOf("adjusted") = -1 Then
                    tempstring = "ALTER TABLE " & desttable1 & " ADD COLUMN `"
                    itemp = OdbcExcp.Message.IndexOf(doublequote) + 1
                    If itemp < 1 Then
                        itemp = OdbcExcp.Message.IndexOf("'") + 1
                        FirstSpace2 = OdbcExcp.Message.IndexOf("'", itemp)
                    Else
                        FirstSpace2 = OdbcExcp.Message.IndexOf(doublequote, itemp)
                    End If
                    ' If no quoted name is found, nothing is altered or reported, and the loop
                    ' moves on without inserting that row.
                    If itemp > 0 And FirstSpace2 > 0 Then
                        tempstring = tempstring & OdbcExcp.Message.Substring(itemp, FirstSpace2 - itemp)
                        tempstring = tempstring & "` " & columntype & ";"
                        If sqlservertype = "PostgreSQL" Then
                            tempstring = tempstring.ToLower
                            tempstring = tempstring.Replace("`", doublequote)
                        End If
                        mycommand.CommandText = tempstring
                        Try
                            mycommand.ExecuteNonQuery()
                        Catch AlterExcp As OdbcException
                            ' If the ALTER itself fails, the original insert error is shown and
                            ' the row is skipped instead of retried.
                            showmessage(OdbcExcp.Message & vbCr & mystring & vbCr & "Server: " & server1 & vbCr & "Database: " & database1)
                            Continue For
                        End Try
                        mycommand.Connection = myconnection
                        GoTo retrycolumn
                    End If
                ElseIf OdbcExcp.Message.IndexOf("adjusted") = -1 Then
                    ' Any remaining error is shown together with the failing statement, and the
                    ' row is skipped. Messages containing "adjusted" are dropped without a
                    ' message.
                    showmessage(tempstring & vbCr & mystring & vbCr & "Server: " & server1 & vbCr & "Database: " & database1)
                End If
            End Try
        Next

        ' Reached only after the insert loop. The read-failure path jumps to cleanup2 and disposes
        ' just the ODBC connection.
        myconnection.Close()
        da.Dispose()
        dbConnection.Close()
        dt.Dispose()
cleanup2:

        myconnection.Dispose()

    End Sub

    ''' <summary>
    ''' Runs a text file of SQL statements against the destination. Lines are joined with a space
    ''' until one ends with a semicolon, so a statement may span several lines. The joined text,
    ''' semicolon included, is then executed.
    ''' </summary>
    Public Sub run_script(ByVal FileName As String)
        Dim myconnection As New OdbcConnection(MyConString)
        Dim mycommand As New OdbcCommand
        Dim strLine As String
        Try
            myconnection.Open()
        Catch OdbcExcp As OdbcException
            showmessage(OdbcExcp.Message)
            Exit Sub
        End Try
        mycommand.Connection = myconnection
        Dim strFile As System.IO.StreamReader = System.IO.File.OpenText(FileName)
        strLine = strFile.ReadLine 'Read a line from file
        Do Until strLine Is Nothing
            ' A failing statement is reported, and the rest of the file still runs.
            If strLine.EndsWith(";") Then
                Try
                    mycommand.CommandText = strLine
                    mycommand.ExecuteNonQuery()
                Catch OdbcExcp As OdbcException
                    showmessage(OdbcExcp.Message)
                End Try
                strLine = strFile.ReadLine
                ' VB's = treats Nothing and "" as equal, so up to two blank lines after a
                ' statement are skipped. A third blank line simply becomes a leading space of the
                ' next joined statement.
                If strLine = Nothing Then
                    strLine = strFile.ReadLine
                End If
                If strLine = Nothing Then
                    strLine = strFile.ReadLine
                End If
            Else
                Dim nextline As String = strFile.ReadLine
                ' Text after the last semicolon that is never closed by another semicolon is not
                ' executed.
                If nextline Is Nothing Then
                    Exit Do
                End If
                strLine = strLine & " " & nextline
            End If
        Loop
        strFile.Close()
        myconnection.Close()
    End Sub

    ''' <summary>
    ''' Imports a comma-separated file into desttable. The header line gives the column list. Each
    ''' data row is rebuilt field by field, with continuation lines joined when it has too few
    ''' fields, and inserted with one ? per field. Missing or too-narrow columns are added or
    ''' widened, then the row is retried.
    ''' </summary>
    Public Sub Sync_CSV(ByVal srcfile As String, ByVal desttable As String, ByVal DeleteALL As Boolean)
        Dim i As Integer
        Dim mysql As String
        Dim tempstring As String
        Dim tempstring2 As String
        Dim quote As Char = Chr(96)
        Dim initialstring As String
        Dim pos As Integer
        Dim FirstSpace2 As Integer
        Dim quotetype As String = "VARCHAR(255)"
        Dim insertquery As String
        Dim myconnection As New OdbcConnection(MyConString)
        Dim mycommand As New OdbcCommand
        ' Starts as a single quote. It switches to a double quote the first time a too-long or
        ' does-not-exist message has no closing single quote, and stays switched for the rest of
        ' the import.
        Dim firstdelimiterchar As Char = "'"
        Dim OldQuoteType As String
        Dim headercommas As Integer = 0
        Dim cnt As Integer
        Dim initiallineslast As Integer
        Dim templong As Integer = 0
        Dim thirddelimiterchar As Char = Chr(34)
        Dim cnt2 As Integer
        Dim commabeg As Integer
        Dim columnlist As String
        Dim inblock As Integer
        Dim cntr As Integer
        Dim quotebeg As Integer
        Dim temps2 As String
        Dim csvvalues() As String = {}
        Dim myreader As System.IO.StreamReader

        quotebeg = 0
        ' The type a column is widened to when the database reports a value too long for it.
        OldQuoteType = "MEDIUMTEXT"
        templong = 0
        initiallineslast = 0

        Try
            myreader = System.IO.File.OpenText(srcfile)
        Catch ioe As System.IO.IOException
            showmessage("Error opening file " & srcfile)
            Exit Sub
        End Try
        Try
            myconnection.Open()
        Catch OdbcExcp As OdbcException
            showmessage(OdbcExcp.Message)
            myreader.Close()
            Exit Sub
        End Try

        ' Optional wipe of the destination. Unlike in sync_up_generic, a failure here is only
        ' reported, and the import continues.
        If (DeleteALL = True) Then
            Try
                mycommand.Connection = myconnection
                mycommand.CommandText = "DELETE FROM " & desttable
                mycommand.ExecuteNonQuery()
            Catch OdbcExcp As OdbcException
                showmessage(OdbcExcp.Message)
            End Try
        End If

        ' cnt starts at 1 and each comma adds one, so headercommas ends up as the number of header
        ' fields; a,b,c gives 3. A header with no comma leaves headercommas at 0.
        initialstring = myreader.ReadLine
        cnt = 1
        mysql = "CREATE TABLE " & desttable & " ("
        quotebeg = 0
        For i = 1 To Len(initialstring)
            If initialstring.Substring(i - 1, 1) = "," Then
                cnt = cnt + 1
                headercommas = cnt
            End If
            ' Each double quote in the header is replaced by a backtick, so "a","b" becomes
            ' `a`,`b`, and the column list below is quoted that way.
            If initialstring.Substring(i - 1, 1) = """" Then
                If quotebeg = 0 Then
                    quotebeg = 1
                    commabeg = i
                Else
                    quotebeg = 0
                End If
                If i > 1 Then
                    initialstring = initialstring.Substring(0, i - 1) & quote & initialstring.Substring(i, Len(initialstring) - i)
                    If quotebeg = 0 Then
                        If commabeg > 1 Then
                            mysql &= ","
                        End If
                        mysql &= quote & initialstring.Substring(commabeg, i - commabeg - 1) & quote & " " & quotetype
                        commabeg = i + 2
                    End If

                Else
                    initialstring = quote & initialstring.Substring(i, Len(initialstring) - i)
                    commabeg = 1
                End If
            End If
        Next
        mysql = mysql + ")"
        quotebeg = 0
        ' Hyphens in column names become underscores: (`disk-size`,`name`) becomes
        ' (`disk_size`,`name`).
        columnlist = "(" & initialstring & ")"
        inblock = columnlist.IndexOf("-")
        Do Until inblock = -1
            If inblock > 0 Then
                columnlist = columnlist.Substring(0, inblock) & "_" & columnlist.Substring(inblock + 1)
            Else
                columnlist = "_" & columnlist.Substring(inblock + 1)
            End If
            inblock = columnlist.IndexOf("-")
        Loop
        ' tempstring holds the row being processed. The following row is read ahead into temps2 at
        ' checkloop.
        tempstring = myreader.ReadLine
        temps2 = Nothing
        tempstring2 = Nothing
        Do
            cnt2 = 0
            quotebeg = 0
            ' Because VB's = makes an empty line equal Nothing, blank lines skip parsing and reach
            ' checkloop with cnt2 = 0. That value later keeps the insert from running.
            If tempstring = Nothing Then
                GoTo checkloop
            End If
            'REMOVE ' CHARACTERS
            inblock = tempstring.IndexOf(Chr(39))
            ' Every apostrophe becomes a tilde, Chr(126), so values containing apostrophes can't
            ' upset the '...' framing and ',' splitting below. The stored text keeps the tilde.
            Do Until inblock = -1
                If inblock > 0 Then
                    tempstring = tempstring.Substring(0, inblock) & Chr(126) & tempstring.Substring(inblock + 1)
                Else
                    tempstring = Chr(126) & tempstring.Substring(inblock + 1)
                End If
                inblock = tempstring.IndexOf(Chr(39))
            Loop
            'REMOVE ' CHARACTERS

            'IMPORTANT: LINE-BREAKING COLUMNS MUST BE SURROUNDED BY QUOTES
            quotebeg = 0
            ' The row is framed in single quotes so that, once each comma becomes ',', it reads
            ' 'f1','f2',... The outer quotes are stripped again before splitting.
            tempstring = "'" & tempstring
            tempstring = tempstring & "'"
            cnt2 = 1

            Do
                ' Commas inside each double-quoted section are masked as @10@ so they aren't
                ' counted as separators, then every double quote is removed. For example,
                ' 1,"a,b",c becomes '1,a@10@b,c'.
                inblock = tempstring.IndexOf(thirddelimiterchar)
                Do Until inblock = -1
                    cntr = tempstring.Substring(inblock + 1).IndexOf(thirddelimiterchar) + inblock
                    tempstring2 = tempstring.Substring(inblock, cntr - inblock + 1)
                    tempstring2 = tempstring2.Replace(",", "@10@")
                    If tempstring.Length - cntr - 1 > 0 Then
                        tempstring = tempstring.Substring(0, inblock) & tempstring2 & tempstring.Substring(cntr + 1, tempstring.Length - cntr - 1)
                    Else
                        tempstring = tempstring.Substring(0, inblock) & tempstring2
                    End If
                    If cntr + 1 < tempstring.Length Then
                        cntr = inblock
                        inblock = tempstring.Substring(inblock + tempstring2.Length + 1).IndexOf(thirddelimiterchar)
                        If inblock <> -1 Then
                            inblock = inblock + cntr + tempstring2.Length + 1
                        End If
                    Else
                        inblock = -1
                    End If
                Loop
                tempstring = tempstring.Replace(thirddelimiterchar, "")

                'COUNT THE NUMBER OF COMMAS IN THE ROW TO DETERMINE WHETHER ALL COLUMNS EXIST
                inblock = tempstring.IndexOf(",")
                ' cnt2 starts at 1 and adds one per unmasked comma, giving the field count. The
                ' example above has 2 commas, so 3 fields.
                Do Until inblock = -1
                    cnt2 = cnt2 + 1
                    cntr = inblock
                    inblock = tempstring.Substring(inblock + 1).IndexOf(",")
                    If inblock <> -1 Then
                        inblock = inblock + cntr + 1
                    End If
                Loop
                ' Too few fields means a quoted value broke across lines. The next non-empty line
                ' is appended, with no separator, inside the closing quote, and the fields are
                ' counted again.
                If cnt2 < headercommas Then
                    initiallineslast = 0
                    ' Reads up to 30 lines looking for a non-empty one, since an empty line equals
                    ' Nothing. It keeps reading past 30 while templong, the running count of
                    ' read-ahead reads, is still no more than headercommas.
                    Do While initiallineslast < 30 And temps2 = Nothing Or headercommas >= templong And temps2 = Nothing
                        temps2 = myreader.ReadLine
                        initiallineslast = initiallineslast + 1
                        templong = templong + 1
                    Loop
                    temps2 = tempstring.Substring(0, tempstring.Length - 1) & temps2 & "'"
                    tempstring = temps2
                    temps2 = Nothing
                    cnt2 = 1
                    GoTo nextline2
                End If

                GoTo done2
nextline2:
            Loop Until cnt2 >= headercommas
done2:
            ' Restores the field boundaries: '1,a@10@b,c' becomes '1','a@10@b','c' and then
            ' '1','a,b','c'.
            tempstring = tempstring.Replace(",", "','")
            tempstring = tempstring.Replace("@10@", ",")
            ' The values, which hold no apostrophe, go in as parameters: one ? for each.
            csvvalues = Split(tempstring.Substring(1, tempstring.Length - 2), "','")
            ' The row text is replaced by the marker list, so 3 values give ?,?,?. csvvalues keeps
            ' the values in the same order.
            tempstring = String.Join(",", Enumerable.Repeat("?", csvvalues.Length))

checkloop:

            initiallineslast = 0
            ' Reads ahead to the next non-empty line under the same limits. At end of file every
            ' read returns Nothing, so this stops after 30 tries once templong has passed
            ' headercommas.
            Do While initiallineslast < 30 And temps2 = Nothing Or headercommas >= templong And temps2 = Nothing
                temps2 = myreader.ReadLine
                initiallineslast = initiallineslast + 1
                templong = templong + 1
            Loop

            initialstring = tempstring
            tempstring = temps2
            temps2 = Nothing
            ' A parsed row gives, for example, insert into t (`a`,`b`,`c`) VALUES (?,?,?);. After
            ' a blank line initialstring is Nothing, and the VALUES list is left empty.
            insertquery = "insert into " & desttable & " " & columnlist & " VALUES (" & initialstring
            If insertquery.EndsWith(",'") Then
                insertquery = insertquery.Substring(0, insertquery.Length - 2) & ",'');"
            Else
                insertquery = insertquery + ");"
            End If
            Do
                Try
                    mycommand.Connection = myconnection
                    mycommand.CommandText = insertquery
                    mycommand.Parameters.Clear()
                    For Each csvvalue As String In csvvalues
                        mycommand.Parameters.AddWithValue("@p", csvvalue)
                    Next
                    ' The insert runs only for a complete row. After a blank line cnt2 is 0 and
                    ' nothing is sent, so the csvvalues left from the previous row are not
                    ' inserted again.
                    If cnt2 >= headercommas Then
                        mycommand.ExecuteNonQuery()
                    End If
                    ' Success clears the retry flag. quotebeg = 500 means the schema was changed
                    ' and this row is tried again.
                    quotebeg = 0
                Catch OdbcExcp As OdbcException
                    mycommand.Parameters.Clear()
                    mysql = OdbcExcp.Message
                    ' MySQL wording of a missing column: the column is added as VARCHAR(255) and
                    ' the row is retried. This ALTER has no handler of its own, so if it fails the
                    ' exception leaves the method.
                    If OdbcExcp.Message.Substring(OdbcExcp.Message.IndexOf("]") + 1, 17) = " Unknown column '" Then
                        mysql = "ALTER TABLE " & desttable & " ADD COLUMN `"
                        pos = OdbcExcp.Message.IndexOf("'") + 1
                        FirstSpace2 = OdbcExcp.Message.IndexOf("'", pos)
                        mysql = mysql & OdbcExcp.Message.Substring(pos, FirstSpace2 - pos)
                        mysql = mysql & "` " & quotetype & ";"
                        mycommand.CommandText = mysql
                        mycommand.ExecuteNonQuery()
                        quotebeg = 500
                    ElseIf OdbcExcp.Message.ToUpper.IndexOf("UNKNOWN COLUMN") <> -1 Then
                        mysql = "ALTER TABLE " & desttable & " ADD COLUMN `"
                        pos = OdbcExcp.Message.IndexOf(Chr(34)) + 1
                        FirstSpace2 = OdbcExcp.Message.IndexOf(Chr(34), pos)
                        If pos < 0 Or FirstSpace2 < 0 Then
                            pos = OdbcExcp.Message.IndexOf("'") + 1
                            FirstSpace2 = OdbcExcp.Message.IndexOf("'", pos)
                        End If
                        If pos >= 0 And FirstSpace2 > 0 Then
                            mysql = mysql & OdbcExcp.Message.Substring(pos, FirstSpace2 - pos)
                            mysql = mysql & "` " & quotetype & ";"
                            mycommand.CommandText = mysql
                            Try
                                mycommand.ExecuteNonQuery()
                            Catch OdbcExcp2 As OdbcException
                                showmessage(OdbcExcp2.Message)
                            End Try
                            quotebeg = 500
                        End If
                    ElseIf OdbcExcp.Message.IndexOf("column ") <> -1 And OdbcExcp.Message.IndexOf("too long") <> -1 Then 'modify column
                        mysql = "ALTER TABLE " & desttable & " MODIFY COLUMN `"
                        pos = OdbcExcp.Message.IndexOf(firstdelimiterchar) + 1
                        FirstSpace2 = OdbcExcp.Message.IndexOf(firstdelimiterchar, pos)
                        If pos < 0 Or FirstSpace2 < 0 Then
                            firstdelimiterchar = Chr(34)
                            pos = OdbcExcp.Message.IndexOf(firstdelimiterchar) + 1
                            FirstSpace2 = OdbcExcp.Message.IndexOf(firstdelimiterchar, pos)
                        End If
                        mysql = mysql & OdbcExcp.Message.Substring(pos, FirstSpace2 - pos)
                        mysql = mysql & "` " & OldQuoteType
                        mycommand.CommandText = mysql
                        mycommand.Connection = myconnection
                        Try
                            mycommand.ExecuteNonQuery()
                        Catch OdbcExcp2 As OdbcException
                            showmessage(OdbcExcp2.Message)
                        End Try
                        If quotebeg = 500 Then
                            quotebeg = 0
                        Else
                            quotebeg = 500
                        End If

                    ElseIf OdbcExcp.Message.IndexOf("column") <> -1 And OdbcExcp.Message.IndexOf("does not exist") <> -1 Then
                        'ADD COLUMN 
                        mysql = "ALTER TABLE " & desttable & " ADD COLUMN " & Chr(34)
                        ' PostgreSQL wording of a missing column: the name is lower-cased, put in
                        ' double quotes and added as varchar(255). It uses the same one-retry
                        ' toggle as the too-long case.
                        pos = OdbcExcp.Message.IndexOf(firstdelimiterchar) + 1
                        FirstSpace2 = OdbcExcp.Message.IndexOf(firstdelimiterchar, pos)
                        If pos < 0 Or FirstSpace2 < 0 Then
                            firstdelimiterchar = Chr(34)
                            pos = OdbcExcp.Message.IndexOf(firstdelimiterchar) + 1
                            FirstSpace2 = OdbcExcp.Message.IndexOf(firstdelimiterchar, pos)
                        End If
                        mysql = mysql & OdbcExcp.Message.Substring(pos, FirstSpace2 - pos).ToLower
                        mysql = mysql & Chr(34) & " varchar(255)"
                        mycommand.CommandText = mysql
                        mycommand.Connection = myconnection
                        Try
                            mycommand.ExecuteNonQuery()
                        Catch OdbcExcp2 As OdbcException
                            showmessage(OdbcExcp2.Message)
                        End Try
                        If quotebeg = 500 Then
                            quotebeg = 0
                        Else
                            quotebeg = 500
                        End If
                    Else
                        ' Any other error is reported, and the row is dropped.
                        showmessage("An error has occurred during import. " & OdbcExcp.Message)
                    End If
                End Try
            Loop Until quotebeg <> 500
            quotebeg = 0
            cnt2 = 0
            ' The import ends once the read-ahead has given up after 30 tries with nothing left
            ' and templong has passed headercommas. The last row read was already inserted above.
            If initiallineslast = 30 And (headercommas <= templong And tempstring = Nothing) Then
                Exit Do
            End If
        Loop
        myconnection.Close()
        myreader.Close()
    End Sub

    ''' <summary>
    ''' Merges the staging table emailaddresses2 into emailaddresses, keyed by address. The steps
    ''' run in order, and any failure stops the rest: drop addresses no longer staged, add new
    ''' addresses that occur once, park repeated new ones in emailaddressesdup, then refresh
    ''' matching rows.
    ''' </summary>
    Public Sub merge_ad_emails()
        Dim myconnection As New OdbcConnection(MyConString)
        Dim mycommand As New OdbcCommand

        Try
            myconnection.Open()
        Catch OdbcExcp As OdbcException
            showmessage(OdbcExcp.Message)
            Exit Sub
        End Try

        mycommand.Connection = myconnection
        ' Removes current addresses that have no row in emailaddresses2.
        mycommand.CommandText = "DELETE FROM emailaddresses WHERE emailaddress IN (SELECT emailaddress FROM emailaddresses LEFT JOIN emailaddresses2 on emailaddress=emailaddress2 WHERE emailaddress2 IS NULL)"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try
        ' Inserts staged rows whose address is new, but leaves out addresses that appear more than
        ' once among the new ones. With new x twice and y once, only y is added.
        mycommand.CommandText = "INSERT INTO emailaddresses (objectclass,dn,cn,displayname,distinguishedname,msexchhidefromaddresslists,givenname,sn,folderpathname,emailaddress) SELECT objectclass2,dn2,cn2,displayname2,distinguishedname2,msexchhidefromaddresslists2,givenname2,sn2,folderpathname2,emailaddress2 FROM emailaddresses2 LEFT JOIN emailaddresses on emailaddress=emailaddress2 WHERE emailaddress IS NULL AND emailaddress2 NOT IN (SELECT emailaddress2 FROM (SELECT emailaddress2,count(*) as cstar FROM emailaddresses2 LEFT JOIN emailaddresses on emailaddress=emailaddress2 WHERE emailaddress IS NULL group by emailaddress2) as q5 WHERE cstar>1)"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try
        ' emailaddressesdup holds only the latest run's duplicates, so it is emptied first.
        mycommand.CommandText = "DELETE FROM emailaddressesdup"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try
        ' Uses the same selection as the insert above but keeps only the repeated addresses. In
        ' the example, the two x rows land here.
        mycommand.CommandText = "INSERT INTO emailaddressesdup (objectclass,dn,cn,displayname,distinguishedname,msexchhidefromaddresslists,givenname,sn,folderpathname,emailaddress) SELECT objectclass2,dn2,cn2,displayname2,distinguishedname2,msexchhidefromaddresslists2,givenname2,sn2,folderpathname2,emailaddress2 FROM emailaddresses2 LEFT JOIN emailaddresses on emailaddress=emailaddress2 WHERE emailaddress IS NULL AND emailaddress2 IN (SELECT emailaddress2 FROM (SELECT emailaddress2,count(*) as cstar FROM emailaddresses2 LEFT JOIN emailaddresses on emailaddress=emailaddress2 WHERE emailaddress IS NULL group by emailaddress2) as q5 WHERE cstar>1)"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try
        ' Copies every staged field onto the row with the same address, the address itself
        ' included, using UPDATE ... FROM.
        mycommand.CommandText = "UPDATE emailaddresses SET objectclass=emailaddresses2.objectclass2, dn=emailaddresses2.dn2, cn=emailaddresses2.cn2,displayname=emailaddresses2.displayname2,distinguishedname=emailaddresses2.distinguishedname2, msexchhidefromaddresslists=emailaddresses2.msexchhidefromaddresslists2, givenname=emailaddresses2.givenname2, sn=emailaddresses2.sn2, folderpathname=emailaddresses2.folderpathname2, emailaddress=emailaddresses2.emailaddress2 FROM emailaddresses2 WHERE emailaddresses.emailaddress=emailaddresses2.emailaddress2"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try
        myconnection.Close()
    End Sub

    ''' <summary>
    ''' Merges ad_logons2 into ad_logons keyed by objectGUID: delete GUIDs no longer staged, insert
    ''' new ones, then update the rest. Any failing step stops the ones after it.
    ''' </summary>
    Public Sub merge_ad_logons()
        Dim myconnection As New OdbcConnection(MyConString)
        Dim mycommand As New OdbcCommand

        Try
            myconnection.Open()
        Catch OdbcExcp As OdbcException
            showmessage(OdbcExcp.Message)
            Exit Sub
        End Try

        mycommand.Connection = myconnection
        mycommand.CommandText = "DELETE FROM ad_logons WHERE objectGUID IN (SELECT objectGUID FROM ad_logons LEFT JOIN ad_logons2 on objectGUID=objectGUID2 WHERE objectGUID2 IS NULL)"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try
        mycommand.CommandText = "INSERT INTO ad_logons (objectGUID,dn,cn,displayname,distinguishedname,givenname,sn,lastlogon,logonserver,lastlogoff,logoffserver) SELECT objectGUID2,dn2,cn2,displayname2,distinguishedname2,givenname2,sn2,lastlogon2,logonserver2,lastlogoff2,logoffserver2 FROM ad_logons2 LEFT JOIN ad_logons on objectGUID=objectGUID2 WHERE objectGUID IS NULL"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try
        ' Only rows whose staged lastlogon is later get updated, so an older reading never
        ' overwrites a newer one. A stored 100 with a staged 90 stays 100.
        mycommand.CommandText = "UPDATE ad_logons SET dn=dn2, cn=cn2, displayname=displayname2, distinguishedname=distinguishedname2, givenname=givenname2, sn=sn2, lastlogon=lastlogon2, logonserver=logonserver2, lastlogoff=lastlogoff2, logoffserver=logoffserver2 FROM ad_logons2 WHERE lastlogon<lastlogon2 AND objectGUID=objectGUID2"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try
        myconnection.Close()

    End Sub

    ''' <summary>
    ''' Moves the software found by the last scan from software2 into software and softwarenew, then
    ''' empties software2. The order matters: software2 is pruned of already-known pairs before it
    ''' is copied.
    ''' </summary>
    Public Sub merge_software()
        Dim myconnection As New OdbcConnection(MyConString)
        Dim mycommand As New OdbcCommand

        Try
            myconnection.Open()
        Catch OdbcExcp As OdbcException
            showmessage(OdbcExcp.Message)
            Exit Sub
        End Try

        mycommand.Connection = myconnection
        ' Every system named in the staging table is marked as seen now, before the staged rows
        ' are pruned.
        mycommand.CommandText = "UPDATE systems SET lastseen=now() WHERE name IN (SELECT DISTINCT system2 from software2)"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try
        mycommand.Connection = myconnection
        ' Drops staged pairs that are already known. The comparison ignores case and joins system
        ' and software into one string, so PC1 plus Office gives PC1OFFICE.
        mycommand.CommandText = "DELETE FROM software2 WHERE upper(system2)||upper(software2) IN (SELECT upper(system)||upper(software) FROM software)"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try

        mycommand.Connection = myconnection
        ' Deletes software rows whose system no longer exists in systems, comparing names without
        ' regard to case.
        mycommand.CommandText = "DELETE FROM software WHERE upper(system) NOT IN (SELECT upper(name) FROM systems WHERE upper(software.system)=upper(systems.name) limit 1)"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try

        ' Only new pairs are left in software2 at this point, so this adds no copies of rows that
        ' were already present.
        mycommand.CommandText = "INSERT INTO software (discovered,system,software) SELECT discovered2,system2,software2 FROM software2 "
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try

        ' softwarenew gets each staged pair it doesn't already hold, matched exactly on both
        ' system and software.
        mycommand.CommandText = "INSERT INTO softwarenew (discovered,system,software) SELECT discovered2,system2,software2 FROM software2 left join softwarenew on softwarenew.system=software2.system2 AND softwarenew.software=software2.software2 WHERE softwarenew.software IS NULL"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try

        mycommand.Connection = myconnection
        ' Staging is emptied last. If an earlier step fails, the method stops and the staged rows
        ' stay, but software_sync clears software2 again before its next scan.
        mycommand.CommandText = "DELETE FROM software2"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try

        Try
            If Not mycommand Is Nothing Then
                mycommand.Dispose()
            End If
            mycommand = Nothing
            If Not myconnection Is Nothing Then
                If myconnection.State = ConnectionState.Open Then
                    myconnection.Close()
                End If
                myconnection.Dispose()
            End If
            myconnection = Nothing

        Catch e As Exception
            showmessage("Error during GC for RalriVik disk stats merge: " & e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Scans one system's installed software over WMI and merges the result. It clears software2,
    ''' then looks up the system together with the domain credentials stored in ldap. It runs the
    ''' WMI listing, replays the queued SQL on the open connection, and finally calls
    ''' merge_software.
    ''' </summary>
    Public Sub software_sync(ByVal systemname As String)
        Dim mywmi As WMI_Methods2
        Dim wmisysname As String
        Dim wmiusername As String
        Dim wmipassword As String
        Dim decryptpassword As LicenseCrypt
        Dim listsoft As String
        Dim myconnection As New OdbcConnection(MyConString)
        Dim mycommand As New OdbcCommand
        Dim myreader As OdbcDataReader

        decryptpassword = New LicenseCrypt(pass2)

        ' Credentials are picked by domain: the text after the first dot of dnshostname must equal
        ' ldap.dnsdomain, ignoring case. For example, pc1.corp.local gives corp.local; position()
        ' is 1-based, so +1 starts just past the dot. LIMIT 1 means at most one system is scanned.
        listsoft = "SELECT distinct(name),ldap.username,ldap.password,(random()*5) as x1 FROM systems left join ldap on lower(substr(dnshostname,position('.' in dnshostname)+1)) =lower(ldap.dnsdomain) "
        listsoft = listsoft & "LEFT JOIN software on upper(software.system)=upper(systems.name) "
        listsoft = listsoft & " where ldap.dnsdomain IS NOT NULL AND lower(name) = ?"
        listsoft = listsoft & " order by name LIMIT 1"

        Try
            myconnection.Open()
        Catch OdbcExcp As OdbcException
            showmessage(OdbcExcp.Message)
            Exit Sub
        End Try

        Try
            mycommand.Connection = myconnection
            mycommand.CommandText = "DELETE FROM software2"
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try

        Try
            mycommand.Connection = myconnection
            mycommand.CommandText = listsoft
            ' The name is lower-cased to match lower(name), so the lookup ignores case. The single
            ' ? is bound by position.
            mycommand.Parameters.AddWithValue("@name", systemname.ToLower)
            myreader = mycommand.ExecuteReader(CommandBehavior.SingleResult)
            mycommand.Parameters.Clear()
        Catch OdbcExcp As OdbcException
            showmessage(OdbcExcp.Message)
            Exit Sub
        End Try
        While myreader.Read
            wmisysname = Nothing
            wmiusername = Nothing
            wmipassword = Nothing
            If Not myreader.IsDBNull(0) Then
                wmisysname = myreader.GetValue(0)
            End If
            If Not myreader.IsDBNull(1) Then
                wmiusername = myreader.GetValue(1)
            End If
            If Not myreader.IsDBNull(2) Then
                wmipassword = myreader.GetValue(2)
            End If
            ' If decoding fails, the stored password is used as it is.
            Try
                wmipassword = decryptpassword.DoDecoding(wmipassword)
            Catch e As Exception
            End Try

            mywmi = New WMI_Methods2
            mywmi.swmiswsysname = wmisysname
            mywmi.swmiswusername = wmiusername
            mywmi.swmiswpassword = wmipassword
            ' The scanner gets a synchronized wrapper around the shared list, so the entries it
            ' adds land in CommandListSoft itself.
            mywmi.CommandList = ArrayList.Synchronized(CommandListSoft)
            mywmi.list_software_wmi_safe()
            mywmi = Nothing
            wmisysname = Nothing
            wmiusername = Nothing
            wmipassword = Nothing
        End While
        Try
            If Not myreader Is Nothing Then
                myreader.Close()
            End If
            myreader = Nothing
        Catch e As Exception
        End Try

        ' Replayed on the connection that is still open from the lookup. The list is emptied
        ' afterwards so that the next call doesn't run these commands again.
        run_command_list(myconnection, CommandListSoft, "Software Scanning")
        CommandListSoft.Clear()

        myconnection.Close()

        ' merge_software opens its own connection, which is why it runs after this one is closed.
        merge_software()

    End Sub

    ' Runs the commands the WMI checks queued; on ErrorText1's match, CommandText2 instead.
    Private Sub run_command_list(ByVal myconnection As OdbcConnection, ByVal commandlist As ArrayList, ByVal jobname As String)
        ' Commands run one at a time on the caller's open connection, and a failure never stops
        ' the rest. When CommandText1 fails and ErrorText1 is set, CommandText2 runs only if the
        ' message contains ErrorText1 (ignoring case) or "[]". Otherwise the failure is ignored
        ' without a message.
        Dim mycommand As New OdbcCommand
        Dim myobj As MySQLCommandDefinition

        For Each myobj In commandlist
            mycommand.Connection = myconnection
            mycommand.CommandText = myobj.CommandText1
            Try
                mycommand.ExecuteNonQuery()
            Catch OdbcExcp As OdbcException
                If myobj.ErrorText1 IsNot Nothing Then
                    If OdbcExcp.Message.IndexOf("[]") <> -1 Or OdbcExcp.Message.ToLower.IndexOf(myobj.ErrorText1.ToLower) <> -1 Then
                        Try
                            mycommand.CommandText = myobj.CommandText2
                            mycommand.ExecuteNonQuery()
                        Catch OdbcExcp2 As OdbcException
                            ' Errors mentioning "duplicate" are treated as expected and not shown,
                            ' unless the message also contains "[]".
                            If OdbcExcp2.Message.ToLower.IndexOf("duplicate") = -1 Or OdbcExcp2.Message.IndexOf("[]") <> -1 Then
                                showmessage(jobname & ": Error during query 2: " & myobj.CommandText2 & vbCr & OdbcExcp2.Message)
                            End If
                        End Try
                    End If
                Else
                    ' Without ErrorText1, the same rule applies to CommandText1: duplicate errors
                    ' stay quiet, and other failures are shown along with the statement.
                    If OdbcExcp.Message.ToLower.IndexOf("duplicate") = -1 Or OdbcExcp.Message.IndexOf("[]") <> -1 Then
                        showmessage(jobname & ": Error during query: " & myobj.CommandText1 & vbCr & OdbcExcp.Message)
                    End If
                End If
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Delegates to WMI_Methods2.list_services_safe and returns its list as it comes back.
    ''' </summary>
    Public Function list_services(ByVal sysname As String) As ArrayList
        Dim mywmi As WMI_Methods2
        list_services = Nothing
        mywmi = New WMI_Methods2
        list_services = mywmi.list_services_safe(sysname)
        mywmi = Nothing
    End Function

    ''' <summary>
    ''' Computes growth and days left for every row of disk_stats_fact in steps that each use the
    ''' column filled by the step before. Any failure stops the later steps.
    ''' </summary>
    Private Sub merge_disk_stats_fact()
        Dim myconnection As New OdbcConnection(MyConString)
        Dim mycommand As New OdbcCommand

        Try
            myconnection.Open()
        Catch OdbcExcp As OdbcException
            showmessage(OdbcExcp.Message)
            Exit Sub
        End Try

        mycommand.Connection = myconnection
        ' to_char(...,'J') gives the Julian day number, so the difference is the number of whole
        ' days between the two check dates.
        mycommand.CommandText = "UPDATE disk_stats_fact SET datediff=(to_char(cur_checkdate,'J')::DOUBLE PRECISION-to_char(max_checkdate,'J')::DOUBLE PRECISION)"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try
        mycommand.Connection = myconnection
        ' Daily growth is the free space lost since the max check divided by the days between.
        ' Rows with a datediff of 0 or less are skipped, which avoids dividing by zero, and keep
        ' their old value. For example, 100 free then and 70 now over 10 days gives 3 per day.
        mycommand.CommandText = "UPDATE disk_stats_fact SET dailygrowth=((max_free_space-cur_free_space)/datediff) WHERE datediff>0"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try
        mycommand.Connection = myconnection
        ' Days until the disk is full at that rate: 70 / 3 ≈ 23.3 in the example. Only positive
        ' growth is used.
        mycommand.CommandText = "UPDATE disk_stats_fact SET daysleft=cur_free_space/dailygrowth WHERE dailygrowth>0"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try
        ' Flat or shrinking use gets the marker 9999999. A NULL dailygrowth matches neither this
        ' step nor the one above, so its daysleft stays as it was.
        mycommand.CommandText = "UPDATE disk_stats_fact SET daysleft=9999999 WHERE dailygrowth<=0"
        Try
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
            showmessage(ex.Message)
            Exit Sub
        End Try

        Try
            If Not mycommand Is Nothing Then
                mycommand.Dispose()
            End If
            mycommand = Nothing
            If Not myconnection Is Nothing Then
                If myconnection.State = ConnectionState.Open Then
                    myconnection.Close()
                End If
                myconnection.Dispose()
            End If
            myconnection = Nothing

        Catch e As Exception
            showmessage("Error during GC for RalriVik disk stats merge: " & e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Looks up the license record in mgmlog for the server (or, for non-base types, this computer)
    ''' and fills the trial and client fields. For a base license with check_client it also
    ''' registers this client while seats remain. Returns False if the day count exceeds 30 (other
    ''' than the full-version 999999), seats are exhausted, or the lookup fails.
    ''' </summary>
    Public Function valid_license(ByVal check_client As Boolean, ByVal license_type As String) As Boolean
        Dim myconnection As New OdbcConnection(MyConString)
        Dim mycommand As New OdbcCommand
        Dim scancommand As String
        Dim myreader As OdbcDataReader
        Dim trialstart As String = ""
        Dim mylicense As String = ""
        Dim daysinterval As Integer = 40
        Dim licensednum As Integer = 0
        Dim licensednum2 As String = ""
        Dim mylicense2 As New LicenseCrypt(pass2)
        Dim sqlservername3 As String
        Dim myclientname As String
        Dim DNSHostEntry As System.Net.IPHostEntry
        Dim IPA As System.Net.IPAddress
        Dim singleip As String

        sqlservername3 = sqlserver.ToUpper
        myclientname = ""
        If sqlserver.ToUpper = "LOCALHOST" Or sqlserver.ToUpper = "127.0.0.1" Then
            sqlservername3 = My.Computer.Name.ToUpper
        End If

        IPA = Nothing
        If Not sqlservername3.IndexOf(".") = -1 Then 'CHECK IF DNS HOST ENTRY SO REVERSE LOOKUP PERFORMANCE ISNT AFFECTED
            Try
                singleip = sqlservername3
                System.Net.IPAddress.TryParse(sqlservername3, IPA)
                DNSHostEntry = System.Net.Dns.GetHostByAddress(IPA)
                If Not DNSHostEntry.ToString.ToUpper = sqlserver.ToUpper Then 'AVOID REVERSE LOOKUP IF NOT NECESSARY
                    sqlservername3 = DNSHostEntry.HostName.ToString.ToUpper
                    If Not sqlservername3.IndexOf(".") = -1 Then
                        sqlservername3 = sqlservername3.Substring(0, sqlservername3.IndexOf("."))
                    End If
                End If
            Catch e As Exception
                sqlservername3 = singleip
            End Try
        End If

        ' Any type other than baselicense is tied to this computer. This check runs before the
        ' empty-type default below, so an empty type also uses the computer name and is then
        ' handled as baselicense.
        If Not license_type = "baselicense" Then
            sqlservername3 = My.Computer.Name.ToUpper
        End If

        ' The encoded name, escaped for SQL, is the guids value that selects this license's rows
        ' in mgmlog.
        myclientname = mysql_escape_string(mylicense2.DoEncoding(sqlservername3))

        valid_license = False
        If license_type = "" Or license_type Is Nothing Then
            license_type = "baselicense"
        End If
        Dim driveinfo As String
        Try
            ' A drive fingerprint identifies this client for the seat check. If it can't be read,
            ' a fixed prefix plus the computer name is used instead.
            driveinfo = DriveInfoCheck.ReturnDriveInfo()
        Catch e As Exception
            driveinfo = "hjhjkkkk" & My.Computer.Name
        End Try
        ' Non-PostgreSQL path: column 0 is the number of days since the stored start date and
        ' column 1 the client count, both decrypted in SQL.
        scancommand = "SELECT datediff(now(),aes_decrypt(guidd,'" & pass1 & "')),AES_DECRYPT(guidc,'clients') FROM mgmlog where guid=md5('" & license_type & "') AND guids='" & myclientname & "'"
        If sqlservertype = "PostgreSQL" Then
            scancommand = "SELECT 10,guidc FROM mgmlog where guid=md5('" & license_type & "') AND guids='" & myclientname & "'"
        End If
        Try
            myconnection.Open()
        Catch OdbcExcp As OdbcException
            showmessage(OdbcExcp.Message)
            GoTo licensecleanup
        End Try

        Dim tempsqlserver As String
        ' PostgreSQL path: the stored start date is read and decoded here. An empty record for a
        ' non-base type creates a trial row now. An empty base license falls back to an expression
        ' 40 days in the past, which yields 40 and so fails the 30-day limit.
        If sqlservertype = "PostgreSQL" Then
            tempsqlserver = "SELECT guidd from mgmlog where guid=md5('" & license_type & "') AND guids='" & myclientname & "'"
            Try
                mycommand.Connection = myconnection
                mycommand.CommandText = "SELECT set_config('datestyle', 'ISO', true);"
                mycommand.ExecuteNonQuery()
                mycommand.CommandText = tempsqlserver
                myreader = mycommand.ExecuteReader(CommandBehavior.Default)
                While myreader.Read
                    If Not myreader.IsDBNull(0) Then
                        trialstart = myreader.GetValue(0)
                    End If
                End While
                myreader.Close()
                ' If several rows match, the last non-null guidd read is the one used.
                If Not trialstart Is Nothing And Not trialstart = "" Then
                    mylicense = mylicense2.DoDecoding(trialstart)
                Else
                    If Not license_type = "baselicense" Then
                        mylicense = insert_trial_license(license_type, myconnection, mycommand)
                    End If
                End If
                If mylicense Is Nothing Then
                    mylicense = ""
                End If
                If mylicense = "" Then
                    mylicense = "(to_char(now()-interval '40 days','J'))"
                End If
                ' The decoded text either equals Fullversion+type+server, which gives the fixed
                ' 999999, or is a Julian day number subtracted from today's. A trial started 12
                ' days ago gives 12.
                If Not mylicense = "Fullversion+" & license_type & "+" & sqlservername3 Then
                    scancommand = "SELECT (to_char(now(),'J')::DOUBLE PRECISION-" & mysql_escape_string(mylicense) & "::DOUBLE PRECISION),guidc FROM mgmlog where guid=md5('" & license_type & "') AND guids='" & myclientname & "'"
                    ' The 40-day fallback is an SQL expression, so it goes into the query without
                    ' escaping; a decoded value goes through mysql_escape_string.
                    If mylicense = "(to_char(now()-interval '40 days','J'))" Then
                        scancommand = "SELECT (to_char(now(),'J')::DOUBLE PRECISION-" & mylicense & "::DOUBLE PRECISION),guidc FROM mgmlog where guid=md5('" & license_type & "') AND guids='" & myclientname & "'"
                    End If
                Else
                    scancommand = "SELECT 999999,guidc FROM mgmlog WHERE guid=md5('" & license_type & "') AND guids='" & myclientname & "'"
                End If
            Catch ex As Exception
                ' Any failure on this path, including a record that can't be decoded, counts as no
                ' license.
                showmessage("Invalid license found.")
                valid_license = False
                GoTo licensecleanup
            End Try
        End If

        Try
            mycommand.Connection = myconnection
            mycommand.CommandText = scancommand
            myreader = mycommand.ExecuteReader(CommandBehavior.Default)
        Catch OdbcExcp As OdbcException
            valid_license = False
            GoTo licensecleanup
        End Try


        ' If several rows match, the values from the last one remain. With no rows, daysinterval
        ' keeps its starting 40, and the license fails.
        While myreader.Read
            licensednum2 = ""
            licensednum = 0
            If Not myreader.IsDBNull(0) Then
                daysinterval = myreader.GetValue(0)
            End If
            If Not myreader.IsDBNull(1) Then
                licensednum2 = myreader.GetValue(1)
            End If
            ' On PostgreSQL the client count is decoded; elsewhere it is converted as read. A
            ' value that won't convert leaves 0 clients.
            If sqlservertype = "PostgreSQL" Then
                Try
                    licensednum = mylicense2.DoDecoding(licensednum2)
                Catch e As Exception
                End Try
            Else
                Try
                    licensednum = licensednum2
                Catch e As Exception
                End Try
            End If
        End While
        myreader.Close()

        ' A full version gets the fixed 999999 and sets the Fullversion flag. Otherwise the public
        ' day field receives the day count as computed, such as the 12 from the example above.
        If mylicense = "Fullversion+" + license_type + "+" + sqlservername3 Then
            daysinterval = 999999
            trialdaysleft = 999999
            licensedclients = licensednum
            trialdaysleftpub = 999999
            licensedclientspub = licensednum
            Fullversion = True
        Else
            trialdaysleft = daysinterval
            licensedclients = licensednum
            trialdaysleftpub = daysinterval
            licensedclientspub = licensednum
        End If

        ' More than 30 days fails, except for the full-version value. For counts under 2000 on
        ' non-PostgreSQL servers, the mgmlog row with ID 1 is overwritten with fixed values.
        If daysinterval > 30 And Not daysinterval = 999999 Then
            valid_license = False
            If daysinterval < 2000 Then
                scancommand = "UPDATE mgmlog set guidd=AES_ENCRYPT('1970-12-12','" & pass1 & "'),guidc=AES_ENCRYPT('0','clients') WHERE ID=1"
                Try
                    mycommand.Connection = myconnection
                    mycommand.CommandText = scancommand
                    If Not sqlservertype = "PostgreSQL" Then
                        mycommand.ExecuteNonQuery()
                    End If
                Catch OdbcExcp As OdbcException
                    showmessage(OdbcExcp.Message)
                End Try
            End If
        Else
            valid_license = True
        End If

        ' Seat check, only for a valid base license with check_client. If this drive fingerprint
        ' is already registered, meaning a count above 0, nothing more is done.
        If valid_license = True And check_client = True And license_type = "baselicense" Then
            scancommand = "SELECT count(*) from mgmlog where guid=md5('" & mysql_escape_string(driveinfo) & "') and guidc=AES_ENCRYPT(md5('" & mysql_escape_string(driveinfo) & "'),'license')"
            If sqlservertype = "PostgreSQL" Then
                scancommand = "SELECT count(*) from mgmlog where guid=md5('" & mysql_escape_string2(driveinfo) & "') AND guidd=md5('" & mysql_escape_string(My.Computer.Name) & "') AND guidc=md5('clientlicense') AND guids='" & myclientname & "'"
            End If
            daysinterval = 0
            Try
                mycommand.Connection = myconnection
                mycommand.CommandText = scancommand
                myreader = mycommand.ExecuteReader(CommandBehavior.Default)
            Catch OdbcExcp As OdbcException
                ' Errors containing "exists " are not shown.
                If OdbcExcp.Message.IndexOf("exists ") = -1 Then
                    showmessage(OdbcExcp.Message)
                End If
            End Try
            While myreader.Read
                If Not myreader.IsDBNull(0) Then
                    daysinterval = myreader.GetValue(0)
                End If
            End While
            myreader.Close()
            ' New client: count the seats already taken under this server's key. With licensednum
            ' 5, five taken rows make the check fail and show the message; with four taken, this
            ' client is registered as the fifth.
            If daysinterval = 0 And valid_license = True Then
                scancommand = "SELECT count(*) from mgmlog where md5(guidc)=md5('clientlicense') AND guids='" & myclientname & "'"
                daysinterval = 0
                Try
                    mycommand.Connection = myconnection
                    mycommand.CommandText = scancommand
                    myreader = mycommand.ExecuteReader(CommandBehavior.Default)
                Catch OdbcExcp As OdbcException
                    If OdbcExcp.Message.IndexOf("exists ") = -1 Then
                        showmessage(OdbcExcp.Message)
                    End If
                End Try
                While myreader.Read
                    If Not myreader.IsDBNull(0) Then
                        daysinterval = myreader.GetValue(0)
                    End If
                End While
                myreader.Close()
                If daysinterval >= licensednum Then
                    valid_license = False
                    showmessage("All client access licenses have been allocated!" & vbCr & "Please contact http://www.ralrivik.com to obtain a valid license!")
                    GoTo licensecleanup
                End If
                ' Registers this client under the server's guids key, storing an md5 of the drive
                ' fingerprint. On PostgreSQL the row also stores md5 of the computer name and of a
                ' fixed client marker. Duplicate and "exists " errors stay quiet.
                scancommand = "INSERT INTO mgmlog VALUES (0,md5('" & mysql_escape_string(driveinfo) & "'),md5(guid),AES_ENCRYPT(md5('" & mysql_escape_string(driveinfo) & "'),'license'))"
                If sqlservertype = "PostgreSQL" Then
                    scancommand = "INSERT INTO mgmlog (id,guid,guidd,guidc,guids) VALUES (default,md5('" & mysql_escape_string2(driveinfo) & "'),md5('" & mysql_escape_string(My.Computer.Name) & "'),md5('clientlicense'),'" & myclientname & "')"
                End If
                daysinterval = 0
                Try
                    mycommand.Connection = myconnection
                    mycommand.CommandText = scancommand
                    myreader = mycommand.ExecuteReader(CommandBehavior.Default)
                Catch OdbcExcp As OdbcException
                    If OdbcExcp.Message.IndexOf("exists ") = -1 And OdbcExcp.Message.IndexOf("duplicate") = -1 Then
                        showmessage(OdbcExcp.Message)
                    End If
                End Try
            End If
        End If
        myconnection.Close()
        myconnection.Dispose()
        mycommand.Dispose()
' Every early exit jumps here, and valid_license is already False on each of those paths.
licensecleanup:
    End Function

    ''' <summary>
    ''' Creates a trial record for a non-base license type and returns today's Julian day number as
    ''' text. valid_license subtracts it from today's, so a fresh trial starts at 0 days. The row
    ''' stores md5 of the type, the encoded day number, an encoded client count of 5 and the encoded
    ''' computer name as guids.
    ''' </summary>
    Private Function insert_trial_license(ByVal license_type As String, ByRef myconnection As OdbcConnection, ByRef mycommand As OdbcCommand) As String
        Dim mylicense2 As New LicenseCrypt(Module1.pass2)
        Dim sql As String = ""
        Dim myreader As OdbcDataReader
        Dim mylicense As String
        Dim sqlservername3 As String
        Dim mylicense_encoded As String = ""
        Dim licensed_clients As String = ""
        Dim lastprocessdate As String = ""

        sqlservername3 = Module1.sqlserver.ToUpper
        mylicense_encoded = ""
        licensed_clients = ""
        lastprocessdate = ""
        'GET DATE
        Try
            ' Reads today's Julian day number from the server; if no row comes back, a fixed
            ' fallback text is returned instead. If the query fails before that, the empty return
            ' makes valid_license use its 40-day fallback.
            mycommand.CommandText = "SELECT set_config('datestyle', 'ISO', true);"
            mycommand.ExecuteNonQuery()
            mycommand.CommandText = "SELECT to_char(now(),'J')"
            myreader = mycommand.ExecuteReader
            lastprocessdate = "2006-12-01 00:00:00"
            While myreader.Read
                If Not myreader.IsDBNull(0) Then
                    lastprocessdate = myreader.GetValue(0)
                End If
            End While
            mylicense_encoded = mylicense2.DoEncoding(lastprocessdate)
            myreader.Close()
        Catch ex As Exception
        End Try

        sql = ""
        mylicense = ""
        ' Mirrors the key used by valid_license. valid_license calls this only for non-base types,
        ' so the name always ends up as this computer's name, matching the guids value it looks
        ' up.
        If sqlservername3.ToUpper = "LOCALHOST" Or sqlservername3.ToUpper = "127.0.0.1" Then
            sqlservername3 = My.Computer.Name.ToUpper
        End If

        If Not license_type = "baselicense" Then
            sqlservername3 = My.Computer.Name.ToUpper
        End If

        ' A new trial allows 5 clients.
        licensed_clients = mylicense2.DoEncoding("5")
        mylicense = mylicense2.DoEncoding(sqlservername3)

        sql = "INSERT INTO mgmlog (id,guid,guidd,guidc,guids) VALUES (default,md5('" & license_type & "'),'" & mysql_escape_string(mylicense_encoded) & "','" & licensed_clients & "','" & mysql_escape_string(mylicense) & "')"
        mycommand.CommandText = sql
        Try
            ' Insert errors are ignored, and the day number is returned to the caller either way.
            mycommand.ExecuteNonQuery()
        Catch ex As Exception
        End Try
        insert_trial_license = lastprocessdate
    End Function

End Class
