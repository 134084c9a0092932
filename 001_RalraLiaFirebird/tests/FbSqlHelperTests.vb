' The example's database in a temp folder, made once for the class, with (1, 'Ann') and (2, 'Bo')
' in table PERSON.
Public Class TestDatabase
    Implements IDisposable

    ''' <summary>
    ''' Set once in the constructor; every test in FbSqlHelperTests reads it through the fixture.
    ''' </summary>
    Public ReadOnly ConnectionString As String
    ''' <summary>
    ''' A new, uniquely named temp folder per fixture, so no earlier run's file gets in the way.
    ''' </summary>
    Private ReadOnly csFolder As String = Directory.CreateTempSubdirectory().FullName

    Public Sub New()
        ' Pooling=false makes each Close detach from the database, which lets Dispose delete the
        ' folder and lets the attachment count in ExecuteDataReader_CloseClosesConnection fall to
        ' 0.
        ConnectionString = "User=SYSDBA;Database=" & Path.Combine(csFolder, "test.fdb") & ";ServerType=1;ClientLibrary=fbembed;Pooling=false"
        ExampleDatabase.Create(ConnectionString)
        Using lo_Connection As New FbConnection(ConnectionString)
            lo_Connection.Open()
            ' The tests depend on exactly these two rows: IDs 1 and 2, named "Ann" and "Bo".
            For Each lo_Row As Object() In {New Object() {1, "Ann"}, New Object() {2, "Bo"}}
                ' With no column list, the values must follow the table's column order, ID then
                ' NAME.
                Using lo_Command As New FbCommand("INSERT INTO PERSON VALUES (@ID, @NAME)", lo_Connection)
                    lo_Command.Parameters.Add("@ID", lo_Row(0))
                    lo_Command.Parameters.Add("@NAME", lo_Row(1))
                    lo_Command.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes the folder with the .fdb inside; any attachment still open would block this.
        Directory.Delete(csFolder, True)
    End Sub
End Class


