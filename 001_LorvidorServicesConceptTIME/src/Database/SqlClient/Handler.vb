Namespace Global.Lorvidor.Services.Database.SqlClient
  ''' <summary>
  ''' Runs commands on their open connections; a failing command is logged with its text and
  ''' gives Nothing.
  ''' </summary>
  Public Class Handler
    Private ReadOnly _log As Diagnostics.Log.Pool

    Public Sub New(log As Diagnostics.Log.Pool)
      _log = log
    End Sub

    Public Function ExecuteScalar(command As SqlCommand) As Object
      Return Execute(command, Function() command.ExecuteScalar())
    End Function

    Public Function ExecuteNonQuery(command As SqlCommand) As Integer?
      Return Execute(Of Integer?)(command, Function() command.ExecuteNonQuery())
    End Function

    Public Function ExecuteReader(command As SqlCommand) As SqlDataReader
      Return Execute(command, Function() command.ExecuteReader())
    End Function

    Public Function FillDataTable(command As SqlCommand) As DataTable
      Return Execute(command, Function()
                                Dim _table As New DataTable()
                                Using _adapter As New SqlDataAdapter(command)
                                  _adapter.Fill(_table)
                                End Using
                                Return _table
                              End Function)
    End Function

    Private Function Execute(Of T)(command As SqlCommand, action As Func(Of T)) As T
      Try
        Return action()
      Catch ex As Exception
        _log.Error(New Diagnostics.Log.Message("Error executing command").Append("command", command.CommandText), ex)
        Return Nothing
      End Try
    End Function
  End Class
End Namespace
