' Builds a PostgreSQL schema and its seed rows by sending one long, fixed sequence of statements.
' Run_CreatesPG may first call createpgdb, which issues CREATE DATABASE over an Npgsql connection.
' It then opens an ODBC connection from the string given to the constructor and pushes every
' CREATE TABLE, CREATE INDEX and INSERT through send_query on one shared OdbcCommand. send_query
' shows most errors through showmessage but quietly turns "already exists" and "duplicate" errors
' into a False result, so running it again over an existing schema passes without prompts. Three
' of those results, for files, systems and mgmlog, decide whether the encoded mgmlog row is
' written. Callers set mynpgconstring, mydatabasename and repservername on the instance before
' calling Run_CreatesPG.
Imports System.Data.Odbc

''' <summary>
''' All settings live in public fields that a caller may overwrite between construction and
''' Run_CreatesPG. No method here resets them, so a second call on the same instance reuses the same
''' values, including a repservername that the first run has already replaced with the machine name.
''' </summary>
Public Class Create_DatabasesPG
    ''' <summary>
    ''' ODBC connection string for the connection that receives every schema statement. It must
    ''' already name the target database, because nothing here switches databases after connecting,
    ''' and createpgdb's new database is only used if this string points at it.
    ''' </summary>
    Public myconstring2 As String = vbNullString
    Public sqlservertype As String = "PostgreSQL"
    Public repservername As String = "LOCALHOST"
    ''' <summary>
    ''' Name given to CREATE DATABASE in createpgdb. Embedded double quotes are doubled there, so
    ''' any text is accepted as an identifier. If this or mynpgconstring is empty, database creation
    ''' is skipped and only the ODBC steps run.
    ''' </summary>
    Public mydatabasename As String = ""
    ''' <summary>
    ''' Npgsql connection string read only by createpgdb. It has to reach a database that already
    ''' exists on the server, since the database named by mydatabasename is only created through
    ''' this connection.
    ''' </summary>
    Public mynpgconstring As String = ""

    ''' <summary>
    ''' Stores the ODBC connection string and nothing more. No connection is opened here, so a
    ''' malformed or unreachable string only surfaces when Run_CreatesPG calls Open, where an
    ''' OdbcException is shown and the run ends.
    ''' </summary>
    Public Sub New(ByVal constring As String)
        myconstring2 = constring
    End Sub

    ''' <summary>
    ''' Creates the database if asked, then the tables, indexes and seed rows in a fixed order. A
    ''' failing statement never stops the sequence: send_query shows or absorbs each error and
    ''' execution moves on. An early failure can therefore cascade, for example the LIKE copies and
    ''' the indexes need their source tables to exist. The only early return is a failed Open of the
    ''' ODBC connection.
    ''' </summary>
    Public Sub Run_CreatesPG()
        ' Both strings must be non-empty. VB's And evaluates both sides, which is harmless here
        ' since they are plain comparisons. With either string empty the block is skipped, and the
        ' schema goes into whatever database myconstring2 already names.
        If (mynpgconstring <> "" And mydatabasename <> "") Then
            Try
                ' Any exception from createpgdb is dropped. createpgdb already swallows its own
                ' open and execute failures, so the ODBC phase below runs whether or not the
                ' database was actually created.
                createpgdb()
            Catch ex As Exception
            End Try
        End If

        Dim MyConnection As OdbcConnection
        ' One connection and one command serve every later statement. send_query binds the command
        ' to this connection on each call, and the time check near the end relies on that binding
        ' having been made by the earlier calls.
        MyConnection = New OdbcConnection(myconstring2)
        Dim MyCommand As New OdbcCommand
        Dim mydrive As New DriveInfoCheck
        Dim createstring, qflag, psp As String
        Dim networkouttest, databasecreated As Boolean
        networkouttest = False
        databasecreated = False
        ' These three flags start False and each is assigned from a single send_query result:
        ' databasecreated from files, networkouttest from systems, oncesuccess from mgmlog.
        ' send_query returns False only for "exists" or "duplicate" errors. True therefore means
        ' "did not already exist" rather than "succeeded", and all three must be True for the
        ' mgmlog row to be inserted.
        Dim oncesuccess As Boolean = False
        ' qflag is the text placed around most identifiers. Because it is empty, identifiers reach
        ' PostgreSQL unquoted and are folded to lower case, so objectGUID and TargetID become
        ' objectguid and targetid. Setting it to a double quote would keep mixed case and change
        ' every name that other queries must use.
        qflag = ""
        ' psp is placed between CREATE TABLE or INSERT INTO and the table name. As a single space
        ' it only adds whitespace: CREATE TABLE, psp and files give "CREATE TABLE  files" with two
        ' spaces, which the server accepts.
        psp = " "
        Try
            ' Only OdbcException is caught here. On that path the message is shown and the sub
            ' returns before any statement is sent. Other exception types from Open are not caught
            ' and reach the caller.
            MyConnection.Open()
        Catch myerror5 As OdbcException
            Call showmessage(myerror5.Message)
            Exit Sub
        End Try

        ' files has a SERIAL key and a NOT NULL column of type LO. The statement succeeds only if
        ' the server knows that type name. If it does not, the error text lacks " exists" and
        ' "duplicate", so it is shown and the call still returns True.
        createstring = "CREATE TABLE " & psp & "files (file_id SERIAL PRIMARY KEY,line LO NOT NULL)"
        ' This result becomes databasecreated. On a second run the server answers that relation
        ' files already exists, send_query returns False, and the mgmlog insert further down is
        ' suppressed.
        databasecreated = send_query(MyConnection, MyCommand, createstring)
        '//Need to create all tables
        createstring = "CREATE TABLE " & psp & qflag & "systems" & qflag & " (" & _
                       qflag & "id" & qflag & " SERIAL," & _
                       qflag & "name" & qflag & " varchar(255) NOT NULL default ''," & _
                       qflag & "itmanaged" & qflag & " smallint NOT NULL default '0'," & _
                       qflag & "lastseen" & qflag & " timestamp without time zone default NULL," & _
                       qflag & "isretired" & qflag & " smallint NOT NULL default '0'," & _
                       qflag & "added" & qflag & " timestamp without time zone NOT NULL," & _
                       qflag & "owner" & qflag & " varchar(255) default NULL," & _
                       qflag & "brand" & qflag & " varchar(255) default NULL," & _
                       qflag & "model" & qflag & " varchar(255) default NULL," & _
                       qflag & "biosversion" & qflag & " varchar(255) default NULL," & _
                       qflag & "biosname" & qflag & " varchar(255) default NULL," & _
                       qflag & "biosreleasedate" & qflag & " varchar(255) default NULL," & _
                       qflag & "processorarchitecture" & qflag & " varchar(255) default NULL," & _
                       qflag & "os" & qflag & " varchar(255) default NULL," & _
                       qflag & "mac" & qflag & " varchar(60) default NULL," & _
                       qflag & "macvendor" & qflag & " varchar(255) default NULL," & _
                       qflag & "dnshostname" & qflag & " varchar(255) default NULL," & _
                       qflag & "lastip" & qflag & " varchar(25) default NULL," & _
                       qflag & "os_servicepack" & qflag & " varchar(255) default NULL," & _
                       qflag & "in_wsus" & qflag & " smallint NOT NULL default '0'," & _
                       qflag & "in_ad" & qflag & " smallint NOT NULL default '0'," & _
                       qflag & "in_nss" & qflag & " smallint NOT NULL default '0'," & _
                       qflag & "in_hp" & qflag & " smallint NOT NULL default '0'," & _
                       qflag & "usncreated" & qflag & " varchar(45) default NULL," & _
                       qflag & "objectGUID" & qflag & " varchar(255) default NULL," & _
                       qflag & "serviceid" & qflag & " varchar(255) default NULL," & _
                       qflag & "assettag" & qflag & " varchar(45) default NULL," & _
                       qflag & "addedby" & qflag & " varchar(255) default NULL," & _
                       qflag & "purchasevendor" & qflag & " varchar(255) default NULL," & _
                       qflag & "purchaseprice" & qflag & " numeric(10,2) default NULL," & _
                       qflag & "purchasedate" & qflag & " timestamp without time zone default NULL," & _
                       qflag & "warrantyuntil" & qflag & " timestamp without time zone default NULL," & _
                       qflag & "ram" & qflag & " varchar(45) default NULL," & _
                       qflag & "harddrives" & qflag & " varchar(255) default NULL," & _
                       qflag & "processor" & qflag & " varchar(255) default NULL,  PRIMARY KEY  (" & _
                       qflag & "id" & qflag & ")) "
        ' The systems result becomes networkouttest, one of the three conditions for the mgmlog
        ' insert. systemsdel and systemsnew repeat this column list in the same order and only
        ' append their own trailing columns, so rows can be moved between the three tables column
        ' by column. The in_wsus, in_ad, in_nss and in_hp flags default to 0 and are indexed
        ' together later as VIEWEDSYSTEMS.
        networkouttest = send_query(MyConnection, MyCommand, createstring)
        ' systemsinstatic is keyed on name alone, so each name can appear once and inserting it
        ' again raises a duplicate-key error. discovereddate defaults to now(), so an insert that
        ' leaves it out records the insert time.
        createstring = "CREATE TABLE " & psp & qflag & "systemsinstatic" & qflag & " (" & _
                qflag & "name" & qflag & " text NOT NULL default ''," & _
                qflag & "confirmed" & qflag & " smallint NOT NULL default 0," & _
                qflag & "confirmedby" & qflag & " text default NULL," & _
                qflag & "confirmeddate" & qflag & " timestamp without time zone," & _
                qflag & "owner" & qflag & " text default NULL, " & _
                qflag & "discovereddate" & qflag & " timestamp without time zone DEFAULT now(),primary key(name))"
        send_query(MyConnection, MyCommand, createstring)
        '//Need to create all tables
        createstring = "CREATE TABLE " & psp & qflag & "systemsdel" & qflag & " (" & _
               qflag & "id" & qflag & " SERIAL," & _
               qflag & "name" & qflag & " varchar(255) NOT NULL default ''," & _
               qflag & "itmanaged" & qflag & " smallint NOT NULL default '0'," & _
               qflag & "lastseen" & qflag & " timestamp without time zone default NULL," & _
               qflag & "isretired" & qflag & " smallint NOT NULL default '0'," & _
               qflag & "added" & qflag & " timestamp without time zone NOT NULL," & _
               qflag & "owner" & qflag & " varchar(255) default NULL," & _
               qflag & "brand" & qflag & " varchar(255) default NULL," & _
               qflag & "model" & qflag & " varchar(255) default NULL," & _
               qflag & "biosversion" & qflag & " varchar(255) default NULL," & _
               qflag & "biosname" & qflag & " varchar(255) default NULL," & _
               qflag & "biosreleasedate" & qflag & " varchar(255) default NULL," & _
               qflag & "processorarchitecture" & qflag & " varchar(255) default NULL," & _
               qflag & "os" & qflag & " varchar(255) default NULL," & _
               qflag & "mac" & qflag & " varchar(60) default NULL," & _
               qflag & "macvendor" & qflag & " varchar(255) default NULL," & _
               qflag & "dnshostname" & qflag & " varchar(255) default NULL," & _
               qflag & "lastip" & qflag & " varchar(25) default NULL," & _
               qflag & "os_servicepack" & qflag & " varchar(255) default NULL," & _
               qflag & "in_wsus" & qflag & " smallint NOT NULL default '0'," & _
               qflag & "in_ad" & qflag & " smallint NOT NULL default '0'," & _
               qflag & "in_nss" & qflag & " smallint NOT NULL default '0'," & _
               qflag & "in_hp" & qflag & " smallint NOT NULL default '0'," & _
               qflag & "usncreated" & qflag & " varchar(45) default NULL," & _
               qflag & "objectGUID" & qflag & " varchar(255) default NULL," & _
               qflag & "serviceid" & qflag & " varchar(255) default NULL," & _
               qflag & "assettag" & qflag & " varchar(45) default NULL," & _
               qflag & "addedby" & qflag & " varchar(255) default NULL," & _
               qflag & "purchasevendor" & qflag & " varchar(255) default NULL," & _
               qflag & "purchaseprice" & qflag & " numeric(10,2) default NULL," & _
               qflag & "purchasedate" & qflag & " timestamp without time zone default NULL," & _
               qflag & "warrantyuntil" & qflag & " timestamp without time zone default NULL," & _
               qflag & "ram" & qflag & " varchar(45) default NULL," & _
               qflag & "harddrives" & qflag & " varchar(255) default NULL," & _
               qflag & "processor" & qflag & " varchar(255) default NULL," & _
               qflag & "deletedby" & qflag & " text default NULL," & _
               qflag & "deleteddate" & qflag & " timestamp without time zone, primary key(id))"
        ' systemsdel holds the systems columns plus deletedby and deleteddate. Its SERIAL id has
        ' its own sequence, so a row copied in without an explicit id gets a new number instead of
        ' the one it had in systems.
        send_query(MyConnection, MyCommand, createstring)


        ' systemsign keys on a generated id, not on name, so the same name or dnshostname can be
        ' recorded more than once, each row with its own ignoredby and ignoreddate.
        createstring = "CREATE TABLE " & psp & qflag & "systemsign" & qflag & " (" & _
               qflag & "id" & qflag & " SERIAL," & _
               qflag & "name" & qflag & " text default NULL," & _
               qflag & "dnshostname" & qflag & " text default NULL," & _
               qflag & "ignoredby" & qflag & " text default NULL," & _
               qflag & "ignoreddate" & qflag & " timestamp without time zone, primary key(id))"
        send_query(MyConnection, MyCommand, createstring)

        ' systemsadvanced has one row per systemname, which is the primary key and therefore
        ' cannot be NULL despite its default NULL. Writing a second row for the same system fails
        ' with a duplicate-key error.
        createstring = "CREATE TABLE " & psp & qflag & "systemsadvanced" & qflag & " (" & _
                       qflag & "systemname" & qflag & " text default NULL," & _
                       qflag & "username" & qflag & " text default NULL," & _
                       qflag & "password" & qflag & " text default NULL," & _
                       qflag & "monitoringlevel" & qflag & " text default NULL, primary key(systemname))"
        send_query(MyConnection, MyCommand, createstring)


        ' systemsnew holds the systems columns plus discoveredby and discovereddate.
        ' discovereddate defaults to now(), so a row inserted without it is stamped with the
        ' insert time.
        createstring = "CREATE TABLE " & psp & qflag & "systemsnew" & qflag & " (" & _
         qflag & "id" & qflag & " SERIAL," & _
         qflag & "name" & qflag & " varchar(255) NOT NULL default ''," & _
         qflag & "itmanaged" & qflag & " smallint NOT NULL default '0'," & _
         qflag & "lastseen" & qflag & " timestamp without time zone default NULL," & _
         qflag & "isretired" & qflag & " smallint NOT NULL default '0'," & _
         qflag & "added" & qflag & " timestamp without time zone NOT NULL," & _
         qflag & "owner" & qflag & " varchar(255) default NULL," & _
         qflag & "brand" & qflag & " varchar(255) default NULL," & _
         qflag & "model" & qflag & " varchar(255) default NULL," & _
         qflag & "biosversion" & qflag & " varchar(255) default NULL," & _
         qflag & "biosname" & qflag & " varchar(255) default NULL," & _
         qflag & "biosreleasedate" & qflag & " varchar(255) default NULL," & _
         qflag & "processorarchitecture" & qflag & " varchar(255) default NULL," & _
         qflag & "os" & qflag & " varchar(255) default NULL," & _
         qflag & "mac" & qflag & " varchar(60) default NULL," & _
         qflag & "macvendor" & qflag & " varchar(255) default NULL," & _
         qflag & "dnshostname" & qflag & " varchar(255) default NULL," & _
         qflag & "lastip" & qflag & " varchar(25) default NULL," & _
         qflag & "os_servicepack" & qflag & " varchar(255) default NULL," & _
         qflag & "in_wsus" & qflag & " smallint NOT NULL default '0'," & _
         qflag & "in_ad" & qflag & " smallint NOT NULL default '0'," & _
         qflag & "in_nss" & qflag & " smallint NOT NULL default '0'," & _
         qflag & "in_hp" & qflag & " smallint NOT NULL default '0'," & _
         qflag & "usncreated" & qflag & " varchar(45) default NULL," & _
         qflag & "objectGUID" & qflag & " varchar(255) default NULL," & _
         qflag & "serviceid" & qflag & " varchar(255) default NULL," & _
         qflag & "assettag" & qflag & " varchar(45) default NULL," & _
         qflag & "addedby" & qflag & " varchar(255) default NULL," & _
         qflag & "purchasevendor" & qflag & " varchar(255) default NULL," & _
         qflag & "purchaseprice" & qflag & " numeric(10,2) default NULL," & _
         qflag & "purchasedate" & qflag & " timestamp without time zone default NULL," & _
         qflag & "warrantyuntil" & qflag & " timestamp without time zone default NULL," & _
         qflag & "ram" & qflag & " varchar(45) default NULL," & _
         qflag & "harddrives" & qflag & " varchar(255) default NULL," & _
         qflag & "processor" & qflag & " varchar(255) default NULL," & _
         qflag & "discoveredby" & qflag & " varchar(255) default NULL," & _
         qflag & "discovereddate" & qflag & " timestamp without time zone default now(),  PRIMARY KEY  (" & _
         qflag & "id" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)

        ' availability has no primary key. Each check for a system appends a new row, and nothing
        ' in the schema limits how many rows one system accumulates.
        createstring = "CREATE TABLE " & psp & qflag & "availability" & qflag & " (" & _
                       qflag & "lastcheck" & qflag & " timestamp without time zone," & _
                       qflag & "system" & qflag & " text," & _
                       qflag & "error" & qflag & " text default NULL)"
        send_query(MyConnection, MyCommand, createstring)
        ' changerequests uses a SERIAL id as its key. requestfor is varchar but defaults to the
        ' text '0', and priority, authorizationby and changestatus are smallint codes whose
        ' meanings this schema does not define. purchaserequests and incidents below follow the
        ' same pattern with their own field names.
        createstring = "CREATE TABLE " & psp & qflag & "changerequests" & qflag & " (" & _
                       qflag & "id" & qflag & " SERIAL," & _
                       qflag & "requestby" & qflag & " varchar(255) NOT NULL default ''," & _
                       qflag & "requestfor" & qflag & " varchar(255) NOT NULL default '0'," & _
                       qflag & "requestdate" & qflag & " timestamp without time zone default NULL," & _
                       qflag & "requestdatefor" & qflag & " timestamp without time zone default NULL," & _
                       qflag & "servicename" & qflag & " varchar(255) default NULL," & _
                       qflag & "systemname" & qflag & " varchar(255) default NULL," & _
                       qflag & "unknown" & qflag & " smallint default NULL," & _
                       qflag & "changedescription" & qflag & " text default NULL," & _
                       qflag & "changereason" & qflag & " text default NULL," & _
                       qflag & "priority" & qflag & " smallint default NULL," & _
                       qflag & "authorizationby" & qflag & " smallint default NULL," & _
                       qflag & "ownerofchange" & qflag & " varchar(255) default NULL," & _
                       qflag & "changestatus" & qflag & " smallint default NULL," & _
                       qflag & "rejectreason" & qflag & " text default NULL," & _
                       qflag & "reopenreason" & qflag & " text default NULL,  PRIMARY KEY  (" & _
                       qflag & "id" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)

        ' purchaserequests mirrors changerequests with purchase fields in place of service and
        ' system fields. Its status and priority columns are likewise smallint codes with no
        ' defined values here.
        createstring = "CREATE TABLE " & psp & qflag & "purchaserequests" & qflag & " (" & _
                       qflag & "id" & qflag & " SERIAL," & _
                       qflag & "requestby" & qflag & " varchar(255) NOT NULL default ''," & _
                       qflag & "requestfor" & qflag & " varchar(255) NOT NULL default '0'," & _
                       qflag & "requestdate" & qflag & " timestamp without time zone default NULL," & _
                       qflag & "requestdatefor" & qflag & " timestamp without time zone default NULL," & _
                       qflag & "purchasetype" & qflag & " varchar(255) default NULL," & _
                       qflag & "purchasedescription" & qflag & " text default NULL," & _
                       qflag & "purchasereason" & qflag & " text default NULL," & _
                       qflag & "priority" & qflag & " smallint default NULL," & _
                       qflag & "authorizationby" & qflag & " smallint default NULL," & _
                       qflag & "ownerofpurchase" & qflag & " varchar(255) default NULL," & _
                       qflag & "purchasestatus" & qflag & " smallint default NULL," & _
                       qflag & "rejectreason" & qflag & " text default NULL," & _
                       qflag & "reopenreason" & qflag & " text default NULL,  PRIMARY KEY  (" & _
                       qflag & "id" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)

        ' incidents adds isoutage with outagebegin and outageend to the request pattern. Both
        ' outage times are nullable, so a report that is not an outage can leave them empty.
        createstring = "CREATE TABLE " & psp & qflag & "incidents" & qflag & " (" & _
                       qflag & "id" & qflag & " SERIAL," & _
                       qflag & "reportby" & qflag & " varchar(255) NOT NULL default ''," & _
                       qflag & "reportfor" & qflag & " varchar(255) NOT NULL default '0'," & _
                       qflag & "reportdate" & qflag & " timestamp without time zone default NULL," & _
                       qflag & "isoutage" & qflag & " smallint default NULL," & _
                       qflag & "outagebegin" & qflag & " timestamp without time zone default NULL," & _
                       qflag & "outageend" & qflag & " timestamp without time zone default NULL," & _
                       qflag & "servicename" & qflag & " varchar(255) default NULL," & _
                       qflag & "systemname" & qflag & " varchar(255) default NULL," & _
                       qflag & "unknown" & qflag & " smallint default NULL," & _
                       qflag & "incidentdescription" & qflag & " text default NULL," & _
                       qflag & "priority" & qflag & " smallint default NULL," & _
                       qflag & "incidentowner" & qflag & " varchar(255) default NULL," & _
                       qflag & "incidentstatus" & qflag & " smallint default NULL," & _
                       qflag & "rejectreason" & qflag & " text default NULL," & _
                       qflag & "reopenreason" & qflag & " text default NULL,  PRIMARY KEY  (" & _
                       qflag & "id" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)


        ' changes and the tables after it carry rfcid, irid and prid bigint columns that can point
        ' back at a change request, incident or purchase request by id. No foreign keys are
        ' declared, so the server does not check those ids.
        createstring = "CREATE TABLE " & psp & qflag & "changes" & qflag & " (" & _
                       qflag & "id" & qflag & " SERIAL," & _
                       qflag & "rfcid" & qflag & " bigint default NULL," & _
                       qflag & "irid" & qflag & " bigint default NULL," & _
                       qflag & "prid" & qflag & " bigint default NULL," & _
                       qflag & "changedate" & qflag & " timestamp without time zone default NULL," & _
                       qflag & "performedby" & qflag & " varchar(255) default NULL," & _
                       qflag & "systemname" & qflag & " varchar(255) default NULL," & _
                       qflag & "servicename" & qflag & " varchar(255) default NULL," & _
                       qflag & "unknown" & qflag & " smallint default NULL," & _
                       qflag & "changedescription" & qflag & " text default NULL," & _
                       qflag & "worktime" & qflag & " bigint default NULL,  PRIMARY KEY  (" & _
                       qflag & "id" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)

        ' purchases records performed purchases with the same rfcid, irid and prid link columns as
        ' changes. value is numeric(10,2), so amounts keep two decimal places up to 8 integer
        ' digits, e.g. 12345678.99.
        createstring = "CREATE TABLE " & psp & qflag & "purchases" & qflag & " (" & _
                       qflag & "id" & qflag & " SERIAL," & _
                       qflag & "rfcid" & qflag & " bigint default NULL," & _
                       qflag & "irid" & qflag & " bigint default NULL," & _
                       qflag & "prid" & qflag & " bigint default NULL," & _
                       qflag & "purchasedate" & qflag & " timestamp without time zone default NULL," & _
                       qflag & "performedby" & qflag & " varchar(255) default NULL," & _
                       qflag & "purchasetype" & qflag & " varchar(255) default NULL," & _
                       qflag & "purchasedescription" & qflag & " text default NULL," & _
                       qflag & "servicename" & qflag & " varchar(255) default NULL," & _
                       qflag & "systemname" & qflag & " varchar(255) default NULL," & _
                       qflag & "unknown" & qflag & " smallint default NULL," & _
                       qflag & "value" & qflag & " numeric(10,2) default NULL,  PRIMARY KEY  (" & _
                       qflag & "id" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)

        ' knowledgebase starts userratingtotal and userratingusers at 0, so a new article has both
        ' counters present before anyone rates it. Its full-text column is added by the statements
        ' that follow.
        createstring = "CREATE TABLE " & psp & qflag & "knowledgebase" & qflag & " (" & _
               qflag & "id" & qflag & " SERIAL," & _
               qflag & "rfcid" & qflag & " bigint default NULL," & _
               qflag & "irid" & qflag & " bigint default NULL," & _
               qflag & "prid" & qflag & " bigint default NULL," & _
               qflag & "addedby" & qflag & " varchar(255) default NULL," & _
               qflag & "creationdate" & qflag & " timestamp without time zone default NULL," & _
               qflag & "lastupdatedby" & qflag & " varchar(255) default NULL," & _
               qflag & "lastupdatedate" & qflag & " timestamp without time zone default NULL," & _
               qflag & "servicename" & qflag & " varchar(255) default NULL," & _
               qflag & "question" & qflag & " text default NULL," & _
               qflag & "answer" & qflag & " text default NULL," & _
               qflag & "userratingtotal" & qflag & " bigint default 0," & _
               qflag & "userratingusers" & qflag & " bigint default 0,  PRIMARY KEY  (" & _
               qflag & "id" & qflag & "))"
        send_query(MyConnection, MyCommand, createstring)
        ' The tsvector column is added with a separate ALTER instead of inside the CREATE. On a
        ' rerun the column already exists, and send_query absorbs that error as an "exists"
        ' message.
        createstring = "ALTER TABLE knowledgebase ADD COLUMN vectors tsvector"
        send_query(MyConnection, MyCommand, createstring)
        ' A GiST index on vectors supports full-text matching against it. It must come after the
        ' ALTER, because indexing a column that does not exist yet fails with a "does not exist"
        ' message, which send_query shows rather than absorbs.
        createstring = "CREATE INDEX kb_index ON knowledgebase USING gist(vectors)"
        send_query(MyConnection, MyCommand, createstring)
        ' On a freshly created table this UPDATE touches no rows. On an existing table it
        ' recomputes vectors from question concatenated with answer. Since || yields NULL when
        ' either side is NULL, a row missing either text gets a NULL vectors value.
        createstring = "UPDATE knowledgebase SET vectors = to_tsvector(question||answer)"
        send_query(MyConnection, MyCommand, createstring)

        ' requestlog, requestmails, the proposal tables, requestnotes, dependencies and
        ' purchaselinks all share the SERIAL id plus rfcid, irid and prid layout. That lets any of
        ' them be filtered by whichever request kind a row belongs to.
        createstring = "CREATE TABLE " & psp & qflag & "requestlog" & qflag & " (" & _
            qflag & "id" & qflag & " SERIAL," & _
            qflag & "rfcid" & qflag & " bigint default NULL," & _
            qflag & "irid" & qflag & " bigint default NULL," & _
            qflag & "prid" & qflag & " bigint default NULL," & _
            qflag & "logdate" & qflag & " timestamp without time zone default NULL," & _
            qflag & "performedby" & qflag & " varchar(255) default NULL," & _
            qflag & "action" & qflag & " text default NULL,  PRIMARY KEY  (" & _
            qflag & "id" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)


        ' requestmails keeps sentto as varchar(255) and subject and message as text. A recipient
        ' list longer than 255 characters is rejected by PostgreSQL with a value-too-long error
        ' rather than cut short.
        createstring = "CREATE TABLE " & psp & qflag & "requestmails" & qflag & " (" & _
            qflag & "id" & qflag & " SERIAL," & _
            qflag & "rfcid" & qflag & " bigint default NULL," & _
            qflag & "irid" & qflag & " bigint default NULL," & _
            qflag & "prid" & qflag & " bigint default NULL," & _
            qflag & "senddate" & qflag & " timestamp without time zone default NULL," & _
            qflag & "sentby" & qflag & " varchar(255) default NULL," & _
            qflag & "sentto" & qflag & " varchar(255) default NULL," & _
            qflag & "subject" & qflag & " text default NULL," & _
            qflag & "message" & qflag & " text default NULL,  PRIMARY KEY  (" & _
            qflag & "id" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)
        ' changeproposals stores status as free varchar text, unlike the smallint status codes of
        ' the request tables, and estworktime as a bigint.
        createstring = "CREATE TABLE " & psp & qflag & "changeproposals" & qflag & " (" & _
                       qflag & "id" & qflag & " SERIAL," & _
                       qflag & "rfcid" & qflag & " bigint default NULL," & _
                       qflag & "irid" & qflag & " bigint default NULL," & _
                       qflag & "prid" & qflag & " bigint default NULL," & _
                       qflag & "proposaldate" & qflag & " timestamp without time zone default NULL," & _
                       qflag & "proposalby" & qflag & " varchar(255) default NULL," & _
                       qflag & "systemname" & qflag & " varchar(255) default NULL," & _
                       qflag & "servicename" & qflag & " varchar(255) default NULL," & _
                       qflag & "unknown" & qflag & " smallint default NULL," & _
                       qflag & "changedescription" & qflag & " text default NULL," & _
                       qflag & "status" & qflag & " varchar(255) default NULL," & _
                       qflag & "estworktime" & qflag & " bigint default NULL,  PRIMARY KEY  (" & _
                       qflag & "id" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)

        ' purchaseproposals lists prid first, but the three link columns work the same as in
        ' changeproposals. estvalue is numeric(10,2) like the other money columns.
        createstring = "CREATE TABLE " & psp & qflag & "purchaseproposals" & qflag & " (" & _
               qflag & "id" & qflag & " SERIAL," & _
               qflag & "prid" & qflag & " bigint default NULL," & _
               qflag & "irid" & qflag & " bigint default NULL," & _
               qflag & "rfcid" & qflag & " bigint default NULL," & _
               qflag & "proposaldate" & qflag & " timestamp without time zone default NULL," & _
               qflag & "proposaldatefor" & qflag & " timestamp without time zone default NULL," & _
               qflag & "proposalby" & qflag & " varchar(255) default NULL," & _
               qflag & "purchasetype" & qflag & " varchar(255) default NULL," & _
               qflag & "servicename" & qflag & " varchar(255) default NULL," & _
               qflag & "systemname" & qflag & " varchar(255) default NULL," & _
               qflag & "unknown" & qflag & " smallint default NULL," & _
               qflag & "purchasedescription" & qflag & " text default NULL," & _
               qflag & "status" & qflag & " varchar(255) default NULL," & _
               qflag & "estvalue" & qflag & " numeric(10,2) default NULL,  PRIMARY KEY  (" & _
               qflag & "id" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)

        ' requestnotes keeps the sender and two addressee fields separately, with otherrecipients
        ' as unbounded text for any further addresses.
        createstring = "CREATE TABLE " & psp & qflag & "requestnotes" & qflag & " (" & _
               qflag & "id" & qflag & " SERIAL," & _
               qflag & "rfcid" & qflag & " bigint default NULL," & _
               qflag & "irid" & qflag & " bigint default NULL," & _
               qflag & "prid" & qflag & " bigint default NULL," & _
               qflag & "notedate" & qflag & " timestamp without time zone default NULL," & _
               qflag & "noteby" & qflag & " varchar(255) default NULL," & _
               qflag & "torequestinguser" & qflag & " varchar(255) default NULL," & _
               qflag & "torequestedforuser" & qflag & " varchar(255) default NULL," & _
               qflag & "otherrecipients" & qflag & " text default NULL," & _
               qflag & "message" & qflag & " text default NULL,  PRIMARY KEY  (" & _
                qflag & "id" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)

        ' dependencies uses d-prefixed columns for the dependent service, system or unknown item
        ' and bsystemname for a second system. documentedby is NOT NULL with an empty-string
        ' default, so it always has a value.
        createstring = "CREATE TABLE " & psp & qflag & "dependencies" & qflag & " (" & _
               qflag & "id" & qflag & " SERIAL," & _
               qflag & "rfcid" & qflag & " bigint default NULL," & _
               qflag & "irid" & qflag & " bigint default NULL," & _
               qflag & "prid" & qflag & " bigint default NULL," & _
               qflag & "documentedby" & qflag & " varchar(255) NOT NULL default ''," & _
               qflag & "documentdate" & qflag & " timestamp without time zone default NULL," & _
               qflag & "effectivedate" & qflag & " timestamp without time zone default NULL," & _
               qflag & "dservicename" & qflag & " varchar(255) default NULL," & _
               qflag & "dsystemname" & qflag & " varchar(255) default NULL," & _
               qflag & "dunknown" & qflag & " varchar(255) default NULL," & _
               qflag & "bsystemname" & qflag & " varchar(255) default NULL," & _
               qflag & "dependencydescription" & qflag & " text default NULL,  PRIMARY KEY  (" & _
               qflag & "id" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)


        ' purchaselinks follows the same shape as dependencies with p-prefixed columns, plus
        ' purchasetype, purchasedescription and a numeric(10,2) purchasevalue.
        createstring = "CREATE TABLE " & psp & qflag & "purchaselinks" & qflag & " (" & _
               qflag & "id" & qflag & " SERIAL," & _
               qflag & "rfcid" & qflag & " bigint default NULL," & _
               qflag & "irid" & qflag & " bigint default NULL," & _
               qflag & "prid" & qflag & " bigint default NULL," & _
               qflag & "documentedby" & qflag & " varchar(255) NOT NULL default ''," & _
               qflag & "documentdate" & qflag & " timestamp without time zone default NULL," & _
               qflag & "effectivedate" & qflag & " timestamp without time zone default NULL," & _
               qflag & "pservicename" & qflag & " varchar(255) default NULL," & _
               qflag & "psystemname" & qflag & " varchar(255) default NULL," & _
               qflag & "punknown" & qflag & " varchar(255) default NULL," & _
               qflag & "purchasetype" & qflag & " varchar(255) default NULL," & _
               qflag & "purchasedescription" & qflag & " text default NULL," & _
               qflag & "purchasevalue" & qflag & " numeric(10,2) default NULL,  PRIMARY KEY  (" & _
               qflag & "id" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)

        '//WSUS
        createstring = "CREATE TABLE " & psp & qflag & "wsus" & qflag & " (  " & _
           qflag & "TargetID" & qflag & " varchar(255) NOT NULL default '0',  " & _
           qflag & "ComputerID" & qflag & " text NOT NULL,  " & _
           qflag & "SID" & qflag & " varchar(255) default NULL,  " & _
           qflag & "LastSyncTime" & qflag & " timestamp without time zone default NULL,  " & _
           qflag & "LastReportedStatusTime" & qflag & " timestamp without time zone default NULL,  " & _
           qflag & "LastReportedRebootTime" & qflag & " timestamp without time zone default NULL,  " & _
           qflag & "IPAddress" & qflag & " varchar(40) default NULL,  " & _
           qflag & "FullDomainName" & qflag & " varchar(255) default NULL,  " & _
           qflag & "OSMajorVersion" & qflag & " varchar(255) default NULL,  " & _
           qflag & "OSMinorVersion" & qflag & " varchar(255) default NULL,  " & _
           qflag & "OSBuildNumber" & qflag & " varchar(255) default NULL,  " & _
           qflag & "OSServicePackMajorNumber" & qflag & " varchar(255) default NULL,  " & _
           qflag & "OSServicePackMinorNumber" & qflag & " varchar(255) default NULL,  " & _
           qflag & "OSLocale" & qflag & " varchar(10) default NULL,  " & _
           qflag & "ComputerMake" & qflag & " varchar(64) default NULL,  " & _
           qflag & "ComputerModel" & qflag & " varchar(64) default NULL,  " & _
           qflag & "BiosVersion" & qflag & " varchar(64) default NULL,  " & _
           qflag & "BiosName" & qflag & " varchar(64) default NULL,  " & _
           qflag & "BiosReleaseDate" & qflag & " timestamp without time zone default NULL,  " & _
           qflag & "ProcessorArchitecture" & qflag & " varchar(50) default NULL,  " & _
           qflag & "ClientGuid" & qflag & " varchar(255) default NULL,  " & _
           qflag & "RequestedTargetGroupName" & qflag & " text,  " & _
           qflag & "IsRegistered" & qflag & " varchar(255) NOT NULL default '0') "
        ' wsus has no primary key, so reloading data appends rows unless the loader clears the
        ' table first. Its mixed-case column names are folded to lower case because qflag is
        ' empty. The FQDNWSUS and LRSTWSUS indexes are created on it near the end.
        send_query(MyConnection, MyCommand, createstring)

        '//Alerts
        createstring = "CREATE TABLE " & psp & qflag & "staff" & qflag & " (  " & _
         qflag & "memberid" & qflag & " SERIAL,  " & _
         qflag & "firstname" & qflag & " varchar(45) NOT NULL default '',  " & _
         qflag & "lastname" & qflag & " varchar(45) NOT NULL default '',  " & _
         qflag & "email" & qflag & " varchar(45) NOT NULL default '',  " & _
         qflag & "username" & qflag & " varchar(45) NOT NULL default '',  " & _
         qflag & "password" & qflag & " varchar(255) default NULL,  " & _
         qflag & "admin" & qflag & " smallint default 0,  " & _
         qflag & "rights" & qflag & " bigint default 0,  PRIMARY KEY  (" & _
         qflag & "memberid" & qflag & "),  UNIQUE (firstname,lastname) ) "
        ' staff enforces UNIQUE (firstname, lastname), not a unique username. The administrator
        ' row inserted later collides with itself on a rerun, and send_query absorbs the
        ' duplicate-key error.
        send_query(MyConnection, MyCommand, createstring)


        createstring = "CREATE TABLE " & psp & qflag & "services" & qflag & " (  " & _
          qflag & "serviceid" & qflag & " SERIAL,  " & _
          qflag & "servicename" & qflag & " varchar(255) default NULL UNIQUE,  " & _
          qflag & "servicedescription" & qflag & " text default NULL,  PRIMARY KEY  (" & _
          qflag & "serviceid" & qflag & ")) "
        ' servicename is UNIQUE. The eleven seed rows below therefore go in once, and on a rerun
        ' each INSERT fails as a duplicate that send_query absorbs instead of adding copies.
        send_query(MyConnection, MyCommand, createstring)
        ' DEFAULT in the first position lets the SERIAL column draw the next serviceid, so the
        ' seed rows get ids in the order they are sent, starting from the sequence's current
        ' value.
        createstring = "INSERT INTO " & psp & qflag & "services" & qflag & " VALUES (DEFAULT,'Intranet','Corporate Intranet Site')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "services" & qflag & " VALUES (DEFAULT,'Internet','Corporate Internet Site')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "services" & qflag & " VALUES (DEFAULT,'CRM','Customer Relationship Management Application')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "services" & qflag & " VALUES (DEFAULT,'Desktops','Desktops and Peripherals')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "services" & qflag & " VALUES (DEFAULT,'File Services','File Storage on Servers')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "services" & qflag & " VALUES (DEFAULT,'Print Services','Printing Services and Network Printers')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "services" & qflag & " VALUES (DEFAULT,'Site Connectivity','Connections between Sites')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "services" & qflag & " VALUES (DEFAULT,'Remote Access','VPN, Dialup, Remote Access to Corporate Resources')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "services" & qflag & " VALUES (DEFAULT,'Backup and Restore','Backups and Restores')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "services" & qflag & " VALUES (DEFAULT,'Email Internal','Internal Email Communications, Mailboxes')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "services" & qflag & " VALUES (DEFAULT,'Email External','External Email Communications, Virus and SPAM Filtering')"
        send_query(MyConnection, MyCommand, createstring)
        ' purchasetypes is created here, but its seed rows are only sent after the notifications
        ' rows further down. That order works because only the table has to exist before the
        ' inserts.
        createstring = "CREATE TABLE " & psp & qflag & "purchasetypes" & qflag & " (  " & _
        qflag & "purchaseid" & qflag & " SERIAL,  " & _
        qflag & "purchasetype" & qflag & " varchar(255) default NULL UNIQUE,  " & _
        qflag & "purchasedescription" & qflag & " text default NULL,  PRIMARY KEY  (" & _
        qflag & "purchaseid" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)


        createstring = "CREATE TABLE " & psp & qflag & "settings" & qflag & " (  " & _
         qflag & "settingsid" & qflag & " SERIAL,  " & _
         qflag & "purpose" & qflag & " text default NULL,  " & _
         qflag & "setting" & qflag & " smallint default 0,  PRIMARY KEY  (" & _
         qflag & "settingsid" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)
        ' The single settings row is written with explicit settingsid 1, and its mgrapproval
        ' setting starts at 0. Explicit ids do not advance the SERIAL sequence, so a later insert
        ' using DEFAULT would also draw 1 and fail as a duplicate.
        createstring = "INSERT INTO " & psp & qflag & "settings" & qflag & " VALUES (1,'mgrapproval',0)"
        send_query(MyConnection, MyCommand, createstring)
        ' notifications holds purpose, subject and message templates. Its rows are inserted with
        ' fixed ids rather than DEFAULT, so each template keeps the same notificationid on every
        ' installation.
        createstring = "CREATE TABLE " & psp & qflag & "notifications" & qflag & " (  " & _
        qflag & "notificationid" & qflag & " SERIAL,  " & _
        qflag & "purpose" & qflag & " text default NULL,  " & _
        qflag & "subject" & qflag & " text default NULL,  " & _
        qflag & "message" & qflag & " text default NULL,  PRIMARY KEY  (" & _
        qflag & "notificationid" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)

        '// RFC
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (1,'RFC: Request has been approved','Your change request (RFC) has been accepted.','Your change request (RFC) with RFC ID %rfcid% has been reviewed and accepted by the IT department. IT has a message for your regarding this request:')"
        ' Ids are fixed by block: 1 to 7 for change requests, 8 to 14 for incident reports, 15 to
        ' 21 for purchase requests and 22 to 24 for note alerts. Messages contain tokens such as
        ' %rfcid%, %irid%, %prid% and %username% as literal text. On a rerun every insert collides
        ' on its id and is absorbed.
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (2,'RFC: Request has been rejected','Your change request (RFC) has been rejected.','Your change request (RFC) with RFC ID %rfcid% has been reviewed and rejected by the IT department. IT has provided the following reason for rejecting your request:')"
        send_query(MyConnection, MyCommand, createstring)


        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (3,'RFC: Proposal needs to be reviewed','A change proposal for an RFC needs to be reviewed by you.','A team member has requested that you review the proposal for the change request (RFC) with RFC ID %rfcid%. Please login to the IT Repository and evaluate the change proposal at your earliest convenience.')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (4,'RFC: Proposal has been created','A proposal for your change request (RFC) has been made.','Your change request (RFC) with RFC ID %rfcid% has been updated. A proposal has been created on how to perform the change and is now under review by the IT department. The purpose of this notification is to inform you that your RFC is being processed and has made progress towards being completed. Thank you for your patience.')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (5,'RFC: Request customers closes RFC','A change to meet the needs stated in your request (RFC) has been made.','Your change request (RFC) with RFC ID %rfcid% has been updated. A change has been made and the IT department is now waiting for you to confirm the success of the change. Please click on the below link and close the RFC if all needs have been met. Thank you.')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (6,'RFC: Confirm new request','Your change request (RFC) has been added.','Your change request (RFC) with RFC ID %rfcid% has been added and is now under review by the IT department. Thank you.')"
        send_query(MyConnection, MyCommand, createstring)
        ' Template 7 puts %username% in the subject rather than the message, so any substitution
        ' has to cover the subject text too.
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (7,'RFC: Request approval from manager','Please confirm a change request made by  %username%.','Please review the change request and either approve or reject the request by clicking on the below link. Please do this at your earliest convenience. Be aware that the change request can not be processed without your approval. Thank you.')"
        send_query(MyConnection, MyCommand, createstring)

        '//IR
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (8,'IR: Report has been accepted','Your incident report (IR) has been accepted.','Your incident report (IR) with IR ID %irid% has been reviewed and accepted by the IT department. IT has a message for your regarding this report:')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (9,'IR: Report has been rejected','Your incident report (IR) has been rejected.','Your incident report (IR) with IR ID %irid% has been reviewed and rejected by the IT department. IT has provided the following reason for rejecting your report:')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (10,'IR: Proposal has been created','A change proposal for your incident report (IR) has been made.','Your incident report (IR) with IR ID %irid% has been updated. A proposal has been created on how to perform a change that should provide a resolution for the reported incident and is now under review by the IT department. The purpose of this notification is to inform you that your incident report is being processed and has made progress towards providing a solution. Thank you for your patience.')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (11,'IR: Request customers closes IR','A change to resolve the issue described in your incident report (IR) has been made.','Your incident report (IR) with IR ID %irid% has been updated. A change has been made and the IT department is now waiting for you to confirm the success of the change. Please click on the below link and close the IR if the reported issue has been resolved. Thank you.')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (12,'IR: Confirm report has been received','Your incident report (IR) has been received.','Your incident report (IR) with IR ID %irid% has been received and documented by the IT department. Thank you.')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (13,'IR: Request review of change proposal','A change proposal for an IR needs to be reviewed by you.','A team member has requested that you review the proposal for the incident report (IR) with IR ID %irid%. Please login to the IT Repository and evaluate the change proposal at your earliest convenience. Thank you.')"
        send_query(MyConnection, MyCommand, createstring)
        ' Template 14 is the only one carrying %kblink% in its message. Its text refers to a
        ' second link beyond the placeholder, which the stored template itself does not contain.
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (14,'IR: Direct customer to knowledgebase article','Your incident report: This knowledgebase article should resolve the reported issue.','The following knowledgebase article should resolve the issue you have reported with your Incident Report (IR ID %irid%). You can access the knowledgebase article using this link. %kblink%. If the article has resolved the issue, please close your Incident Report using the second link further down. Thank you.')"
        send_query(MyConnection, MyCommand, createstring)

        '//PR
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (15,'PR: Request has been approved','Your purchase request (PR) has been accepted.','Your purchase request (PR) with PR ID %prid% has been reviewed and accepted by the IT department. IT has a message for your regarding this request:')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (16,'PR: Request has been rejected','Your purchase request (PR) has been rejected.','Your purchase request (PR) with PR ID %prid% has been reviewed and rejected by the IT department. IT has provided the following reason for rejecting your request:')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (17,'PR: Proposal needs to be reviewed','A purchase proposal for a PR needs to be reviewed by you.','A team member has requested that you review the proposal for the purchase request (PR) with PR ID %prid%. Please login to the IT Repository and evaluate the purchase proposal at your earliest convenience.')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (18,'PR: Proposal has been created','A proposal for your purchase request (PR) has been made.','Your purchase request (PR) with PR ID %prid% has been updated. A proposal has been created on how to perform the purchase and is now under review by the IT department. The purpose of this notification is to inform you that your PR is being processed and has made progress towards being completed. Thank you for your patience.')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (19,'PR: Request customers closes PR','A purchase to meet the needs stated in your request (PR) has been made.','Your purchase request (PR) with PR ID %prid% has been updated. A purchase has been made and the IT department is now waiting for you to confirm the success of the change. Please click on the below link and close the PR if all needs have been met. Thank you.')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (20,'PR: Confirm new request','Your purchase request (PR) has been added.','Your purchase request (PR) with PR ID %prid% has been added and is now under review by the IT department. Thank you.')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (21,'PR: Request approval from manager','Please confirm a purchase request made by  %username%.','Please review the purchase request and either approve or reject the request by clicking on the below link. Please do this at your earliest convenience. Be aware that the purchase request can not be processed without your approval. Thank you.')"
        send_query(MyConnection, MyCommand, createstring)
        '// Add Notes
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (22,'RFC: New notes added','New Notes have been added to your Change Request','Your IT team has added new notes to your Change Request with RFC ID %rfcid%. You can view them and reply using the below link. Thank you.')"
        ' The three note templates, ids 22 to 24, follow the same per-kind pattern, each naming
        ' only its own id token: %rfcid%, %irid% or %prid%.
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (23,'IR: New notes added','New Notes have been added to your Incident Report','Your IT team has added new notes to your Incident Report with IR ID %irid%. You can view them and reply using the below link. Thank you.')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "notifications" & qflag & " VALUES (24,'PR: New notes added','New Notes have been added to your Purchase Request','Your IT team has added new notes to your Purchase Request with PR ID %prid%. You can view them and reply using the below link. Thank you.')"
        send_query(MyConnection, MyCommand, createstring)
        ' The seven purchasetypes rows use DEFAULT ids. The UNIQUE purchasetype column turns a
        ' repeat run into absorbed duplicate errors rather than extra rows.
        createstring = "INSERT INTO " & psp & qflag & "purchasetypes" & qflag & " VALUES (DEFAULT,'Desktop','An additional desktop')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "purchasetypes" & qflag & " VALUES (DEFAULT,'Notebook','An additional notebook')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "purchasetypes" & qflag & " VALUES (DEFAULT,'Handheld PC','An additional handheld PC')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "purchasetypes" & qflag & " VALUES (DEFAULT,'LCD Display','A flat panel display')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "purchasetypes" & qflag & " VALUES (DEFAULT,'Printer','A local printer')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "purchasetypes" & qflag & " VALUES (DEFAULT,'Software','An additional software item')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & qflag & "purchasetypes" & qflag & " VALUES (DEFAULT,'Other','Something else and not listed')"
        send_query(MyConnection, MyCommand, createstring)

        ' owners keys on a generated ownerid, so the same displayname can occur more than once.
        ' manualadd defaults to 0, marking rows as not manually added unless the insert says
        ' otherwise.
        createstring = "CREATE TABLE " & psp & qflag & "owners" & qflag & " (  " & _
            qflag & "ownerid" & qflag & " SERIAL,  " & _
            qflag & "displayname" & qflag & " varchar(255) NOT NULL default '',  " & _
            qflag & "firstname" & qflag & " varchar(255) default NULL,  " & _
            qflag & "lastname" & qflag & " varchar(255) default NULL,  " & _
            qflag & "mail" & qflag & " varchar(255) default NULL,  " & _
            qflag & "manager" & qflag & " varchar(255) default NULL,  " & _
            qflag & "department" & qflag & " varchar(255) default NULL,  " & _
            qflag & "dateadded" & qflag & " timestamp without time zone default NULL,  " & _
            qflag & "manualadd" & qflag & " smallint default 0,  PRIMARY KEY  (" & _
             qflag & "ownerid" & qflag & "))"
        send_query(MyConnection, MyCommand, createstring)
        ' nss stores every field as varchar, including values like IP, TTL and TimeStamp, so any
        ' ordering or comparison on them is textual. For example, '9' sorts after '10'. ScanID is
        ' the only NOT NULL column, defaulting to the text '0'.
        createstring = "CREATE TABLE " & psp & qflag & "nss" & qflag & " (   " & _
            qflag & "BDC" & qflag & " varchar(255) default NULL,   " & _
            qflag & "Domain" & qflag & " varchar(255) default NULL,   " & _
            qflag & "HostName" & qflag & " varchar(255) default NULL,   " & _
            qflag & "Information" & qflag & " varchar(255) default NULL,   " & _
            qflag & "IP" & qflag & " varchar(255) default NULL,   " & _
            qflag & "IsWindows" & qflag & " varchar(255) default NULL,   " & _
            qflag & "Language" & qflag & " varchar(255) default NULL,   " & _
            qflag & "LanMan" & qflag & " varchar(255) default NULL,   " & _
            qflag & "MAC" & qflag & " varchar(255) default NULL,  " & _
            qflag & "MACVendor" & qflag & " varchar(255) default NULL,  " & _
            qflag & "Mask" & qflag & " varchar(255) default NULL,  " & _
            qflag & "NMB" & qflag & " varchar(255) default NULL,  " & _
            qflag & "OS" & qflag & " varchar(255) default NULL,  " & _
            qflag & "PDC" & qflag & " varchar(255) default NULL,  " & _
            qflag & "RealTTL" & qflag & " varchar(255) default NULL,  " & _
            qflag & "REG" & qflag & " varchar(255) default NULL,  " & _
            qflag & "RespondedToPing" & qflag & " varchar(255) default NULL,  " & _
            qflag & "ScanEnded" & qflag & " varchar(255) default NULL,  " & _
            qflag & "ScanID" & qflag & " varchar(255) NOT NULL default '0',  " & _
            qflag & "ScansID" & qflag & " varchar(255) default NULL,  " & _
            qflag & "SecAuditRetrieved" & qflag & " varchar(255) default NULL,  " & _
            qflag & "ServPack" & qflag & " varchar(50) default NULL,  " & _
            qflag & "SMB" & qflag & " varchar(255) default NULL,  " & _
            qflag & "SMBHostName" & qflag & " varchar(255) default NULL,  " & _
            qflag & "SNMP" & qflag & " varchar(255) default NULL,  " & _
            qflag & "TimeStamp" & qflag & " varchar(255) default NULL,  " & _
            qflag & "TTL" & qflag & " varchar(255) default NULL,  " & _
            qflag & "Usage" & qflag & " varchar(255) default NULL,  " & _
            qflag & "UserName" & qflag & " varchar(255) default NULL,  " & _
            qflag & "WMI" & qflag & " varchar(255) default NULL,  " & _
            qflag & "WWW" & qflag & " varchar(50) default NULL,  " & _
            qflag & "WWWKind" & qflag & " varchar(50) default NULL) "
        send_query(MyConnection, MyCommand, createstring)
        ' nss2 and nss3 are built with LIKE ... INCLUDING DEFAULTS, which copies nss's columns and
        ' defaults but not its indexes, so the ScansID and HostName indexes are added separately
        ' near the end. If nss failed to create, these report "does not exist", which send_query
        ' shows.
        createstring = "CREATE TABLE " & psp & qflag & "nss2 (like " & psp & qflag & "nss including defaults)"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE TABLE " & psp & qflag & "nss3 (like " & psp & qflag & "nss including defaults)"
        send_query(MyConnection, MyCommand, createstring)


        ' insightmanager has no primary key. Most numeric columns are bigint NOT NULL with a
        ' quoted '0' default that PostgreSQL casts, while discoveredName, durableName and wwName
        ' are NOT NULL text with no default, so every insert must supply them.
        createstring = "CREATE TABLE " & psp & qflag & "insightmanager" & qflag & " (  " & _
          qflag & "DeviceKey" & qflag & " bigint NOT NULL default '0',  " & _
          qflag & "Name" & qflag & " text,  " & _
          qflag & "GUID" & qflag & " varchar(128) NOT NULL default '',  " & _
          qflag & "Discovered" & qflag & " bigint NOT NULL default '0',  " & _
          qflag & "ProductSubType" & qflag & " varchar(32) NOT NULL default '',  " & _
          qflag & "OverallStatus" & qflag & " bigint NOT NULL default '0',  " & _
          qflag & "ProductType" & qflag & " bigint NOT NULL default '0',  " & _
          qflag & "ProductTypeStr" & qflag & " varchar(32) NOT NULL default '',  " & _
          qflag & "ProductName" & qflag & " varchar(100) NOT NULL default '', " & _
          qflag & "timestamp" & qflag & " bigint NOT NULL default '0',  " & _
          qflag & "LockFlags" & qflag & " bigint NOT NULL default '0',  " & _
          qflag & "fullDNSName" & qflag & " text,  " & _
          qflag & "MxGUID" & qflag & " varchar(32) default NULL,  " & _
          qflag & "discoveredName" & qflag & " text NOT NULL,  " & _
          qflag & "durableName" & qflag & " text NOT NULL,  " & _
          qflag & "wwName" & qflag & " text NOT NULL,  " & _
          qflag & "subType2" & qflag & " varchar(32) NOT NULL default '',  " & _
          qflag & "subType3" & qflag & " varchar(32) NOT NULL default '',  " & _
          qflag & "subType4" & qflag & " varchar(32) NOT NULL default '',  " & _
          qflag & "subType5" & qflag & " varchar(32) NOT NULL default '',  " & _
          qflag & "subType6" & qflag & " varchar(32) NOT NULL default '',  " & _
          qflag & "subType7" & qflag & " varchar(32) NOT NULL default '',  " & _
          qflag & "subType8" & qflag & " varchar(32) NOT NULL default '') "
        send_query(MyConnection, MyCommand, createstring)


        ' insight_disk_space keeps sizes and percentages as text or varchar. Computing with them
        ' requires casting, and a non-numeric value makes that cast fail at query time.
        createstring = "CREATE TABLE " & psp & qflag & "insight_disk_space" & qflag & " (  " & _
          qflag & "LogicalDisk_LUID" & qflag & " varchar(255) default '0',  " & _
          qflag & "NodeID" & qflag & " varchar(255) default '0',  " & _
          qflag & "SnapshotID" & qflag & " varchar(255) default '0',  " & _
          qflag & "DeviceID" & qflag & " varchar(64) default '',  " & _
          qflag & "CreationClassName" & qflag & " text,  " & _
          qflag & "SystemCreationClassName" & qflag & " text,  " & _
          qflag & "SystemName" & qflag & " text,  " & _
          qflag & "Win32_FreeSpace" & qflag & " varchar(255) default NULL,  " & _
          qflag & "Win32_Size" & qflag & " varchar(255) default NULL,  " & _
          qflag & "Description" & qflag & " text,  " & _
          qflag & "R_SizeMB" & qflag & " text,  " & _
          qflag & "R_UsedMB" & qflag & " text,  " & _
          qflag & "R_UsedPercent" & qflag & " text,  " & _
          qflag & "dc_SpaceUsed" & qflag & " varchar(255) default NULL,  " & _
          qflag & "dc_PercentSpaceUsed" & qflag & " varchar(255) default NULL,  " & _
          qflag & "BlockSize" & qflag & " varchar(255) default NULL,  " & _
          qflag & "NumberOfBlocks" & qflag & " varchar(255) default NULL) "
        send_query(MyConnection, MyCommand, createstring)

        ' insight2_disk_space copies the columns and defaults of insight_disk_space through LIKE,
        ' so the source table must already exist. Any change to the source layout carries over
        ' only to tables created afterwards.
        createstring = "CREATE TABLE " & psp & qflag & "insight2_disk_space (like " & psp & qflag & "insight_disk_space including defaults)"
        send_query(MyConnection, MyCommand, createstring)
        ' disk_space_history_im appends one row per check with free and total space as bigint.
        ' checkdate is NOT NULL with no default, so the inserting code must supply it.
        createstring = "CREATE TABLE " & psp & qflag & "disk_space_history_im" & qflag & " (  " & _
          qflag & "name" & qflag & " varchar(255) default NULL,  " & _
          qflag & "checkdate" & qflag & " timestamp without time zone NOT NULL,  " & _
          qflag & "free_space" & qflag & " bigint default '0',  " & _
          qflag & "total_space" & qflag & " bigint default NULL,  " & _
          qflag & "drivename" & qflag & " varchar(255) default NULL)"
        send_query(MyConnection, MyCommand, createstring)
        ' disk_stats_im holds one summary row per name and drivename pair, since those two form
        ' the primary key and are therefore non-null despite their default NULL. disk_stats_fact
        ' and disk_stats_nsm repeat this exact layout.
        createstring = "CREATE TABLE " & psp & qflag & "disk_stats_im" & qflag & " (  " & _
          qflag & "name" & qflag & " varchar(255) default NULL,  " & _
          qflag & "drivename" & qflag & " varchar(255) default NULL,  " & _
          qflag & "max_free_space" & qflag & " bigint default 0,  " & _
          qflag & "max_checkdate" & qflag & " timestamp without time zone NOT NULL,  " & _
          qflag & "cur_free_space" & qflag & " bigint default 0,  " & _
          qflag & "cur_checkdate" & qflag & " timestamp without time zone NOT NULL,  " & _
          qflag & "datediff" & qflag & " bigint default 0,  " & _
          qflag & "dailygrowth" & qflag & " bigint default 0,  " & _
          qflag & "daysleft" & qflag & " bigint default 0,PRIMARY KEY (name,drivename))"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE TABLE " & psp & qflag & "disk_stats_fact" & qflag & " (  " & _
          qflag & "name" & qflag & " varchar(255) default NULL,  " & _
          qflag & "drivename" & qflag & " varchar(255) default NULL,  " & _
          qflag & "max_free_space" & qflag & " bigint default 0,  " & _
          qflag & "max_checkdate" & qflag & " timestamp without time zone NOT NULL,  " & _
          qflag & "cur_free_space" & qflag & " bigint default 0,  " & _
          qflag & "cur_checkdate" & qflag & " timestamp without time zone NOT NULL,  " & _
          qflag & "datediff" & qflag & " bigint default 0,  " & _
          qflag & "dailygrowth" & qflag & " bigint default 0,  " & _
          qflag & "daysleft" & qflag & " bigint default 0,PRIMARY KEY (name,drivename))"
        send_query(MyConnection, MyCommand, createstring)

        ' disk_thresholds also keys on name and drivename, giving each drive at most one monitored
        ' flag and spacelimit. Both start at 0 when not supplied.
        createstring = "CREATE TABLE " & psp & qflag & "disk_thresholds" & qflag & " (  " & _
         qflag & "name" & qflag & " varchar(255) default NULL,  " & _
         qflag & "drivename" & qflag & " varchar(255) default NULL,  " & _
         qflag & "monitored" & qflag & " smallint default 0,  " & _
         qflag & "spacelimit" & qflag & " bigint default 0,PRIMARY KEY (name,drivename))"
        send_query(MyConnection, MyCommand, createstring)

        ' iphistory has no key and appends a row per observation, while machistory keys on
        ' systemname plus macaddress so each pairing is stored once and updated through discovered
        ' and lastseen.
        createstring = "CREATE TABLE " & psp & qflag & "iphistory" & qflag & " (  " & _
           qflag & "systemname" & qflag & " text default NULL,  " & _
           qflag & "ipaddress" & qflag & " text default NULL,  " & _
           qflag & "checkdate" & qflag & " timestamp without time zone)"
        send_query(MyConnection, MyCommand, createstring)


        createstring = "CREATE TABLE " & psp & qflag & "machistory" & qflag & " (  " & _
           qflag & "systemname" & qflag & " text default NULL,  " & _
           qflag & "macaddress" & qflag & " text default NULL,  " & _
           qflag & "discovered" & qflag & " timestamp without time zone,  " & _
           qflag & "lastseen" & qflag & " timestamp without time zone,primary key (systemname,macaddress))"
        send_query(MyConnection, MyCommand, createstring)
        ' service_stats keeps one current status per systemname and servicename pair because of
        ' its composite key. service_monitor uses the same pair as its key to list which services
        ' are watched.
        createstring = "CREATE TABLE " & psp & qflag & "service_stats" & qflag & " (  " & _
        qflag & "systemname" & qflag & " varchar(255) default NULL,  " & _
          qflag & "servicename" & qflag & " text default NULL,  " & _
          qflag & "servicestatus" & qflag & " text default NULL,  " & _
          qflag & "checkdate" & qflag & " timestamp without time zone NOT NULL,PRIMARY KEY (systemname,servicename))"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE TABLE " & psp & qflag & "service_monitor" & qflag & " (  " & _
         qflag & "systemname" & qflag & " varchar(255) default NULL,  " & _
         qflag & "servicename" & qflag & " text default NULL,PRIMARY KEY (systemname,servicename))"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE TABLE " & psp & qflag & "disk_stats_nsm" & qflag & " (  " & _
          qflag & "name" & qflag & " varchar(255) default NULL,  " & _
          qflag & "drivename" & qflag & " varchar(255) default NULL,  " & _
          qflag & "max_free_space" & qflag & " bigint default 0,  " & _
          qflag & "max_checkdate" & qflag & " timestamp without time zone NOT NULL,  " & _
          qflag & "cur_free_space" & qflag & " bigint default 0,  " & _
          qflag & "cur_checkdate" & qflag & " timestamp without time zone NOT NULL,  " & _
          qflag & "datediff" & qflag & " bigint default 0,  " & _
          qflag & "dailygrowth" & qflag & " bigint default 0,  " & _
          qflag & "daysleft" & qflag & " bigint default 0,PRIMARY KEY (name,drivename))"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE INDEX cshim on " & psp & qflag & "disk_space_history_im" & qflag & " (name(255))"
        send_query(MyConnection, MyCommand, createstring)

        ' cd1 indexes checkdate so range scans over the history can avoid reading the whole table.
        createstring = "CREATE INDEX cd1 on " & psp & qflag & "disk_space_history_im" & qflag & " (checkdate)"
        send_query(MyConnection, MyCommand, createstring)

        ' disk_space_history has the same columns as disk_space_history_im. Its checkdate index
        ' gets its own name, cd2, because PostgreSQL index names share one namespace per schema
        ' with tables and other indexes.
        createstring = "CREATE TABLE " & psp & qflag & "disk_space_history" & qflag & " (  " & _
              qflag & "name" & qflag & " varchar(255) default NULL,  " & _
              qflag & "checkdate" & qflag & " timestamp without time zone NOT NULL,  " & _
              qflag & "free_space" & qflag & " bigint default '0',  " & _
              qflag & "total_space" & qflag & " bigint default NULL,  " & _
              qflag & "drivename" & qflag & " varchar(255) default NULL)"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE INDEX cshim on " & psp & qflag & "disk_space_history" & qflag & " (name(255))"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE INDEX cd2 on " & psp & qflag & "disk_space_history" & qflag & " (checkdate)"
        send_query(MyConnection, MyCommand, createstring)


        ' ad_users gives most attributes fixed varchar widths, e.g. uSNChanged is varchar(8) and
        ' homeDrive char(2). PostgreSQL rejects longer values with an error instead of truncating,
        ' so a nine-character uSNChanged makes that row's insert fail. Unbounded attributes such
        ' as proxyAddresses use text.
        createstring = "CREATE TABLE " & psp & qflag & "ad_users" & qflag & " (  " & _
           qflag & "DN" & qflag & " text default NULL,  " & _
           qflag & "homeMDB" & qflag & " varchar(255) default NULL,  " & _
           qflag & "accountExpires" & qflag & " varchar(19) default NULL,  " & _
           qflag & "codePage" & qflag & " char(1) default NULL,  " & _
           qflag & "cn" & qflag & " varchar(51) default NULL,  " & _
           qflag & "countryCode" & qflag & " char(3) default NULL,  " & _
           qflag & "displayName" & qflag & " varchar(51) default NULL,  " & _
           qflag & "dSCorePropagationData" & qflag & " varchar(89) default NULL,  " & _
           qflag & "mail" & qflag & " varchar(255) default NULL,  " & _
           qflag & "instanceType" & qflag & " char(1) default NULL,  " & _
           qflag & "legacyExchangeDN" & qflag & " varchar(255) default NULL,  " & _
           qflag & "distinguishedName" & qflag & " varchar(255) default NULL,  " & _
           qflag & "objectCategory" & qflag & " varchar(58) default NULL,  " & _
           qflag & "objectClass" & qflag & " varchar(8) default NULL,  " & _
           qflag & "proxyAddresses" & qflag & " text,  " & _
           qflag & "name" & qflag & " varchar(255) default NULL,  " & _
           qflag & "sAMAccountName" & qflag & " varchar(255) default NULL,  " & _
           qflag & "systemFlags" & qflag & " varchar(10) default NULL,  " & _
           qflag & "textEncodedORAddress" & qflag & " varchar(78) default NULL,  " & _
           qflag & "userAccountControl" & qflag & " varchar(6) default NULL,  " & _
           qflag & "uSNChanged" & qflag & " varchar(8) default NULL,  " & _
           qflag & "uSNCreated" & qflag & " varchar(8) default NULL,  " & _
           qflag & "whenChanged" & qflag & " varchar(255) default NULL,  " & _
           qflag & "whenCreated" & qflag & " varchar(255) default NULL,  " & _
           qflag & "mailNickname" & qflag & " varchar(51) default NULL,  " & _
           qflag & "msExchUserAccountControl" & qflag & " char(1) default NULL,  " & _
           qflag & "msExchALObjectVersion" & qflag & " varchar(4) default NULL,  " & _
           qflag & "deliveryMechanism" & qflag & " char(1) default NULL,  " & _
           qflag & "msExchHideFromAddressLists" & qflag & " varchar(5) default NULL,  " & _
           qflag & "homeMTA" & qflag & " varchar(255) default NULL,  " & _
           qflag & "msExchHomeServerName" & qflag & " varchar(68) default NULL,  " & _
           qflag & "msExchMailboxGuid" & qflag & " varchar(35) default NULL,  " & _
           qflag & "msExchMailboxSecurityDescriptor" & qflag & " text,  " & _
           qflag & "msExchMasterAccountSid" & qflag & " varchar(59) default NULL,  " & _
           qflag & "msExchPoliciesIncluded" & qflag & " varchar(155) default NULL,  " & _
           qflag & "givenName" & qflag & " varchar(255) default NULL,  " & _
           qflag & "userPrincipalName" & qflag & " varchar(255) default NULL,  " & _
           qflag & "adminCount" & qflag & " char(1) default NULL,  " & _
           qflag & "logonHours" & qflag & " varchar(45) default NULL,  " & _
           qflag & "scriptPath" & qflag & " varchar(12) default NULL,  " & _
           qflag & "msExchADCGlobalNames" & qflag & " text,  " & _
           qflag & "autoReplyMessage" & qflag & " varchar(10) default NULL,  " & _
           qflag & "dLMemDefault" & qflag & " char(1) default NULL,  " & _
           qflag & "extensionAttribute10" & qflag & " varchar(56) default NULL,  " & _
           qflag & "mAPIRecipient" & qflag & " varchar(5) default NULL,  " & _
           qflag & "mDBUseDefaults" & qflag & " varchar(5) default NULL,  " & _
           qflag & "replicatedObjectVersion" & qflag & " char(3) default NULL,  " & _
           qflag & "replicationSignature" & qflag & " varchar(35) default NULL,  " & _
           qflag & "securityProtocol" & qflag & " varchar(11) default NULL,  " & _
           qflag & "manager" & qflag & " varchar(255) default NULL,  " & _
           qflag & "streetAddress" & qflag & " varchar(255) default NULL,  " & _
           qflag & "info" & qflag & " varchar(255) default NULL,  " & _
           qflag & "company" & qflag & " varchar(255) default NULL,  " & _
           qflag & "c" & qflag & " char(3) default NULL,  " & _
           qflag & "department" & qflag & " varchar(255) default NULL,  " & _
           qflag & "description" & qflag & " varchar(255) default NULL,  " & _
           qflag & "facsimileTelephoneNumber" & qflag & " varchar(255) default NULL,  " & _
           qflag & "l" & qflag & " varchar(255) default NULL,  " & _
           qflag & "lockoutTime" & qflag & " varchar(18) default NULL,  " & _
           qflag & "msNPAllowDialin" & qflag & " varchar(5) default NULL,  " & _
           qflag & "mobile" & qflag & " varchar(39) default NULL,  " & _
           qflag & "physicalDeliveryOfficeName" & qflag & " varchar(49) default NULL,  " & _
           qflag & "postalCode" & qflag & " varchar(8) default NULL,  " & _
           qflag & "showInAddressBook" & qflag & " text,  " & _
           qflag & "st" & qflag & " varchar(255) default NULL,  " & _
           qflag & "sn" & qflag & " varchar(255) default NULL,  " & _
           qflag & "telephoneNumber" & qflag & " varchar(255) default NULL,  " & _
           qflag & "co" & qflag & " varchar(255) default NULL,  " & _
           qflag & "title" & qflag & " varchar(55) default NULL,  " & _
           qflag & "userParameters" & qflag & " text,  " & _
           qflag & "deliverAndRedirect" & qflag & " varchar(5) default NULL,  " & _
           qflag & "protocolSettings" & qflag & " text,  " & _
           qflag & "msRTCSIP_IsMaster" & qflag & " varchar(4) default NULL,  " & _
           qflag & "msRTCSIP_PrimaryHomeServer" & qflag & " varchar(99) default NULL,  " & _
           qflag & "msRTCSIP_PrimaryUserAddress" & qflag & " varchar(40) default NULL,  " & _
           qflag & "msRTCSIP_UserEnabled" & qflag & " varchar(5) default NULL,  " & _
           qflag & "garbageCollPeriod" & qflag & " char(1) default NULL,  " & _
           qflag & "deletedItemFlags" & qflag & " char(1) default NULL,  " & _
           qflag & "mSMQDigests" & qflag & " text default NULL,  " & _
           qflag & "mSMQSignCertificates" & qflag & " text,  " & _
           qflag & "publicDelegates" & qflag & " text,  " & _
           qflag & "initials" & qflag & " varchar(6) default NULL,  " & _
           qflag & "displayNamePrintable" & qflag & " varchar(12) default NULL,  " & _
           qflag & "ipPhone" & qflag & " varchar(255) default NULL,  " & _
           qflag & "wWWHomePage" & qflag & " varchar(54) default NULL,  " & _
           qflag & "msRADIUSCallbackNumber" & qflag & " varchar(5) default NULL,  " & _
           qflag & "msRADIUSServiceType" & qflag & " char(1) default NULL,  " & _
           qflag & "proxiedObjectName" & qflag & " varchar(181) default NULL,  " & _
           qflag & "sIDHistory" & qflag & " varchar(59) default NULL,  " & _
           qflag & "msExchPoliciesExcluded" & qflag & " varchar(38) default NULL,  " & _
           qflag & "homePhone" & qflag & " varchar(255) default NULL,  " & _
           qflag & "msExchUnmergedAttsPt" & qflag & " text,  " & _
           qflag & "internetEncoding" & qflag & " varchar(7) default NULL,  " & _
           qflag & "targetAddress" & qflag & " varchar(255) default NULL,  " & _
           qflag & "pager" & qflag & " varchar(14) default NULL,  " & _
           qflag & "homeDirectory" & qflag & " varchar(39) default NULL,  " & _
           qflag & "homeDrive" & qflag & " char(2) default NULL,  " & _
           qflag & "otherTelephone" & qflag & " varchar(255) default NULL,  " & _
           qflag & "msExchRequireAuthToSendTo" & qflag & " varchar(5) default NULL,  " & _
           qflag & "msRASSavedFramedRoute" & qflag & " varchar(44) default NULL,  " & _
           qflag & "otherHomePhone" & qflag & " char(1) default NULL,  " & _
           qflag & "msExchAssistantName" & qflag & " varchar(11) default NULL,  " & _
           qflag & "telephoneAssistant" & qflag & " char(1) default NULL,  " & _
           qflag & "extensionAttribute1" & qflag & " char(1) default NULL,  " & _
           qflag & "extensionAttribute2" & qflag & " char(1) default NULL,  " & _
           qflag & "extensionAttribute3" & qflag & " char(1) default NULL,  " & _
           qflag & "extensionAttribute4" & qflag & " char(1) default NULL,  " & _
           qflag & "extensionAttribute5" & qflag & " char(1) default NULL,  " & _
           qflag & "extensionAttribute6" & qflag & " char(1) default NULL,  " & _
           qflag & "extensionAttribute7" & qflag & " char(1) default NULL,  " & _
           qflag & "extensionAttribute8" & qflag & " char(1) default NULL,  " & _
           qflag & "extensionAttribute9" & qflag & " char(1) default NULL,  " & _
           qflag & "servicePrincipalName" & qflag & " text,  " & _
           qflag & "authOrig" & qflag & " varchar(107) default NULL,  " & _
           qflag & "primaryGroupID" & qflag & " varchar(4) default NULL,  " & _
           qflag & "msExchPreviousAccountSid" & qflag & " varchar(59) default NULL,  " & _
           qflag & "dLMemSubmitPerms" & qflag & " varchar(255) default NULL,  " & _
           qflag & "dNSHostName" & qflag & " varchar(255) default NULL,  " & _
           qflag & "localPolicyFlags" & qflag & " char(1) default NULL,  " & _
           qflag & "operatingSystem" & qflag & " varchar(25) default NULL,  " & _
           qflag & "operatingSystemServicePack" & qflag & " varchar(14) default NULL,  " & _
           qflag & "operatingSystemVersion" & qflag & " varchar(10) default NULL,  " & _
           qflag & "rIDSetReferences" & qflag & " varchar(199) default NULL,  " & _
           qflag & "userCertificate" & qflag & " text,  " & _
           qflag & "managedBy" & qflag & " varchar(111) default NULL,  " & _
           qflag & "location" & qflag & " varchar(28) default NULL,  " & _
           qflag & "mS_DS_CreatorSID" & qflag & " varchar(59) default NULL,  " & _
           qflag & "netbootGUID" & qflag & " varchar(35) default NULL,  " & _
           qflag & "netbootInitialization" & qflag & " varchar(60) default NULL,  " & _
           qflag & "comment" & qflag & " varchar(255) default NULL,  " & _
           qflag & "altRecipient" & qflag & " varchar(139) default NULL,  " & _
           qflag & "unmergedAtts" & qflag & " text) "
        send_query(MyConnection, MyCommand, createstring)
        ' emailaddresses keys on emailaddress, so each address is stored once and must be
        ' non-null, while its id is a plain SERIAL without a key. emailaddressesdup has the same
        ' columns keyed on id instead, so repeated addresses can sit there side by side.
        createstring = "CREATE TABLE " & psp & qflag & "emailaddresses" & qflag & " (  " & _
           qflag & "id" & qflag & " serial,  " & _
           qflag & "discovered" & qflag & " timestamp without time zone default NULL,  " & _
           qflag & "confirmedby" & qflag & " text default NULL,  " & _
           qflag & "confirmed" & qflag & " timestamp without time zone default NULL,  " & _
           qflag & "owner" & qflag & " text default NULL,  " & _
           qflag & "objectClass" & qflag & " text default NULL,  " & _
           qflag & "dn" & qflag & " text default NULL,  " & _
           qflag & "cn" & qflag & " text default NULL,  " & _
           qflag & "displayName" & qflag & " text default NULL,  " & _
           qflag & "distinguishedName" & qflag & " text default NULL,  " & _
           qflag & "msExchHideFromAddressLists" & qflag & " varchar(5) default NULL,  " & _
           qflag & "givenName" & qflag & " text default NULL,  " & _
           qflag & "sn" & qflag & " text default NULL,  " & _
           qflag & "folderpathname" & qflag & " text default NULL,  " & _
           qflag & "emailaddress" & qflag & " text default NULL,primary key (emailaddress))"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE TABLE " & psp & qflag & "emailaddressesdup" & qflag & " (  " & _
           qflag & "id" & qflag & " serial,  " & _
           qflag & "discovered" & qflag & " timestamp without time zone default NULL,  " & _
           qflag & "confirmedby" & qflag & " text default NULL,  " & _
           qflag & "confirmed" & qflag & " timestamp without time zone default NULL,  " & _
           qflag & "owner" & qflag & " text default NULL,  " & _
           qflag & "objectClass" & qflag & " text default NULL,  " & _
           qflag & "dn" & qflag & " text default NULL,  " & _
           qflag & "cn" & qflag & " text default NULL,  " & _
           qflag & "displayName" & qflag & " text default NULL,  " & _
           qflag & "distinguishedName" & qflag & " text default NULL,  " & _
           qflag & "msExchHideFromAddressLists" & qflag & " varchar(5) default NULL,  " & _
           qflag & "givenName" & qflag & " text default NULL,  " & _
           qflag & "sn" & qflag & " text default NULL,  " & _
           qflag & "folderpathname" & qflag & " text default NULL,  " & _
           qflag & "emailaddress" & qflag & " text default NULL,primary key (id))"
        send_query(MyConnection, MyCommand, createstring)
        ' emailaddresses2 repeats a subset of the emailaddresses columns with a 2 suffix on every
        ' name. A join between the two tables therefore needs no aliases to tell same-named
        ' columns apart.
        createstring = "CREATE TABLE " & psp & qflag & "emailaddresses2" & qflag & " (  " & _
           qflag & "id2" & qflag & " serial,  " & _
           qflag & "objectClass2" & qflag & " text default NULL,  " & _
           qflag & "dn2" & qflag & " text default NULL,  " & _
           qflag & "cn2" & qflag & " text default NULL,  " & _
           qflag & "displayName2" & qflag & " text default NULL,  " & _
           qflag & "distinguishedName2" & qflag & " text default NULL,  " & _
           qflag & "msExchHideFromAddressLists2" & qflag & " varchar(5) default NULL,  " & _
           qflag & "givenName2" & qflag & " text default NULL,  " & _
           qflag & "sn2" & qflag & " text default NULL,  " & _
           qflag & "folderpathname2" & qflag & " text default NULL,  " & _
           qflag & "emailaddress2" & qflag & " text default NULL,primary key (id2))"
        send_query(MyConnection, MyCommand, createstring)

        ' ad_logons keys on objectGUID, giving one row per object. ad_logons2 below uses the same
        ' suffix-2 naming as emailaddresses2 for the same reason.
        createstring = "CREATE TABLE " & psp & qflag & "ad_logons" & qflag & " (  " & _
           qflag & "id" & qflag & " serial,  " & _
           qflag & "objectGUID" & qflag & " text default NULL,  " & _
           qflag & "dn" & qflag & " text default NULL,  " & _
           qflag & "cn" & qflag & " text default NULL,  " & _
           qflag & "displayName" & qflag & " text default NULL,  " & _
           qflag & "distinguishedName" & qflag & " text default NULL,  " & _
           qflag & "givenName" & qflag & " text default NULL,  " & _
           qflag & "sn" & qflag & " text default NULL,  " & _
           qflag & "LastLogon" & qflag & " timestamp without time zone default NULL,  " & _
           qflag & "LogonServer" & qflag & " text default NULL,  " & _
           qflag & "LastLogoff" & qflag & " timestamp without time zone default NULL,  " & _
           qflag & "LogoffServer" & qflag & " text default NULL,PRIMARY KEY (objectGUID))"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE TABLE " & psp & qflag & "ad_logons2" & qflag & " (  " & _
           qflag & "id2" & qflag & " serial,  " & _
           qflag & "objectGUID2" & qflag & " text default NULL,  " & _
           qflag & "dn2" & qflag & " text default NULL,  " & _
           qflag & "cn2" & qflag & " text default NULL,  " & _
           qflag & "displayName2" & qflag & " text default NULL,  " & _
           qflag & "distinguishedName2" & qflag & " text default NULL,  " & _
           qflag & "givenName2" & qflag & " text default NULL,  " & _
           qflag & "sn2" & qflag & " text default NULL,  " & _
           qflag & "LastLogon2" & qflag & " timestamp without time zone default NULL,  " & _
           qflag & "LogonServer2" & qflag & " text default NULL,  " & _
           qflag & "LastLogoff2" & qflag & " timestamp without time zone default NULL,  " & _
           qflag & "LogoffServer2" & qflag & " text default NULL,PRIMARY KEY (objectGUID2))"
        send_query(MyConnection, MyCommand, createstring)
        ' ad_computers caps cn and name at 15 characters and dNSHostName at 46. A longer value
        ' fails the insert with a value-too-long error. objectGUID here is varchar(255), while
        ' ad_logons stores it as text.
        createstring = "CREATE TABLE " & psp & qflag & "ad_computers" & qflag & " (  " & _
          qflag & "DN" & qflag & " text default NULL,  " & _
          qflag & "accountExpires" & qflag & " varchar(19) default NULL,  " & _
          qflag & "codePage" & qflag & " char(1) default NULL,  " & _
          qflag & "cn" & qflag & " varchar(15) default NULL,  " & _
          qflag & "countryCode" & qflag & " char(1) default NULL,  " & _
          qflag & "displayName" & qflag & " varchar(255) default NULL,  " & _
          qflag & "dNSHostName" & qflag & " varchar(46) default NULL,  " & _
          qflag & "dSCorePropagationData" & qflag & " varchar(89) default NULL,  " & _
          qflag & "instanceType" & qflag & " char(1) default NULL,  " & _
          qflag & "localPolicyFlags" & qflag & " char(1) default NULL,  " & _
          qflag & "distinguishedName" & qflag & " varchar(94) default NULL,  " & _
          qflag & "objectCategory" & qflag & " varchar(58) default NULL,  " & _
          qflag & "objectClass" & qflag & " varchar(8) default NULL,  " & _
          qflag & "operatingSystem" & qflag & " varchar(255) default NULL,  " & _
          qflag & "operatingSystemServicePack" & qflag & " varchar(14) default NULL,  " & _
          qflag & "operatingSystemVersion" & qflag & " varchar(10) default NULL,  " & _
          qflag & "primaryGroupID" & qflag & " char(3) default NULL,  " & _
          qflag & "name" & qflag & " varchar(15) default NULL,  " & _
          qflag & "rIDSetReferences" & qflag & " varchar(199) default NULL,  " & _
          qflag & "sAMAccountName" & qflag & " varchar(255) default NULL,  " & _
          qflag & "servicePrincipalName" & qflag & " text,  " & _
          qflag & "userAccountControl" & qflag & " varchar(6) default NULL,  " & _
          qflag & "uSNChanged" & qflag & " varchar(8) default NULL,  " & _
          qflag & "uSNCreated" & qflag & " varchar(8) default NULL,  " & _
          qflag & "objectGUID" & qflag & " varchar(255) default NULL,  " & _
          qflag & "whenChanged" & qflag & " varchar(255) default NULL,  " & _
          qflag & "whenCreated" & qflag & " varchar(255) default NULL,  " & _
          qflag & "userCertificate" & qflag & " text,  " & _
          qflag & "managedBy" & qflag & " varchar(111) default NULL,  " & _
          qflag & "adminCount" & qflag & " char(1) default NULL,  " & _
          qflag & "location" & qflag & " varchar(28) default NULL,  " & _
          qflag & "description" & qflag & " varchar(39) default NULL,  " & _
          qflag & "mS_DS_CreatorSID" & qflag & " varchar(59) default NULL,  " & _
          qflag & "netbootGUID" & qflag & " varchar(35) default NULL,  " & _
          qflag & "netbootInitialization" & qflag & " varchar(60) default NULL,  " & _
          qflag & "logonHours" & qflag & " varchar(45) default NULL) "

        send_query(MyConnection, MyCommand, createstring)

        '//NSM
        createstring = "CREATE TABLE " & psp & qflag & "nsm_disk" & qflag & " (  " & _
            qflag & "CHECKID" & qflag & " bigint default NULL,  " & _
            qflag & "DATETIME" & qflag & " timestamp without time zone default NULL,  " & _
            qflag & "EXPLANATION" & qflag & " text,  " & _
            qflag & "CHECKNAME" & qflag & " varchar(255) default NULL,  " & _
            qflag & "drivename" & qflag & " varchar(255) default NULL,  " & _
            qflag & "current_space" & qflag & " double precision default NULL,  " & _
            qflag & "total_space" & qflag & " bigint default NULL,  " & _
            qflag & "dayonly" & qflag & " varchar(10) default NULL) "
        ' nsm_disk stores current_space as double precision but total_space as bigint, so mixing
        ' them in arithmetic yields a double. dayonly is a varchar(10) day key that the indexes
        ' below let queries group or filter on.
        send_query(MyConnection, MyCommand, createstring)
        ' These four indexes cover CHECKNAME, current_space, dayonly and drivename. The names are
        ' quoted with qflag like the rest, which, being empty, leaves them folded to lower case.
        createstring = "CREATE INDEX chkname on " & psp & qflag & "nsm_disk" & qflag & " (" & qflag & "CHECKNAME" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX cs1 on " & psp & qflag & "nsm_disk" & qflag & " (" & qflag & "current_space" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX cs2 on " & psp & qflag & "nsm_disk" & qflag & " (" & qflag & "dayonly" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX cs3 on " & psp & qflag & "nsm_disk" & qflag & " (" & qflag & "drivename" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)

        ' The copy is made with LIKE ... INCLUDING DEFAULTS, which copies columns and defaults but
        ' not indexes, so each index is recreated here. The _2 and _3 suffixes are needed because
        ' index names must be unique within the schema.
        createstring = "CREATE TABLE " & psp & "nsm2_disk (like " & psp & "nsm_disk including defaults)"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX chkname_2 on " & psp & qflag & "nsm2_disk" & qflag & " (" & qflag & "CHECKNAME" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX cs1_2 on " & psp & qflag & "nsm2_disk" & qflag & " (" & qflag & "current_space" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX cs2_2 on " & psp & qflag & "nsm2_disk" & qflag & " (" & qflag & "dayonly" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX cs3_2 on " & psp & qflag & "nsm2_disk" & qflag & " (" & qflag & "drivename" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        ' nsm3_disk repeats the nsm2_disk procedure with _3 index names. It has to run after
        ' nsm_disk exists, or both the LIKE and the index statements report "does not exist".
        createstring = "CREATE TABLE " & psp & "nsm3_disk (like " & psp & "nsm_disk including defaults)"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE INDEX chkname_3 on " & psp & qflag & "nsm3_disk" & qflag & " (" & qflag & "CHECKNAME" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX cs1_3 on " & psp & qflag & "nsm3_disk" & qflag & " (" & qflag & "current_space" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX cs2_3 on " & psp & qflag & "nsm3_disk" & qflag & " (" & qflag & "dayonly" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX cs3_3 on " & psp & qflag & "nsm3_disk" & qflag & " (" & qflag & "drivename" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE TABLE " & psp & qflag & "nsm_disk_space" & qflag & " (  " & _
        qflag & "CHECKID" & qflag & " bigint default NULL,  " & _
        qflag & "DATETIME" & qflag & " timestamp without time zone default NULL,  " & _
        qflag & "EXPLANATION" & qflag & " text,  " & _
        qflag & "CHECKNAME" & qflag & " varchar(255) default NULL) "
        ' nsm_disk_space keeps just the raw check columns. Its two copies are made with LIKE and
        ' get no indexes.
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE TABLE " & psp & "nsm2_disk_space (like " & psp & "nsm_disk_space including defaults)"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE TABLE " & psp & "nsm3_disk_space (like " & psp & "nsm_disk_space including defaults)"
        send_query(MyConnection, MyCommand, createstring)


        '//NSS
        createstring = "CREATE TABLE " & psp & qflag & "nss_scans" & qflag & " (  " & _
            qflag & "CreatedOn" & qflag & " timestamp without time zone default NULL,  " & _
            qflag & "Profile" & qflag & " varchar(255) default NULL,  " & _
            qflag & "ReadOnly" & qflag & " bigint default NULL,  " & _
            qflag & "ScansEnded" & qflag & " bigint default NULL,  " & _
            qflag & "ScansID" & qflag & " bigint NOT NULL default '0',  " & _
            qflag & "ScanTarget" & qflag & " varchar(255) default NULL,  " & _
            qflag & "Session" & qflag & " varchar(255) default NULL) "
        ' nss_scans holds one row per scan with ScansID NOT NULL default 0 but no key. The
        ' SCANSID4 to SCANSID6 indexes added later cover it and its two copies.
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE TABLE " & psp & "nss3_scans (like " & psp & "nss_scans including defaults)"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE TABLE " & psp & "nss2_scans (like " & psp & "nss_scans including defaults)"
        send_query(MyConnection, MyCommand, createstring)


        ' staticiprange stores a range as eight integers plus start and end text. internaliprange
        ' seeds show the order: ip1 to ip4 are the start address octets and ip5 to ip8 the end
        ' octets. UNIQUE over all eight means one range can only be recorded once.
        createstring = "CREATE TABLE " & psp & "staticiprange (id SERIAL,ip1 bigint NOT NULL default '0',ip2 bigint NOT NULL default '0',ip3 bigint NOT NULL default '0',ip4 bigint NOT NULL default '0',ip5 bigint NOT NULL default '0',ip6 bigint NOT NULL default '0',ip7 bigint NOT NULL default '0',ip8 bigint NOT NULL default '0',startip varchar(100) NOT NULL default '',endip varchar(100) NOT NULL default '',PRIMARY KEY  (id),UNIQUE (ip1,ip2,ip3,ip4,ip5,ip6,ip7,ip8))"
        send_query(MyConnection, MyCommand, createstring)

        ' internaliprange has the same octet layout as staticiprange but stores startip and endip
        ' as inet, so the server parses them and rejects text that is not an address.
        createstring = "CREATE TABLE " & psp & "internaliprange (id SERIAL,ip1 bigint NOT NULL default '0',ip2 bigint NOT NULL default '0',ip3 bigint NOT NULL default '0',ip4 bigint NOT NULL default '0',ip5 bigint NOT NULL default '0',ip6 bigint NOT NULL default '0',ip7 bigint NOT NULL default '0',ip8 bigint NOT NULL default '0',startip inet default NULL,endip inet default NULL,PRIMARY KEY  (id),UNIQUE (ip1,ip2,ip3,ip4,ip5,ip6,ip7,ip8))"
        send_query(MyConnection, MyCommand, createstring)

        ' These three rows seed the private IPv4 address blocks, e.g. 10,0,0,0 through
        ' 10,255,255,255. A rerun hits the eight-column UNIQUE constraint, and each duplicate is
        ' absorbed.
        createstring = "INSERT INTO " & psp & "internaliprange values (DEFAULT,10,0,0,0,10,255,255,255,'10.0.0.0','10.255.255.255')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & "internaliprange values (DEFAULT,172,16,0,0,172,31,255,255,'172.16.0.0','172.31.255.255')"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "INSERT INTO " & psp & "internaliprange values (DEFAULT,192,168,0,0,192,168,255,255,'192.168.0.0','192.168.255.255') "
        send_query(MyConnection, MyCommand, createstring)


        ' mgmlog keys on guid plus guids, not on id. id is a plain SERIAL column, so the explicit
        ' id 1 written later does not move its sequence. lastl defaults to now(), stamping the row
        ' when it is inserted.
        createstring = "CREATE TABLE " & psp & qflag & "mgmlog" & qflag & " (" & _
                               qflag & "id" & qflag & " SERIAL," & _
                               qflag & "guid" & qflag & " text default NULL," & _
                               qflag & "guidd" & qflag & " text default NULL," & _
                               qflag & "guidc" & qflag & " text default NULL," & _
                               qflag & "guids" & qflag & " text default NULL," & _
                               qflag & "lastl" & qflag & " timestamp without time zone default now(),  PRIMARY KEY  (" & _
                               qflag & "guid" & qflag & "," & _
                               qflag & "guids" & qflag & ")) "

        ' The mgmlog result becomes oncesuccess. It is False when the table already existed, which
        ' happens on any rerun, and that keeps the row below from being written a second time.
        oncesuccess = send_query(MyConnection, MyCommand, createstring)

        ' ldap and exchange store connection details, including password, as plain text columns.
        ' Each row gets a generated id, so several servers can be listed.
        createstring = "CREATE TABLE " & psp & qflag & "ldap" & qflag & " (" & _
                       qflag & "id" & qflag & " SERIAL," & _
                       qflag & "servername" & qflag & " text default NULL," & _
                       qflag & "domainname" & qflag & " text default NULL," & _
                       qflag & "username" & qflag & " text default NULL," & _
                       qflag & "password" & qflag & " text default NULL," & _
                       qflag & "synctype" & qflag & " text default NULL," & _
                       qflag & "dnsdomain" & qflag & " text default NULL,  PRIMARY KEY  (" & _
                       qflag & "id" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE TABLE " & psp & qflag & "exchange" & qflag & " (" & _
                       qflag & "id" & qflag & " SERIAL," & _
                       qflag & "servername" & qflag & " text default NULL," & _
                       qflag & "username" & qflag & " text default NULL," & _
                       qflag & "password" & qflag & " text default NULL," & _
                       qflag & "synctype" & qflag & " text default NULL,  PRIMARY KEY  (" & _
                       qflag & "id" & qflag & ")) "
        send_query(MyConnection, MyCommand, createstring)
        ' One encoder built from Module1.pass2 is reused for three values below: the day string
        ' from the server, the literal passed for guidd, and the server name.
        Dim mylicensecrypt As New LicenseCrypt(Module1.pass2)

        Dim MyDataReader As OdbcDataReader

        '//Need to do a basic time check action here for verification
        Dim encstring, timestring As String
        ' encstring starts empty and keeps that value if anything in the Try block throws before
        ' DoEncoding runs, since the Catch discards the exception.
        encstring = ""
        Try
            ' MyCommand is still bound to MyConnection from the last send_query call, which is why
            ' these statements can run without setting Connection again. The third argument, true,
            ' makes the datestyle change local to the current transaction.
            MyCommand.CommandText = "SELECT set_config('datestyle', 'ISO', true);"
            MyCommand.ExecuteNonQuery()

            ' The 'J' format makes to_char return the Julian day number of the server's current
            ' time as text, so the value comes from the database server's clock rather than this
            ' machine's.
            MyCommand.CommandText = "SELECT to_char(now(),'J')"
            MyDataReader = MyCommand.ExecuteReader()
            ' timestring is preset to a fixed literal. If the query returns no row, or only a
            ' NULL, that literal is what gets encoded.
            timestring = "2006-12-01 00:00:00"
            ' Only the last non-null value read is kept. With the single-row query above, that is
            ' the one day string the server returned.
            While MyDataReader.Read
                If Not MyDataReader.IsDBNull(0) Then
                    timestring = MyDataReader.GetValue(0)
                End If
            End While
            encstring = mylicensecrypt.DoEncoding(timestring)
            ' The reader is closed inside the Try. If DoEncoding throws, the Catch skips this
            ' Close and the reader is left open on the command.
            MyDataReader.Close()

        Catch ex As Exception
        End Try

        Dim guidd, guids As String
        guidd = ""
        guids = ""

        If repservername.ToUpper = "LOCALHOST" Or repservername.ToUpper = "127.0.0.1" Then repservername = My.Computer.Name.ToUpper
        guidd = mylicensecrypt.DoEncoding("5")
        guids = mylicensecrypt.DoEncoding(repservername)
        ' Column order matters here. The server's encoded day string goes into the guidd column,
        ' the guidd variable goes into guidc, and the encoded server name into guids, while guid
        ' is the server-side md5 of a fixed literal. encstring and guids pass through
        ' Module1.mysql_escape_string before being placed between single quotes.
        createstring = "INSERT INTO " & psp & "mgmlog (id,guid,guidd,guidc,guids) VALUES (1,md5('baselicense'),'" & Module1.mysql_escape_string(encstring) & "','" & guidd & "','" & Module1.mysql_escape_string(guids) & "')"
        ' The row is written only when files, systems and mgmlog were all created without an
        ' "exists" or "duplicate" error. On a rerun over an existing schema at least one flag is
        ' False, so the row is not sent again.
        If networkouttest = True And databasecreated = True And oncesuccess = True Then send_query(MyConnection, MyCommand, createstring)
        ' Positional VALUES fill staff columns in declaration order, so this row gets admin 1 and
        ' the given rights value. It is sent unconditionally, and on a rerun the UNIQUE
        ' (firstname, lastname) pair turns it into an absorbed duplicate.
        createstring = "INSERT INTO " & psp & "staff VALUES (default,'Administrator','','postmaster@localhost','admin','administrator',1,16777214)"
        send_query(MyConnection, MyCommand, createstring)

        '//IP to Country
        createstring = "CREATE TABLE " & psp & "iptocountry (" & qflag & "id" & qflag & " SERIAL,ip_from inet default NULL,ip_to inet default NULL,aton_ip_from double precision NOT NULL default 0,aton_ip_to double precision NOT NULL default 0,country_code3 char(3) default NULL,country_name varchar(50) default NULL,PRIMARY KEY  (" & qflag & "id" & qflag & "),UNIQUE (ip_from,ip_to))"
        ' iptocountry stores ip_from and ip_to as inet with UNIQUE (ip_from, ip_to), plus
        ' double-precision aton columns that are NOT NULL with a 0 default. No rows are seeded
        ' here.
        send_query(MyConnection, MyCommand, createstring)


        '//Create websyncs
        createstring = "CREATE TABLE " & psp & "websyncs (servername text default NULL,fpath text default NULL,destweb text default NULL,webtype text default NULL,delcrawlers INTEGER default 0,deletelogs INTEGER default 1,retaindays INTEGER default 60,PRIMARY KEY  (servername,fpath,destweb));"
        ' websyncs keys on servername, fpath and destweb together. Its defaults are delcrawlers 0,
        ' deletelogs 1 and retaindays 60 when an insert omits them.
        send_query(MyConnection, MyCommand, createstring)
        '//Create iassyncs
        createstring = "CREATE TABLE " & psp & "iassyncs (servername text default NULL,fpath text default NULL,PRIMARY KEY  (servername,fpath));"
        send_query(MyConnection, MyCommand, createstring)
        '//Create websources
        createstring = "CREATE TABLE " & psp & "websources(servername text default NULL,fpath text default NULL,destweb text default NULL,lastcheck timestamp without time zone default now(),status text default NULL,notifications text default NULL,PRIMARY KEY  (destweb));"
        ' websources keys on destweb alone, so a destination site can have only one source row
        ' even if servername or fpath differ.
        send_query(MyConnection, MyCommand, createstring)
        '//Create webagents
        createstring = "CREATE TABLE " & psp & "webagents (servername text default NULL,fpath text default NULL,destweb text default NULL,delorphans INTEGER default 0,lastcheck timestamp without time zone default now(),status text default NULL,notifications text default NULL,ftpservername text default '',ftpusername text default NULL,ftppassword text default NULL,PRIMARY KEY  (servername,fpath,destweb,ftpservername));"
        ' Primary-key columns are NOT NULL in PostgreSQL, so servername, fpath and destweb must be
        ' supplied despite their default NULL. ftpservername defaults to the empty string, so a
        ' row without FTP details still satisfies the key.
        send_query(MyConnection, MyCommand, createstring)

        '//Create webfiles
        createstring = "CREATE TABLE " & psp & "webfiles (filename TEXT PRIMARY KEY,fullname TEXT,webname TEXT,crcsha1 TEXT,crcmd5 TEXT,filesize BIGINT,compsize BIGINT,compressed SMALLINT,creation timestamp without time zone default now(),line LO NOT NULL)"
        ' webfiles keys on filename and, like files, stores its content column as LO. The crcsha1,
        ' crcmd5, filesize, compsize and compressed columns describe each stored file, and
        ' creation defaults to now().
        send_query(MyConnection, MyCommand, createstring)

        '//Create iisimported
        createstring = "CREATE TABLE " & psp & "iisimported (webname text default NULL,filename text default NULL,numlines INTEGER default 0,updatecount INTEGER default 0,PRIMARY KEY  (webname,filename));"
        ' iisimported tracks per-site file imports by webname and filename with numlines and
        ' updatecount counters starting at 0. iasimported below does the same per server without
        ' updatecount.
        send_query(MyConnection, MyCommand, createstring)

        '//Create iasimported
        createstring = "CREATE TABLE " & psp & "iasimported (servername text default NULL,filename text default NULL,numlines INTEGER default 0,PRIMARY KEY  (servername,filename));"
        send_query(MyConnection, MyCommand, createstring)

        '//Create exclusions
        createstring = "CREATE TABLE " & psp & "iisexclusions (extension varchar(255) default NULL,description text default NULL,isimage INTEGER default 0,PRIMARY KEY  (extension))"
        ' iisexclusions keys on the extension text, stored upper case with the leading dot. A
        ' lookup with '.jpg' therefore finds nothing unless the caller upper-cases first.
        send_query(MyConnection, MyCommand, createstring)
        ' Of the eleven seeded extensions, JPG, JPEG, GIF, BMP, PNG and ICO carry isimage 1, and
        ' JS, CSS, SWF, TXT and DLL carry 0.
        createstring = "INSERT INTO " & psp & "iisexclusions values ('.JPG','JPEG Files',1)"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "INSERT INTO " & psp & "iisexclusions values ('.JPEG','JPEG Files',1)"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "INSERT INTO " & psp & "iisexclusions values ('.JS','JavaScript Files',0)"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "INSERT INTO " & psp & "iisexclusions values ('.GIF','GIF Files',1)"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "INSERT INTO " & psp & "iisexclusions values ('.CSS','Stylesheet Files',0)"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "INSERT INTO " & psp & "iisexclusions values ('.BMP','Bitmap Files',1)"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "INSERT INTO " & psp & "iisexclusions values ('.SWF','Macromedia Flash Files',0)"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & "iisexclusions values ('.TXT','Text Files',0)"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "INSERT INTO " & psp & "iisexclusions values ('.DLL','DLL Files',0)"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "INSERT INTO " & psp & "iisexclusions values ('.PNG','PNG Files',1)"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "INSERT INTO " & psp & "iisexclusions values ('.ICO','Icon Files',1)"
        send_query(MyConnection, MyCommand, createstring)

        ' statuscode is varchar(10) rather than a number because codes include sub-status forms
        ' like '401.1' and '500-100', which no integer column could hold.
        createstring = "CREATE TABLE " & psp & "iiserrors (statuscode varchar(10),description varchar(255) default NULL,PRIMARY KEY  (statuscode))"
        send_query(MyConnection, MyCommand, createstring)

        ' All of these INSERTs go to the server as one command text separated by semicolons, so
        ' send_query sees the batch as a single call and shows or absorbs only the one error it
        ' reports.
        createstring = "INSERT INTO " & psp & "iiserrors VALUES ('200','Success.'); INSERT INTO " & psp & "iiserrors VALUES ('302','Redirection - object moved.'); " & _
        "INSERT INTO " & psp & "iiserrors VALUES ('304','Redirection to client cache - not modified.'); INSERT INTO " & psp & "iiserrors VALUES ('307','Redirection - temporary redirect.'); " & _
        "INSERT INTO " & psp & "iiserrors VALUES ('400','Bad Request.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('401.1','Login failed.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('401.3','Unauthorized due to ACL on resource.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('403','Forbidden.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('403.1','Execute access forbidden.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('403.2','Read access forbidden.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('403.3','Write access forbidden.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('403.4','SSL required.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('403.5','SSL 128bit required.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('403.6','IP address rejected.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('403.7','Client certificate required.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('403.8','Site access denied.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('403.9','Too many users.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('403.12','Mapper denied access.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('404','Not found.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('405','Method not allowed.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('406','Client browser does not accept MIME type.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('500','Internal server error.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('500.12','Application restarting.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('500-100','ASP error.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('502','Bad Gateway.')"
        ' If the batch reports a duplicate statuscode, as on a rerun, the error is absorbed like
        ' any other duplicate.
        send_query(MyConnection, MyCommand, createstring)

        ' The FTP reply codes share the statuscode key with the HTTP codes. A code that appears in
        ' both lists can only be stored once, so a repeated code is skipped rather than failing
        ' the batch.
        createstring = "INSERT INTO " & psp & "iiserrors VALUES ('150','File status okay, about to open data connection.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('110','Restart marker reply.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('120','Service ready in nnn minutes.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('125','Data connection already open, transfer starting.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('150','Sending over port 20.') ON CONFLICT DO NOTHING;" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('200','Command okay.') ON CONFLICT DO NOTHING;" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('202','Command not implemented, superfluous at this site.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('211','System status, or system help reply.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('212','Directory status.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('213','File status.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('214','Help message.')"
        ' This batch mixes plain inserts with the ON CONFLICT ones, so only the statements
        ' carrying that clause skip an existing statuscode. A plain insert of a code already
        ' present still raises a duplicate-key error for the batch.
        send_query(MyConnection, MyCommand, createstring)

        ' Further FTP reply codes in the 2xx to 4xx range. None of these codes appear in the HTTP
        ' batch, so no conflict clause is attached.
        createstring = "INSERT INTO " & psp & "iiserrors VALUES ('215','NAME system type.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('220','Service ready for new user.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('221','Service closing control connection.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('225','Data connection open, no transfer in progress.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('226','Closing data connection.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('227','Entering Passive Mode (h1,h2,h3,h4,p1,p2).');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('230','User logged in, proceed.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('250','Requested file action okay, completed.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('257','PATHNAME created.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('331','User name okay, need password.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('332','Need account for login.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('350','Requested file action pending further information.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('421','Service not available, closing control connection.');" & _
        "INSERT INTO " & psp & "iiserrors VALUES ('425','Can not open data connection.')"

        send_query(MyConnection, MyCommand, createstring)

        ' Remaining 4xx and 5xx FTP codes, split into two shorter batches. Each batch is one
        ' send_query call and reports at most one error.
        createstring = "INSERT INTO " & psp & "iiserrors VALUES ('426','Connection closed, transfer aborted.');" & _
    "INSERT INTO " & psp & "iiserrors VALUES ('450','Requested file action not taken. File unavailable.');" & _
    "INSERT INTO " & psp & "iiserrors VALUES ('451','Requested action aborted. Local error in processing.');" & _
    "INSERT INTO " & psp & "iiserrors VALUES ('452','Requested action not taken. Insufficient storage space.');" & _
    "INSERT INTO " & psp & "iiserrors VALUES ('501','Syntax error in parameters or arguments.')"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "INSERT INTO " & psp & "iiserrors VALUES ('503','Bad sequence of commands.');" & _
    "INSERT INTO " & psp & "iiserrors VALUES ('504','Command not implemented for that parameter.');" & _
    "INSERT INTO " & psp & "iiserrors VALUES ('530','Not logged in. Incorrect password or username.');" & _
    "INSERT INTO " & psp & "iiserrors VALUES ('532','Need account for storing files.');" & _
    "INSERT INTO " & psp & "iiserrors VALUES ('550','Requested action not taken. File not available.');" & _
    "INSERT INTO " & psp & "iiserrors VALUES ('551','Requested action aborted. Page type unknown.');" & _
    "INSERT INTO " & psp & "iiserrors VALUES ('552','Requested file action aborted.');" & _
    "INSERT INTO " & psp & "iiserrors VALUES ('553','Requested action not taken.')"
        send_query(MyConnection, MyCommand, createstring)


        ' iisexportcompliance is a single-column list keyed on countryname, so each name can be
        ' stored once and lookups must match its exact spelling.
        createstring = "CREATE TABLE " & psp & "iisexportcompliance (countryname varchar(255) default NULL,PRIMARY KEY  (countryname))"
        send_query(MyConnection, MyCommand, createstring)
        ' The ten names are matched as exact text. The entry with "People s" carries no
        ' apostrophe, since one inside this single-quoted literal would have to be doubled.
        createstring = "INSERT INTO " & psp & "iisexportcompliance VALUES ('Afghanistan');" & _
    "INSERT INTO " & psp & "iisexportcompliance VALUES ('Angola');" & _
    "INSERT INTO " & psp & "iisexportcompliance VALUES ('Cuba');" & _
    "INSERT INTO " & psp & "iisexportcompliance VALUES ('Iran, Islamic Republic of');" & _
    "INSERT INTO " & psp & "iisexportcompliance VALUES ('Iraq');" & _
    "INSERT INTO " & psp & "iisexportcompliance VALUES ('Korea, Democratic People s Republic of');" & _
    "INSERT INTO " & psp & "iisexportcompliance VALUES ('Libyan Arab Jamahiriya');" & _
    "INSERT INTO " & psp & "iisexportcompliance VALUES ('Serbia and Montenegro');" & _
    "INSERT INTO " & psp & "iisexportcompliance VALUES ('Sudan');" & _
    "INSERT INTO " & psp & "iisexportcompliance VALUES ('Syrian Arab Republic') "
        send_query(MyConnection, MyCommand, createstring)

        ' These indexes come after all six nss tables exist, because the LIKE copies do not
        ' inherit indexes. Each index gets its own numbered name to stay unique in the schema.
        createstring = "CREATE INDEX SCANSID1 on " & psp & qflag & "nss" & qflag & " (" & qflag & "ScansID" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX SCANSID2 on " & psp & qflag & "nss2" & qflag & " (" & qflag & "ScansID" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX SCANSID3 on " & psp & qflag & "nss3" & qflag & " (" & qflag & "ScansID" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX SCANSID4 on " & psp & qflag & "nss_scans" & qflag & " (" & qflag & "ScansID" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX SCANSID5 on " & psp & qflag & "nss2_scans" & qflag & " (" & qflag & "ScansID" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX SCANSID6 on " & psp & qflag & "nss3_scans" & qflag & " (" & qflag & "ScansID" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)

        ' HostName is indexed on each of the three nss tables separately, for the same reason as
        ' the ScansID indexes.
        createstring = "CREATE INDEX HOSTNAMENSS on " & psp & qflag & "nss" & qflag & " (" & qflag & "HostName" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX HOSTNAMENSS2 on " & psp & qflag & "nss2" & qflag & " (" & qflag & "HostName" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX HOSTNAMENSS3 on " & psp & qflag & "nss3" & qflag & " (" & qflag & "HostName" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)

        ' The systems indexes cover name, dnshostname, lastseen and usncreated, matching the
        ' columns used for lookups against other sources such as wsus and ad_computers.
        createstring = "CREATE INDEX NAMESYSTEMS on " & psp & qflag & "systems" & qflag & " (" & qflag & "name" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX DNSSYSTEMS on " & psp & qflag & "systems" & qflag & " (" & qflag & "dnshostname" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        ' FQDNWSUS and LRSTWSUS index the wsus FullDomainName and LastReportedStatusTime columns,
        ' which after case folding are named fulldomainname and lastreportedstatustime.
        createstring = "CREATE INDEX FQDNWSUS on " & psp & qflag & "wsus" & qflag & " (" & qflag & "FullDomainName" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE INDEX LSSYSTEMS on " & psp & qflag & "systems" & qflag & " (" & qflag & "lastseen" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX LRSTWSUS on " & psp & qflag & "wsus" & qflag & " (" & qflag & "LastReportedStatusTime" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)

        '///INS

        createstring = "CREATE INDEX NAMEIM on " & psp & qflag & "insightmanager" & qflag & " (" & qflag & "Name" & qflag & ")"
        ' The insightmanager indexes on Name, ProductTypeStr, ProductName and fullDNSName are
        ' created after the table. If the table failed to create, each reports "does not exist"
        ' and is shown.
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE INDEX PTSTRIM on " & psp & qflag & "insightmanager" & qflag & " (" & qflag & "ProductTypeStr" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE INDEX PNIM on " & psp & qflag & "insightmanager" & qflag & " (" & qflag & "ProductName" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE INDEX FDNAMEIM on " & psp & qflag & "insightmanager" & qflag & " (" & qflag & "fullDNSName" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        ' VIEWEDSYSTEMS is one composite index over the four in_ flags in the order in_ad,
        ' in_wsus, in_nss, in_hp. Filters that include in_ad benefit most, since it is the leading
        ' column.
        createstring = "CREATE INDEX VIEWEDSYSTEMS on " & psp & qflag & "systems" & qflag & " (" & _
                      qflag & "in_ad" & qflag & "," & _
                      qflag & "in_wsus" & qflag & "," & _
                      qflag & "in_nss" & qflag & "," & _
                      qflag & "in_hp" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE INDEX DNSSYSTEMS on " & psp & qflag & "systems" & qflag & " (" & qflag & "dnshostname" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        '//ADUSERS
        createstring = "CREATE INDEX MGRADUSERS on " & psp & qflag & "ad_users" & qflag & " (" & qflag & "manager" & qflag & ")"
        ' The ad_users indexes on manager, displayName, DN and mail support lookups from owner and
        ' mail data. Text columns such as DN are indexed as whole values.
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX displayNameADUSERS on " & psp & qflag & "ad_users" & qflag & " (" & qflag & "displayName" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX DNADUSERS on " & psp & qflag & "ad_users" & qflag & " (" & qflag & "DN" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)

        ' owners gets separate indexes on displayname and department, the two columns not covered
        ' by its ownerid key.
        createstring = "CREATE INDEX DNOWNERS on " & psp & qflag & "owners" & qflag & " (" & qflag & "displayname" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE INDEX DEPOWNERS on " & psp & qflag & "owners" & qflag & " (" & qflag & "department" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE INDEX mailADUSERS on " & psp & qflag & "ad_users" & qflag & " (" & qflag & "mail" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)

        ' usncreated is indexed on both systems and ad_computers, so a match between the two
        ' tables on that column can use an index on either side.
        createstring = "CREATE INDEX USNSYSTEMS on " & psp & qflag & "systems" & qflag & " (" & qflag & "usncreated" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX USNADC on " & psp & qflag & "ad_computers" & qflag & " (" & qflag & "uSNCreated" & qflag & ")"
        send_query(MyConnection, MyCommand, createstring)

        '//CREATE SOFTWARE Tables
        createstring = "create table software (ID SERIAL,discovered timestamp without time zone,system text,software text,UNIQUE (system,software),PRIMARY KEY (id))"
        ' software keeps one row per system and software pair because of UNIQUE (system,
        ' software), with a generated id as the key. softwarenew adds confirmedby and
        ' confirmeddate to the same shape.
        send_query(MyConnection, MyCommand, createstring)
        '//CREATE SOFTWARE Tables
        createstring = "create table softwarenew (ID SERIAL,discovered timestamp without time zone,system text,software text,confirmedby varchar(255) default NULL,confirmeddate timestamp without time zone default NULL,UNIQUE (system,software),PRIMARY KEY (id))"
        send_query(MyConnection, MyCommand, createstring)


        ' software2 renames every column with a 2 suffix, in line with the other second-copy
        ' tables.
        createstring = "create table software2 (id2 SERIAL,discovered2 timestamp without time zone,system2 text,software2 text,UNIQUE (system2,software2),PRIMARY KEY (id2))"
        send_query(MyConnection, MyCommand, createstring)

        ' softwaregrp keys on softwarename, so each software name belongs to at most one group,
        ' and moving it to another group means updating its row.
        createstring = "create table softwaregrp (groupname text,softwarename text,PRIMARY KEY (softwarename))"
        send_query(MyConnection, MyCommand, createstring)

        ' softwareign lists ignored names once each, and softwarescan keeps one row per scanned
        ' system with its errorreason.
        createstring = "create table softwareign (igname text,PRIMARY KEY (igname))"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "create table softwarescan (systemscanned text,errorreason text,PRIMARY KEY (systemscanned))"
        send_query(MyConnection, MyCommand, createstring)

        ' exmailboxes records one row per mailbox check, with mailboxsize and totalitems as bigint
        ' and a generated ID as the key.
        createstring = "create table exmailboxes (ID SERIAL PRIMARY KEY,mailserver varchar(255),displayname varchar(255), checkdate timestamp without time zone default NULL,mailboxsize bigint,totalitems bigint)"
        send_query(MyConnection, MyCommand, createstring)

        ' The four indexes cover mailserver alone, mailserver with checkdate, mailserver with
        ' displayname and checkdate, and checkdate alone, so queries by server, by mailbox over
        ' time or by date can each use one.
        createstring = "CREATE INDEX ex_index1 ON exmailboxes (mailserver)"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX ex_index2 ON exmailboxes (mailserver,displayname,checkdate)"
        send_query(MyConnection, MyCommand, createstring)
        createstring = "CREATE INDEX ex_index3 ON exmailboxes (mailserver,checkdate)"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "CREATE INDEX ex_index4 ON exmailboxes (checkdate)"
        send_query(MyConnection, MyCommand, createstring)
        ' The four da tables have no keys and append one row per check, grouped respectively by
        ' owner, modified-date bucket, access-date bucket and file type, each with size and count
        ' totals.
        createstring = "create table daowners (SystemName varchar(255),Drive varchar(255), CheckDate timestamp without time zone default NULL,name varchar(255),domain varchar(255),size bigint, count bigint, sid varchar(255),sidsize int)"
        send_query(MyConnection, MyCommand, createstring)


        createstring = "create table damoddate (SystemName varchar(255),Drive varchar(255),CheckDate timestamp without time zone default NULL,moddate int,size bigint,count bigint)"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "create table daaccdate (SystemName varchar(255),Drive varchar(255),CheckDate timestamp without time zone default NULL, accdate int,size bigint,count bigint)"
        send_query(MyConnection, MyCommand, createstring)

        createstring = "create table dafiletype (SystemName varchar(255),Drive varchar(255),CheckDate timestamp without time zone default NULL, filetype varchar(255),size bigint,count bigint)"
        send_query(MyConnection, MyCommand, createstring)

        ' Close runs only if no uncaught exception occurred above. Errors from send_query are
        ' caught inside it, so the statement sequence itself does not skip this line.
        MyConnection.Close()
    End Sub


    ''' <summary>
    ''' Runs one statement on the shared command and returns False only when an OdbcException
    ''' message contains " exists" or "duplicate". Any other OdbcException is shown and still
    ''' returns True, and non-ODBC exceptions propagate. The match is case-sensitive: 'relation
    ''' "nss" does not exist' lacks " exists" and is shown, while 'duplicate key value violates
    ''' unique constraint' is absorbed.
    ''' </summary>
    Private Function send_query(ByRef MyConnection As OdbcConnection, ByRef MyCommand As OdbcCommand, _
    ByVal createstring As String) As Boolean
        ' The result is True by default, so success and non-matching errors both report True.
        send_query = True
        Try
            ' The command is rebound to the connection on every call. That binding is also what
            ' lets Run_CreatesPG use MyCommand directly for the time check afterwards.
            MyCommand.Connection = MyConnection
            MyCommand.CommandText = createstring
            MyCommand.ExecuteNonQuery()

        Catch myerror1 As OdbcException
            ' The two conditions are complements: a message is either shown or turns the result
            ' False, never both. "Duplicate" with a capital D would not match, since IndexOf is
            ' case-sensitive.
            If myerror1.Message.IndexOf(" exists") = -1 And myerror1.Message.IndexOf("duplicate") = -1 Then Call showmessage(myerror1.Message)
            If myerror1.Message.IndexOf(" exists") <> -1 Or myerror1.Message.IndexOf("duplicate") <> -1 Then send_query = False
        End Try
    End Function

    ''' <summary>
    ''' Connects through Npgsql with mynpgconstring and issues CREATE DATABASE for mydatabasename.
    ''' Every failure is swallowed, including a failed open, an existing database or missing rights,
    ''' so the caller gets no signal either way.
    ''' </summary>
    Private Sub createpgdb()
        Dim myconnection As New Npgsql.NpgsqlConnection
        Dim mycommand As New Npgsql.NpgsqlCommand
        myconnection.ConnectionString = mynpgconstring
        Try
            ' If Open throws, the sub returns at once, and the new connection and command objects
            ' are left for the garbage collector.
            myconnection.Open()
        Catch myerror1 As Exception
            Exit Sub
        End Try

        mycommand.Connection = myconnection
        ' The name is wrapped in double quotes with any embedded double quote doubled, so my"db
        ' becomes "my""db". It is created exactly as typed, case included, unlike the unquoted
        ' names in Run_CreatesPG.
        mycommand.CommandText = "CREATE DATABASE " & Chr(34) & Replace(Me.mydatabasename, Chr(34), Chr(34) & Chr(34)) & Chr(34)
        Try
            ' CREATE DATABASE cannot run inside a transaction block. This command runs on its own
            ' in autocommit, and any error such as an existing database is discarded.
            mycommand.ExecuteNonQuery()
        Catch myerror2 As Exception
        End Try
        Try
            ' Close and both Dispose calls share one Try, so an exception from Close would skip
            ' disposing the command and connection.
            myconnection.Close()
            mycommand.Dispose()
            myconnection.Dispose()
        Catch myerror4 As Exception
        End Try
    End Sub

End Class
