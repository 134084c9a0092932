' Starts FbSqlHelper on a database file of its own: dotnet run --project 001_RalraLiaFirebird/example [path]
Module Program

    ''' <summary>
    ''' Builds one parameter for the helper's ArrayList overloads, and the size should match the
    ''' column: 40 for the VARCHAR(40) NAME, 20 for the CHAR(20) output PNAME, and 0 where the type
    ''' is Integer.
    ''' </summary>
    Function Param(ByVal psName As String, ByVal peType As FbDbType, ByVal peDirection As ParameterDirection, ByVal poValue As Object, ByVal piSize As Integer) As FbSqlHelperParameterStructure
        Dim lo_Param As New FbSqlHelperParameterStructure
        lo_Param.PARAMETER_NAME = psName
        lo_Param.PARAMETER_FBSQLDBTYPE = peType
        lo_Param.PARAMETER_DIRECTION = peDirection
        lo_Param.PARAMETER_VALUE = poValue
        lo_Param.PARAMETER_SIZE = piSize
        Return lo_Param
    End Function

    Sub Main(ByVal args As String())
        ' A path given as the first argument is made absolute; otherwise the same file name in the
        ' temp folder is used on every run.
        Dim lsPath As String = If(args.Length > 0, Path.GetFullPath(args(0)), Path.Combine(Path.GetTempPath(), "ralralia-example.fdb"))
        ' ServerType=1 with the fbembed client library runs the embedded engine in this process,
        ' so no server needs to be running.
        Dim lsConnectionString As String = "User=SYSDBA;Database=" & lsPath & ";ServerType=1;ClientLibrary=fbembed"

        ' Setup: a new database with a table and a procedure that has an output parameter.
        File.Delete(lsPath)
        ' The File.Delete before this line lets each run start with a new database; File.Delete
        ' raises no error when the file does not exist yet.
        ExampleDatabase.Create(lsConnectionString)
        Console.WriteLine("database: " & lsPath)

        Dim lo_Helper As New FbSqlHelper
        ' The tests expect 0 here when the database opens, and an FbException when it cannot be
        ' opened.
        Console.WriteLine("Test_DatabaseConnection: " & lo_Helper.Test_DatabaseConnection(lsConnectionString))

        ' The second name holds an apostrophe, which goes in only as a parameter value and never
        ' inside the SQL text.
        For Each lo_Row As Object() In {New Object() {1, "Ann"}, New Object() {2, "Bo O'Brien"}}
            Dim lo_Insert As New ArrayList From {Param("@ID", FbDbType.Integer, ParameterDirection.Input, lo_Row(0), 0),
                                                 Param("@NAME", FbDbType.VarChar, ParameterDirection.Input, lo_Row(1), 40)}
            ' Each insert touches one row, so this prints 1 twice.
            Console.WriteLine("ExecuteNonQuery insert with parameters: " & lo_Helper.ExecuteNonQuery(lsConnectionString, "INSERT INTO PERSON (ID, NAME) VALUES (@ID, @NAME)", lo_Insert) & " row")
        Next
        ' No parameter list is passed, and UPPER changes both rows, so this prints 2; the names
        ' become "ANN" and "BO O'BRIEN".
        Console.WriteLine("ExecuteNonQuery update: " & lo_Helper.ExecuteNonQuery(lsConnectionString, "UPDATE PERSON SET NAME = UPPER(NAME)") & " rows")
        ' The output entry starts as Nothing, and its size 20 matches the procedure's CHAR(20)
        ' PNAME.
        Dim lo_Output As New ArrayList From {Param("@PID", FbDbType.Integer, ParameterDirection.Input, 2, 0),
                                             Param("@PNAME", FbDbType.Char, ParameterDirection.Output, Nothing, 20)}
        ' The text has no "SELECT ", so it runs as the procedure GET_NAME; the returned count is
        ' ignored, and the result is read back from lo_Output.
        lo_Helper.ExecuteNonQuery(lsConnectionString, "GET_NAME", lo_Output)
        ' Entry 1 is PNAME, cast back from Object. "BO O'BRIEN" is 10 characters in a CHAR(20),
        ' and the brackets show whether trailing padding is left; the tests expect it trimmed.
        Console.WriteLine("ExecuteNonQuery procedure GET_NAME, output PNAME: [" & CType(lo_Output(1), FbSqlHelperParameterStructure).PARAMETER_VALUE & "]")

        Dim lo_ById As New ArrayList From {Param("@ID", FbDbType.Integer, ParameterDirection.Input, 1, 0)}
        ' The reader holds its own connection, so it must be closed; the tests show that Close
        ' also ends the attachment.
        Dim lo_Reader As FbDataReader = lo_Helper.ExecuteDataReader(lsConnectionString, "SELECT ID, NAME FROM PERSON ORDER BY ID")
        While lo_Reader.Read()
            Console.WriteLine("ExecuteDataReader: " & lo_Reader.GetInt32(0) & " " & lo_Reader.GetString(1))
        End While
        lo_Reader.Close()
        lo_Reader = lo_Helper.ExecuteDataReader(lsConnectionString, "SELECT NAME FROM PERSON WHERE ID = @ID", lo_ById)
        ' Read's result goes unchecked because ID 1 was inserted above.
        lo_Reader.Read()
        Console.WriteLine("ExecuteDataReader with parameters: " & lo_Reader.GetString(0))
        lo_Reader.Close()

        ' Without parameters the result table is named "DATA", while the parameterised call below
        ' names it "Table", as the tests also expect.
        Console.WriteLine("ExecuteDataSet: " & lo_Helper.ExecuteDataSet(lsConnectionString, "SELECT ID, NAME FROM PERSON").Tables("DATA").Rows.Count & " rows in DATA")
        lo_ById = New ArrayList From {Param("@ID", FbDbType.Integer, ParameterDirection.Input, 2, 0)}
        Console.WriteLine("ExecuteDataSet with parameters: " & lo_Helper.ExecuteDataSet(lsConnectionString, "SELECT NAME FROM PERSON WHERE ID = @ID", lo_ById).Tables("Table").Rows(0)(0))

        ' The tests expect a NewDataSet root with one DATA element per row.
        Console.WriteLine("ExecuteXml: " & lo_Helper.ExecuteXml(lsConnectionString, "SELECT ID, NAME FROM PERSON ORDER BY ID"))
        lo_ById = New ArrayList From {Param("@ID", FbDbType.Integer, ParameterDirection.Input, 1, 0)}
        Console.WriteLine("ExecuteXml with parameters: " & lo_Helper.ExecuteXml(lsConnectionString, "SELECT NAME FROM PERSON WHERE ID = @ID", lo_ById))

        Console.WriteLine("ExecuteScalar: " & lo_Helper.ExecuteScalar(lsConnectionString, "SELECT COUNT(*) FROM PERSON"))
        lo_ById = New ArrayList From {Param("@ID", FbDbType.Integer, ParameterDirection.Input, 2, 0)}
        Console.WriteLine("ExecuteScalar with parameters: " & lo_Helper.ExecuteScalar(lsConnectionString, "SELECT NAME FROM PERSON WHERE ID = @ID", lo_ById))

        ' "O'Brien" becomes O"Brien, and the reverse call turns it back.
        Dim lsSwapped As String = lo_Helper.Replace_QuotesWithDoubleQuotes("O'Brien")
        Console.WriteLine("Replace_QuotesWithDoubleQuotes: " & lsSwapped & ", back: " & lo_Helper.Replace_DoubleQuotesWithQuotes(lsSwapped))

        ' A harmless mistake: a table name that does not exist.
        Try
            ' The table PERSONS does not exist; the FbException comes out of the helper uncaught.
            lo_Helper.ExecuteScalar(lsConnectionString, "SELECT COUNT(*) FROM PERSONS")
        Catch loEx As FbException
            ' The engine's message can span lines, so it is joined onto one line.
            Console.WriteLine("mistake, as expected: " & loEx.Message.Replace(Environment.NewLine, " "))
        End Try
    End Sub

End Module
