Namespace Global.Lorvidor.Services.Database.Concept
  ''' <summary>
  ''' Concept database helpers: firms, firm table names and SYS_CFG values.
  ''' </summary>
  Public Class Helper
    Private ReadOnly _connectionString As String
    Private ReadOnly _sqlHandler As SqlClient.Handler

    Public Sub New(connectionString As String, sqlHandler As SqlClient.Handler)
      _connectionString = connectionString
      _sqlHandler = sqlHandler
    End Sub

    ''' <summary>
    ''' Firm codes in SYS_AZI.CDAZI
    ''' </summary>
    Public Function GetFirms() As List(Of String)
      Dim _firms As New List(Of String)
      Using _connection As New SqlConnection(_connectionString)
        _connection.Open()
        Using _command As New SqlCommand("SELECT CDAZI FROM SYS_AZI", _connection)
          Dim _table As DataTable = _sqlHandler.FillDataTable(_command)
          If _table IsNot Nothing Then
            For Each _row As DataRow In _table.Rows
              _firms.Add(_row("CDAZI").ToString())
            Next
          End If
        End Using
      End Using
      Return _firms
    End Function

    ''' <summary>
    ''' The same SQL for another firm: firm tables are named firm_table, e.g. A01_RAG_LAR.
    ''' </summary>
    Public Function ReplaceFirm(text As String, fromFirm As String, toFirm As String) As String
      Return Regex.Replace(text, String.Concat("\b", Regex.Escape(fromFirm), "_"), String.Concat(toFirm, "_"))
    End Function

    ''' <summary>
    ''' Sets CFVAL of the SYS_CFG row of key and firm, inserting the row where there is none.
    ''' </summary>
    Public Sub SaveConfig(key As String, firm As String, value As String, user As String)
      Using _connection As New SqlConnection(_connectionString)
        _connection.Open()
        Using _command As New SqlCommand("UPDATE SYS_CFG SET CFVAL = @CFVAL, USUPD = @USER, DTUPD = @DATE WHERE KEYCF = @KEYCF AND CFUSR = @CFUSR", _connection)
          _command.Parameters.AddWithValue("@KEYCF", key)
          _command.Parameters.AddWithValue("@CFUSR", firm)
          _command.Parameters.AddWithValue("@CFVAL", value)
          _command.Parameters.AddWithValue("@USER", user)
          _command.Parameters.AddWithValue("@DATE", Date.Now)
          If _sqlHandler.ExecuteNonQuery(_command) = 0 Then
            _command.CommandText = "INSERT INTO SYS_CFG (KEYCF, CFUSR, CFVAL, USINS, DTINS) VALUES (@KEYCF, @CFUSR, @CFVAL, @USER, @DATE)"
            _sqlHandler.ExecuteNonQuery(_command)
          End If
        End Using
      End Using
    End Sub
  End Class
End Namespace
