''' <summary>
''' Imports a W3C extended-format web log (a text file whose "#Fields:" and "#Date:" header lines
''' describe the data lines) into a database table over ODBC, then prunes and summarises that table.
''' Sync_IIS reads the header to build a CREATE TABLE and an insert column list, skips lines counted
''' by earlier passes in the iisimported bookkeeping table, inserts each data line, repairs the
''' schema when an insert fails on a column, and records how far it read. run_cleanups then works on
''' the same desttable: an age purge, optional user-agent and image deletes, a per-day visitor table
''' "_rv", and table maintenance. Callers set the public fields first and call the two *_safe
''' wrappers, which show any escaping exception through showmessage; SQL text varies with
''' sqlservertype, MySQL or PostgreSQL.
''' </summary>
Public Class IIS_Sync
    ''' <summary>
    ''' Path of the log file to import; also the filename key in iisimported and the file removed
    ''' when DeleteLogs is set.
    ''' </summary>
    Public srcfile As String = ""
    ''' <summary>
    ''' Table name placed directly into every statement; also the webname key in iisimported and the
    ''' prefix of the "_rv" table.
    ''' </summary>
    Public desttable As String = ""
    ''' <summary>
    ''' When set, run_cleanups deletes rows whose user agent contains one of a fixed list of crawler
    ''' substrings.
    ''' </summary>
    Public DeleteALL As Boolean = False
    ''' <summary>
    ''' Only consulted when a file is skipped because iisimported shows it was already processed
    ''' three or more times.
    ''' </summary>
    Public DeleteLogs As Boolean = False
    ''' <summary>
    ''' Age limit in days for run_cleanups; the purge runs only when this is greater than 2, so 0, 1
    ''' or 2 turn it off.
    ''' </summary>
    Public RetainDays As Integer = 60
    ''' <summary>
    ''' Reset at the start of each Sync_IIS call and incremented for each insert that is finally
    ''' given up or ADD COLUMN that fails.
    ''' </summary>
    Public numerrors As Integer = 0
    ''' <summary>
    ''' This flag and excludeGIF delete image rows only after the "_rv" table has been filled, so
    ''' image hits still count there first.
    ''' </summary>
    Public excludeJPG As Boolean = False
    Public excludeGIF As Boolean = False
    ''' <summary>
    ''' When set, exclusions are ignored, only lines containing "]SENT" in any letter case are
    ''' inserted, and the "_rv" insert is not run.
    ''' </summary>
    Public FTPSync As Boolean = False 'experimental: sync FTP logs instead of HTTP...
    ''' <summary>
    ''' Cleared the first time the crawler delete fails, so later run_cleanups calls on this
    ''' instance skip that delete.
    ''' </summary>
    Public haveCSAgent As Boolean = True

    ''' <summary>
    ''' Each entry is searched for, followed by a space, in the upper-cased log line, so an entry
    ''' with lowercase letters never matches.
    ''' </summary>
    Public exclusions As ArrayList
    ''' <summary>
    ''' Number of exclusions entries actually checked, indexes 0 to numexclusions - 1; zero turns
    ''' the filter off.
    ''' </summary>
    Public numexclusions As Integer = 0
    ''' <summary>
    ''' Receives the local Importrun flag each time Sync_IIS reaches its bookkeeping step.
    ''' </summary>
    Private ImportrunGlobal As Boolean = False
    ''' <summary>
    ''' Public entry for the import; anything Sync_IIS does not catch itself, including non-ODBC
    ''' errors, ends here as a message.
    ''' </summary>
    Sub Sync_IIS_safe()
        Try
            Sync_IIS()
        Catch ex As Exception
            showmessage(ex.Message)
        End Try
    End Sub
    Private Sub Sync_IIS()


        'I want to take the specified file and import it into the log table.
        Dim columnlist As String
        Dim colcounter, commacounter, looper As Integer
        Dim firstline As String
        Dim tmpsql As String
        Dim k, val As Integer
        Dim filedate As String = ""
        Dim strcreateme As String

        ' 999 marks "not found"; timecolumn stays 999 when the header has no "time" field, which
        ' turns off the date/time merge for every line.
        Dim timecolumn As Integer = 999
        Dim timepos As Integer = 999
        Dim datepos As Integer = 999
        Dim mycounter As Integer
        ' One connection and one command object are reused by every statement in this call.
        Dim sqlconn As New Odbc.OdbcConnection(MyConString)
        Dim mycmd As New Odbc.OdbcCommand
        Dim myda As Odbc.OdbcDataReader = Nothing
        Dim quotechar As Char
        ' Identifier quote for generated SQL; PostgreSQL switches it to a double quote and uses
        ' TEXT and timestamp types.
        Dim backquote As Char = "`"
        ' Default type for every new column; MemoStr is used where values need more room.
        Dim Nullstr As String = "char(255)"
        Dim MemoStr As String = "MEDIUMTEXT"
        Dim LogDateStr As String = "DATETIME"

        If sqlservertype = "PostgreSQL" Then
            backquote = Chr(34)
            MemoStr = "TEXT"
            LogDateStr = "timestamp without time zone"
        End If
        ' Used to find a quoted column name in error messages; switched to a double quote when no
        ' closing quote is found, and it stays that way for the rest of the call.
        quotechar = "'"

        ' True after resuming past already imported lines, reset to false as soon as any non-empty
        ' line is read.
        Dim Importrun As Boolean = False
        Dim hasDateColumn As Boolean = False

        numerrors = 0

        columnlist = ""
        ' numlines receives the count stored by an earlier pass; mycounter2 counts every ReadLine
        ' made on the file, including header, comment and empty reads.
        Dim numlines As Integer = 0
        Dim mycounter2 As Integer = 0
        'incase the file exists...try to open it
        Dim myreader As System.IO.StreamReader
        ' FileNotFoundException derives from IOException, so a missing file ends the call with a
        ' message; other exceptions reach Sync_IIS_safe.
        Try
            myreader = System.IO.File.OpenText(srcfile)
        Catch ex As System.IO.IOException
            showmessage("Error opening file " & srcfile)
            Exit Sub
        End Try
        'If we get it open, start reading it in
        Try
            sqlconn.Open()
        Catch myerror As Odbc.OdbcException
            showmessage(myerror.Message)
            myreader.Close()
            Exit Sub
        End Try
        ' Looks up this file's earlier progress for this table; no row leaves numlines and
        ' numupdates at 0, which means a first import.
        Dim datecommand As String = "SELECT numlines,updatecount from iisimported WHERE filename = '" & mysql_escape_string(srcfile) & "' AND webname='" & mysql_escape_string(desttable) & "'"
        Try
            mycmd.Connection = sqlconn
            mycmd.CommandText = datecommand
            myda = mycmd.ExecuteReader(CommandBehavior.Default)
        Catch ex As Odbc.OdbcException
            showmessage(ex.Message)
            showmessage("The query was: " & vbCr & datecommand)
            myreader.Close()
            sqlconn.Close()
            Exit Sub
        End Try

        numlines = 0
        Dim numrows As Integer = 0
        Dim numupdates As Integer = 0
        ' If several rows match, the last one read wins; a null numlines leaves both counters at
        ' 0.
        Do While myda.Read()
            If Not myda.IsDBNull(0) Then
                numlines = myda.GetValue(0)
                numupdates = myda.GetValue(1)
            End If
        Loop
        myda.Close()
        ' updatecount rises by one per pass, so a file is imported on at most three passes: no row
        ' inserts 1, then 1 becomes 2, 2 becomes 3, and the fourth pass sees 3 and stops here.
        If numupdates > 2 Then 'three strikes and you're out...
            Try
                sqlconn.Close()
                mycmd.Dispose()
                sqlconn.Dispose()
                myreader.Close()
                myreader = Nothing
            Catch ex2 As Exception

            End Try
            'even if we don't import it, delete the original (optionally)
            Try
                If DeleteLogs Then System.IO.File.Delete(srcfile)
            Catch ex As Exception
                showmessage("Error during Log File deletion of: " & srcfile & vbCr & "Error was: " & ex.Message)
            End Try
            Exit Sub
        End If
        numupdates = 0

        'Grab the first line...
        firstline = "Empty String"
        'read through extra lines until you read the "fields" line
        Do While firstline.IndexOf("#Fields: ") = -1
            If firstline.IndexOf("#Date: ") <> -1 Then
                ' Takes the ten characters after "#Date: ", the yyyy-mm-dd part; a "#Date: " line
                ' shorter than 17 characters would throw.
                filedate = firstline.Substring(7, 10) 'grab the date from the file (gotta do this every time I get a "Date" line b/c of the rollover problem...)
            End If
            firstline = myreader.ReadLine
            mycounter2 += 1
            ' In Visual Basic an empty string equals Nothing, so a blank line before "#Fields:"
            ' ends the import as well as end of file; the bookkeeping step still runs and records
            ' the lines read.
            If firstline = Nothing Then GoTo L0 'avoid loop if unformatted file
        Loop
        If firstline = Nothing Then GoTo L0
        'then pull it out of there...
        firstline = firstline.Substring(firstline.IndexOf("#Fields: ") + 9)

        'I want to get the column names, and do a "create table if not exists"
        colcounter = 1
        commacounter = 0
        strcreateme = "CREATE TABLE IF NOT EXISTS " & desttable & " ("
        Dim tmppos As Integer = 0
        columnlist = "("
        ' The loop end is fixed from the starting length; each space is overwritten in place by
        ' the quote character, so the length does not change. A name is emitted only when a space
        ' follows it, so the last field needs a trailing space to become a column.
        For looper = 1 To Len(firstline)
            ' colcounter is the 1-based number of the field that ends at this space.
            If firstline.Substring(looper - 1, 1) = " " Then colcounter += 1
            If firstline.Substring(looper - 1, 1) = " " Then
                If looper > 1 Then
                    ' The field ends at looper - 2, so Substring(tmppos, looper - tmppos - 1) is
                    ' its name; with "date time " the first space gives "date" and sets tmppos to
                    ' 5, the second gives "time".
                    firstline = firstline.Substring(0, looper - 1) & backquote & firstline.Substring(looper, Len(firstline) - looper)
                    columnlist = columnlist & backquote & EscapeIdentifier(firstline.Substring(tmppos, looper - tmppos - 1)) & backquote & ","

                    If commacounter = 0 Then
                        ' tmppos is 0, or 1 after a leading space, only for the first field, so
                        ' commas go between columns and not before the first.
                        If tmppos > 1 Then strcreateme += ","
                        If firstline.Substring(tmppos, looper - tmppos - 1) = "date" Then
                            ' The date field is stored as a column named "mate"; its value is also
                            ' merged into the time column for each line.
                            strcreateme = strcreateme & backquote & "mate" & backquote & " " & Nullstr
                            'replace the date column name
                            columnlist = columnlist.Substring(0, columnlist.Length - 6) & "mate" & backquote & ","
                            hasDateColumn = True
                        ElseIf firstline.Substring(tmppos, looper - tmppos - 1) = "time" Then
                            ' The time column gets a date-time type because each line's date is
                            ' put in front of its time before the insert.
                            timecolumn = colcounter - 1
                            strcreateme = strcreateme & backquote & "time" & backquote & " " & LogDateStr
                        Else
                            strcreateme = strcreateme & backquote & EscapeIdentifier(firstline.Substring(tmppos, looper - tmppos - 1)) & backquote & " " & Nullstr
                        End If
                        tmppos = looper
                    End If
                Else
                    ' A leading space is replaced by the quote and skipped by starting the next
                    ' name at 1.
                    firstline = backquote & firstline.Substring(looper, Len(firstline) - looper)
                    tmppos = 1
                End If
            End If
        Next
        If sqlservertype = "MySQL" Then
            ' Index columns are written with underscores, matching the hyphen-to-underscore
            ' replacement applied below.
            strcreateme &= ", KEY INDEX_1 (`c_ip`(255)), KEY INDEX_2 (`cs_uri_stem`(255)), KEY INDEX_3 (`time`,`cs_uri_stem`(255))) ENGINE=MYISAM"
            strcreateme = strcreateme.Replace("cs-uri-query" & backquote & " " & Nullstr, "cs-uri-query" & backquote & " " & MemoStr)
        End If
        If sqlservertype = "PostgreSQL" Then
            ' Dropping IF NOT EXISTS makes an existing table raise "already exists", which the
            ' catch below tolerates; the whole statement is lowercased, long text fields become
            ' text and c-ip becomes inet.
            strcreateme &= ")"
            strcreateme = strcreateme.ToLower
            strcreateme = strcreateme.Replace("datetime", "timestamp without time zone")
            strcreateme = strcreateme.Replace("if not exists ", "")
            strcreateme = strcreateme.Replace("`", Chr(34))
            strcreateme = strcreateme.Replace("cs-uri-stem" & Chr(34) & " char(255)", "cs-uri-stem" & Chr(34) & " text")
            strcreateme = strcreateme.Replace("cs(referer)" & Chr(34) & " char(255)", "cs(referer)" & Chr(34) & " text")
            strcreateme = strcreateme.Replace("cs(user-agent)" & Chr(34) & " char(255)", "cs(user-agent)" & Chr(34) & " text")
            strcreateme = strcreateme.Replace("cs-uri-query" & Chr(34) & " char(255)", "cs-uri-query" & Chr(34) & " text")
            strcreateme = strcreateme.Replace("c-ip" & Chr(34) & " char(255)", "c-ip" & Chr(34) & " inet")
        End If
        ' Every hyphen becomes an underscore, so "cs-uri-stem" is created as cs_uri_stem, the name
        ' the index and cleanup statements use.
        strcreateme = strcreateme.Replace("-", "_")
        Try
            mycmd.Connection = sqlconn
            mycmd.CommandText = strcreateme
            mycmd.ExecuteNonQuery()
        Catch myerror As Odbc.OdbcException
            'Create Table Error!
            If myerror.Message.IndexOf("already exists") = -1 Then
                showmessage(myerror.Message)
                myreader.Close()
                sqlconn.Close()
                Exit Sub
            End If
        End Try
        If sqlservertype = "PostgreSQL" Then
            ' All three indexes share one Try, so after the first failure, such as an existing
            ' index, the others are not attempted in this call.
            Try
                strcreateme = "CREATE INDEX cip on " & desttable & " (c_ip)"
                mycmd.CommandText = strcreateme
                mycmd.ExecuteNonQuery()
                strcreateme = "CREATE INDEX csuri on " & desttable & " (cs_uri_stem)"
                mycmd.CommandText = strcreateme
                mycmd.ExecuteNonQuery()
                strcreateme = "CREATE INDEX ctimecsuri on " & desttable & " (time,cs_uri_stem)"
                mycmd.CommandText = strcreateme
                mycmd.ExecuteNonQuery()
            Catch ex As Exception
                If ex.Message.IndexOf("already exists") = -1 Then showmessage(ex.Message)
            End Try
        End If


        colcounter = 0
        ' "(`mate`,`time`," becomes "(`mate`,`time`)".
        If columnlist.EndsWith(",") Then columnlist = columnlist.Substring(0, columnlist.Length - 1)
        columnlist &= ")"

        'rename any hyphens in the field names to underscores
        tmppos = columnlist.IndexOf("-")
        Do While tmppos <> -1
            If tmppos > 0 Then
                columnlist = columnlist.Substring(0, tmppos) & "_" & columnlist.Substring(tmppos + 1)
            Else
                columnlist = "_" & columnlist.Substring(tmppos + 1)
            End If
            tmppos = columnlist.IndexOf("-")
        Loop


        'we've just looked at the first line..now we go back to reading through the file 
        Dim secondline As String = Nothing

        Dim readercounter As Integer = 0
        mycounter = 0
        ' Resumes after the lines a previous pass recorded: if 120 were stored and the header took
        ' 4 reads, 116 more lines are read and dropped.
        If numlines > 0 Then
            Do While (mycounter2 < numlines)
                secondline = myreader.ReadLine
                mycounter2 += 1
            Loop
            ' Cleared so the search below does its own read instead of reusing the last skipped
            ' line.
            secondline = Nothing
            Importrun = True
        End If

        mycounter = 0

        'Read the second line and start importing all the lines from the file... 
        Do While mycounter < 30 And secondline = Nothing 'we'll try thirty reads (for blank lines) and then give up.
            secondline = myreader.ReadLine
            If secondline <> Nothing Then
                mycounter = 0
                Importrun = False
            End If
            mycounter2 += 1
            If secondline <> Nothing And secondline <> "" Then
                ' Comment lines are passed over here while any "#Date:" among them updates
                ' filedate for the lines that follow.
                Do While secondline IsNot Nothing AndAlso secondline.IndexOf("#") = 0 'pass any of the comment lines. Note: each time we read a comment line, keep checking if this is a new date entry line
                    If secondline.IndexOf("#Date: ") = 0 Then
                        filedate = secondline.Substring(7, 10)
                    End If
                    secondline = myreader.ReadLine
                    mycounter2 += 1
                Loop
            End If
            If secondline <> Nothing Then
                ' An excluded line is set to Nothing in this branch, so the loop reads on without
                ' counting a strike.
                If numexclusions > 0 And FTPSync = False Then
                    For k = 0 To numexclusions - 1
                        If secondline <> Nothing Then
                            If secondline.ToUpper.IndexOf(exclusions(k) & " ") <> -1 Then
                                secondline = Nothing
                                Exit For
                            End If
                        End If
                    Next
                End If
                If FTPSync Then
                    If secondline.ToUpper.IndexOf("]SENT") = -1 Then secondline = Nothing
                End If

            Else
                mycounter = mycounter + 1 'add to strikes if we time out on this particular line...
            End If
        Loop

        'read every line after this and start importing...stop when we get thirty empty reads in a row...
        Dim mystr As String = secondline
        ' No data line found, so only the bookkeeping is done.
        If mystr = Nothing Then GoTo L0
        secondline = Nothing
        ' mystr holds the line to insert while the next line is read ahead into secondline, so the
        ' loop knows when the file has ended.
        Do 'This is where we do most of our handling now... There is some handling before the loop for things like date exceptions (they should only happen once or twice)
            readercounter = 0
            colcounter = 0
            If mystr <> Nothing Then
                ' A line with no space ends the import for the rest of the file, not just that
                ' line.
                If mystr.IndexOf(" ") = -1 Then Exit Do
                mystr = mysql_escape_string(mystr)
                ' After escaping, each space becomes "','", so "a b c" later sits in VALUES as
                ' ('a','b','c').
                mystr = mystr.Replace(" ", "','")
                If timecolumn <> 999 Then
                    If hasDateColumn Then
                        ' Finds the first '-' and steps back 4 characters to the start of a
                        ' yyyy-mm-dd value. filedate is replaced when that start lies at or after
                        ' position 0, the line's first field in the W3C layout.
                        datepos = mystr.IndexOf("-") - 4 ' there's room here for error, but if we have 4 digit years...and the year is 2000-2009, we've got a problem!
                        If datepos >= 0 Then filedate = mystr.Substring(datepos, 10)
                    End If
                    ' Two characters before the first colon is where hh:mm:ss starts; filedate and
                    ' a space go in front, giving a "yyyy-mm-dd hh:mm:ss" value for the time
                    ' column.
                    timepos = mystr.IndexOf(":") - 2 ' there's room here for error, but if we have 4 digit years... 
                    If timepos > 0 Then
                        mystr = mystr.Substring(0, timepos) & filedate & " " & mystr.Substring(timepos)
                    Else
                        ' Covers a time that is the first field (position 0) and a line with no
                        ' colon (position -3); both get filedate at the very start.
                        mystr = filedate & " " & mystr
                    End If
                End If
            End If



            mycounter = 0
            ' The same look-ahead as before the loop: comment lines are passed, "#Date:" lines
            ' update filedate, excluded lines are dropped without a strike.
            Do While mycounter < 30 And secondline = Nothing
                secondline = myreader.ReadLine
                If secondline <> Nothing Then mycounter = 0
                mycounter2 += 1
                If secondline <> Nothing And secondline <> "" Then
                    Do While secondline IsNot Nothing AndAlso secondline.IndexOf("#") = 0 'pass any of the comment lines...but check for date rollover
                        If secondline.IndexOf("#Date: ") = 0 Then
                            filedate = secondline.Substring(7, 10)
                        End If
                        secondline = myreader.ReadLine
                        mycounter2 += 1
                    Loop
                End If
                If secondline <> Nothing Then
                    If numexclusions > 0 And FTPSync = False Then
                        For k = 0 To numexclusions - 1
                            If secondline <> Nothing Then
                                If secondline.ToUpper.IndexOf(exclusions(k) & " ") <> -1 Then
                                    secondline = Nothing
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    If FTPSync Then
                        If secondline.ToUpper.IndexOf("]SENT") = -1 Then secondline = Nothing
                    End If
                Else
                    mycounter += 1 'add to strikes if we time out on this particular line...
                End If
            Loop
            firstline = mystr 'the line to insert now
            mystr = secondline 'the next line becomes the current line
            secondline = Nothing

            ' The column list has one entry per header field, so a line with a different number of
            ' fields fails and goes to the error handling.
            tmpsql = "insert into " & desttable & " "
            tmpsql = tmpsql & columnlist & " VALUES " & "('" & firstline
            tmpsql = tmpsql & "');"

            ' readercounter = 500 means "retry": a repair branch sets it and the insert runs
            ' again; success sets 0 and ends the loop, and a second failure while it is 500 counts
            ' an error and moves on, so each line gets at most one repair and retry.
            Do
                If sqlservertype = "PostgreSQL" Then
                    tmpsql = tmpsql.Replace("`", Chr(34))
                    ' The whole statement is lowercased, field values included.
                    tmpsql = tmpsql.ToLower 'PostgreSQL is case-sensitive...argh.
                End If
                Try
                    mycmd.Connection = sqlconn
                    mycmd.CommandText = tmpsql
                    mycmd.ExecuteNonQuery()
                    readercounter = 0
                Catch myerror As Odbc.OdbcException
                    If readercounter = 500 Then
                        numerrors += 1
                        Exit Do
                    End If
                    strcreateme = myerror.Message
                    'if the error is because the column doesn't exist:
                    If myerror.Message.Substring(myerror.Message.IndexOf("]") + 1, 17) = " Unknown column " Then
                        'add the column...then try again.
                        strcreateme = "ALTER TABLE " & desttable & " ADD COLUMN " & backquote
                        k = myerror.Message.IndexOf(quotechar) + 1 'position of first '
                        val = myerror.Message.IndexOf(quotechar, k) ' position of second '
                        If k < 0 Or val < 0 Then
                            quotechar = Chr(34)
                            k = myerror.Message.IndexOf(quotechar) + 1 'position of first '
                            val = myerror.Message.IndexOf(quotechar, k) ' position of second '
                        End If
                        ' The column name lies between the first two quotes: "Unknown column
                        ' 'cs_host' in 'field list'" gives cs_host.
                        strcreateme = strcreateme & backquote & EscapeIdentifier(myerror.Message.Substring(k, val - k)) 'pull the unknown column name out of the message
                        strcreateme = strcreateme & backquote & " " & Nullstr
                        If sqlservertype = "PostgreSQL" Then
                            strcreateme = strcreateme.ToLower
                        End If
                        showmessage("Adding column " & myerror.Message.Substring(k, val - k) & " for the web.")
                        mycmd.Connection = sqlconn
                        mycmd.CommandText = strcreateme
                        Try
                            mycmd.ExecuteNonQuery()
                            ' The retry is set only when the ALTER succeeds; otherwise the line is
                            ' left without a retry.
                            readercounter = 500
                        Catch ex As Odbc.OdbcException
                            showmessage(ex.Message)
                            numerrors += 1
                        End Try
                    ElseIf myerror.Message.IndexOf("column ") <> -1 And myerror.Message.IndexOf("too long") = -1 Then
                        'add the column...then try again.
                        strcreateme = "ALTER TABLE " & desttable & " ADD COLUMN "
                        k = myerror.Message.IndexOf(quotechar) + 1 'position of first '
                        val = myerror.Message.IndexOf(quotechar, k) ' position of second '
                        If k < 0 Or val < 0 Then
                            quotechar = Chr(34)
                            k = myerror.Message.IndexOf(quotechar) + 1 'position of first '
                            val = myerror.Message.IndexOf(quotechar, k) ' position of second '
                        End If
                        strcreateme = strcreateme & backquote & EscapeIdentifier(myerror.Message.Substring(k, val - k)) 'pull the unknown column name out of the message
                        strcreateme = strcreateme & backquote & " " & Nullstr
                        If sqlservertype = "PostgreSQL" Then
                            strcreateme = strcreateme.ToLower
                        End If
                        showmessage("Adding column " & myerror.Message.Substring(k, val - k) & " for the web.")
                        mycmd.Connection = sqlconn
                        mycmd.CommandText = strcreateme
                        Try
                            mycmd.ExecuteNonQuery()
                            readercounter = 500
                        Catch ex As Odbc.OdbcException
                            showmessage(ex.Message)
                            numerrors += 1
                        End Try
                    ElseIf myerror.Message.IndexOf("column ") <> -1 And myerror.Message.IndexOf("too long") <> -1 Then
                        'String Data, right truncated
                        strcreateme = "ALTER TABLE " & desttable & " MODIFY COLUMN " & backquote
                        k = myerror.Message.IndexOf(quotechar) + 1 'position of first '
                        val = myerror.Message.IndexOf(quotechar, k) ' position of second '
                        If k < 0 Or val < 0 Then
                            quotechar = Chr(34)
                            k = myerror.Message.IndexOf(quotechar) + 1 'position of first '
                            val = myerror.Message.IndexOf(quotechar, k) ' position of second '
                        End If
                        strcreateme = strcreateme & EscapeIdentifier(myerror.Message.Substring(k, val - k)) 'pull the unknown column name out of the message
                        strcreateme = strcreateme & backquote & " " & MemoStr
                        If sqlservertype = "PostgreSQL" Then
                            strcreateme = strcreateme.ToLower
                        End If
                        mycmd.CommandText = strcreateme
                        mycmd.Connection = sqlconn
                        Try
                            mycmd.ExecuteNonQuery()
                        Catch ex As Odbc.OdbcException
                            showmessage(ex.Message)
                        End Try
                        ' Set outside the Try, so the insert is retried once even if the ALTER
                        ' failed.
                        readercounter = 500
                    ElseIf myerror.Message.ToUpper.IndexOf("COLUMN COUNT") <> -1 And readercounter <> 500 Then         '(jet)
                        ' A column-count error drops a trailing "-" value, so ('a','b','-')
                        ' becomes ('a','b'), then retries once; every ",'-')" in the statement is
                        ' replaced.
                        tmpsql = tmpsql.Replace(",'-')", ")")
                        readercounter = 500
                    Else
                        ' Any other failure is counted and the line is left out.
                        numerrors += 1
                    End If
                End Try
            Loop While readercounter = 500
            readercounter = 0
            colcounter = 0
            ' Ends after 30 empty reads in a row with no line waiting to insert.
            If mycounter = 30 And mystr = Nothing Then Exit Do 'this means we've hit several eof's in a row...should be the end of the file...
        Loop


' Reached at normal end and from the early exits for a file without a usable "#Fields:" line or
' data line.
L0:     ImportrunGlobal = Importrun
        'Update table logging this log file as imported...store the number of lines
        numrows = mycounter2 - mycounter
        If numrows < 0 Then numrows = 0

        ' First pass inserts a row with updatecount 1; a longer file updates numlines and bumps
        ' the count; otherwise only the count is bumped.
        If numlines = 0 Then
            datecommand = "INSERT INTO iisimported (updatecount,webname,filename,numlines) VALUES (1,'" & mysql_escape_string(desttable) & "','" & mysql_escape_string(srcfile) & "'," & numrows & ")"
        ElseIf numrows > numlines Then
            datecommand = "UPDATE iisimported set numlines=" & numrows & ",updatecount=updatecount+1 WHERE webname='" & mysql_escape_string(desttable) & "' AND filename='" & mysql_escape_string(srcfile) & "'"
        Else
            datecommand = "UPDATE iisimported set updatecount=updatecount+1 WHERE webname='" & mysql_escape_string(desttable) & "' AND filename='" & mysql_escape_string(srcfile) & "'"
        End If
        ' Write to the database that we've imported this file... 
        If datecommand <> Nothing Then
            Try
                mycmd.Connection = sqlconn
                mycmd.CommandText = datecommand
                mycmd.ExecuteNonQuery()
            Catch ex As Odbc.OdbcException
                showmessage(ex.Message)
                showmessage("The query was: " & vbCr & datecommand)
            End Try
        End If
        ' Close errors are ignored so they do not replace an earlier message.
        Try
            sqlconn.Close()
            mycmd.Dispose()
            sqlconn.Dispose()
            myreader.Close()
            myreader.Dispose()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Doubles the quote characters of the current server so they stand as literal characters
    ''' inside the quoted identifier.
    ''' </summary>
    Private Function EscapeIdentifier(ByVal name As String) As String
        If sqlservertype = "PostgreSQL" Then
            Return name.Replace("`", "``").Replace(Chr(34), Chr(34) & Chr(34))
        End If
        Return name.Replace("`", "``")
    End Function

    ''' <summary>
    ''' Public entry for the cleanup steps; any exception is shown as a message with a
    ''' crawler-deletion prefix.
    ''' </summary>
    Sub run_cleanups_safe()
        Try
            run_cleanups()
        Catch ex As Exception
            showmessage("Error during crawler entry deletion: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on desttable in a fixed order: age purge, crawler delete, "_rv" creation and fill,
    ''' image delete, then OPTIMIZE or VACUUM.
    ''' </summary>
    Private Sub run_cleanups()
        Dim sqlconn As New Odbc.OdbcConnection(MyConString)
        Dim mycmd As New Odbc.OdbcCommand
        Dim deletecommand As String
        Dim backquote As Char = "`"
        Dim NoDeleteALL As Boolean = False
        Dim numdeleted As Integer = 0
        deletecommand = Nothing
        numdeleted = 0
        If sqlservertype = "PostgreSQL" Then backquote = Chr(34)
        'delete removable rows
        Try
            sqlconn.Open()
            mycmd.Connection = sqlconn
        Catch ex As Exception
            showmessage("Error during crawler cleanup: connection setup failed: " & ex.Message)
            Exit Sub
        End Try
        'first, delete items older than RetainDays days
        If RetainDays > 2 Then
            ' PostgreSQL gets the number inside the interval text, such as interval '60 days';
            ' MySQL uses an ODBC "?" parameter.
            deletecommand = "DELETE FROM " & desttable & " WHERE ""time""<now()-interval '" & RetainDays & " days'"
            If sqlservertype <> "PostgreSQL" Then
                deletecommand = "DELETE FROM " & desttable & " WHERE `time`<now()-interval ? day"
                mycmd.Parameters.AddWithValue("RetainDays", RetainDays)
            End If
            Try
                mycmd.CommandText = deletecommand
                ' ExecuteNonQuery returns the number of rows deleted, shown in the message.
                numdeleted = mycmd.ExecuteNonQuery()
                showmessage(numdeleted & " Log entries older than " & RetainDays & " have been deleted")
            Catch ex As Exception
                showmessage("Error during purge of old log entries: " & ex.Message)
            End Try
            ' Cleared so the parameter is not sent with the later statements that reuse this
            ' command.
            mycmd.Parameters.Clear()

        End If
        If DeleteALL And NoDeleteALL = False Then
            ' On PostgreSQL the statement is lowercased before running, so every pattern is
            ' matched in lowercase.
            deletecommand = "DELETE FROM " & desttable & " WHERE " & backquote & "cs(User_Agent)" & backquote & " like '%crawler%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%Googlebot%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%msnbot%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%Crawler%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%crawler%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%WebTrends%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%RssReader%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%SearchBot%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%gator.com%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%Feed%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%bloglines%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%SharpReader%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%robot%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%RSS%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%JetBrains%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%psbot%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%NetNewsWire%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%SBIder%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%spider%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%Spider%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%MJ12bot%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%Yahoo-Blogs%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%findlinks%' OR " & backquote & "cs(User_Agent)" & backquote & " like '%LinkWalker%' "
            If sqlservertype = "PostgreSQL" Then
                deletecommand = deletecommand.Replace("cs(User_Agent)", "cs(user_agent)")
            End If
            ' A failure, for example when the table has no such column, clears haveCSAgent and is
            ' not shown.
            If DeleteALL And haveCSAgent Then
                Try
                    mycmd.Connection = sqlconn
                    If sqlservertype = "PostgreSQL" Then
                        deletecommand = deletecommand.ToLower 'PostgreSQL is case-sensitive...
                    End If
                    mycmd.CommandText = deletecommand
                    mycmd.ExecuteNonQuery()
                Catch ex As Odbc.OdbcException
                    haveCSAgent = False
                End Try
            End If
        End If

        ' One row per visitor address and day; the primary key on both columns keeps each pair
        ' unique.
        deletecommand = "CREATE TABLE IF NOT EXISTS " & desttable & "_rv (ipaddressrv char(50),aton_iprv double(15,0),dayrv bigint,scountry char(50),primary key(ipaddressrv(50),dayrv))"
        If sqlservertype = "PostgreSQL" Then
            ' No IF NOT EXISTS here, so an existing table raises an error that the EXISTS check
            ' below hides.
            deletecommand = "CREATE TABLE " & desttable & "_rv (ipaddressrv inet default NULL,dayrv integer default NULL,scountry varchar(50),primary key(ipaddressrv,dayrv))"
        End If
        Try
            mycmd.Connection = sqlconn
            mycmd.CommandText = deletecommand
            If NoDeleteALL = False Then mycmd.ExecuteNonQuery()
        Catch ex As Odbc.OdbcException
            If ex.Message.ToUpper.IndexOf("EXISTS") = -1 And ex.Message.ToUpper.IndexOf("DUPLICATE") = -1 Then showmessage("Error creating the table for real visitor IPs! " & ex.Message)
        End Try

        ' Counts an address for a day only if it requested a .JPG or .GIF file in any letter case;
        ' REPLACE overwrites a pair already in the table.
        deletecommand = "REPLACE INTO " & desttable & "_rv  (ipaddressrv,aton_iprv,dayrv) SELECT DISTINCT c_ip,INET_ATON(c_ip),TO_DAYS(time) FROM " & desttable & " WHERE UPPER(cs_uri_stem) LIKE '%.JPG' OR UPPER(cs_uri_stem) LIKE '%.GIF' GROUP BY c_ip,TO_DAYS(time)"
        If sqlservertype = "PostgreSQL" Then
            deletecommand = "INSERT INTO " & desttable & "_rv  (ipaddressrv,dayrv) SELECT inet(c_ip) as myip,CAST(to_char(time,'J') AS BIGINT) as uniqueday FROM " & desttable & " as q1 LEFT JOIN " & desttable & "_rv as q2 ON (q2.ipaddressrv=inet(q1.c_ip) AND q2.dayrv=CAST(to_char(q1.time,'J') AS BIGINT)) WHERE q2.ipaddressrv IS NULL AND (UPPER(cs_uri_stem) LIKE '%.JPG' OR UPPER(cs_uri_stem) LIKE '%.GIF') GROUP BY myip,uniqueday"
            ' The left join on "_rv" keeps only address/day pairs not stored yet, the day being
            ' the Julian day number; the iptocountry range join adds a country, and an empty
            ' country_name stores the address text instead.
            deletecommand = "INSERT INTO " & desttable & "_rv  (ipaddressrv,dayrv,scountry) SELECT inet(c_ip) as myip,CAST(to_char(time,'J') AS BIGINT) as uniqueday,CASE WHEN (country_name NOT LIKE '_%') THEN CAST(c_ip AS VARCHAR) ELSE country_name END FROM " & desttable & " as q1 LEFT JOIN " & desttable & "_rv as q2 ON (q2.ipaddressrv=inet(q1.c_ip) AND q2.dayrv=CAST(to_char(q1.time,'J') AS BIGINT)) LEFT JOIN iptocountry on q1.c_ip::inet>=iptocountry.ip_from::inet AND q1.c_ip::inet<=iptocountry.ip_to::inet WHERE q2.ipaddressrv IS NULL AND (UPPER(cs_uri_stem) LIKE '%.JPG' OR UPPER(cs_uri_stem) LIKE '%.GIF') GROUP BY myip,country_name,uniqueday"
        End If
        Try
            mycmd.Connection = sqlconn
            mycmd.CommandText = deletecommand
            ' Skipped for FTP logs, which have no image requests to count.
            If NoDeleteALL = False And FTPSync = False Then mycmd.ExecuteNonQuery()
        Catch ex As Odbc.OdbcException
            If ex.Message.ToUpper.IndexOf("EXISTS") = -1 And ex.Message.ToUpper.IndexOf("DUPLICATE") = -1 Then showmessage("Error inserting values into the table for real visitor IPs! " & ex.Message)
        End Try
        deletecommand = Nothing
        ' Builds a WHERE for the image types selected; with neither flag set the command stays
        ' Nothing and no delete runs.
        If excludeJPG Or excludeGIF Then deletecommand = "DELETE FROM " & desttable & " WHERE "
        If excludeJPG And excludeGIF Then deletecommand &= "UPPER(cs_uri_stem) LIKE '%.JPG' OR UPPER(cs_uri_stem) LIKE '%.GIF'"
        If excludeJPG = False And excludeGIF Then deletecommand &= "UPPER(cs_uri_stem) LIKE '%.GIF'"
        If excludeJPG And excludeGIF = False Then deletecommand &= "UPPER(cs_uri_stem) LIKE '%.JPG'"
        If deletecommand <> Nothing And NoDeleteALL = False Then
            Try
                mycmd.Connection = sqlconn
                mycmd.CommandText = deletecommand
                mycmd.ExecuteNonQuery()
            Catch ex As Odbc.OdbcException
                If ex.Message.ToUpper.IndexOf("EXISTS") = -1 Then showmessage("Error during crawler deletion: removing unnecessary values from the log table failed: " & ex.Message)
            End Try
        End If
        'optimize myisam tables...
        If sqlservertype = "MySQL" And NoDeleteALL = False Then
            deletecommand = "OPTIMIZE TABLE " & desttable
            Try
                mycmd.Connection = sqlconn
                mycmd.CommandText = deletecommand
                mycmd.ExecuteNonQuery()
            Catch ex As Odbc.OdbcException
                If ex.Message.ToUpper.IndexOf("EXISTS") = -1 Then showmessage("Error during crawler deletion: optimizing the log table failed: " & ex.Message)
            End Try
        End If
        If sqlservertype = "PostgreSQL" And NoDeleteALL = False Then
            deletecommand = "VACUUM " & desttable
            Try
                mycmd.Connection = sqlconn
                mycmd.CommandText = deletecommand
                mycmd.ExecuteNonQuery()
            Catch ex As Odbc.OdbcException
                showmessage("Error during crawler deletion: optimizing the log table failed: " & ex.Message)
            End Try
        End If
        sqlconn.Close()
        mycmd.Dispose()
    End Sub


End Class
