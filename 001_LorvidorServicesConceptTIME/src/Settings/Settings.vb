Namespace Global.Lorvidor.Services.Settings
  ''' <summary>
  ''' Settings of a service, read from its settings file: the SQL Server connection, the log file
  ''' and the service's own settings.
  ''' </summary>
  Public Class ServiceSetting(Of T)
    Public Property Connection As SqlServerConnection
    Public Property LogFile As String
    Public Property Service As T
  End Class

  Public Class SqlServerConnection
    Public Property Server As String
    Public Property Port As Integer
    Public Property Database As String
    Public Property User As String
    Public Property Password As String

    Public Function BuildConnectionString() As String
      Return New SqlConnectionStringBuilder() With {
          .DataSource = String.Concat(Server, ",", Port),
          .InitialCatalog = Database,
          .UserID = User,
          .Password = Password,
          .Encrypt = False
        }.ConnectionString
    End Function
  End Class

  Public Class MongoConnection
    Public Property Server As String
    Public Property Port As Integer
    Public Property Database As String

    Public Function BuildConnectionString() As String
      Return String.Concat("mongodb://", Server, ":", Port.ToString())
    End Function
  End Class
End Namespace

Namespace Global.Lorvidor.Services.Settings.Services
  ''' <summary>
  ''' Concept/TIME service settings. SyncInterval is in seconds, SyncExpiredTime is the hour of the
  ''' day, RecordsForTable the queue rows read per table and run.
  ''' </summary>
  Public Class ConceptTime
    Public Property Connection As MongoConnection
    Public Property DatabaseMap As String
    Public Property SyncInterval As Integer
    Public Property SyncExpiredTime As Double
    Public Property RecordsForTable As Integer
  End Class
End Namespace
