''' <summary>
''' The connection string that ConnectionManager proved, kept in a JSON file beside the program.
''' mOldConnectionString is the string read at start and is not written.
''' </summary>
Public Class ConfigDBConnection
    Public Const cFileName As String = "DBConnection.js"
    Public Property mConnectionString As String
    <JsonIgnore>
    Public Property mOldConnectionString As String

    Public Shared Function read() As HandleInfoResult(Of ConfigDBConnection)
        Return ConfigJSONBase(Of ConfigDBConnection).read(cFileName)
    End Function

    Public Function write() As HandleResult(Of String)
        Return ConfigJSONBase(Of ConfigDBConnection).write(Me, cFileName)
    End Function
End Class
