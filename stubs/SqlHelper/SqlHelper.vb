' Replaces the data access application block (Microsoft.ApplicationBlocks.Data), which no package
' registry serves: only the member that belriNix calls.
Imports System.Data.SqlClient

Public NotInheritable Class SqlHelper

    ' Runs the stored procedure spName with the values as its parameters, in their order.
    ' Closing the reader closes its connection.
    Public Shared Function ExecuteReader(ByVal connectionString As String, ByVal spName As String, ByVal ParamArray parameterValues() As Object) As SqlDataReader
        Dim cn As New SqlConnection(connectionString)
        Dim cmd As New SqlCommand("EXEC " & spName, cn)
        Dim i As Integer
        For i = 0 To parameterValues.Length - 1
            cmd.CommandText &= IIf(i = 0, " @p", ", @p") & i
            cmd.Parameters.AddWithValue("@p" & i, IIf(parameterValues(i) Is Nothing, DBNull.Value, parameterValues(i)))
        Next
        cn.Open()
        Try
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            cn.Close()
            Throw
        End Try
    End Function

End Class