''' <summary>
''' One TestDatabase is shared by every test in the class. The tests that update rows leave the
''' names unchanged, so results do not depend on test order.
''' </summary>
Public Class FbSqlHelperTests
    Implements IClassFixture(Of TestDatabase)

    Private ReadOnly cs As String
    Private ReadOnly co_Helper As New FbSqlHelper

    Public Sub New(ByVal po_Database As TestDatabase)
        cs = po_Database.ConnectionString
    End Sub

    ''' <summary>
    ''' Returns a one-item list, so it can be passed straight in or merged with AddRange. Size 20
    ''' covers the CHAR(20) output PNAME.
    ''' </summary>
    Private Shared Function Param(ByVal psName As String, ByVal peType As FbDbType, ByVal peDirection As ParameterDirection, ByVal poValue As Object) As ArrayList
        Dim lo_Param As New FbSqlHelperParameterStructure
        lo_Param.PARAMETER_NAME = psName
        lo_Param.PARAMETER_FBSQLDBTYPE = peType
        lo_Param.PARAMETER_DIRECTION = peDirection
        lo_Param.PARAMETER_VALUE = poValue
        lo_Param.PARAMETER_SIZE = 20
        Return New ArrayList From {lo_Param}
    End Function

    <Fact>
    Public Sub TestDatabaseConnection_ReturnsZero()
        Assert.Equal(0, co_Helper.Test_DatabaseConnection(cs))
    End Sub

    <Fact>
    Public Sub ExecuteDataReader_ReadsRows()
        ' The second Read returning False shows that ID 2 matches only one row.
        Using lo_Reader As FbDataReader = co_Helper.ExecuteDataReader(cs, "SELECT NAME FROM PERSON WHERE ID = @ID", Param("@ID", FbDbType.Integer, ParameterDirection.Input, 2))
            Assert.True(lo_Reader.Read())
            Assert.Equal("Bo", lo_Reader.GetString(0))
            Assert.False(lo_Reader.Read())
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteDataSet_NamesItsTable()
        ' The same helper names its table "DATA" without parameters and "Table" with them, and
        ' this test pins both names.
        Assert.Equal(2, co_Helper.ExecuteDataSet(cs, "SELECT ID, NAME FROM PERSON").Tables("DATA").Rows.Count)
        Dim lo_Params As ArrayList = Param("@ID", FbDbType.Integer, ParameterDirection.Input, 1)
        Dim lo_Table As DataTable = co_Helper.ExecuteDataSet(cs, "SELECT NAME FROM PERSON WHERE ID = @ID", lo_Params).Tables("Table")
        Assert.Equal("Ann", CStr(lo_Table.Rows(0)("NAME")))
        ' The caller's parameters are still there to use again.
        Assert.Equal(1, lo_Params.Count)
    End Sub

    <Fact>
    Public Sub ExecuteXml_WritesRowsAsData()
        Dim lo_Params As ArrayList = Param("@ID", FbDbType.Integer, ParameterDirection.Input, 1)
        ' Carriage returns are removed, so the expected two-space-indented XML matches whichever
        ' line ending is written.
        Assert.Equal("<NewDataSet>" & vbLf & "  <DATA>" & vbLf & "    <NAME>Ann</NAME>" & vbLf & "  </DATA>" & vbLf & "</NewDataSet>",
                     CStr(co_Helper.ExecuteXml(cs, "SELECT NAME FROM PERSON WHERE ID = @ID", lo_Params)).Replace(vbCr, ""))
        Assert.Equal(1, lo_Params.Count)
    End Sub

    <Fact>
    Public Sub ExecuteScalar_ReturnsFirstValue()
        Assert.Equal(1, co_Helper.ExecuteScalar(cs, "select MIN(ID) from PERSON"))
        Dim lo_Params As ArrayList = Param("@ID", FbDbType.Integer, ParameterDirection.Input, 2)
        Assert.Equal("Bo", CStr(co_Helper.ExecuteScalar(cs, "SELECT NAME FROM PERSON WHERE ID = @ID", lo_Params)))
        Assert.Equal(1, lo_Params.Count)
    End Sub

    <Fact>
    Public Sub ExecuteNonQuery_ReturnsRowsAffected()
        ' TRIM changes nothing in the VARCHAR names but still counts both rows, so the result is
        ' 2.
        Assert.Equal(2, co_Helper.ExecuteNonQuery(cs, "UPDATE PERSON SET NAME = TRIM(NAME)"))
    End Sub

    <Fact>
    Public Sub Replace_SwapsQuotes()
        Assert.Equal("O""Brien", co_Helper.Replace_QuotesWithDoubleQuotes("O'Brien"))
        Assert.Equal("O'Brien", co_Helper.Replace_DoubleQuotesWithQuotes("O""Brien"))
    End Sub

    ''' <summary>
    ''' GET_NAME returns CHAR(20), so "Ann" arrives padded to 20 characters, and Trim is needed
    ''' before comparing.
    ''' </summary>
    <Fact>
    Public Sub CommandType_ProcedureNameOrAtSign()
        ' No "SELECT ": the text is a procedure name.
        Assert.Equal("Ann", co_Helper.ExecuteScalar(cs, "GET_NAME", Param("@PID", FbDbType.Integer, ParameterDirection.Input, 1)).ToString.Trim)
        ' No "SELECT " but an "@": the text is run as it stands.
        Assert.Equal("Bo", co_Helper.ExecuteScalar(cs, "UPDATE PERSON SET NAME = NAME WHERE ID = @ID RETURNING NAME", Param("@ID", FbDbType.Integer, ParameterDirection.Input, 2)).ToString.Trim)
    End Sub

    <Fact>
    Public Sub ExecuteNonQuery_OutputsComeBackTrimmed()
        Dim lo_Params As ArrayList = Param("@PID", FbDbType.Integer, ParameterDirection.Input, 2)
        ' AddRange appends the output entry as item 1, after the input @PID.
        lo_Params.AddRange(Param("@PNAME", FbDbType.Char, ParameterDirection.Output, Nothing))
        co_Helper.ExecuteNonQuery(cs, "GET_NAME", lo_Params)
        ' The same list object is read after the call, with the CHAR(20) value expected as "Bo"
        ' without padding.
        Assert.Equal("Bo", CStr(CType(lo_Params(1), FbSqlHelperParameterStructure).PARAMETER_VALUE))
        ' An InputOutput parameter's value goes in, and the returned value comes back in its place.
        lo_Params = Param("@ID", FbDbType.Integer, ParameterDirection.InputOutput, 2)
        ' RETURNING NAME hands "Bo" back through @ID, which went in as 2.
        co_Helper.ExecuteNonQuery(cs, "UPDATE PERSON SET NAME = NAME WHERE ID = @ID RETURNING NAME", lo_Params)
        Assert.Equal("Bo", CStr(CType(lo_Params(0), FbSqlHelperParameterStructure).PARAMETER_VALUE))
    End Sub

    <Fact>
    Public Sub ExecuteDataReader_CloseClosesConnection()
        ' Counts this user's other attachments, leaving out the one running this query.
        Const lsOthers As String = "SELECT COUNT(*) FROM MON$ATTACHMENTS WHERE MON$USER = CURRENT_USER AND MON$ATTACHMENT_ID <> CURRENT_CONNECTION"
        Dim lo_Reader As FbDataReader = co_Helper.ExecuteDataReader(cs, "SELECT ID FROM PERSON")
        ' While the reader is open, its connection is the single other attachment.
        Assert.Equal(1, co_Helper.ExecuteScalar(cs, lsOthers))
        lo_Reader.Close()
        Assert.Equal(0, co_Helper.ExecuteScalar(cs, lsOthers))
    End Sub

    <Fact>
    Public Sub Errors_AreThrown()
        Assert.Throws(Of FbException)(Function() co_Helper.ExecuteDataSet(cs, "SELECT NAME FROM NO_SUCH_TABLE"))
        ' A database that cannot be opened gives the engine's error.
        Assert.Throws(Of FbException)(Function() co_Helper.Test_DatabaseConnection(cs.Replace("test.fdb", "missing.fdb")))
        ' Only the file name changes, so the connection fails on the missing database and not on
        ' the query.
        Assert.Throws(Of FbException)(Function() co_Helper.ExecuteScalar(cs.Replace("test.fdb", "missing.fdb"), "SELECT 1 FROM RDB$DATABASE"))
    End Sub
End Class
