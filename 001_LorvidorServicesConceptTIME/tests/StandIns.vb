<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets both stand-ins, new and empty, on free loopback ports, and starts the service
''' through Main.Start on its own settings; Dispose stops both.
''' </summary>
Public MustInherit Class StandIns
  Implements IDisposable

  Private ReadOnly _processes As New List(Of Process)
  Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
  Protected ReadOnly LogFile As String = Path.Combine(Folder, "service.log")
  Private ReadOnly _sqlPort As Integer
  Private ReadOnly _mongoPort As Integer
  Protected ReadOnly SqlConnectionString As String
  Protected ReadOnly Mongo As IMongoDatabase

  Protected Sub New()
    Directory.CreateDirectory(Folder)
    _sqlPort = Launch("SqlServer", Path.Combine(Folder, "concept.db"))
    _mongoPort = Launch("MongoDB", "")
    SqlConnectionString = String.Format("Data Source=127.0.0.1,{0};User ID=sa;Password=x;Encrypt=false", _sqlPort)
    Mongo = New MongoClient("mongodb://127.0.0.1:" & _mongoPort).GetDatabase("concept")
    Sql("INSERT INTO SYS_AZI (CDAZI) VALUES ('A01')")
  End Sub

  Private Function Launch(name As String, arguments As String) As Integer
    Dim _listener As New TcpListener(IPAddress.Loopback, 0)
    _listener.Start()
    Dim _port As Integer = CType(_listener.LocalEndpoint, IPEndPoint).Port
    _listener.Stop()
    Dim _root As String = AppDomain.CurrentDomain.BaseDirectory
    While Not File.Exists(Path.Combine(_root, "BackEnd.sln"))
      _root = Path.GetDirectoryName(_root.TrimEnd("/"c))
    End While
    Dim _dll As String = Directory.GetFiles(Path.Combine(_root, "stubs", name, "bin"), name & ".dll", SearchOption.AllDirectories)(0)
    _processes.Add(Process.Start(New ProcessStartInfo("dotnet", String.Format("""{0}"" {1} {2}", _dll, _port, arguments)) With {.UseShellExecute = False}))
    For _try As Integer = 1 To 150
      Try
        Using _client As New TcpClient("127.0.0.1", _port)
          Return _port
        End Using
      Catch ex As SocketException
        Thread.Sleep(100)
      End Try
    Next
    Throw New TimeoutException(name)
  End Function

  ''' <summary>
  ''' The shipped settings, pointed at the stand-ins; the timers' first tick comes after
  ''' syncInterval seconds, so the default keeps them out of the tests' own calls. A test's own
  ''' databaseMap (JSON) takes the place of the shipped DatabaseMap.json.
  ''' </summary>
  Protected Sub StartService(Optional syncInterval As Integer = 3600, Optional syncExpiredTime As Double = 0, Optional databaseMap As String = Nothing)
    Dim _settings As BsonDocument = BsonDocument.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Settings.json")))
    _settings("Connection")("Port") = _sqlPort
    _settings("LogFile") = LogFile
    _settings("Service")("Connection")("Port") = _mongoPort
    _settings("Service")("SyncInterval") = syncInterval
    _settings("Service")("SyncExpiredTime") = syncExpiredTime
    If databaseMap IsNot Nothing Then
      File.WriteAllText(Path.Combine(Folder, "DatabaseMap.json"), databaseMap)
      _settings("Service")("DatabaseMap") = Path.Combine(Folder, "DatabaseMap.json")
    End If
    File.WriteAllText(Path.Combine(Folder, "Settings.json"), _settings.ToJson())
    Main.Start(Path.Combine(Folder, "Settings.json"))
  End Sub

  Protected Function Sql(text As String, ParamArray values As Object()) As DataTable
    Using _connection As New SqlConnection(SqlConnectionString)
      _connection.Open()
      Using _command As New SqlCommand(text, _connection)
        For _index As Integer = 0 To values.Length - 1
          _command.Parameters.AddWithValue("@p" & _index, values(_index))
        Next
        Dim _table As New DataTable()
        Using _reader As SqlDataReader = _command.ExecuteReader()
          _table.Load(_reader)
        End Using
        Return _table
      End Using
    End Using
  End Function

  Protected Function Documents(collection As String) As List(Of BsonDocument)
    Return Mongo.GetCollection(Of BsonDocument)(collection).Find(New BsonDocument()).Sort(New BsonDocument("_id", 1)).ToList()
  End Function

  Protected Function LogText() As String
    Return If(File.Exists(LogFile), File.ReadAllText(LogFile), String.Empty)
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    Main.Stop()
    For Each _process As Process In _processes
      _process.Kill()
    Next
    Directory.Delete(Folder, True)
  End Sub
End Class
