' Runs SQL text or stored procedures against a Firebird database and returns the result as a data
' reader, a DataSet, an XML string, a single value or an affected-row count. Each Execute method
' and the connection test gets a freshly opened connection through FbSqlHelperCommon, which builds
' an FbSqlHelperConnection from the trimmed connection string and opens it. The method then builds
' an FbCommand with the shared timeout and chooses text or stored procedure by searching the
' statement for keywords. Overloads that take an ArrayList turn each FbSqlHelperParameterStructure
' into an FbParameter. Methods that return a reader leave the connection open and tie it to the
' reader; all others close and dispose it in Finally before returning.
Imports FirebirdSql.Data.FirebirdClient
Imports System.Data.Common


Public Class FbSqlHelper
    ''' <summary>
    ''' Command timeout in seconds, applied to every FbCommand this instance builds. Nothing in the
    ''' class changes it, so every call waits at most 60 seconds.
    ''' </summary>
    Private ciTimeOut As Integer = 60


    'försöker koppla upp sig mot databasen
    Public Function Test_DatabaseConnection(ByVal psConnectionString As String) As Integer
        ' Opening the connection is the whole test. Success returns 0, and a failure surfaces only
        ' as the rethrown exception, never as another return code. If the open fails, this
        ' variable stays Nothing and the null-conditional calls in Finally do nothing.
        Dim lo_DBConnection As FbConnection = Nothing


        Try
            lo_DBConnection = Get_DBConnection(psConnectionString)

        Catch loEx As FbException
            Throw loEx
        Catch loEx As Exception
            Throw loEx
        Finally
            'STÄNGER databasanslutningen
            lo_DBConnection?.Close()
            lo_DBConnection?.Dispose()
        End Try

        ' Reached only when the open succeeded, after Finally has already closed the test
        ' connection.
        Return 0
    End Function


    'executes a query
    'returning result in a fbdatareader
    Public Function ExecuteDataReader(ByVal psConnectionString As String, ByVal psQuery As String) As FbDataReader
        ' On success the connection is deliberately left open, because the returned reader needs
        ' it. The caller owns the reader and must close it; closing it also closes the connection.
        Dim lo_DataReader As FbDataReader = Nothing
        Dim lo_FbSqlConnection As FbConnection = Nothing
        Dim lo_FbSqlCommand As FbCommand = Nothing

        Try
            lo_FbSqlConnection = Get_DBConnection(psConnectionString)
            lo_FbSqlCommand = New FbCommand(psQuery, lo_FbSqlConnection)
            ' The type is chosen by finding "SELECT " anywhere in the upper-cased text. For
            ' example, "select * from T" matches and runs as Text, while a bare name such as
            ' "P_GET" runs as StoredProcedure. A SELECT followed by a newline or tab instead of a
            ' space does not match.
            lo_FbSqlCommand.CommandTimeout = ciTimeOut

            'TEXT om den är en fråga
            If psQuery.ToUpper.IndexOf("SELECT ") > -1 Then
                lo_FbSqlCommand.CommandType = CommandType.Text
            Else
                'annars en lagrad procedyr
                lo_FbSqlCommand.CommandType = CommandType.StoredProcedure
            End If
            ' CloseConnection hands the connection's lifetime to the reader. That is why there is
            ' no Finally here to close it.
            lo_DataReader = lo_FbSqlCommand.ExecuteReader(CommandBehavior.CloseConnection)

            Return lo_DataReader

        Catch loEx As FbException
            ' On failure no reader exists to close the connection, so it is disposed here before
            ' the exception is rethrown.
            lo_FbSqlConnection?.Dispose()
            Throw loEx
        Catch loEx As Exception
            lo_FbSqlConnection?.Dispose()
            Throw loEx
        End Try
    End Function
    'executes a query with parameters
    'returning result in a fbdatareader
    Public Function ExecuteDataReader(ByVal psConnectionString As String, _
                                 ByVal psQuery As String, _
                                 ByRef poParameterStructures As ArrayList) As FbDataReader

        Dim lo_DataReader As FbDataReader
        Dim lo_FbSqlConnection As FbConnection = Nothing

        Dim lo_FbSqlParameter As FbParameter = Nothing
        Dim lo_FbSqlCommand As FbCommand = Nothing


        Try
            lo_FbSqlConnection = Get_DBConnection(psConnectionString)

            lo_FbSqlCommand = New FbCommand(psQuery, lo_FbSqlConnection)
            ' Besides "SELECT ", any '@' in the statement forces Text. For example, "UPDATE T SET
            ' A = @A" runs as text, while a bare procedure name with no '@' still runs as
            ' StoredProcedure. Or evaluates both tests every time.
            lo_FbSqlCommand.CommandTimeout = ciTimeOut

            'TEXT om den är en fråga eller om den innehåller något värde!
            If psQuery.IndexOf("@") > -1 Or psQuery.ToUpper.IndexOf("SELECT ") > -1 Then
                lo_FbSqlCommand.CommandType = CommandType.Text
            Else
                lo_FbSqlCommand.CommandType = CommandType.StoredProcedure
            End If

            'attacherar parametrar
            If poParameterStructures IsNot Nothing Then
                ' Every list element must be an FbSqlHelperParameterStructure. Another type makes
                ' the For Each cast fail, and the Catch below then disposes the connection and
                ' rethrows.
                For Each lo_FbSqlHelperParameterStructure As FbSqlHelperParameterStructure In poParameterStructures
                    lo_FbSqlParameter = New FbParameter
                    lo_FbSqlParameter.ParameterName = lo_FbSqlHelperParameterStructure.PARAMETER_NAME
                    lo_FbSqlParameter.FbDbType = lo_FbSqlHelperParameterStructure.PARAMETER_FBSQLDBTYPE
                    lo_FbSqlParameter.Direction = lo_FbSqlHelperParameterStructure.PARAMETER_DIRECTION
                    ' Input and InputOutput parameters get a value and a size. Output parameters get
                    ' only a size. ReturnValue parameters match neither case and are added with just a
                    ' name, type and direction.
                    Select Case lo_FbSqlParameter.Direction
                        ' Input and InputOutput parameters get a value and a size.
                        Case ParameterDirection.Input, ParameterDirection.InputOutput
                            lo_FbSqlParameter.Value = lo_FbSqlHelperParameterStructure.PARAMETER_VALUE
                            lo_FbSqlParameter.Size = lo_FbSqlHelperParameterStructure.PARAMETER_SIZE
                        Case ParameterDirection.Output
                            lo_FbSqlParameter.Size = lo_FbSqlHelperParameterStructure.PARAMETER_SIZE
                    End Select
                    ' Parameters are added in list order, one FbParameter per structure.
                    lo_FbSqlCommand.Parameters.Add(lo_FbSqlParameter)
                Next
            End If


            lo_DataReader = lo_FbSqlCommand.ExecuteReader(CommandBehavior.CloseConnection)


            ' This overload never writes output values back and never reassigns
            ' poParameterStructures, so the caller's list is left as it was passed.
            Return lo_DataReader

        Catch loEx As FbException
            lo_FbSqlConnection?.Dispose()
            Throw loEx
        Catch loEx As Exception
            lo_FbSqlConnection?.Dispose()
            Throw loEx
        End Try

    End Function


    'executes a query
    'with result in a Dataset
    Public Function ExecuteDataSet(ByVal psConnectionString As String, ByVal psQuery As String) As DataSet
        ' Same type selection as the reader version. The rows land in a table named "DATA", and
        ' the connection is closed before the caller gets the DataSet.
        Dim lo_DataSet As DataSet = Nothing
        Dim lo_FbSqlConnection As FbConnection = Nothing
        Dim lo_FbSqlCommand As FbCommand = Nothing
        Dim lo_FbSqlDataAdapter As FbDataAdapter = Nothing

        Try
            lo_FbSqlConnection = Get_DBConnection(psConnectionString)

            lo_FbSqlCommand = New FbCommand(psQuery, lo_FbSqlConnection)
            lo_FbSqlCommand.CommandTimeout = ciTimeOut

            'TEXT om den är en fråga
            If psQuery.ToUpper.IndexOf("SELECT ") > -1 Then
                lo_FbSqlCommand.CommandType = CommandType.Text
            Else
                'annars en lagrad procedyr
                lo_FbSqlCommand.CommandType = CommandType.StoredProcedure
            End If

            'get the data into a dataadapter and dataset
            lo_FbSqlDataAdapter = New FbDataAdapter()
            ' The adapter runs the command over the connection that is already open. Closing that
            ' connection stays the job of Finally.
            lo_FbSqlDataAdapter.SelectCommand = lo_FbSqlCommand
            lo_DataSet = New DataSet()
            'fill the dataset
            lo_FbSqlDataAdapter.Fill(lo_DataSet, "DATA")

            ' Returning from inside Try still runs Finally first. The command and connection are
            ' therefore disposed before the caller receives the DataSet, which holds its own copy
            ' of the rows.
            Return lo_DataSet


        Catch loEx As FbException
            Throw loEx
        Catch loEx As Exception
            Throw loEx
        Finally
            lo_FbSqlCommand?.Dispose()

            'STÄNGER databasanslutningen
            lo_FbSqlConnection?.Close()
            lo_FbSqlConnection?.Dispose()
        End Try
    End Function
    'executes a query with parameters
    'with result in a Dataset
    Public Function ExecuteDataSet(ByVal psConnectionString As String, _
                                 ByVal psQuery As String, _
                                 ByRef poParameterStructures As ArrayList) As DataSet

        ' Collects the same structures in the same order. The caller's ByRef variable is replaced
        ' with this list after a successful fill.
        Dim lo_parameterStructuresNEW As New ArrayList

        Dim lo_DataSet As DataSet

        Dim lo_FbSqlConnection As FbConnection = Nothing
        Dim lo_FbSqlParameter As FbParameter
        Dim lo_FbSqlCommand As FbCommand = Nothing
        Dim lo_FbSqlDataAdapter As FbDataAdapter = Nothing

        Try
            lo_FbSqlConnection = Get_DBConnection(psConnectionString)
            lo_FbSqlCommand = New FbCommand(psQuery, lo_FbSqlConnection)
            lo_FbSqlCommand.CommandTimeout = ciTimeOut

            'TEXT om den är en fråga eller om den innehåller något värde!
            If psQuery.IndexOf("@") > -1 Or psQuery.ToUpper.IndexOf("SELECT ") > -1 Then
                lo_FbSqlCommand.CommandType = CommandType.Text
            Else
                lo_FbSqlCommand.CommandType = CommandType.StoredProcedure
            End If

            'attacherar parametrar
            If poParameterStructures IsNot Nothing Then
                For Each lo_FbSqlHelperParameterStructure As FbSqlHelperParameterStructure In poParameterStructures
                    lo_FbSqlParameter = New FbParameter
                    lo_FbSqlParameter.ParameterName = lo_FbSqlHelperParameterStructure.PARAMETER_NAME
                    lo_FbSqlParameter.FbDbType = lo_FbSqlHelperParameterStructure.PARAMETER_FBSQLDBTYPE
                    lo_FbSqlParameter.Direction = lo_FbSqlHelperParameterStructure.PARAMETER_DIRECTION
                    Select Case lo_FbSqlParameter.Direction
                        Case ParameterDirection.Input, ParameterDirection.InputOutput
                            lo_FbSqlParameter.Value = lo_FbSqlHelperParameterStructure.PARAMETER_VALUE
                            lo_FbSqlParameter.Size = lo_FbSqlHelperParameterStructure.PARAMETER_SIZE
                        Case ParameterDirection.Output
                            lo_FbSqlParameter.Size = lo_FbSqlHelperParameterStructure.PARAMETER_SIZE
                    End Select
                    lo_FbSqlCommand.Parameters.Add(lo_FbSqlParameter)
                    ' Only structures that were turned into parameters are collected. If the input
                    ' list is Nothing, this list stays empty.
                    lo_parameterStructuresNEW.Add(lo_FbSqlHelperParameterStructure)
                Next
            End If

            'få datan in i en dataadapter och dataset
            lo_FbSqlDataAdapter = New FbDataAdapter()
            lo_FbSqlDataAdapter.SelectCommand = lo_FbSqlCommand
            ' Unlike the one-argument overload, Fill gets no table name here, so the table takes
            ' the adapter's default name "Table" rather than "DATA".
            lo_DataSet = New DataSet()
            'fylla dataset
            lo_FbSqlDataAdapter.Fill(lo_DataSet)

        Catch loEx As FbException
            Throw loEx
        Catch loEx As Exception
            Throw loEx
        Finally
            'STÄNGER databasanslutningen
            lo_FbSqlConnection?.Close()
            ' Only the connection is closed here; the command is released along with it.
            lo_FbSqlConnection?.Dispose()
        End Try

        ' The caller's variable now points to the rebuilt list. It holds the same structures, in
        ' the same order.
        poParameterStructures = lo_parameterStructuresNEW

        ' On an exception the rethrow leaves before the ByRef assignment above, so the caller's
        ' list reference stays as passed. On success a caller that passed Nothing gets back an
        ' empty ArrayList.
        Return lo_DataSet
    End Function


    'executes a query
    'with xml result from the database
    Public Function ExecuteXml(ByVal psConnectionString As String, ByVal psQuery As String) As Object
        ' The "" start value never reaches the caller. Either GetXml replaces it, or an exception
        ' is rethrown before the Return.
        Dim loReturn As Object = ""

        Dim lo_DataSet As DataSet = Nothing
        Dim lo_FbSqlConnection As FbConnection = Nothing
        Dim lo_FbSqlCommand As FbCommand = Nothing
        Dim lo_FbSqlDataAdapter As FbDataAdapter = Nothing

        Try
            lo_FbSqlConnection = Get_DBConnection(psConnectionString)
            lo_FbSqlCommand = New FbCommand(psQuery, lo_FbSqlConnection)
            lo_FbSqlCommand.CommandTimeout = ciTimeOut

            'TEXT om den är en fråga
            If psQuery.ToUpper.IndexOf("SELECT ") > -1 Then
                lo_FbSqlCommand.CommandType = CommandType.Text
            Else
                'annars en lagrad procedyr
                lo_FbSqlCommand.CommandType = CommandType.StoredProcedure
            End If


            lo_FbSqlDataAdapter = New FbDataAdapter()
            lo_FbSqlDataAdapter.SelectCommand = lo_FbSqlCommand
            lo_DataSet = New DataSet()
            ' Because the table is named "DATA", GetXml writes each row as a DATA element inside
            ' the DataSet's root element. The root has the DataSet's default name, since none is
            ' set here.
            lo_FbSqlDataAdapter.Fill(lo_DataSet, "DATA")
            'return xml
            loReturn = lo_DataSet.GetXml()

        Catch loEx As FbException
            Throw loEx
        Catch loEx As Exception
            Throw loEx
        Finally
            'STÄNGER databasanslutningen
            lo_FbSqlConnection?.Close()
            lo_FbSqlConnection?.Dispose()
        End Try


        ' Declared As Object, but on success it holds the String from GetXml.
        Return loReturn
    End Function


    'executes a query with parameters
    'with xml result from the database
    Public Function ExecuteXml(ByVal psConnectionString As String, _
                                 ByVal psQuery As String, _
                                 ByRef poParameterStructures As ArrayList) As Object
        ' Mirrors the parameterised DataSet overload: '@' or "SELECT " forces Text, and the
        ' structures are collected into a rebuilt list. The result is then serialised to XML
        ' instead of returned as a DataSet.
        Dim lo_parameterStructuresNEW As New ArrayList
        Dim loReturn As Object = ""
        Dim lo_DataSet As DataSet = Nothing
        Dim lo_FbSqlConnection As FbConnection = Nothing
        Dim lo_FbSqlParameter As FbParameter
        Dim lo_FbSqlCommand As FbCommand = Nothing
        Dim lo_FbSqlDataAdapter As FbDataAdapter = Nothing

        Try
            lo_FbSqlConnection = Get_DBConnection(psConnectionString)
            lo_FbSqlCommand = New FbCommand(psQuery, lo_FbSqlConnection)
            lo_FbSqlCommand.CommandTimeout = ciTimeOut

            'TEXT om den är en fråga eller om den innehåller något värde!
            If psQuery.IndexOf("@") > -1 Or psQuery.ToUpper.IndexOf("SELECT ") > -1 Then
                lo_FbSqlCommand.CommandType = CommandType.Text
            Else
                lo_FbSqlCommand.CommandType = CommandType.StoredProcedure
            End If

            'attacherar parametrar
            If poParameterStructures IsNot Nothing Then
                For Each lo_FbSqlHelperParameterStructure As FbSqlHelperParameterStructure In poParameterStructures
                    lo_FbSqlParameter = New FbParameter
                    lo_FbSqlParameter.ParameterName = lo_FbSqlHelperParameterStructure.PARAMETER_NAME
                    lo_FbSqlParameter.FbDbType = lo_FbSqlHelperParameterStructure.PARAMETER_FBSQLDBTYPE
                    lo_FbSqlParameter.Direction = lo_FbSqlHelperParameterStructure.PARAMETER_DIRECTION
                    Select Case lo_FbSqlParameter.Direction
                        Case ParameterDirection.Input, ParameterDirection.InputOutput
                            lo_FbSqlParameter.Value = lo_FbSqlHelperParameterStructure.PARAMETER_VALUE
                            lo_FbSqlParameter.Size = lo_FbSqlHelperParameterStructure.PARAMETER_SIZE
                        Case ParameterDirection.Output
                            lo_FbSqlParameter.Size = lo_FbSqlHelperParameterStructure.PARAMETER_SIZE
                    End Select
                    lo_FbSqlCommand.Parameters.Add(lo_FbSqlParameter)
                    ' Structures are added in input order so the rebuilt list matches the one the
                    ' caller passed.
                    lo_parameterStructuresNEW.Add(lo_FbSqlHelperParameterStructure)
                Next
            End If

            'få datan in i en dataadapter och dataset
            lo_FbSqlDataAdapter = New FbDataAdapter()
            lo_FbSqlDataAdapter.SelectCommand = lo_FbSqlCommand
            lo_DataSet = New DataSet()
            'fylla dataset
            lo_FbSqlDataAdapter.Fill(lo_DataSet, "DATA")
            'returnxml
            loReturn = lo_DataSet.GetXml()

        Catch loEx As FbException
            Throw loEx
        Catch loEx As Exception
            Throw loEx
        Finally
            'STÄNGER databasanslutningen
            lo_FbSqlConnection?.Close()
            ' The Finally closes the connection whether or not GetXml succeeded.
            lo_FbSqlConnection?.Dispose()
        End Try

        ' The caller's variable now points to the rebuilt list. It holds the same structures, in
        ' the same order.
        poParameterStructures = lo_parameterStructuresNEW

        ' The caller's list has already been replaced by the rebuilt one above, and output values
        ' were not copied into it.
        Return loReturn
    End Function

    'exekverar en skalär fråga
    'With result
    Public Function ExecuteScalar(ByVal psConnectionString As String, ByVal psQuery As String) As Object
        ' ExecuteScalar yields the first column of the first row. If the query returns no rows,
        ' the "" start value is replaced by Nothing. A database NULL in that cell comes back as
        ' DBNull.
        Dim loReturn As Object = ""

        Dim lo_FbSqlConnection As FbConnection = Nothing
        Dim lo_FbSqlCommand As FbCommand = Nothing

        Try


            lo_FbSqlConnection = Get_DBConnection(psConnectionString)
            lo_FbSqlCommand = New FbCommand(psQuery, lo_FbSqlConnection)
            lo_FbSqlCommand.CommandTimeout = ciTimeOut


            'TEXT om den är en fråga
            If psQuery.ToUpper.IndexOf("SELECT ") > -1 Then
                lo_FbSqlCommand.CommandType = CommandType.Text
            Else
                'annars en lagrad procedyr
                lo_FbSqlCommand.CommandType = CommandType.StoredProcedure
            End If

            ' Any further columns or rows the query produces are ignored.
            loReturn = lo_FbSqlCommand.ExecuteScalar()

        Catch loEx As FbException
            Throw loEx
        Catch loEx As Exception
            Throw loEx
        Finally
            ' The command is disposed before the connection is closed.
            lo_FbSqlCommand?.Dispose()

            'STÄNGER databasanslutningen
            lo_FbSqlConnection?.Close()
            lo_FbSqlConnection?.Dispose()
        End Try

        Return loReturn
    End Function
    'executes a scalar query with parameters
    'With result
    Public Function ExecuteScalar(ByVal psConnectionString As String, _
                                 ByVal psQuery As String, _
                                 ByRef poParameterStructures As ArrayList) As Object
        ' Same single-value behaviour as the plain overload, with parameters attached. As before,
        ' '@' forces Text and the structures are collected into a list that replaces the caller's
        ' on success.
        Dim lo_parameterStructuresNEW As New ArrayList
        Dim loReturn As Object = ""

        Dim lo_FbSqlConnection As FbConnection = Nothing
        Dim lo_FbSqlParameter As FbParameter
        Dim lo_FbSqlCommand As FbCommand = Nothing

        Try
            lo_FbSqlConnection = Get_DBConnection(psConnectionString)
            lo_FbSqlCommand = New FbCommand(psQuery, lo_FbSqlConnection)
            lo_FbSqlCommand.CommandTimeout = ciTimeOut

            'TEXT om den är en fråga eller om den innehåller något värde!
            If psQuery.IndexOf("@") > -1 Or psQuery.ToUpper.IndexOf("SELECT ") > -1 Then
                lo_FbSqlCommand.CommandType = CommandType.Text
            Else
                lo_FbSqlCommand.CommandType = CommandType.StoredProcedure
            End If

            'attacherar parametrar
            If poParameterStructures IsNot Nothing Then
                For Each lo_FbSqlHelperParameterStructure As FbSqlHelperParameterStructure In poParameterStructures
                    lo_FbSqlParameter = New FbParameter
                    lo_FbSqlParameter.ParameterName = lo_FbSqlHelperParameterStructure.PARAMETER_NAME
                    lo_FbSqlParameter.FbDbType = lo_FbSqlHelperParameterStructure.PARAMETER_FBSQLDBTYPE
                    lo_FbSqlParameter.Direction = lo_FbSqlHelperParameterStructure.PARAMETER_DIRECTION
                    Select Case lo_FbSqlParameter.Direction
                        Case ParameterDirection.Input, ParameterDirection.InputOutput
                            lo_FbSqlParameter.Value = lo_FbSqlHelperParameterStructure.PARAMETER_VALUE
                            lo_FbSqlParameter.Size = lo_FbSqlHelperParameterStructure.PARAMETER_SIZE
                        Case ParameterDirection.Output
                            lo_FbSqlParameter.Size = lo_FbSqlHelperParameterStructure.PARAMETER_SIZE
                    End Select
                    lo_FbSqlCommand.Parameters.Add(lo_FbSqlParameter)
                    lo_parameterStructuresNEW.Add(lo_FbSqlHelperParameterStructure)
                Next
            End If

            ' Output parameter values are not read back after this call, so the structures keep
            ' the values they had on input.
            loReturn = lo_FbSqlCommand.ExecuteScalar()

        Catch loEx As FbException
            Throw loEx
        Catch loEx As Exception
            Throw loEx
        Finally
            'DISPOSES THE COMMAND OBJEKT
            lo_FbSqlCommand?.Dispose()


            'STÄNGER databasanslutningen
            lo_FbSqlConnection?.Close()
            lo_FbSqlConnection?.Dispose()
        End Try

        ' The caller's variable now points to the rebuilt list. It holds the same structures, in
        ' the same order.
        poParameterStructures = lo_parameterStructuresNEW

        Return loReturn
    End Function

    'executes an action
    'Just non result
    Public Function ExecuteNonQuery(ByVal psConnectionString As String, ByVal psAction As String) As Integer
        ' Returns the count that ExecuteNonQuery reports. The 0 start value is overwritten on
        ' success and is never returned on failure, since the exception is rethrown.
        Dim liReturn As Integer = 0

        Dim lo_FbSqlConnection As FbConnection = Nothing
        Dim lo_FbSqlCommand As FbCommand = Nothing

        Try
            lo_FbSqlConnection = Get_DBConnection(psConnectionString)
            lo_FbSqlCommand = New FbCommand(psAction, lo_FbSqlConnection)
            ' Here the text test looks for "DELETE ", "INSERT " or "UPDATE " instead of "SELECT ".
            ' For example, "delete from T where ID = 1" runs as Text, while "P_CLEANUP" or a
            ' SELECT statement runs as StoredProcedure.
            lo_FbSqlCommand.CommandTimeout = ciTimeOut

            'TEXT om den är en fråga
            If psAction.ToUpper.IndexOf("DELETE ") > -1 Or psAction.ToUpper.IndexOf("INSERT ") > -1 Or psAction.ToUpper.IndexOf("UPDATE ") > -1 Then
                lo_FbSqlCommand.CommandType = CommandType.Text
            Else
                'annars en lagrad procedyr
                lo_FbSqlCommand.CommandType = CommandType.StoredProcedure
            End If

            liReturn = lo_FbSqlCommand.ExecuteNonQuery()

        Catch loEx As FbException
            Throw loEx
        Catch loEx As Exception
            Throw loEx
        Finally
            'DISPOSES THE COMMAND OBJEKT
            lo_FbSqlCommand?.Dispose()

            'STÄNGER databasanslutningen
            lo_FbSqlConnection?.Close()
            lo_FbSqlConnection?.Dispose()
        End Try

        Return liReturn
    End Function
    'executes an action with parameters
    'Just non result
    Public Function ExecuteNonQuery(ByVal psConnectionString As String, _
                                 ByVal psAction As String, _
                                 ByRef poParameterStructures As ArrayList) As Integer

        Dim liReturn As Integer = 0

        Dim lo_parameterStructuresNEW As New ArrayList

        Dim lo_FbSqlConnection As FbConnection = Nothing
        Dim lo_FbSqlParameter As FbParameter
        Dim lo_FbSqlCommand As FbCommand = Nothing

        Try
            lo_FbSqlConnection = Get_DBConnection(psConnectionString)

            lo_FbSqlCommand = New FbCommand(psAction, lo_FbSqlConnection)
            ' Unlike the other parameterised overloads, an '@' does not force Text here. For
            ' example, "EXECUTE PROCEDURE P(@X)" contains none of the three keywords and runs as
            ' StoredProcedure.
            lo_FbSqlCommand.CommandTimeout = ciTimeOut

            'TEXT om den är en fråga
            If psAction.ToUpper.IndexOf("DELETE ") > -1 Or _
               psAction.ToUpper.IndexOf("INSERT ") > -1 Or _
               psAction.ToUpper.IndexOf("UPDATE ") > -1 Then
                lo_FbSqlCommand.CommandType = CommandType.Text
            Else
                'annars en lagrad procedyr
                lo_FbSqlCommand.CommandType = CommandType.StoredProcedure
            End If


            'attacherar parametrar
            If poParameterStructures IsNot Nothing Then
                For Each lo_FbSqlHelperParameterStructure As FbSqlHelperParameterStructure In poParameterStructures
                    lo_FbSqlParameter = New FbParameter
                    lo_FbSqlParameter.ParameterName = lo_FbSqlHelperParameterStructure.PARAMETER_NAME
                    lo_FbSqlParameter.FbDbType = lo_FbSqlHelperParameterStructure.PARAMETER_FBSQLDBTYPE
                    lo_FbSqlParameter.Direction = lo_FbSqlHelperParameterStructure.PARAMETER_DIRECTION
                    Select Case lo_FbSqlParameter.Direction
                        Case ParameterDirection.Input, ParameterDirection.InputOutput
                            lo_FbSqlParameter.Value = lo_FbSqlHelperParameterStructure.PARAMETER_VALUE
                            lo_FbSqlParameter.Size = lo_FbSqlHelperParameterStructure.PARAMETER_SIZE
                        Case ParameterDirection.Output
                            lo_FbSqlParameter.Size = lo_FbSqlHelperParameterStructure.PARAMETER_SIZE
                    End Select
                    ' The rebuilt list is not filled in this loop; structures are collected only
                    ' after execution, once output values are known.
                    lo_FbSqlCommand.Parameters.Add(lo_FbSqlParameter)
                Next
            End If

            ' Output and InputOutput values are available on the command's parameters only after
            ' this call, which is why the copy-back loop comes next.
            liReturn = lo_FbSqlCommand.ExecuteNonQuery()

            ' Second pass over the caller's structures: it copies returned values back and builds
            ' the list the caller will receive.
            If poParameterStructures IsNot Nothing Then
                For Each lo_FbSqlHelperParameterStructure As FbSqlHelperParameterStructure In poParameterStructures
                    ' The direction is read from the structure, not the FbParameter. Input-only
                    ' structures skip the search but are still added to the rebuilt list below.
                    If lo_FbSqlHelperParameterStructure.PARAMETER_DIRECTION = ParameterDirection.InputOutput Or _
                        lo_FbSqlHelperParameterStructure.PARAMETER_DIRECTION = ParameterDirection.Output Then
                        ' This is a linear search over every command parameter, comparing names
                        ' after trimming both sides. For example, a structure named " @OUT "
                        ' matches a parameter named "@OUT". If two parameters share a trimmed
                        ' name, the later one's value is the one kept.
                        For Each lo_FbSqlParameter In lo_FbSqlCommand.Parameters
                            If lo_FbSqlParameter.ParameterName.Trim = lo_FbSqlHelperParameterStructure.PARAMETER_NAME.Trim Then
                                ' A Byte() value is decoded as ASCII and trimmed. Any other value
                                ' goes through ToString and Trim, so the value written back is
                                ' text in both cases; an integer 42 comes back as the string "42".
                                If lo_FbSqlParameter.Value.GetType.Name.Equals("Byte[]") Then
                                    lo_FbSqlHelperParameterStructure.PARAMETER_VALUE = System.Text.Encoding.ASCII.GetString(CType(lo_FbSqlParameter.Value, Byte())).Trim
                                Else
                                    lo_FbSqlHelperParameterStructure.PARAMETER_VALUE = lo_FbSqlParameter.Value.ToString.Trim
                                End If
                            End If
                        Next
                    End If

                    ' The updated loop variable is what gets added, so the rebuilt list carries
                    ' the written-back values whether the structure type is a class or a value
                    ' type. Contains skips an entry already in the list, so an input that appears
                    ' twice (by Equals) is returned once.
                    If Not lo_parameterStructuresNEW.Contains(lo_FbSqlHelperParameterStructure) Then
                        lo_parameterStructuresNEW.Add(lo_FbSqlHelperParameterStructure)
                    End If
                Next
            End If

        Catch loEx As FbException
            Throw loEx
        Catch loEx As Exception
            Throw loEx
        Finally
            'DISPOSES THE COMMAND OBJEKT
            lo_FbSqlCommand?.Dispose()

            'STÄNGER databasanslutningen
            lo_FbSqlConnection?.Close()
            lo_FbSqlConnection?.Dispose()
        End Try

        ' This is how output values reach the caller. It runs only after a successful execute, and
        ' a caller that passed Nothing gets an empty list.
        poParameterStructures = lo_parameterStructuresNEW


        Return liReturn
    End Function


    'Ersätter apostroferna med dubbla citattecken för att undvika fel i SQL Statements
    Public Function Replace_QuotesWithDoubleQuotes(ByVal psData As String) As String
        ' Each apostrophe becomes one double-quote character. For example, O'Brien becomes
        ' O"Brien. A null psData throws NullReferenceException.
        Return psData.Replace("'"c, """"c)
    End Function
    'Replaces the double quotes with apostrophes
    Public Function Replace_DoubleQuotesWithQuotes(ByVal psData As String) As String
        ' The reverse of the method above: O"Brien becomes O'Brien. A round trip through both
        ' methods restores the text only if it contained no double quotes to begin with.
        Return psData.Replace(""""c, "'"c)
    End Function


    ''' <summary>
    ''' Each call builds a new FbSqlHelperCommon and returns a connection that is already open.
    ''' Closing and disposing it is left to the calling method.
    ''' </summary>
    Private Function Get_DBConnection(ByVal psConnectionString As String) As FbConnection
        Dim lo_FbSqlHelperCommon As New FbSqlHelperCommon
        Return lo_FbSqlHelperCommon.Get_DBConnection(psConnectionString)
    End Function


End Class


''' <summary>
''' An assembly-internal step between FbSqlHelper and FbSqlHelperConnection. It holds no state of
''' its own.
''' </summary>
Friend Class FbSqlHelperCommon

#Region "Private internal methods"
    Friend Sub New()

    End Sub
    'gets an open connection to the database
    Friend Function Get_DBConnection(ByVal psConnectionString As String) As FbConnection
        Dim lo_FbSqlConnection As FbConnection = Nothing
        ' A new FbSqlHelperConnection is made per call, so the trimmed connection string is not
        ' kept between calls.
        Dim lo_FbSqlHelperConnection As New FbSqlHelperConnection(psConnectionString)
        Try

            ' The connection variable is passed ByRef. Execute_OpenConnection both creates and
            ' opens it, so on a normal return it holds an open FbConnection.
            lo_FbSqlHelperConnection.Execute_OpenConnection(lo_FbSqlConnection)

            Return lo_FbSqlConnection

        Catch loEx As FbException
            Throw loEx
        Catch loEx As Exception
            Throw loEx
        End Try

    End Function
#End Region
End Class


''' <summary>
''' Public type, but its constructor is Friend, so it can only be created inside this assembly, here
''' through FbSqlHelperCommon.
''' </summary>
Public Class FbSqlHelperConnection

    'SOME PRIVATE VARIABLES
    Private csConnectionString As String = ""

#Region "Public methods"


#End Region

#Region "Private internal methods"

    'CONSTRUCTOR
    Friend Sub New(ByVal psConnectionString As String)
        ' The connection string is trimmed once here, and every connection this instance opens
        ' uses that trimmed value. A null string throws NullReferenceException at Trim.
        csConnectionString = psConnectionString.Trim
    End Sub

    'OPENS A CONNECTION TO THE DATABASE
    Friend Sub Execute_OpenConnection(ByRef poFbSqlConnection As FbConnection)
        Try
            ' The caller's variable is set to the new connection before Open is attempted. It
            ' therefore already refers to the unopened FbConnection if Open throws.
            poFbSqlConnection = New FbConnection(csConnectionString)
            poFbSqlConnection.Open()

        Catch loEx As FbException
            Throw loEx
        Catch loEx As Exception
            Throw loEx
        End Try
    End Sub
#End Region
End Class
