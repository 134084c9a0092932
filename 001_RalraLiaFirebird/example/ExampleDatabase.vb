' The example's database, which the tests make too: a new file with table PERSON and procedure
' GET_NAME, whose output parameter PNAME is a CHAR(20).
Public Module ExampleDatabase

    Public Sub Create(ByVal psConnectionString As String)
        FbConnection.CreateDatabase(psConnectionString)
        Using lo_Connection As New FbConnection(psConnectionString)
            lo_Connection.Open()
            For Each lsSql As String In {"CREATE TABLE PERSON (ID INTEGER NOT NULL, NAME VARCHAR(40))",
                                         "CREATE PROCEDURE GET_NAME (PID INTEGER) RETURNS (PNAME CHAR(20)) AS BEGIN SELECT NAME FROM PERSON WHERE ID = :PID INTO :PNAME; END"}
                Using lo_Command As New FbCommand(lsSql, lo_Connection)
                    lo_Command.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

End Module
