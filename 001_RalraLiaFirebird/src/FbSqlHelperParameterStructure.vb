''' <summary>
''' One parameter for the FbSqlHelper overloads that take an ArrayList of parameters. It is a value
''' type: ExecuteNonQuery writes output values into its loop copies and hands the caller a rebuilt
''' list of them.
''' </summary>
Public Structure FbSqlHelperParameterStructure
    Public PARAMETER_NAME As String
    Public PARAMETER_FBSQLDBTYPE As FbDbType
    Public PARAMETER_DIRECTION As ParameterDirection
    Public PARAMETER_VALUE As Object
    Public PARAMETER_SIZE As Integer
End Structure
