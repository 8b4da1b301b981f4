Imports System.Data.Odbc

''' <summary>
''' Builds the MySQL schema for the service desk and inventory: first the database, then every
''' table, then seed rows, then secondary indexes. Each statement runs in its own Try, so one
''' failure is reported and the rest still run. Errors meaning the object is already there are
''' swallowed, so the class can be run again against an existing database.
''' </summary>
Public Class Create_Databases
    ''' <summary>
    ''' Connection string opened by Run_Creates. It is opened before the database is created, so it
    ''' must not depend on that database already being present.
    ''' </summary>
    Public myconstring2 As String = Nothing
    ''' <summary>
    ''' Stored by the constructor; Run_Creates opens only myconstring2 and takes the name of the
    ''' database to create from this string's Database key.
    ''' </summary>
    Public myconstring As String = Nothing
    Public sqlservertype As String = "MySQL"
    ''' <summary>
    ''' Only stores the two connection strings; no connection is opened until Run_Creates.
    ''' </summary>
    Sub New(ByVal constring As String, ByVal constring2 As String)
        myconstring2 = constring2
        myconstring = constring
    End Sub
    ''' <summary>
    ''' Runs every create, seed and index statement in a fixed order on one connection. A table must
    ''' exist before the CREATE TABLE ... LIKE that copies it, before its seed INSERT and before its
    ''' ALTER TABLE. Only a failure to open the connection stops the run. Every other OdbcException
    ''' is either ignored as an "exists" or "Duplicate" error or shown, and the next statement still
    ''' runs.
    ''' </summary>
    Public Sub Run_Creates()
        ' backquote holds the single backquote character that wraps each table and column name in
        ' the hand-built statements. Some names need it: nss has a column called Usage, which is a
        ' reserved word in MySQL and would not parse unquoted.
        Dim backquote As String
        ' The connection is built from myconstring2 but not opened here. Opening happens inside
        ' the Try below, so a bad string or an unreachable server is reported through showmessage
        ' and does not escape as an exception.
        Dim myConnection As New OdbcConnection(myconstring2)
        Dim backquotedb As String
        Dim mycommand As OdbcCommand
        ' sqlstatement is overwritten before each step, and each Try block runs whatever text it
        ' holds at that moment. A new step must assign its statement before its own Try, or it
        ' silently reruns the previous one.
        Dim sqlstatement As String
        Dim enginestring As String
        ' One command object serves every statement in the run. Each block swaps only its
        ' CommandText, and later its Parameters, so anything left on the command from one step is
        ' still there for the next.
        mycommand = New OdbcCommand
        Dim mydriveinfocheck As New DriveInfoCheck
        ' The builder parses myconstring into key/value pairs. A string that is not well formed
        ' makes it throw ArgumentException, which is not an OdbcException and is not caught
        ' anywhere in this method.
        Dim constringbuilder As New OdbcConnectionStringBuilder(myconstring)
        ' Key lookup in the builder ignores case, so database= and DATABASE= in myconstring both
        ' match. When the key is absent, sqldatabase keeps whatever value it already had, and
        ' every statement below is built from that value.
        If constringbuilder.ContainsKey("Database") Then sqldatabase = constringbuilder("Database")
        ' Quotes the database name in backquotes and doubles any backquote inside it. A name like
        ' my`db becomes `my``db`, so it cannot end the identifier early.
        sqlstatement = "CREATE DATABASE `" & Replace(sqldatabase, "`", "``") & "`"
        ' The trailing dot lets table names be appended directly, giving `name`.`systems`. Every
        ' statement qualifies its table this way, so the connection needs no default database.
        backquotedb = "`" & Replace(sqldatabase, "`", "``") & "`" & "."
        backquote = "`"
        ' Appended to most CREATE TABLE statements. Tables that spell their engine inline
        ' (knowledgebase, owners, the disk_space_history pair, staticiprange, iptocountry and the
        ' iis tables) or give none (files, exmailboxes) do not follow a change here. LIKE copies
        ' take the engine of the table they copy.
        enginestring = "ENGINE=MYISAM DEFAULT CHARSET=latin1"
        Try
            ' Nothing can be created without this connection, so a failure here shows the message
            ' and ends the run.
            myConnection.Open()
        Catch ex As OdbcException
            ' The exception is not rethrown. The caller cannot tell from the return alone that the
            ' run ended before any statement was sent.
            showmessage(ex.Message)
            ' Nothing was opened, so there is nothing to close before leaving.
            Exit Sub
        End Try

        ' CREATE DATABASE runs on the connection opened from myconstring2, which is why that
        ' string must reach the server without naming a database that may not exist yet.
        Try
            ' Connection is assigned here for the first time. Every later block assigns the same
            ' connection again before it runs its statement.
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            ' For a database named helpdesk, the text sent is CREATE DATABASE `helpdesk`. The
            ' return value, a row count, is not used by any step in this method.
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            ' Rerunning against an existing database raises an error whose MySQL message contains
            ' " exists". That error is ignored and the tables are still created or skipped below.
            ' The test is a plain text match, so it depends on the server reporting that wording.
            If ex.Message.IndexOf(" exists") = -1 Then
                ' Any other failure, such as a missing CREATE privilege, is shown and the run goes
                ' on. If the database really is absent, each table statement then fails with an
                ' "Unknown database" error. That text lacks " exists", so every one of those
                ' errors is shown as well.
                showmessage(ex.Message)
            End If
        End Try

        ' The connection is closed and reopened before the tables are created. If the second open
        ' fails, the run ends here, possibly with the database created and no tables in it.
        myConnection.Close()

        Try

            ' Open on the same OdbcConnection object after Close reconnects with the unchanged
            ' myconstring2. Statements after this point run on the new session, with the
            ' database-qualified names built above.
            myConnection.Open()

        Catch ex As OdbcException
            showmessage(ex.Message)
            Exit Sub
        End Try


        ' ID is the auto_increment primary key, so MySQL makes it NOT NULL despite "default NULL".
        ' The in_WSUS, in_AD, in_NSS and in_HP flags default to 0 and get a combined index further
        ' down. name, dNSHostName, lastseen and USNcreated are indexed there too.
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "systems" & backquote & " (" & backquote & "ID" & backquote & " int(10) unsigned default NULL auto_increment," & backquote & "name" & backquote & " varchar(255) NOT NULL default ''," & backquote & "itmanaged" & backquote & " tinyint(4) NOT NULL default '0'," & backquote & "lastseen" & backquote & " datetime default NULL," & backquote & "isretired" & backquote & " tinyint(4) NOT NULL default '0'," & backquote & "added" & backquote & " datetime NOT NULL default '0000-00-00 00:00:00'," & backquote & "owner" & backquote & " varchar(255) default NULL," & backquote & "brand" & backquote & " varchar(255) default NULL," & backquote & "model" & backquote & " varchar(255) default NULL," & backquote & "biosversion" & backquote & " varchar(255) default NULL," & backquote & "biosname" & backquote & " varchar(255) default NULL," & backquote & "biosreleasedate" & backquote & " varchar(255) default NULL," & backquote & "processorarchitecture" & backquote & " varchar(255) default NULL," & backquote & "OS" & backquote & " varchar(255) default NULL," & backquote & "MAC" & backquote & " varchar(60) default NULL," & backquote & "MACVendor" & backquote & " varchar(255) default NULL," & backquote & "dNSHostName" & backquote & " varchar(255) default NULL," & backquote & "LastIP" & backquote & " varchar(25) default NULL," & backquote & "OS_ServicePack" & backquote & " varchar(255) default NULL," & backquote & "in_WSUS" & backquote & " tinyint(4) NOT NULL default '0'," & backquote & "in_AD" & backquote & " tinyint(4) NOT NULL default '0'," & backquote & "in_NSS" & backquote & " tinyint(4) NOT NULL default '0'," & backquote & "in_HP" & backquote & " tinyint(4) NOT NULL default '0'," & backquote & "USNcreated" & backquote & " varchar(45) default NULL," & backquote & "serviceid" & backquote & " varchar(255) default NULL," & backquote & "assettag" & backquote & " varchar(45) default NULL," & backquote & "addedby" & backquote & " varchar(255) default NULL," & backquote & "purchasevendor" & backquote & " varchar(255) default NULL," & backquote & "purchaseprice" & backquote & " varchar(255) default NULL," & backquote & "purchasedate" & backquote & " datetime default NULL," & backquote & "warrantyuntil" & backquote & " datetime default NULL," & backquote & "RAM" & backquote & " varchar(45) default NULL," & backquote & "harddrives" & backquote & " varchar(255) default NULL," & backquote & "processor" & backquote & " varchar(255) default NULL,  PRIMARY KEY  (" & backquote & "ID" & backquote & ")) " & enginestring

        ' Every step below uses this pattern: point the reused command at the open connection,
        ' swap in the statement text and run it. A "table exists" error is ignored, so a rerun
        ' leaves existing tables and their data untouched. An existing table is not altered to
        ' match the definition given here.
        Try
            ' In systems, name is the only text column declared NOT NULL, so an insert that omits
            ' it stores ''. purchaseprice and biosreleasedate are varchar, so ordering by them
            ' compares strings: '9' sorts after '10'. added uses a zero-date default. A server
            ' whose SQL mode rejects zero dates fails this CREATE, shows the error, and the later
            ' systems ALTERs then fail on a missing table.
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        'changerequests
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "changerequests" & backquote & " (" & backquote & "ID" & backquote & " int(10) unsigned default NULL auto_increment," & backquote & "requestby" & backquote & " varchar(255) NOT NULL default ''," & backquote & "requestfor" & backquote & " varchar(255) NOT NULL default '0'," & backquote & "requestdate" & backquote & " datetime default NULL," & backquote & "requestdatefor" & backquote & " datetime default NULL," & backquote & "servicename" & backquote & " varchar(255) default NULL," & backquote & "systemname" & backquote & " varchar(255) default NULL," & backquote & "unknown" & backquote & " tinyint default NULL," & backquote & "changedescription" & backquote & " mediumtext default NULL," & backquote & "changereason" & backquote & " mediumtext default NULL," & backquote & "priority" & backquote & " tinyint default NULL," & backquote & "authorizationby" & backquote & " tinyint default NULL," & backquote & "ownerofchange" & backquote & " varchar(255) default NULL," & backquote & "changestatus" & backquote & " tinyint default NULL," & backquote & "rejectreason" & backquote & " mediumtext default NULL," & backquote & "reopenreason" & backquote & " mediumtext default NULL,  PRIMARY KEY  (" & backquote & "ID" & backquote & ")) " & enginestring

        ' requestfor is a varchar whose default is the string '0', not a number. unknown,
        ' priority, authorizationby and changestatus are signed tinyint with a range of -128 to
        ' 127. A value of 200 is clipped to 127 with a warning or rejected, depending on the
        ' server's SQL mode.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' incidents
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "incidents" & backquote & " (" & backquote & "ID" & backquote & " int(10) unsigned default NULL auto_increment," & backquote & "reportby" & backquote & " varchar(255) NOT NULL default ''," & backquote & "reportfor" & backquote & " varchar(255) NOT NULL default '0'," & backquote & "reportdate" & backquote & " datetime default NULL," & backquote & "isoutage" & backquote & " tinyint default NULL," & backquote & "outagebegin" & backquote & " datetime default NULL," & backquote & "outageend" & backquote & " datetime default NULL," & backquote & "servicename" & backquote & " varchar(255) default NULL," & backquote & "systemname" & backquote & " varchar(255) default NULL," & backquote & "unknown" & backquote & " tinyint default NULL," & backquote & "incidentdescription" & backquote & " mediumtext default NULL," & backquote & "priority" & backquote & " tinyint default NULL," & backquote & "incidentowner" & backquote & " varchar(255) default NULL," & backquote & "incidentstatus" & backquote & " tinyint default NULL," & backquote & "rejectreason" & backquote & " mediumtext default NULL," & backquote & "reopenreason" & backquote & " mediumtext default NULL,  PRIMARY KEY  (" & backquote & "ID" & backquote & ")) " & enginestring

        ' incidents mirrors changerequests and adds isoutage with outagebegin and outageend.
        ' Nothing in the table requires outageend to follow outagebegin or to be set when isoutage
        ' is nonzero. reportby is NOT NULL and defaults to ''.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' changes
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "changes" & backquote & " (" & backquote & "ID" & backquote & " int(10) unsigned default NULL auto_increment," & backquote & "rfcid" & backquote & " int(10) default NULL," & backquote & "irid" & backquote & " int(10) default NULL," & backquote & "changedate" & backquote & " datetime default NULL," & backquote & "performedby" & backquote & " varchar(255) default NULL," & backquote & "systemname" & backquote & " varchar(255) default NULL," & backquote & "servicename" & backquote & " varchar(255) default NULL," & backquote & "unknown" & backquote & " tinyint default NULL," & backquote & "changedescription" & backquote & " mediumtext default NULL," & backquote & "worktime" & backquote & " int(16) default NULL,  PRIMARY KEY  (" & backquote & "ID" & backquote & ")) " & enginestring

        ' The 16 in int(16) is only a display width. worktime is a signed 32-bit integer from
        ' -2147483648 to 2147483647, like rfcid and irid. ID is int unsigned and reaches
        ' 4294967295.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)

            End If
        End Try
        ' knowledgebase
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "knowledgebase" & backquote & " (" & backquote & "ID" & backquote & " int(10) unsigned default NULL auto_increment," & backquote & "rfcid" & backquote & " int(10) default NULL," & backquote & "irid" & backquote & " int(10) default NULL," & backquote & "addedby" & backquote & " varchar(255) default NULL," & backquote & "creationdate" & backquote & " datetime default NULL," & backquote & "lastupdatedby" & backquote & " varchar(255) default NULL," & backquote & "lastupdatedate" & backquote & " datetime default NULL," & backquote & "servicename" & backquote & " varchar(255) default NULL," & backquote & "question" & backquote & " mediumtext default NULL," & backquote & "answer" & backquote & " mediumtext default NULL," & backquote & "userratingtotal" & backquote & " int(10) default 0," & backquote & "userratingusers" & backquote & " int(10) default 0,FULLTEXT(question,answer),  PRIMARY KEY  (" & backquote & "ID" & backquote & ")) ENGINE=MYISAM"

        ' knowledgebase gives ENGINE=MYISAM inline without the charset, so it ignores
        ' enginestring. Its FULLTEXT(question,answer) index needs an engine with full-text
        ' support; MyISAM has it, so any other engine chosen here must have it too.
        Try
            ' Both rating counters start at 0. A SELECT that divides userratingtotal by
            ' userratingusers gets NULL for a row with no ratings, because MySQL returns NULL on
            ' division by zero. With no charset clause, the table takes the database's default
            ' charset.
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' rfcid is a plain int with no constraint tying it to another table, and MyISAM enforces
        ' no foreign keys. Linked rows are neither checked on insert nor removed on delete. The
        ' same holds for rfcid and irid in the other log, mail, proposal and dependency tables.
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "changelog" & backquote & " (" & backquote & "ID" & backquote & " int(10) unsigned default NULL auto_increment," & backquote & "rfcid" & backquote & " int(10) default NULL," & backquote & "changedate" & backquote & " datetime default NULL," & backquote & "performedby" & backquote & " varchar(255) default NULL," & backquote & "action" & backquote & " mediumtext default NULL,  PRIMARY KEY  (" & backquote & "ID" & backquote & ")) " & enginestring
        ' Each action is its own row with a mediumtext body of up to 16,777,215 bytes. Nothing
        ' limits the number of rows per rfcid, and only the primary key is indexed, so a lookup by
        ' rfcid reads the whole table.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' sentby and sentto are single varchar(255) columns. Under the latin1 charset from
        ' enginestring, a recipient list longer than 255 characters does not fit in one row's
        ' sentto.
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "changemails" & backquote & " (" & backquote & "ID" & backquote & " int(10) unsigned default NULL auto_increment," & backquote & "rfcid" & backquote & " int(10) default NULL," & backquote & "senddate" & backquote & " datetime default NULL," & backquote & "sentby" & backquote & " varchar(255) default NULL," & backquote & "sentto" & backquote & " varchar(255) default NULL," & backquote & "subject" & backquote & " mediumtext default NULL," & backquote & "message" & backquote & " mediumtext default NULL,  PRIMARY KEY  (" & backquote & "ID" & backquote & ")) " & enginestring
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' Same shape as changelog, keyed by irid instead of rfcid.
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "incidentlog" & backquote & " (" & backquote & "ID" & backquote & " int(10) unsigned default NULL auto_increment," & backquote & "irid" & backquote & " int(10) default NULL," & backquote & "changedate" & backquote & " datetime default NULL," & backquote & "performedby" & backquote & " varchar(255) default NULL," & backquote & "action" & backquote & " mediumtext default NULL,  PRIMARY KEY  (" & backquote & "ID" & backquote & ")) " & enginestring

        ' incidentlog has its own auto_increment sequence, separate from changelog's. The same ID
        ' value can therefore appear in both tables for unrelated rows.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' Same shape as changemails, keyed by irid instead of rfcid.
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "incidentmails" & backquote & " (" & backquote & "ID" & backquote & " int(10) unsigned default NULL auto_increment," & backquote & "irid" & backquote & " int(10) default NULL," & backquote & "senddate" & backquote & " datetime default NULL," & backquote & "sentby" & backquote & " varchar(255) default NULL," & backquote & "sentto" & backquote & " varchar(255) default NULL," & backquote & "subject" & backquote & " mediumtext default NULL," & backquote & "message" & backquote & " mediumtext default NULL,  PRIMARY KEY  (" & backquote & "ID" & backquote & ")) " & enginestring

        ' Only ID is indexed here, as in incidentlog. Fetching every mail for one irid scans the
        ' whole table.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' changeproposals
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "changeproposals" & backquote & " (" & backquote & "ID" & backquote & " int(10) unsigned default NULL auto_increment," & backquote & "rfcid" & backquote & " int(10) default NULL," & backquote & "irid" & backquote & " int(10) default NULL," & backquote & "proposaldate" & backquote & " datetime default NULL," & backquote & "proposalby" & backquote & " varchar(255) default NULL," & backquote & "systemname" & backquote & " varchar(255) default NULL," & backquote & "servicename" & backquote & " varchar(255) default NULL," & backquote & "unknown" & backquote & " tinyint default NULL," & backquote & "changedescription" & backquote & " mediumtext default NULL," & backquote & "status" & backquote & " varchar(255) default NULL," & backquote & "estworktime" & backquote & " int(16) default NULL,  PRIMARY KEY  (" & backquote & "ID" & backquote & ")) " & enginestring

        ' status here is free text, varchar(255), whereas changerequests and incidents keep their
        ' status in signed tinyint columns. estworktime has the same signed 32-bit range as
        ' changes.worktime.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try


        'changedependencies
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "dependencies" & backquote & " (" & backquote & "ID" & backquote & " int(10) unsigned default NULL auto_increment," & backquote & "rfcid" & backquote & " int(10) default NULL," & backquote & "irid" & backquote & " int(10) default NULL," & backquote & "documentedby" & backquote & " varchar(255) NOT NULL default ''," & backquote & "documentdate" & backquote & " datetime default NULL," & backquote & "effectivedate" & backquote & " datetime default NULL," & backquote & "dservicename" & backquote & " varchar(255) default NULL," & backquote & "dsystemname" & backquote & " varchar(255) default NULL," & backquote & "dunknown" & backquote & " varchar(255) default NULL," & backquote & "bsystemname" & backquote & " varchar(255) default NULL," & backquote & "dependencydescription" & backquote & " mediumtext default NULL,  PRIMARY KEY  (" & backquote & "ID" & backquote & ")) " & enginestring
        ' dunknown is varchar(255) in this table, while every other table's unknown column is
        ' tinyint. documentedby is the only NOT NULL text column here and defaults to ''.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        'WSUS

        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "wsus" & backquote & " (  " & backquote & "TargetID" & backquote & " int(10) unsigned NOT NULL default '0',  " & backquote & "ComputerID" & backquote & " text NOT NULL,  " & backquote & "SID" & backquote & " varchar(16) default NULL,  " & backquote & "LastSyncTime" & backquote & " datetime default NULL,  " & backquote & "LastReportedStatusTime" & backquote & " datetime default NULL,  " & backquote & "LastReportedRebootTime" & backquote & " datetime default NULL,  " & backquote & "IPAddress" & backquote & " varchar(40) default NULL,  " & backquote & "FullDomainName" & backquote & " varchar(255) default NULL,  " & backquote & "OSMajorVersion" & backquote & " int(10) unsigned default NULL,  " & backquote & "OSMinorVersion" & backquote & " int(10) unsigned default NULL,  " & backquote & "OSBuildNumber" & backquote & " int(10) unsigned default NULL,  " & backquote & "OSServicePackMajorNumber" & backquote & " int(10) unsigned default NULL,  " & backquote & "OSServicePackMinorNumber" & backquote & " int(10) unsigned default NULL,  " & backquote & "OSLocale" & backquote & " varchar(10) default NULL,  " & backquote & "ComputerMake" & backquote & " varchar(64) default NULL,  " & backquote & "ComputerModel" & backquote & " varchar(64) default NULL,  " & backquote & "BiosVersion" & backquote & " varchar(64) default NULL,  " & backquote & "BiosName" & backquote & " varchar(64) default NULL,  " & backquote & "BiosReleaseDate" & backquote & " datetime default NULL,  " & backquote & "ProcessorArchitecture" & backquote & " varchar(50) default NULL,  " & backquote & "ClientGuid" & backquote & " varchar(16) default NULL,  " & backquote & "RequestedTargetGroupName" & backquote & " text,  " & backquote & "IsRegistered" & backquote & " tinyint(4) NOT NULL default '0') " & enginestring

        ' wsus has neither a primary key nor a unique key, so nothing stops the same TargetID from
        ' being stored twice. ComputerID is TEXT NOT NULL with no default. An insert that omits it
        ' fails in strict SQL mode and stores '' with a warning otherwise.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' memberid 1 is seeded as the administrator after mgmlog. password holds AES_ENCRYPT
        ' output of 16 × (floor(length / 16) + 1) bytes: the 13-character seed gives 16 bytes,
        ' exactly the column width, while a plaintext of 16 to 31 characters gives 32.
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "staff" & backquote & " (  " & backquote & "memberid" & backquote & " int(10) unsigned default NULL auto_increment,  " & backquote & "firstname" & backquote & " varchar(45) NOT NULL default '',  " & backquote & "lastname" & backquote & " varchar(45) NOT NULL default '',  " & backquote & "email" & backquote & " varchar(45) NOT NULL default '',  " & backquote & "username" & backquote & " varchar(45) NOT NULL default '',  " & backquote & "password" & backquote & " varchar(16) default NULL,  " & backquote & "admin" & backquote & " tinyint(4) default 0,  PRIMARY KEY  (" & backquote & "memberid" & backquote & ")) " & enginestring

        ' email and username are NOT NULL with '' defaults and carry no unique key, so two staff
        ' rows may share a username. admin defaults to 0; only the seeded memberid 1 is created
        ' with 1.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try


        ' The UNIQUE on servicename is what lets the INSERT IGNORE seed below skip names already
        ' present. Without it, a rerun would add a second copy of every default service.
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "services" & backquote & " (  " & backquote & "serviceid" & backquote & " int(10) unsigned default NULL auto_increment,  " & backquote & "servicename" & backquote & " varchar(255) default NULL UNIQUE,  " & backquote & "servicedescription" & backquote & " mediumtext default NULL,  PRIMARY KEY  (" & backquote & "serviceid" & backquote & ")) " & enginestring
        ' servicename is UNIQUE but nullable. A MySQL unique index accepts any number of NULLs, so
        ' rows without a name are never treated as duplicates of each other.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' INSERT IGNORE turns duplicate-key rows into warnings, so a rerun adds nothing and no
        ' exception reaches the catch. Each row passes 0 for serviceid, which MySQL treats as
        ' "next auto_increment value" unless the server runs with NO_AUTO_VALUE_ON_ZERO.
        sqlstatement = "INSERT IGNORE INTO " & backquotedb & "services VALUES (0,'Intranet','Corporate Intranet Site'),(0,'Internet','Corporate Internet Site')," _
                        & "(0,'CRM','Customer Relationship Management Application')" _
                      & ",(0,'Desktops','Desktops and Peripherals')" _
                      & ",(0,'File Services','File Storage on Servers')" _
                      & ",(0,'Print Services','Printing Services and Network Printers')" _
                      & ",(0,'Site Connectivity','Connections between Sites')" _
                      & ",(0,'Remote Access','VPN, Dialup, Remote Access to Corporate Resources')" _
                      & ",(0,'Backup and Restore','Backups and Restores')" _
                      & ",(0,'Email Internal','Internal Email Communications, Mailboxes')" _
                      & ",(0,'Email External','External Email Communications, Virus and SPAM Filtering')"
        ' Eleven default services are listed. On an empty table they receive serviceid 1 to 11 in
        ' the order written. Under latin1's default collation, comparison ignores case, so an
        ' existing 'crm' row would also cause the 'CRM' row to be skipped.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' owners

        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "owners" & backquote & " (  " & backquote & "ownerid" & backquote & " int(10) unsigned NOT NULL auto_increment,  " & backquote & "displayName" & backquote & " varchar(255) NOT NULL default '',  " & backquote & "firstname" & backquote & " varchar(255) default NULL,  " & backquote & "lastname" & backquote & " varchar(255) default NULL,  " & backquote & "mail" & backquote & " varchar(255) default NULL,  " & backquote & "manager" & backquote & " varchar(255) default NULL,  " & backquote & "department" & backquote & " varchar(255) default NULL,  " & backquote & "dateadded" & backquote & " datetime default NULL,  " & backquote & "manualadd" & backquote & " tinyint(4) default 0,  PRIMARY KEY  (" & backquote & "ownerid" & backquote & ")) ENGINE=MyISAM DEFAULT CHARSET=latin1"

        ' displayName is the only NOT NULL column besides the key and defaults to ''. dateadded
        ' has no default and is NULL unless supplied, while manualadd defaults to 0. DNOWNERS and
        ' DEPOWNERS are added to this table by later ALTER TABLE statements.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try


        'nss
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "nss" & backquote & " (   " & backquote & "BDC" & backquote & " varchar(255) default NULL,   " & backquote & "Domain" & backquote & " varchar(255) default NULL,   " & backquote & "HostName" & backquote & " varchar(255) default NULL,   " & backquote & "Information" & backquote & " int(10) unsigned default NULL,   " & backquote & "IP" & backquote & " varchar(255) default NULL,   " & backquote & "IsWindows" & backquote & " int(10) unsigned default NULL,   " & backquote & "Language" & backquote & " varchar(255) default NULL,   " & backquote & "LanMan" & backquote & " varchar(255) default NULL,   " & backquote & "MAC" & backquote & " varchar(255) default NULL,  " & backquote & "MACVendor" & backquote & " varchar(255) default NULL,  " & backquote & "Mask" & backquote & " varchar(255) default NULL,  " & backquote & "NMB" & backquote & " int(10) unsigned default NULL,  " & backquote & "OS" & backquote & " varchar(255) default NULL,  " & backquote & "PDC" & backquote & " varchar(255) default NULL,  " & backquote & "RealTTL" & backquote & " int(10) unsigned default NULL,  " & backquote & "REG" & backquote & " int(10) unsigned default NULL,  " & backquote & "RespondedToPing" & backquote & " int(10) unsigned default NULL,  " & backquote & "ScanEnded" & backquote & " int(10) unsigned default NULL,  " & backquote & "ScanID" & backquote & " int(10) unsigned NOT NULL default '0',  " & backquote & "ScansID" & backquote & " int(10) unsigned default NULL,  " & backquote & "SecAuditRetrieved" & backquote & " int(10) unsigned default NULL,  " & backquote & "ServPack" & backquote & " varchar(50) default NULL,  " & backquote & "SMB" & backquote & " int(10) unsigned default NULL,  " & backquote & "SMBHostName" & backquote & " varchar(255) default NULL,  " & backquote & "SNMP" & backquote & " int(10) unsigned default NULL,  " & backquote & "TimeStamp" & backquote & " int(10) unsigned default NULL,  " & backquote & "TTL" & backquote & " int(10) unsigned default NULL,  " & backquote & "Usage" & backquote & " varchar(255) default NULL,  " & backquote & "UserName" & backquote & " varchar(255) default NULL,  " & backquote & "WMI" & backquote & " int(10) unsigned default NULL,  " & backquote & "WWW" & backquote & " varchar(50) default NULL,  " & backquote & "WWWKind" & backquote & " varchar(50) default NULL) " & enginestring

        ' nss has no primary key, and ScanID is its only NOT NULL column, defaulting to 0.
        ' TimeStamp and ScanEnded are int unsigned rather than datetime, so they hold plain
        ' numbers. ScansID is nullable here, unlike in nss_scans.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' CREATE TABLE ... LIKE copies the columns and indexes nss has at this moment, so it must
        ' run after nss exists. Indexes added to nss later by ALTER TABLE are not carried over, so
        ' each copy gets its own ALTER further down.
        sqlstatement = "CREATE TABLE " & backquotedb & "nss_blr like " & backquotedb & "nss"
        ' If the CREATE of nss failed above, this LIKE fails with a missing-table error. That
        ' message contains no " exists", so it is shown, and the run continues.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' Same copy as nss_blr, under the same ordering rule.
        sqlstatement = "CREATE TABLE " & backquotedb & "nss_emeaa like " & backquotedb & "nss"
        ' The copied and source names are appended to backquotedb without their own backquotes.
        ' This works only because these names are made of letters and underscores; a name with
        ' other characters would need quoting like the CREATE statements above.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' No primary key. Name, ProductTypeStr, ProductName and fullDNSName are indexed further
        ' down.
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "insightmanager" & backquote & " (  " & backquote & "DeviceKey" & backquote & " int(10) unsigned NOT NULL default '0',  " & backquote & "Name" & backquote & " text,  " & backquote & "GUID" & backquote & " varchar(128) NOT NULL default '',  " & backquote & "Discovered" & backquote & " bigint(20) NOT NULL default '0',  " & backquote & "ProductSubType" & backquote & " varchar(32) NOT NULL default '',  " & backquote & "OverallStatus" & backquote & " int(10) unsigned NOT NULL default '0',  " & backquote & "ProductType" & backquote & " int(10) unsigned NOT NULL default '0',  " & backquote & "ProductTypeStr" & backquote & " varchar(32) NOT NULL default '',  " & backquote & "ProductName" & backquote & " varchar(100) NOT NULL default '', " & backquote & "timestamp" & backquote & " bigint(20) NOT NULL default '0',  " & backquote & "LockFlags" & backquote & " int(10) unsigned NOT NULL default '0',  " & backquote & "fullDNSName" & backquote & " text,  " & backquote & "MxGUID" & backquote & " varchar(32) default NULL,  " & backquote & "discoveredName" & backquote & " text NOT NULL,  " & backquote & "durableName" & backquote & " text NOT NULL,  " & backquote & "wwName" & backquote & " text NOT NULL,  " & backquote & "subType2" & backquote & " varchar(32) NOT NULL default '',  " & backquote & "subType3" & backquote & " varchar(32) NOT NULL default '',  " & backquote & "subType4" & backquote & " varchar(32) NOT NULL default '',  " & backquote & "subType5" & backquote & " varchar(32) NOT NULL default '',  " & backquote & "subType6" & backquote & " varchar(32) NOT NULL default '',  " & backquote & "subType7" & backquote & " varchar(32) NOT NULL default '',  " & backquote & "subType8" & backquote & " varchar(32) NOT NULL default '') " & enginestring

        ' insightmanager has no key of any kind at create time. GUID, ProductSubType,
        ' ProductTypeStr, ProductName and subType2 to subType8 are NOT NULL with '' defaults.
        ' discoveredName, durableName and wwName are TEXT NOT NULL without defaults, so an insert
        ' must supply them to succeed in strict mode. Discovered and timestamp are bigint numbers,
        ' not datetimes.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' This table has no key at all, and the blr and emeaa tables below are LIKE copies of it,
        ' so they have none either.
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "insight_disk_space" & backquote & " (  " & backquote & "LogicalDisk_LUID" & backquote & " bigint(20) default '0',  " & backquote & "NodeID" & backquote & " bigint(20) default '0',  " & backquote & "SnapshotID" & backquote & " bigint(20) default '0',  " & backquote & "DeviceID" & backquote & " varchar(64) default '',  " & backquote & "CreationClassName" & backquote & " mediumtext,  " & backquote & "SystemCreationClassName" & backquote & " mediumtext,  " & backquote & "SystemName" & backquote & " mediumtext,  " & backquote & "Win32_FreeSpace" & backquote & " bigint(20) default NULL,  " & backquote & "Win32_Size" & backquote & " bigint(20) default NULL,  " & backquote & "Description" & backquote & " mediumtext,  " & backquote & "R_SizeMB" & backquote & " mediumtext,  " & backquote & "R_UsedMB" & backquote & " mediumtext,  " & backquote & "R_UsedPercent" & backquote & " mediumtext,  " & backquote & "dc_SpaceUsed" & backquote & " bigint(20) default NULL,  " & backquote & "dc_PercentSpaceUsed" & backquote & " int(10) unsigned default NULL,  " & backquote & "BlockSize" & backquote & " varchar(255) default NULL,  " & backquote & "NumberOfBlocks" & backquote & " varchar(255) default NULL) " & enginestring

        ' R_SizeMB, R_UsedMB and R_UsedPercent are mediumtext. Ordering or comparing them without
        ' a cast is a string comparison, which puts '100' before '20'. Win32_FreeSpace, Win32_Size
        ' and dc_SpaceUsed are bigint and compare numerically.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' Copies insight_disk_space, which must already exist.
        sqlstatement = "CREATE TABLE " & backquotedb & "insight_blr_disk_space like " & backquotedb & "insight_disk_space"
        ' LIKE copies the definition only. The new table starts empty, whatever insight_disk_space
        ' already holds.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        sqlstatement = "CREATE TABLE " & backquotedb & "insight_emeaa_disk_space like " & backquotedb & "insight_disk_space"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' disk_space_history_im and disk_space_history have identical definitions. Their index
        ' names cshim and cd1 repeat between the two tables, which MySQL allows because index
        ' names are scoped to one table.
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "disk_space_history_im" & backquote & " (  " & backquote & "name" & backquote & " varchar(255) default NULL,  " & backquote & "checkdate" & backquote & " datetime NOT NULL default '0000-00-00 00:00:00',  " & backquote & "free_space" & backquote & " bigint(20) unsigned default '0',  " & backquote & "total_space" & backquote & " bigint(20) unsigned default NULL,  " & backquote & "drivename" & backquote & " varchar(255) default NULL,KEY cshim (name(255)),KEY cd1 (checkdate)) ENGINE=MyISAM DEFAULT CHARSET=latin1"

        ' free_space defaults to 0 while total_space defaults to NULL. A row written with neither
        ' value reads as zero free space of unknown total. checkdate uses the zero-date default,
        ' which depends on the server's SQL mode allowing zero dates.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "disk_space_history" & backquote & " (  " & backquote & "name" & backquote & " varchar(255) default NULL,  " & backquote & "checkdate" & backquote & " datetime NOT NULL default '0000-00-00 00:00:00',  " & backquote & "free_space" & backquote & " bigint(20) unsigned default '0',  " & backquote & "total_space" & backquote & " bigint(20) unsigned default NULL,  " & backquote & "drivename" & backquote & " varchar(255) default NULL,KEY cshim (name(255)),KEY cd1 (checkdate)) ENGINE=MyISAM DEFAULT CHARSET=latin1"

        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' Column widths are fixed per attribute. A longer value is truncated with a warning or
        ' rejected, depending on the server's SQL mode. The indexes added further down use prefix
        ' lengths equal to these widths, for example manager(145) and mail(65).
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "ad_users" & backquote & " (  " & backquote & "DN" & backquote & " mediumtext default NULL,  " & backquote & "homeMDB" & backquote & " varchar(226) default NULL,  " & backquote & "accountExpires" & backquote & " varchar(19) default NULL,  " & backquote & "codePage" & backquote & " char(1) default NULL,  " & backquote & "cn" & backquote & " varchar(51) default NULL,  " & backquote & "countryCode" & backquote & " char(3) default NULL,  " & backquote & "displayName" & backquote & " varchar(51) default NULL,  " & backquote & "dSCorePropagationData" & backquote & " varchar(89) default NULL,  " & backquote & "mail" & backquote & " varchar(65) default NULL,  " & backquote & "instanceType" & backquote & " char(1) default NULL,  " & backquote & "legacyExchangeDN" & backquote & " varchar(94) default NULL,  " & backquote & "distinguishedName" & backquote & " varchar(185) default NULL,  " & backquote & "objectCategory" & backquote & " varchar(58) default NULL,  " & backquote & "objectClass" & backquote & " varchar(8) default NULL,  " & backquote & "proxyAddresses" & backquote & " text,  " & backquote & "name" & backquote & " varchar(51) default NULL,  " & backquote & "sAMAccountName" & backquote & " varchar(20) default NULL,  " & backquote & "systemFlags" & backquote & " varchar(10) default NULL,  " & backquote & "textEncodedORAddress" & backquote & " varchar(78) default NULL,  " & backquote & "userAccountControl" & backquote & " varchar(6) default NULL,  " & backquote & "uSNChanged" & backquote & " varchar(8) default NULL,  " & backquote & "uSNCreated" & backquote & " varchar(8) default NULL,  " & backquote & "whenChanged" & backquote & " varchar(17) default NULL,  " & backquote & "whenCreated" & backquote & " varchar(17) default NULL,  " & backquote & "mailNickname" & backquote & " varchar(51) default NULL,  " & backquote & "msExchUserAccountControl" & backquote & " char(1) default NULL,  " & backquote & "msExchALObjectVersion" & backquote & " varchar(4) default NULL,  " & backquote & "deliveryMechanism" & backquote & " char(1) default NULL,  " & backquote & "msExchHideFromAddressLists" & backquote & " varchar(5) default NULL,  " & backquote & "homeMTA" & backquote & " varchar(161) default NULL,  " & backquote & "msExchHomeServerName" & backquote & " varchar(68) default NULL,  " & backquote & "msExchMailboxGuid" & backquote & " varchar(35) default NULL,  " & backquote & "msExchMailboxSecurityDescriptor" & backquote & " text,  " & backquote & "msExchMasterAccountSid" & backquote & " varchar(59) default NULL,  " & backquote & "msExchPoliciesIncluded" & backquote & " varchar(155) default NULL,  " & backquote & "givenName" & backquote & " varchar(20) default NULL,  " & backquote & "userPrincipalName" & backquote & " varchar(34) default NULL,  " & backquote & "adminCount" & backquote & " char(1) default NULL,  " & backquote & "logonHours" & backquote & " varchar(45) default NULL,  " & backquote & "scriptPath" & backquote & " varchar(12) default NULL,  " & backquote & "msExchADCGlobalNames" & backquote & " text,  " & backquote & "autoReplyMessage" & backquote & " varchar(10) default NULL,  " & backquote & "dLMemDefault" & backquote & " char(1) default NULL,  " & backquote & "extensionAttribute10" & backquote & " varchar(56) default NULL,  " & backquote & "mAPIRecipient" & backquote & " varchar(5) default NULL,  " & backquote & "mDBUseDefaults" & backquote & " varchar(5) default NULL,  " & backquote & "replicatedObjectVersion" & backquote & " char(3) default NULL,  " & backquote & "replicationSignature" & backquote & " varchar(35) default NULL,  " & backquote & "securityProtocol" & backquote & " varchar(11) default NULL,  " & backquote & "manager" & backquote & " varchar(145) default NULL,  " & backquote & "streetAddress" & backquote & " varchar(151) default NULL,  " & backquote & "info" & backquote & " varchar(153) default NULL,  " & backquote & "company" & backquote & " varchar(40) default NULL,  " & backquote & "c" & backquote & " char(3) default NULL,  " & backquote & "department" & backquote & " varchar(20) default NULL,  " & backquote & "description" & backquote & " varchar(123) default NULL,  " & backquote & "facsimileTelephoneNumber" & backquote & " varchar(17) default NULL,  " & backquote & "l" & backquote & " varchar(27) default NULL,  " & backquote & "lockoutTime" & backquote & " varchar(18) default NULL,  " & backquote & "msNPAllowDialin" & backquote & " varchar(5) default NULL,  " & backquote & "mobile" & backquote & " varchar(39) default NULL,  " & backquote & "physicalDeliveryOfficeName" & backquote & " varchar(49) default NULL,  " & backquote & "postalCode" & backquote & " varchar(8) default NULL,  " & backquote & "showInAddressBook" & backquote & " text,  " & backquote & "st" & backquote & " varchar(9) default NULL,  " & backquote & "sn" & backquote & " varchar(27) default NULL,  " & backquote & "telephoneNumber" & backquote & " varchar(17) default NULL,  " & backquote & "co" & backquote & " varchar(13) default NULL,  " & backquote & "title" & backquote & " varchar(55) default NULL,  " & backquote & "userParameters" & backquote & " text,  " & backquote & "deliverAndRedirect" & backquote & " varchar(5) default NULL,  " & backquote & "protocolSettings" & backquote & " text,  " & backquote & "msRTCSIP_IsMaster" & backquote & " varchar(4) default NULL,  " & backquote & "msRTCSIP_PrimaryHomeServer" & backquote & " varchar(99) default NULL,  " & backquote & "msRTCSIP_PrimaryUserAddress" & backquote & " varchar(40) default NULL,  " & backquote & "msRTCSIP_UserEnabled" & backquote & " varchar(5) default NULL,  " & backquote & "garbageCollPeriod" & backquote & " char(1) default NULL,  " & backquote & "deletedItemFlags" & backquote & " char(1) default NULL,  " & backquote & "mSMQDigests" & backquote & " varchar(179) default NULL,  " & backquote & "mSMQSignCertificates" & backquote & " text,  " & backquote & "publicDelegates" & backquote & " text,  " & backquote & "initials" & backquote & " varchar(6) default NULL,  " & backquote & "displayNamePrintable" & backquote & " varchar(12) default NULL,  " & backquote & "ipPhone" & backquote & " varchar(27) default NULL,  " & backquote & "wWWHomePage" & backquote & " varchar(54) default NULL,  " & backquote & "msRADIUSCallbackNumber" & backquote & " varchar(5) default NULL,  " & backquote & "msRADIUSServiceType" & backquote & " char(1) default NULL,  " & backquote & "proxiedObjectName" & backquote & " varchar(181) default NULL,  " & backquote & "sIDHistory" & backquote & " varchar(59) default NULL,  " & backquote & "msExchPoliciesExcluded" & backquote & " varchar(38) default NULL,  " & backquote & "homePhone" & backquote & " varchar(16) default NULL,  " & backquote & "msExchUnmergedAttsPt" & backquote & " text,  " & backquote & "internetEncoding" & backquote & " varchar(7) default NULL,  " & backquote & "targetAddress" & backquote & " varchar(33) default NULL,  " & backquote & "pager" & backquote & " varchar(14) default NULL,  " & backquote & "homeDirectory" & backquote & " varchar(39) default NULL,  " & backquote & "homeDrive" & backquote & " char(2) default NULL,  " & backquote & "otherTelephone" & backquote & " varchar(17) default NULL,  " & backquote & "msExchRequireAuthToSendTo" & backquote & " varchar(5) default NULL,  " & backquote & "msRASSavedFramedRoute" & backquote & " varchar(44) default NULL,  " & backquote & "otherHomePhone" & backquote & " char(1) default NULL,  " & backquote & "msExchAssistantName" & backquote & " varchar(11) default NULL,  " & backquote & "telephoneAssistant" & backquote & " char(1) default NULL,  " & backquote & "extensionAttribute1" & backquote & " char(1) default NULL,  " & backquote & "extensionAttribute2" & backquote & " char(1) default NULL,  " & backquote & "extensionAttribute3" & backquote & " char(1) default NULL,  " & backquote & "extensionAttribute4" & backquote & " char(1) default NULL,  " & backquote & "extensionAttribute5" & backquote & " char(1) default NULL,  " & backquote & "extensionAttribute6" & backquote & " char(1) default NULL,  " & backquote & "extensionAttribute7" & backquote & " char(1) default NULL,  " & backquote & "extensionAttribute8" & backquote & " char(1) default NULL,  " & backquote & "extensionAttribute9" & backquote & " char(1) default NULL,  " & backquote & "servicePrincipalName" & backquote & " text,  " & backquote & "authOrig" & backquote & " varchar(107) default NULL,  " & backquote & "primaryGroupID" & backquote & " varchar(4) default NULL,  " & backquote & "msExchPreviousAccountSid" & backquote & " varchar(59) default NULL,  " & backquote & "dLMemSubmitPerms" & backquote & " varchar(82) default NULL,  " & backquote & "dNSHostName" & backquote & " varchar(46) default NULL,  " & backquote & "localPolicyFlags" & backquote & " char(1) default NULL,  " & backquote & "operatingSystem" & backquote & " varchar(25) default NULL,  " & backquote & "operatingSystemServicePack" & backquote & " varchar(14) default NULL,  " & backquote & "operatingSystemVersion" & backquote & " varchar(10) default NULL,  " & backquote & "rIDSetReferences" & backquote & " varchar(199) default NULL,  " & backquote & "userCertificate" & backquote & " text,  " & backquote & "managedBy" & backquote & " varchar(111) default NULL,  " & backquote & "location" & backquote & " varchar(28) default NULL,  " & backquote & "mS_DS_CreatorSID" & backquote & " varchar(59) default NULL,  " & backquote & "netbootGUID" & backquote & " varchar(35) default NULL,  " & backquote & "netbootInitialization" & backquote & " varchar(60) default NULL,  " & backquote & "comment" & backquote & " varchar(98) default NULL,  " & backquote & "altRecipient" & backquote & " varchar(139) default NULL,  " & backquote & "unmergedAtts" & backquote & " text) " & enginestring
        ' ad_users has no primary or unique key, so the same directory object can be stored twice.
        ' Long or multi-valued attributes such as proxyAddresses, userCertificate and
        ' servicePrincipalName are TEXT, up to 65,535 bytes each. A 21-character sAMAccountName,
        ' by contrast, does not fit its varchar(20) column.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        'ad computers
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "ad_computers" & backquote & " (  " & backquote & "DN" & backquote & " mediumtext default NULL,  " & backquote & "accountExpires" & backquote & " varchar(19) default NULL,  " & backquote & "codePage" & backquote & " char(1) default NULL,  " & backquote & "cn" & backquote & " varchar(15) default NULL,  " & backquote & "countryCode" & backquote & " char(1) default NULL,  " & backquote & "displayName" & backquote & " varchar(16) default NULL,  " & backquote & "dNSHostName" & backquote & " varchar(46) default NULL,  " & backquote & "dSCorePropagationData" & backquote & " varchar(89) default NULL,  " & backquote & "instanceType" & backquote & " char(1) default NULL,  " & backquote & "localPolicyFlags" & backquote & " char(1) default NULL,  " & backquote & "distinguishedName" & backquote & " varchar(94) default NULL,  " & backquote & "objectCategory" & backquote & " varchar(58) default NULL,  " & backquote & "objectClass" & backquote & " varchar(8) default NULL,  " & backquote & "operatingSystem" & backquote & " varchar(255) default NULL,  " & backquote & "operatingSystemServicePack" & backquote & " varchar(14) default NULL,  " & backquote & "operatingSystemVersion" & backquote & " varchar(10) default NULL,  " & backquote & "primaryGroupID" & backquote & " char(3) default NULL,  " & backquote & "name" & backquote & " varchar(15) default NULL,  " & backquote & "rIDSetReferences" & backquote & " varchar(199) default NULL,  " & backquote & "sAMAccountName" & backquote & " varchar(16) default NULL,  " & backquote & "servicePrincipalName" & backquote & " text,  " & backquote & "userAccountControl" & backquote & " varchar(6) default NULL,  " & backquote & "uSNChanged" & backquote & " varchar(8) default NULL,  " & backquote & "uSNCreated" & backquote & " varchar(8) default NULL,  " & backquote & "whenChanged" & backquote & " varchar(17) default NULL,  " & backquote & "whenCreated" & backquote & " varchar(17) default NULL,  " & backquote & "userCertificate" & backquote & " text,  " & backquote & "managedBy" & backquote & " varchar(111) default NULL,  " & backquote & "adminCount" & backquote & " char(1) default NULL,  " & backquote & "location" & backquote & " varchar(28) default NULL,  " & backquote & "description" & backquote & " varchar(39) default NULL,  " & backquote & "mS_DS_CreatorSID" & backquote & " varchar(59) default NULL,  " & backquote & "netbootGUID" & backquote & " varchar(35) default NULL,  " & backquote & "netbootInitialization" & backquote & " varchar(60) default NULL,  " & backquote & "logonHours" & backquote & " varchar(45) default NULL,  " & backquote & "objectGUID" & backquote & " varchar(255) default NULL) " & enginestring

        ' Several attributes have different widths than in ad_users. cn and name are varchar(15)
        ' here against 51 there, distinguishedName is 94 against 185, and operatingSystem is 255
        ' against 25. A value that fits one table can be cut or rejected in the other. objectGUID
        ' exists only in this table.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        'new nsm
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "nsm_disk" & backquote & " (  " & backquote & "CHECKID" & backquote & " int(10) unsigned default NULL,  " & backquote & "DATETIME" & backquote & " datetime default NULL,  " & backquote & "EXPLANATION" & backquote & " mediumtext,  " & backquote & "CHECKNAME" & backquote & " varchar(255) default NULL,  " & backquote & "drivename" & backquote & " varchar(255) default NULL,  " & backquote & "current_space" & backquote & " double(30,0) default NULL,  " & backquote & "total_space" & backquote & " int(11) default NULL,  " & backquote & "dayonly" & backquote & " varchar(10) default NULL,KEY chkname (" & backquote & "CHECKNAME" & backquote & "(255)),KEY cs1 (" & backquote & "current_space" & backquote & "),KEY cs2 (" & backquote & "dayonly" & backquote & "(10)),KEY cs3 (" & backquote & "drivename" & backquote & "(255))) " & enginestring

        ' Unlike nss and nss_scans, nsm_disk declares its keys inside CREATE TABLE, so every LIKE
        ' copy inherits them. chkname and cs3 use a prefix of 255, the whole varchar(255), and cs1
        ' indexes the double column directly. total_space is a signed int(11) and tops out at
        ' 2147483647, while current_space is double(30,0).
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' Copies nsm_disk with its four keys, so nsm_disk must exist first.
        sqlstatement = "CREATE TABLE " & backquotedb & "nsm_blr_disk like " & backquotedb & "nsm_disk"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        sqlstatement = "CREATE TABLE " & backquotedb & "nsm_emeaa_disk like " & backquotedb & "nsm_disk"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try


        ' Same first four columns as nsm_disk, without drivename, the space figures or any key.
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "nsm_disk_space" & backquote & " (  " & backquote & "CHECKID" & backquote & " int(10) unsigned default NULL,  " & backquote & "DATETIME" & backquote & " datetime default NULL,  " & backquote & "EXPLANATION" & backquote & " mediumtext,  " & backquote & "CHECKNAME" & backquote & " varchar(255) default NULL) " & enginestring
        ' This table declares no key, so nsm_blr_disk_space, nsm_emeaa_disk_space and the numbered
        ' copies made later have none either.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try


        ' Copies nsm_disk_space, so it runs after that table is created.
        sqlstatement = "CREATE TABLE " & backquotedb & "nsm_blr_disk_space like " & backquotedb & "nsm_disk_space"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        sqlstatement = "CREATE TABLE " & backquotedb & "nsm_emeaa_disk_space like " & backquotedb & "nsm_disk_space"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' ScansID is indexed by ALTER TABLE further down, after the two LIKE copies below are
        ' made, so each copy gets its own index.
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "nss_scans" & backquote & " (  " & backquote & "CreatedOn" & backquote & " datetime default NULL,  " & backquote & "Profile" & backquote & " varchar(255) default NULL,  " & backquote & "ReadOnly" & backquote & " int(10) unsigned default NULL,  " & backquote & "ScansEnded" & backquote & " int(10) unsigned default NULL,  " & backquote & "ScansID" & backquote & " int(10) unsigned NOT NULL default '0',  " & backquote & "ScanTarget" & backquote & " varchar(255) default NULL,  " & backquote & "Session" & backquote & " varchar(255) default NULL) " & enginestring
        ' ScansID is NOT NULL with default 0. Rows that never set it all share the value 0, and
        ' later share one entry in the SCANSID4 index.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        sqlstatement = "CREATE TABLE " & backquotedb & "nss_emeaa_scans like " & backquotedb & "nss_scans"
        ' The order of the two copies does not matter, because each copies nss_scans directly
        ' rather than the other.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        sqlstatement = "CREATE TABLE " & backquotedb & "nss_blr_scans like " & backquotedb & "nss_scans"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' The second and third sources' tables are copies of their first-source twins, so they run
        ' after the twins exist.
        For Each twins As String() In New String()() {New String() {"nss2", "nss"}, New String() {"nss3", "nss"}, New String() {"nss2_scans", "nss_scans"}, New String() {"nss3_scans", "nss_scans"}, New String() {"nsm2_disk", "nsm_disk"}, New String() {"nsm3_disk", "nsm_disk"}, New String() {"nsm2_disk_space", "nsm_disk_space"}, New String() {"nsm3_disk_space", "nsm_disk_space"}, New String() {"insight2_disk_space", "insight_disk_space"}}
            ' Nine pairs are processed in array order: twins(0) is the new table and twins(1) the
            ' one it copies. On the first run, nss and nss_scans have no ALTER-added indexes yet,
            ' and no ALTER below names nss2, nss3, nss2_scans or nss3_scans. Those four tables
            ' therefore have only the CREATE-time definition.
            sqlstatement = "CREATE TABLE " & backquotedb & twins(0) & " like " & backquotedb & twins(1)
            ' Each pair has its own Try. A missing source shows its error, and the loop moves on
            ' to the next pair.
            Try
                mycommand.Connection = myConnection
                mycommand.CommandText = sqlstatement
                mycommand.ExecuteNonQuery()
            Catch ex As OdbcException

                If ex.Message.IndexOf(" exists") = -1 Then
                    showmessage(ex.Message)
                End If
            End Try
        Next
        ' Column names in this statement are not backquoted, unlike those in the statements above.
        ' None of them is a MySQL reserved word, so they parse as written. Index_2 makes the eight
        ' octet numbers unique together. startip and endip are not part of it, so two rows with
        ' the same octets but different text still collide.
        sqlstatement = "CREATE TABLE " & backquotedb & "staticiprange (" & _
                        "ID int(10) unsigned NOT NULL auto_increment," & _
                        "ip1 int(10) unsigned NOT NULL default '0'," & _
                        "ip2 int(10) unsigned NOT NULL default '0'," & _
                        "ip3 int(10) unsigned NOT NULL default '0'," & _
                        "ip4 int(10) unsigned NOT NULL default '0'," & _
                        "ip5 int(10) unsigned NOT NULL default '0'," & _
                        "ip6 int(10) unsigned NOT NULL default '0'," & _
                        "ip7 int(10) unsigned NOT NULL default '0'," & _
                        "ip8 int(10) unsigned NOT NULL default '0'," & _
                        "startip varchar(100) NOT NULL default ''," & _
                        "endip varchar(100) NOT NULL default ''," & _
                        "PRIMARY KEY  (ID)," & _
                        "UNIQUE KEY Index_2 (ip1,ip2,ip3,ip4,ip5,ip6,ip7,ip8)" & _
                        ") " & _
                        "ENGINE=MyISAM DEFAULT CHARSET=latin1"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException
            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' Inherits Index_2 from staticiprange, which keeps the seed below from adding duplicates.
        ' staticiprange itself gets no seed rows here.
        sqlstatement = "CREATE TABLE " & backquotedb & "internaliprange like " & backquotedb & "staticiprange"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' Seeds the three private IPv4 blocks. Column order is ID, four start octets, four end
        ' octets, startip, endip, and ID 0 takes the next auto_increment value. On a rerun the
        ' rows hit Index_2, and INSERT IGNORE drops them without an error.
        sqlstatement = "INSERT IGNORE INTO " & backquotedb & "internaliprange values (0,10,0,0,0,10,255,255,255,'10.0.0.0','10.255.255.255'),(0,172,16,0,0,172,31,255,255,'172.16.0.0','172.31.255.255'),(0,192,168,0,0,192,168,255,255,'192.168.0.0','192.168.255.255') "
        ' Tracing the second row: ip1 to ip4 receive 172, 16, 0, 0 and ip5 to ip8 receive 172, 31,
        ' 255, 255, then the dotted strings follow. On an empty table the three rows get IDs 1 to
        ' 3. Nothing checks that the strings agree with the octets.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        'mgmlog
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "mgmlog" & backquote & " (" & _
         backquote & "ID" & backquote & " int(10) unsigned default NULL auto_increment," & _
          backquote & "guid" & backquote & " text default NULL," & _
           backquote & "guidd" & backquote & " text default NULL," & _
            backquote & "guidc" & backquote & " text default NULL,  PRIMARY KEY  (" & backquote & "ID" & backquote & ")) " & enginestring
        ' mgmlog must exist before the parameterised INSERT below, which writes its row 1. The
        ' three TEXT columns may only default to NULL, which is what they declare.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' Row 1 is written with a fixed ID, so on a rerun INSERT IGNORE leaves an existing row 1
        ' as it is, including its encrypted timestamp. The ? is an ODBC positional placeholder: it
        ' is bound by order, and the "@key" name given below has no effect.
        sqlstatement = "INSERT IGNORE INTO " & backquotedb & "mgmlog VALUES (1,md5('baselicense'),AES_ENCRYPT(now(),?),AES_ENCRYPT('5','clients'))"

        ' md5() yields a 32-character hexadecimal string for guid. now() is evaluated on the
        ' server when the row is inserted, so guidd holds the server's clock as text before
        ' encryption, not the client's.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            ' The AES key for guidd comes from pass1, or the empty string when pass1 is Nothing.
            ' Reading guidd back needs AES_DECRYPT with the same key.
            mycommand.Parameters.AddWithValue("@key", If(pass1, ""))
            ' Exactly one value is bound, matching the single ? in the statement. The row count
            ' returned is 1 when row 1 is written and 0 when INSERT IGNORE skips it; either way it
            ' is discarded.
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            ' This catch tests for "Duplicate entry" instead of " exists". INSERT IGNORE already
            ' turns a repeated row 1 into a warning, so the errors that reach this point, such as
            ' a missing mgmlog table, are shown.
            If ex.Message.IndexOf("Duplicate entry") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' The command object is reused. Without clearing, the pass1 parameter would still be
        ' attached when the staff insert adds its own, and since binding is by position it would
        ' fill that statement's ? instead of pass2.
        mycommand.Parameters.Clear()
        ' This is a plain INSERT, not IGNORE. On a rerun memberid 1 already exists, MySQL reports
        ' "Duplicate entry" and the catch suppresses it, so an existing administrator row is never
        ' overwritten. The password is encrypted with pass2 as the key.
        sqlstatement = "INSERT INTO " & backquotedb & "staff VALUES (1,'Administrator','','postmaster@localhost','admin',AES_ENCRYPT('administrator',?),1)"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            ' Because Parameters was cleared just before this block, this is the only parameter on
            ' the command, and it fills the statement's single ?.
            mycommand.Parameters.AddWithValue("@key", If(pass2, ""))
            ' When memberid 1 is written explicitly into an empty staff table, MySQL moves the
            ' table's auto_increment counter past it. The next staff row inserted without an ID
            ' therefore gets 2.
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            ' A rerun produces a message of the form "Duplicate entry '1' for key 'PRIMARY'",
            ' which contains the tested text. Any other failure, such as a missing staff table, is
            ' shown.
            If ex.Message.IndexOf("Duplicate entry") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' Leaves the command with no parameters for the remaining statements, none of which has a
        ' placeholder.
        mycommand.Parameters.Clear()

        ' The unique key on (aton_ip_from, aton_ip_to) allows each pair only once. The engine is
        ' set inline as MyISAM and does not follow enginestring.
        sqlstatement = "CREATE TABLE " & backquotedb & "iptocountry (" & backquote & "ID" & backquote & " int(10) unsigned default NULL auto_increment,ip_from varchar(20) NOT NULL default '',ip_to varchar(20) NOT NULL default '',aton_ip_from double(15,0) NOT NULL default 0,aton_ip_to double(15,0) NOT NULL default 0,country_code3 char(3) default NULL,country_name varchar(50) default NULL,PRIMARY KEY  (ID),UNIQUE KEY iptocountry0 TYPE BTREE (aton_ip_from,aton_ip_to)) ENGINE=MyISAM;"
        ' The primary key is ID, and uniqueness rests on the numeric pair alone. ip_from and ip_to
        ' are varchar(20) and outside every key, so two rows with equal text but different numbers
        ' are both accepted. double(15,0) stores whole numbers of up to 15 digits.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' filename is MEDIUMTEXT, so its key needs a prefix length. Keep prefix × bytes per
        ' character within MyISAM's 1000-byte key limit: 600 fits with latin1 (600 bytes) but not
        ' with a three-byte character set (1800).
        sqlstatement = "CREATE TABLE " & backquotedb & "iisimported (webname MEDIUMTEXT default NULL,filename MEDIUMTEXT default NULL,numlines INTEGER default 0,updatecount INTEGER default 0,KEY  (filename(600))) ENGINE=MyISAM;"
        ' The key on filename is not unique, so nothing here stops two rows for the same file.
        ' webname is not indexed. numlines and updatecount start at 0 when not supplied.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' The UNIQUE on extension lets the seed below be rerun without creating duplicates.
        sqlstatement = "CREATE TABLE " & backquotedb & "iisexclusions (extension varchar(255) default NULL,description MEDIUMTEXT default NULL,isimage INTEGER default 0,UNIQUE KEY  (extension(255))) ENGINE=MyISAM;"
        ' The unique key stops repeated extensions, but extension is nullable, and MySQL lets a
        ' unique index hold many NULLs. With no charset clause, the collation comes from the
        ' database default, and that collation decides whether '.jpg' counts as a duplicate of
        ' '.JPG'.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' Extensions are stored uppercase with the leading dot. isimage is 1 for the image formats
        ' and 0 otherwise.
        sqlstatement = "INSERT IGNORE INTO " & backquotedb & "iisexclusions values ('.JPG','JPEG Files',1),('.JPEG','JPEG Files',1),('.JS','JavaScript Files',0),('.GIF','GIF Files',1),('.CSS','Stylesheet Files',0),('.BMP','Bitmap Files',1),('.SWF','Macromedia Flash Files',0),('.TXT','Text Files',0),('.DLL','DLL Files',0),('.PNG','PNG Files',1),('.ICO','Icon Files',1)"
        ' Eleven rows are listed. Six of them, JPG, JPEG, GIF, BMP, PNG and ICO, have isimage set
        ' to 1; JS, CSS, SWF, TXT and DLL have 0. On a rerun all eleven collide on the unique key
        ' and are skipped.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' statuscode is the primary key, so across the seed batches below the first description
        ' inserted for a code wins. INSERT IGNORE drops any later row with the same code.
        sqlstatement = "CREATE TABLE " & backquotedb & "iiserrors (statuscode varchar(10),description varchar(255) default NULL,PRIMARY KEY  (statuscode(10))) ENGINE=MyISAM;"
        ' statuscode is declared without NOT NULL, but a primary key column is always NOT NULL in
        ' MySQL, so a row without a code is rejected. The prefix of 10 covers the whole
        ' varchar(10).
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' This batch runs first, so its texts win: '200', '500' and '502' keep these descriptions,
        ' and the same codes in the later batches are skipped. Codes are strings, so values like
        ' '401.1' and '500-100' fit in varchar(10).
        sqlstatement = "INSERT IGNORE INTO " & backquotedb & "iiserrors VALUES ('200','Success.'),('302','Redirection - object moved.'),('304','Redirection to client cache - not modified.'),('307','Redirection - temporary redirect.'),('400','Bad Request.'),('401.1','Login failed.'),('401.3','Unauthorized due to ACL on resource.'),('403','Forbidden.'),('403.1','Execute access forbidden.'),('403.2','Read access forbidden.'),('403.3','Write access forbidden.'),('403.4','SSL required.'),('403.5','SSL 128bit required.'),('403.6','IP address rejected.'),('403.7','Client certificate required.'),('403.8','Site access denied.'),('403.9','Too many users.'),('403.12','Mapper denied access.'),('404','Not found.'),('405','Method not allowed.'),('406','Client browser does not accept MIME type.'),('500','Internal server error.'),('500.12','Application restarting.'),('500-100','ASP error.'),('502','Bad Gateway.')"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' '150' appears twice in this batch, and only the first row is kept. '200' is already
        ' present from the batch above, so its row here is dropped.
        sqlstatement = "INSERT IGNORE INTO " & backquotedb & "iiserrors VALUES ('150','File status okay, about to open data connection.'),('110','Restart marker reply.'),('120','Service ready in nnn minutes.'),('125','Data connection already open, transfer starting.'),('150','Sending over port 20.'),('200','Command okay.'),('202','Command not implemented, superfluous at this site.'),('211','System status, or system help reply.'),('212','Directory status.'),('213','File status.'),('214','Help message.')"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        sqlstatement = "INSERT IGNORE INTO " & backquotedb & "iiserrors VALUES ('215','NAME system type.'),('220','Service ready for new user.'),('221','Service closing control connection.'),('225','Data connection open, no transfer in progress.'),('226','Closing data connection.'),('227','Entering Passive Mode (h1,h2,h3,h4,p1,p2).'),('230','User logged in, proceed.'),('250','Requested file action okay, completed.'),('257','PATHNAME created.'),('331','User name okay, need password.'),('332','Need account for login.'),('350','Requested file action pending further information.'),('421','Service not available, closing control connection.'),('425','Can not open data connection.')"
        ' None of these fourteen codes appears in the earlier batches, so every row in this batch
        ' is inserted on a first run.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' '500' and '502' here are dropped because the first batch already holds them. '501' is
        ' new.
        sqlstatement = "INSERT IGNORE INTO " & backquotedb & "iiserrors VALUES ('426','Connection closed, transfer aborted.'),('450','Requested file action not taken. File unavailable.'),('451','Requested action aborted. Local error in processing.'),('452','Requested action not taken. Insufficient storage space.'),('500','Syntax error, command unrecognized.'),('501','Syntax error in parameters or arguments.'),('502','Command not implemented.')"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        sqlstatement = "INSERT IGNORE INTO " & backquotedb & "iiserrors VALUES ('503','Bad sequence of commands.'),('504','Command not implemented for that parameter.'),('530','Not logged in. Incorrect password or username.'),('532','Need account for storing files.'),('550','Requested action not taken. File not available.'),('551','Requested action aborted. Page type unknown.'),('552','Requested file action aborted.'),('553','Requested action not taken.')"
        ' All eight codes here are new. Run against an empty table, the five batches leave 61
        ' rows: 25 + 9 + 14 + 5 + 8, after the repeats of 150, 200, 500 and 502 are dropped.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' countryname is the primary key, so the seed below adds each name only once.
        sqlstatement = "CREATE TABLE " & backquotedb & "iisexportcompliance (countryname varchar(255) default NULL,PRIMARY KEY  (countryname(255))) ENGINE=MyISAM;"
        ' countryname is declared default NULL, but as the primary key it becomes NOT NULL. The
        ' 255 prefix is the whole column. No charset clause is given, so the database default
        ' applies.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' Lookups must match these spellings exactly. 'Korea, Democratic People s Republic of' has
        ' a space where an apostrophe would stand, so the stored name uses that space.
        sqlstatement = "INSERT IGNORE INTO " & backquotedb & "iisexportcompliance VALUES ('Afghanistan'),('Angola'),('Cuba'),('Iran, Islamic Republic of'),('Iraq'),('Korea, Democratic People s Republic of'),('Libyan Arab Jamahiriya'),('Serbia and Montenegro'),('Sudan'),('Syrian Arab Republic') "
        ' Ten names are listed. On a rerun each collides on the primary key, and INSERT IGNORE
        ' skips it without raising.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            ' This catch tests for "Duplicate" rather than " exists". Since INSERT IGNORE keeps
            ' repeated names from raising, the errors that reach here, such as a missing table,
            ' are shown.
            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' Indexes are added only after all tables exist. On a rerun each ALTER fails with MySQL's
        ' "Duplicate key name", which the "Duplicate" test ignores. Any other error, such as a
        ' missing table whose CREATE failed earlier, is shown.
        sqlstatement = "ALTER TABLE " & backquotedb & "nss ADD INDEX SCANSID1 (ScansID)"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' nss_blr was copied from nss before any index was added, so it needs its own. Index names
        ' only have to be unique within one table.
        sqlstatement = "ALTER TABLE " & backquotedb & "nss_blr ADD INDEX SCANSID2 (ScansID)"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        sqlstatement = "ALTER TABLE " & backquotedb & "nss_emeaa ADD INDEX SCANSID3 (ScansID)"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' In nss_scans, ScansID is NOT NULL with default 0, whereas in nss it is nullable. The
        ' same index shape therefore holds a shared 0 entry here and NULL entries there for rows
        ' that never set the column.
        sqlstatement = "ALTER TABLE " & backquotedb & "nss_scans ADD INDEX SCANSID4 (ScansID)"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try


        sqlstatement = "ALTER TABLE " & backquotedb & "nss_blr_scans ADD INDEX SCANSID5 (ScansID)"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        sqlstatement = "ALTER TABLE " & backquotedb & "nss_emeaa_scans ADD INDEX SCANSID6 (ScansID)"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' A prefix of 255 covers the whole varchar(255) HostName column.
        sqlstatement = "ALTER TABLE " & backquotedb & "nss ADD INDEX HOSTNAMENSS (HostName(255))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        sqlstatement = "ALTER TABLE " & backquotedb & "nss_blr ADD INDEX HOSTNAMENSS2 (HostName(255))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        sqlstatement = "ALTER TABLE " & backquotedb & "nss_emeaa ADD INDEX HOSTNAMENSS3 (HostName(255))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' name is NOT NULL default '', so every system stored without a name shares the single ''
        ' value in this index.
        sqlstatement = "ALTER TABLE " & backquotedb & "systems ADD INDEX NAMESYSTEMS (name(255))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' dNSHostName is a nullable varchar(255). Under latin1 the 255 prefix is 255 bytes, well
        ' inside MyISAM's 1000-byte key limit, and covers the whole column.
        sqlstatement = "ALTER TABLE " & backquotedb & "systems ADD INDEX DNSSYSTEMS (dNSHostName(255))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' wsus has no primary key, so this plain index is the only way to locate a row by
        ' FullDomainName without scanning the table. The prefix of 255 is the full column width.
        sqlstatement = "ALTER TABLE " & backquotedb & "wsus ADD INDEX FQDNWSUS (FullDomainName(255))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' An index on a datetime serves range filters such as lastseen before a cutoff. Rows with
        ' NULL lastseen are kept in the index but never satisfy a < or > comparison; only IS NULL
        ' finds them.
        sqlstatement = "ALTER TABLE " & backquotedb & "systems ADD INDEX LSSYSTEMS (lastseen)"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' Like LSSYSTEMS, this serves range filters on a nullable datetime. Machines with no
        ' reported status time appear only to IS NULL tests.
        sqlstatement = "ALTER TABLE " & backquotedb & "wsus ADD INDEX LRSTWSUS (LastReportedStatusTime)"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' Name is TEXT, and MySQL needs a prefix length to index a TEXT column, so only the first
        ' 255 characters are used. fullDNSName below is handled the same way.
        sqlstatement = "ALTER TABLE " & backquotedb & "insightmanager ADD INDEX NAMEIM (Name(255))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' ProductTypeStr is varchar(32) NOT NULL default '', so the 32-character prefix indexes
        ' the whole value.
        sqlstatement = "ALTER TABLE " & backquotedb & "insightmanager ADD INDEX PTSTRIM (ProductTypeStr(32))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' The prefix of 100 equals ProductName's varchar(100) width, so the full value is indexed.
        sqlstatement = "ALTER TABLE " & backquotedb & "insightmanager ADD INDEX PNIM (ProductName(100))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        sqlstatement = "ALTER TABLE " & backquotedb & "insightmanager ADD INDEX FDNAMEIM (fullDNSName(255))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' This is a composite index, so a lookup can seek on it only through its leading columns.
        ' A filter must include in_AD, then in_WSUS and so on in that order to use it fully.
        sqlstatement = "ALTER TABLE " & backquotedb & "systems ADD INDEX VIEWEDSYSTEMS (in_AD,in_WSUS,in_NSS,in_HP)"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        sqlstatement = "ALTER TABLE " & backquotedb & "systems ADD INDEX DNSSYSTEMS (dNSHostName(255))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        sqlstatement = "ALTER TABLE " & backquotedb & "ad_users ADD INDEX MGRADUSERS (manager(145))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' The prefix of 51 equals displayName's varchar(51) width in ad_users, so the index holds
        ' whole names.
        sqlstatement = "ALTER TABLE " & backquotedb & "ad_users ADD INDEX displayNameADUSERS (displayName(51))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' DN is MEDIUMTEXT, so only its first 255 characters are indexed. Rows that differ only
        ' after that point share an index prefix.
        sqlstatement = "ALTER TABLE " & backquotedb & "ad_users ADD INDEX DNADUSERS (DN(255))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' In owners, displayName is NOT NULL default '', so every owner added without a name
        ' shares the '' entry. The 255 prefix is the whole column.
        sqlstatement = "ALTER TABLE " & backquotedb & "owners ADD INDEX DNOWNERS (displayName(255))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' department is nullable in owners. Owners without a department are indexed as NULL and
        ' are found only by IS NULL.
        sqlstatement = "ALTER TABLE " & backquotedb & "owners ADD INDEX DEPOWNERS (department(255))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        sqlstatement = "ALTER TABLE " & backquotedb & "ad_users ADD INDEX mailADUSERS (mail(65))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' The prefix of 45 matches the varchar(45) width of USNcreated.
        sqlstatement = "ALTER TABLE " & backquotedb & "systems ADD INDEX USNSYSTEMS (USNcreated(45))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' The column is spelled uSNCreated in ad_computers; MySQL column names are
        ' case-insensitive, so USNcreated resolves to it. The prefix of 8 matches the varchar(8)
        ' width.
        sqlstatement = "ALTER TABLE " & backquotedb & "ad_computers ADD INDEX USNADC (USNcreated(8))"
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf("Duplicate") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' The notification templates load_messages reads by notificationid; no rows are seeded here.
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "notifications" & backquote & " (  " & backquote & "notificationid" & backquote & " int(10) unsigned default NULL auto_increment,  " & backquote & "purpose" & backquote & " mediumtext default NULL,  " & backquote & "subject" & backquote & " mediumtext default NULL,  " & backquote & "message" & backquote & " mediumtext default NULL,  PRIMARY KEY  (" & backquote & "notificationid" & backquote & ")) " & enginestring
        ' notificationid is auto_increment from 1. On an empty table, rows added later receive 1,
        ' 2, 3 in insert order unless an ID is given.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' The directories sync_ldap polls.
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "ldap" & backquote & " (  " & backquote & "id" & backquote & " int(10) unsigned default NULL auto_increment,  " & backquote & "servername" & backquote & " mediumtext default NULL,  " & backquote & "domainname" & backquote & " mediumtext default NULL,  " & backquote & "username" & backquote & " mediumtext default NULL,  " & backquote & "password" & backquote & " mediumtext default NULL,  " & backquote & "synctype" & backquote & " mediumtext default NULL,  " & backquote & "dnsdomain" & backquote & " mediumtext default NULL,  PRIMARY KEY  (" & backquote & "id" & backquote & ")) " & enginestring
        ' Every value column is mediumtext, with no unique key on servername or domainname, so the
        ' same server can be listed more than once.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' The staging table of the directory's e-mail addresses; the columns carry a 2 suffix.
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "emailaddresses2" & backquote & " (  " & backquote & "id2" & backquote & " int(10) unsigned default NULL auto_increment,  " & backquote & "objectClass2" & backquote & " mediumtext default NULL,  " & backquote & "dn2" & backquote & " mediumtext default NULL,  " & backquote & "cn2" & backquote & " mediumtext default NULL,  " & backquote & "displayName2" & backquote & " mediumtext default NULL,  " & backquote & "distinguishedName2" & backquote & " mediumtext default NULL,  " & backquote & "msExchHideFromAddressLists2" & backquote & " varchar(5) default NULL,  " & backquote & "givenName2" & backquote & " mediumtext default NULL,  " & backquote & "sn2" & backquote & " mediumtext default NULL,  " & backquote & "folderpathname2" & backquote & " mediumtext default NULL,  " & backquote & "emailaddress2" & backquote & " mediumtext default NULL,  PRIMARY KEY  (" & backquote & "id2" & backquote & ")) " & enginestring
        ' Every column except the key is mediumtext, apart from msExchHideFromAddressLists2. That
        ' one is varchar(5), the same width as msExchHideFromAddressLists in ad_users.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' The staging table of the last logons, one row per directory object (objectGUID2).
        sqlstatement = "CREATE TABLE " & backquotedb & backquote & "ad_logons2" & backquote & " (  " & backquote & "id2" & backquote & " int(10) unsigned NOT NULL auto_increment,  " & backquote & "objectGUID2" & backquote & " varchar(255) NOT NULL default '',  " & backquote & "dn2" & backquote & " mediumtext default NULL,  " & backquote & "cn2" & backquote & " mediumtext default NULL,  " & backquote & "displayName2" & backquote & " mediumtext default NULL,  " & backquote & "distinguishedName2" & backquote & " mediumtext default NULL,  " & backquote & "givenName2" & backquote & " mediumtext default NULL,  " & backquote & "sn2" & backquote & " mediumtext default NULL,  " & backquote & "LastLogon2" & backquote & " datetime default NULL,  " & backquote & "LogonServer2" & backquote & " mediumtext default NULL,  " & backquote & "LastLogoff2" & backquote & " datetime default NULL,  " & backquote & "LogoffServer2" & backquote & " mediumtext default NULL,  PRIMARY KEY  (" & backquote & "objectGUID2" & backquote & "),KEY id2 (" & backquote & "id2" & backquote & ")) " & enginestring
        ' id2 is auto_increment but not the primary key. MySQL accepts that only because KEY id2
        ' indexes it, and removing that key would make this CREATE fail. objectGUID2 is NOT NULL
        ' default '', so only one row can carry an empty GUID.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try
        ' The RADIUS log files imported per server, as iisimported keeps the web-server logs.
        sqlstatement = "CREATE TABLE " & backquotedb & "iasimported (servername MEDIUMTEXT default NULL,filename MEDIUMTEXT default NULL,numlines INTEGER default 0,KEY  (filename(600))) ENGINE=MyISAM;"
        ' It has the same 600-character prefix key on filename as iisimported, within the same
        ' 1000-byte limit under a one-byte charset. It has no updatecount column.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' With no engine clause, the server's default engine applies. SMALLINT UNSIGNED caps
        ' file_id at 65535, after which auto_increment can issue no new ID. MEDIUMBLOB holds up to
        ' 16,777,215 bytes per row.
        sqlstatement = "CREATE TABLE " & backquotedb & "files (file_id SMALLINT UNSIGNED AUTO_INCREMENT NOT NULL PRIMARY KEY,line MEDIUMBLOB NOT NULL)"
        ' line is MEDIUMBLOB NOT NULL with no default, so each insert must supply it. Only file_id
        ' is indexed.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try


        ' With no engine or charset clause, both come from the server and database defaults.
        sqlstatement = "create table " & backquotedb & "exmailboxes (ID BIGINT AUTO_INCREMENT PRIMARY KEY,mailserver varchar(255),displayname varchar(255), checkdate datetime,mailboxsize bigint,totalitems bigint)"
        ' ID is a signed BIGINT, so its auto_increment runs up to 9223372036854775807. mailboxsize
        ' and totalitems are bigint with no unit fixed by the table. Only ID is indexed.
        Try
            mycommand.Connection = myConnection
            mycommand.CommandText = sqlstatement
            mycommand.ExecuteNonQuery()
        Catch ex As OdbcException

            If ex.Message.IndexOf(" exists") = -1 Then
                showmessage(ex.Message)
            End If
        End Try

        ' Reached after every step, because each step catches its own OdbcException.
        myConnection.Close()


    End Sub

End Class
