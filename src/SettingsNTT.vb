''' <summary>
''' Loads the synchronization settings from the database into the module-level fields of Module1.
''' load_parameters places an encrypted file named itrsettings_sec.xml in the working directory. It
''' gets that file either from the ODBC files table through RetrieveBinFile, or, when sqlservertype
''' is PostgreSQL, from a large object whose oid is stored in files row 1, via PG_RetrieveBinFile
''' and PG_RetrieveUsingLOM. It then decrypts the file to itrsettings.xml, deserializes it into a
''' config object, overwrites and deletes the plaintext file, copies the values into the module
''' fields and finally calls load_messages. sqlservertype and MyConString must be set beforehand,
''' plus npgconstring for PostgreSQL; failures before the copy step are reported through showmessage
''' and return without changing the module fields.
''' </summary>
<System.Serializable(), System.AttributeUsage(System.AttributeTargets.All, Inherited:=True, AllowMultiple:=False)> Public NotInheritable Class SettingsNTT
    Public Sub load_parameters()
        Dim settings As New config
        Dim mycrypt As encrypt
        Dim mystreamwriter As System.IO.StreamWriter
        Dim mystreamreader As System.IO.StreamReader
        Dim fileresult As Integer
        Try
            fileresult = 0
            If sqlservertype <> "PostgreSQL" Then
                ' The index parameter of RetrieveBinFile is a String, so the 1 is converted
                ' implicitly and bound as the file_id value.
                fileresult = RetrieveBinFile(1, "itrsettings_sec.xml")
            End If
            If sqlservertype = "PostgreSQL" Then
                fileresult = PG_RetrieveBinFile("itrsettings_sec.xml")
            End If
            ' A non-zero result means no file was produced: RetrieveBinFile returns 999 when no
            ' row matches, and PG_RetrieveBinFile returns 1 when the oid row is missing or
            ' unreadable. The failure is reported only when an event log is attached, so a run
            ' without one returns silently.
            If fileresult <> 0 Then
                If eventlogmod IsNot Nothing Then
                    showmessage("Loading synchronization parameters failed with result: " & fileresult)
                End If
                Exit Sub
            End If
        Catch myerror As Odbc.OdbcException
            showmessage("Error in settings db retrieval: " & myerror.Message)
        End Try
        mycrypt = New encrypt
        Try
            ' Both file names are relative, so the files live in the process's current directory.
            ' If no encrypted file is present, the method returns without changing anything.
            If System.IO.File.Exists("itrsettings_sec.xml") = True Then
                ' Decrypt_File writes the plaintext XML to itrsettings.xml, and the serializer
                ' reads it straight back.
                mycrypt.Decrypt_File("MPO.9777", "itrsettings_sec.xml", "itrsettings.xml")

                mystreamreader = New System.IO.StreamReader("itrsettings.xml")
                Dim myserializer As New System.Xml.Serialization.XmlSerializer(GetType(config))
                ' XmlSerializer maps the XML elements onto the public members of config by name. A
                ' file whose root or contents do not match raises an exception, which the Catch
                ' below handles.
                settings = CType(myserializer.Deserialize(mystreamreader), config)
                mystreamreader.Close()
            Else
                Exit Sub
            End If
        Catch myerror As Exception
            ' Any decryption or deserialization failure closes the reader if it was opened,
            ' removes the plaintext file and returns; both branches of the If below exit the same
            ' way.
            showmessage("Error in settings decryption: " & myerror.Message)
            If mystreamreader IsNot Nothing Then mystreamreader.Close()
            System.IO.File.Delete("itrsettings.xml")
            If fileresult = 0 Then
                Exit Sub
            Else
                Exit Sub
            End If

        End Try
        ' The plaintext file is overwritten with one fixed line before it is deleted, so the
        ' decrypted settings text is replaced in the file before the delete.
        mystreamwriter = New System.IO.StreamWriter("itrsettings.xml")
        mystreamwriter.WriteLine("Dead End")
        mystreamwriter.Close()
        System.IO.File.Delete("itrsettings.xml")
        ' The encrypted copy is deleted only on the non-PostgreSQL path; on PostgreSQL it stays in
        ' the working directory.
        If sqlservertype <> "PostgreSQL" Then
            System.IO.File.Delete("itrsettings_sec.xml")
        End If

        ' From here on, the deserialized values replace the module fields one by one, without any
        ' checks.
        MailServerName = settings.MailServerName
        mailfrom = settings.mailfrom
        phpsite = settings.phpsite
        SMTPAuthenticate = settings.SMTPAuthenticate
        SMTPUsername = settings.SMTPUsername
        SMTPPassword = settings.SMTPPassword
        SysCurrency = settings.SysCurrency

        'Search settings
        aduser1 = settings.aduser1
        aduser2 = settings.aduser2
        aduser3 = settings.aduser3
        aduser4 = settings.aduser4

        adcomputer1 = settings.adcomputer1
        adcomputer2 = settings.adcomputer2
        adcomputer3 = settings.adcomputer3
        adcomputer4 = settings.adcomputer4


        aduactive1 = settings.aduactive1
        aduactive2 = settings.aduactive2
        aduactive3 = settings.aduactive3
        aduactive4 = settings.aduactive4

        adcactive1 = settings.adcactive1
        adcactive2 = settings.adcactive2
        adcactive3 = settings.adcactive3
        adcactive4 = settings.adcactive4

        NSMdatabase1 = settings.NSMdatabase1
        NSMusername1 = settings.NSMusername1
        NSMpassword1 = settings.NSMpassword1
        NSMserver1 = settings.NSMserver1
        NSMlocation1 = settings.NSMlocation1
        NSMactive1 = settings.NSMactive1

        NSMdatabase2 = settings.NSMdatabase2
        NSMusername2 = settings.NSMusername2
        NSMpassword2 = settings.NSMpassword2
        NSMserver2 = settings.NSMserver2
        NSMlocation2 = settings.NSMlocation2
        NSMactive2 = settings.NSMactive2

        NSMdatabase3 = settings.NSMdatabase3
        NSMusername3 = settings.NSMusername3
        NSMpassword3 = settings.NSMpassword3
        NSMserver3 = settings.NSMserver3
        NSMlocation3 = settings.NSMlocation3
        NSMactive3 = settings.NSMactive3

        IMdatabase1 = settings.IMdatabase1
        IMusername1 = settings.IMusername1
        IMpassword1 = settings.IMpassword1
        IMserver1 = settings.IMserver1
        IMlocation1 = settings.IMlocation1
        IMactive1 = settings.IMactive1

        IMdatabase2 = settings.IMdatabase2
        IMusername2 = settings.IMusername2
        IMpassword2 = settings.IMpassword2
        IMserver2 = settings.IMserver2
        IMlocation2 = settings.IMlocation2
        IMactive2 = settings.IMactive2

        WSUSdatabase1 = settings.WSUSdatabase1
        WSUSusername1 = settings.WSUSusername1
        WSUSpassword1 = settings.WSUSpassword1
        WSUSserver1 = settings.WSUSserver1
        WSUSlocation1 = settings.WSUSlocation1
        WSUSactive1 = settings.WSUSactive1

        WSUSdatabase2 = settings.WSUSdatabase2
        WSUSusername2 = settings.WSUSusername2
        WSUSpassword2 = settings.WSUSpassword2
        WSUSserver2 = settings.WSUSserver2
        WSUSlocation2 = settings.WSUSlocation2
        WSUSactive2 = settings.WSUSactive2

        NSSdatabase1 = settings.NSSdatabase1
        NSSusername1 = settings.NSSusername1
        NSSpassword1 = settings.NSSpassword1
        NSSserver1 = settings.NSSserver1
        NSSlocation1 = settings.NSSlocation1
        NSSactive1 = settings.NSSactive1

        NSSdatabase2 = settings.NSSdatabase2
        NSSusername2 = settings.NSSusername2
        NSSpassword2 = settings.NSSpassword2
        NSSserver2 = settings.NSSserver2
        NSSlocation2 = settings.NSSlocation2
        NSSactive2 = settings.NSSactive2

        NSSdatabase3 = settings.NSSdatabase3
        NSSusername3 = settings.NSSusername3
        NSSpassword3 = settings.NSSpassword3
        NSSserver3 = settings.NSSserver3
        NSSlocation3 = settings.NSSlocation3
        NSSactive3 = settings.NSSactive3

        UpdateWSUS = settings.UpdateWSUS
        UpdateNSM = settings.UpdateNSM
        UpdateSIM = settings.UpdateSIM
        UpdateNSS = settings.UpdateNSS
        UpdateADU = settings.UpdateADU
        UpdateADC = settings.UpdateADC
        RunScripts = settings.RunScripts

        ' Notification texts are loaded last, over a separate connection. If that connection
        ' fails, the error is reported, but the settings copied above stay in place.
        load_messages()
    End Sub
    ''' <summary>
    ''' Writes the binary column of the files row whose file_id equals index to destfile. The query
    ''' uses a positional ? placeholder, so the parameter name passed to AddWithValue does not
    ''' matter. Returns 0 when at least one row matched and 999 when none did; a failed Open is not
    ''' caught here and reaches the caller.
    ''' </summary>
    Public Function RetrieveBinFile(ByVal index As String, ByVal destfile As String) As Integer
        Dim Connection As Odbc.OdbcConnection

        Dim Command As Odbc.OdbcCommand
        Dim Cursor As Odbc.OdbcDataReader
        Const ChunkSize As Integer = 100
        Dim outbuf(ChunkSize - 1) As Byte
        Dim bytesRead As Int64
        Dim fsDestFile As System.IO.FileStream
        Dim bwDestFile As System.IO.BinaryWriter
        Dim startindex As Int64 = 0
        Dim strquery As String = ""
        Dim fileresult As Integer = 999

        Connection = New Odbc.OdbcConnection(MyConString)
        Connection.Open()
        Command = New Odbc.OdbcCommand("SELECT * From files " & _
            "Where (file_id = ?) ", Connection)
        Command.Parameters.AddWithValue("file_id", index)

        ' With CloseConnection, Cursor.Close also closes the connection.
        Cursor = Command.ExecuteReader(CommandBehavior.CloseConnection)

        fileresult = 999
        Do While Cursor.Read()
            'Open file for writing
            strquery = Cursor.GetString(0)

            ' FileMode.Create truncates an existing file, so if several rows match, destfile ends
            ' up holding only the last row's data.
            fsDestFile = New System.IO.FileStream(destfile, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            bwDestFile = New System.IO.BinaryWriter(fsDestFile)
            startindex = 0 'Reset the starting byte.
            ' Read the bytes into outbuf.
            Try
                ' Column 1 holds the file bytes. If this first read throws, the error is only
                ' reported and bytesRead keeps its earlier value, which is 0 for the first row, so
                ' the chunk loop is skipped.
                bytesRead = Cursor.GetBytes(1, startindex, outbuf, 0, ChunkSize)
            Catch myerror As Odbc.OdbcException

                showmessage(myerror.Message)
            End Try
            ' Continue while there are still bytes beyond the size of the buffer.
            Do While bytesRead = ChunkSize

                ' Write the buffer to the file.
                bwDestFile.Write(outbuf)
                ' Trace for a 250-byte value: the first two reads return 100 bytes each, and each
                ' chunk is written and flushed here. The third read returns 50, which ends the
                ' loop and leaves those bytes for the final write.
                bwDestFile.Flush()

                ' Reset the starting byte for the next call to GetBytes.
                startindex += ChunkSize

                ' Read the next chunk.
                bytesRead = Cursor.GetBytes(1, startindex, outbuf, 0, ChunkSize)
            Loop

            ' Write the remaining buffer.
            Try
                ' Errors from this final write are swallowed. For example, when the last read
                ' returned 0 bytes the count is -1, Write throws, and the file keeps only the full
                ' chunks.
                bwDestFile.Write(outbuf, 0, CInt(bytesRead - 1))
            Catch
            End Try
            bwDestFile.Flush()

            ' Close the output file.

            bwDestFile.Close()
            fsDestFile.Close()
            'Close File for writing
            fileresult = 0
        Loop

        ' Close the cursor and connection.
        Cursor.Close()

        Connection.Close()
        RetrieveBinFile = fileresult
    End Function
    ''' <summary>
    ''' Reads the large-object oid from files row 1 and hands it to PG_RetrieveUsingLOM. Returns 1
    ''' when the row is missing or cannot be read and 0 otherwise, because errors from the
    ''' large-object read are only reported, not returned.
    ''' </summary>
    Private Function PG_RetrieveBinFile(ByVal destfilepath As String) As Integer
        Dim retvalue As Integer
        Try
            retvalue = 0
            Dim myconnection As New Odbc.OdbcConnection(MyConString)
            ' The ::oid cast returns the large-object identifier stored in the line column. That
            ' value is read through ODBC with MyConString, while the object itself is opened
            ' through Npgsql with npgconstring, so both connection strings must reach the same
            ' database.
            Dim mycommand As New Odbc.OdbcCommand("SELECT line::oid from files where file_id=1")
            Dim myreader As Odbc.OdbcDataReader = Nothing
            myconnection.Open()
            mycommand.Connection = myconnection
            Try
                myreader = mycommand.ExecuteReader
            Catch dberror As Odbc.OdbcException
                showmessage("Error retrieving the LOM value: " & dberror.Message)
            Finally
                ' Finally also runs when ExecuteReader fails, so a missing reader, an empty result
                ' and a failed query all set retvalue to 1. A successful Read leaves the reader on
                ' the first row for the GetValue call below.
                If myreader Is Nothing OrElse myreader.Read() = False Then retvalue = 1
            End Try
            If retvalue = 0 Then
                PG_RetrieveUsingLOM(CInt(myreader.GetValue(0)), destfilepath)
                myreader.Close()
            End If
            mycommand.Dispose()
            myconnection.Close()
        Catch ex As Exception
            showmessage("Error in retrieving LOM number: " & ex.Message)
            retvalue = 1
        End Try
        Return retvalue
    End Function
    ''' <summary>
    ''' Opens the large object identified by oid through Npgsql and writes its bytes to
    ''' DestFilePath. PostgreSQL large-object calls must run inside a transaction, which is why the
    ''' transaction begins before the LargeObjectManager is created. Exceptions are reported through
    ''' showmessage.
    ''' </summary>
    Private Function PG_RetrieveUsingLOM(ByVal oid As Integer, ByVal DestFilePath As String) As Integer
        Try
            Dim myconnection As New Npgsql.NpgsqlConnection
            Dim filebytes() As Byte
            Dim mystream As IO.MemoryStream = New IO.MemoryStream
            myconnection.ConnectionString = npgconstring
            myconnection.Open()

            Dim myTran As Npgsql.NpgsqlTransaction = myconnection.BeginTransaction
            Dim lm As NpgsqlTypes.LargeObjectManager = New NpgsqlTypes.LargeObjectManager(myconnection)
            Dim myLo As NpgsqlTypes.LargeObject = lm.Open(oid, NpgsqlTypes.LargeObjectManager.READWRITE)
            ReDim filebytes(myLo.Size())
            Dim OutFile As IO.FileStream
            ' Read returns its own array, which replaces the one allocated by ReDim; that returned
            ' array is what gets written to the file below.
            filebytes = myLo.Read(myLo.Size() - 1)
            mystream.Write(filebytes, 0, myLo.Size - 1)
            myLo.Close()
            myTran.Commit()
            myconnection.Close()
            myconnection.Dispose()
            ' FileMode.Create replaces any existing file at DestFilePath.
            OutFile = New System.IO.FileStream(DestFilePath, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            OutFile.Write(filebytes, 0, filebytes.Length)
            OutFile.Close()

        Catch ex As Exception
            showmessage("Error in retrieving LOM settings: " & ex.Message)
        End Try
    End Function
End Class
