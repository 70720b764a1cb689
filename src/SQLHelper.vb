''' <summary>
''' Runs one command against the contacts database on SQL Server and returns what it reads.
''' Errors reach the caller.
''' </summary>
Public Class SQLHelper

    Public Shared Function ExecuteDataSet(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal commandParameters() As SqlClient.SqlParameter) As DataSet
        Using connection As New SqlClient.SqlConnection(connectionString)
            Dim command As New SqlClient.SqlCommand(commandText, connection)
            command.CommandType = commandType
            If commandParameters IsNot Nothing Then
                command.Parameters.AddRange(commandParameters)
            End If

            Dim ds As New DataSet()
            Dim da As New SqlClient.SqlDataAdapter(command)
            da.Fill(ds)
            Return ds
        End Using
    End Function

End Class
