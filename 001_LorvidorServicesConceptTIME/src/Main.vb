' Moves data between a SQL Server database and a MongoDB database on two timers, with all state
' held in shared members that Start must fill before any tick. The first timer calls Sync, which
' runs SyncInSurveys and then SyncOut. SyncInSurveys copies new MongoDB surveys into the
' TMP_SRV_RIL and TMP_SRV_RID tables. SyncOut replays the TMP_CPT_TIM change queue into the
' MongoDB collections described by DataMap. SyncOutTable runs once per queued table and firm and
' can add denormalizer groups to a shared list, which SyncOutDenormalizers then processes. The
' second timer runs a per-firm stored procedure once a day, and a separate lock on each timer
' keeps its ticks from overlapping.
Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.ComponentModel.Component
Imports System.Data.SqlClient
Imports System.Threading
Imports MongoDB.Bson
Imports MongoDB.Bson.Serialization
Imports MongoDB.Driver
Imports Lorvidor.Services.Diagnostics
Imports Lorvidor.Services.Database.Concept

''' <summary>
''' Every member is Shared, so the process has a single instance of this state and the timers act on
''' it.
''' </summary>
Public Class Main

#Region "Constants"
  ''' <summary>
  ''' Key prefix for denormalizer flags in SYS_CFG: each key is this prefix plus a group name,
  ''' SyncOut reads the flags set to 1, and SyncOutDenormalizers writes 0 or 1 back under the same
  ''' key.
  ''' </summary>
  Private Const CONFIG_DENORMALIZER As String = "CONCEPT_TIME_SERVICE_DENORMALIZER_"
#End Region

#Region "Properties"
  '! Settings
  Private Shared Property Settings As Settings.ServiceSetting(Of Settings.Services.ConceptTime)
  '! Log
  Private Shared Property Log As Log.Pool
  '! Sql Handler
  Private Shared Property SqlHandler As Database.SqlClient.Handler
  '! Concept Helper
  Private Shared Property ConceptHelper As Database.Concept.Helper
  '! Data Map
  Private Shared Property DataMap As DatabaseMap
  '! Sync To Concept/TIME Timer
  Private Shared _syncToConceptTimer As Timer
  '! Sync Expired Timer
  Private Shared _syncExpiredTimer As Timer
  '! Sync To Concept Locker
  Private Shared ReadOnly _syncToConceptLock As New Object
  '! Sync Expired Timer Locker
  Private Shared ReadOnly _syncExpiredLock As New Object
#End Region

#Region "Control"
  ''' <summary>
  ''' Service start: loads the settings (the file beside the exe unless another is given), then
  ''' starts the timers.
  ''' </summary>
  Public Shared Sub Start(Optional settingsFile As String = "Settings.json")
    ' Relative file names resolve against the executable's folder, not the process working
    ' directory.
    Dim _directory As String = AppDomain.CurrentDomain.BaseDirectory
    ' The JSON text is parsed by the BSON serializer, so a missing or malformed file throws here
    ' and no timer is ever created.
    Settings = BsonSerializer.Deserialize(Of Settings.ServiceSetting(Of Settings.Services.ConceptTime))(File.ReadAllText(Path.Combine(_directory, settingsFile)))
    Log = New Log.Pool(Path.Combine(_directory, Settings.LogFile))
    SqlHandler = New Database.SqlClient.Handler(Log)
    ConceptHelper = New Database.Concept.Helper(Settings.Connection.BuildConnectionString(), SqlHandler)
    ' The table and denormalizer map comes from a second file named in the settings, resolved
    ' against the same folder.
    DataMap = BsonSerializer.Deserialize(Of DatabaseMap)(File.ReadAllText(Path.Combine(_directory, Settings.Service.DatabaseMap)))

    ' The first ticks come one interval after the start.
    Dim _period As Integer = Settings.Service.SyncInterval * 1000
    ' Both timers share one period, SyncInterval seconds converted to milliseconds (30 gives 30000
    ' ms). SyncOutExpired relies on this, because its run window is exactly one interval wide.
    _syncToConceptTimer = New Timer(AddressOf Sync, Nothing, _period, _period)
    _syncExpiredTimer = New Timer(AddressOf SyncOutExpired, Nothing, _period, _period)
    Log.Information(New Log.Message(Reflection.Assembly.GetExecutingAssembly().GetName().Name + " STARTED"))
  End Sub

  ''' <summary>
  ''' Service stop
  ''' </summary>
  Public Shared Sub [Stop]()
    ' Dispose stops further ticks but does not wait for a callback that is already running, so a
    ' sync in progress can finish after Stop returns.
    Try
      If _syncToConceptTimer IsNot Nothing Then _syncToConceptTimer.Dispose()
      If _syncExpiredTimer IsNot Nothing Then _syncExpiredTimer.Dispose()
      Log.Information(New Log.Message(Reflection.Assembly.GetExecutingAssembly().GetName().Name + " STOPPED"))
    Catch ex As Exception
      Log.Error(New Log.Message(Reflection.Assembly.GetExecutingAssembly().GetName().Name + " error stopping"), ex)
    End Try
  End Sub

  ''' <summary>
  ''' Service sync
  ''' </summary>
  Public Shared Sub Sync(state As Object)
    ' A zero timeout makes TryEnter return at once, so a tick that arrives while the previous sync
    ' is still running is skipped and logged rather than queued.
    If Monitor.TryEnter(_syncToConceptLock, 0) Then
      Try
        ' Surveys go in first: they insert TMP_SRV_RIL rows with SRMOD = 1, which
        ' SyncOutDenormalizers counts to decide whether the survey groups may run in this same
        ' pass.
        SyncInSurveys()
        SyncOut()
      Catch ex As Exception
        Log.Error(New Log.Message("Error syncing"), ex)
      Finally
        ' Releasing in Finally keeps the lock from staying held after an exception, which would
        ' make every later tick skip.
        Monitor.Exit(_syncToConceptLock)
      End Try
    Else
      '! Another thread is executing the synchronization
      Log.Warning(New Log.Message("Sync tables to Concept/TIME is still working, execution aborted"))
    End If
  End Sub
#End Region

#Region "Sync Concept/TIME -> Service"
  ''' <summary>
  ''' Surveys in sync
  ''' </summary>
  Public Shared Sub SyncInSurveys()
    ' For each firm, takes every MongoDB survey with no concept_id and inserts it into
    ' TMP_SRV_RIL, returning the new RECORD_ID. It then stores that id back in the survey as
    ' concept_id and writes one TMP_SRV_RID row per detail once the survey's phase is found. The
    ' stored concept_id is the marker that keeps a survey from being sent twice.
    Try
      Dim _start As Date = Date.Now
      Log.Debug(New Log.Message("Syncing surveys from Concept/TIME"))

      ' A fresh MongoClient is built on each call from the service connection settings.
      Dim _mongoCollection As IMongoCollection(Of BsonDocument) =
          New MongoClient(Settings.Service.Connection.BuildConnectionString()).GetDatabase(Settings.Service.Connection.Database).GetCollection(Of BsonDocument)("surveys")
      Dim _filterBuilder As FilterDefinitionBuilder(Of BsonDocument) = Builders(Of BsonDocument).Filter
      Dim _sortBuilder As SortDefinitionBuilder(Of BsonDocument) = Builders(Of BsonDocument).Sort
      Dim _surveysCount As Integer = 0

      ' One SQL connection serves every insert and lookup for all firms in this run.
      Using _connection = New SqlConnection(Settings.Connection.BuildConnectionString())
        _connection.Open()

        '! Firms iteration between all
        For Each _firm As String In ConceptHelper.GetFirms()
          ' A survey is pending when it belongs to this firm and has no concept_id field at all;
          ' Exists with False matches a missing field.
          Dim _filter As FilterDefinition(Of BsonDocument) = _filterBuilder.Eq("firm", _firm)
          _filter = _filter And _filterBuilder.Exists("concept_id", False)
          ' Oldest surveys go first, and surveys with the same date are ordered by type, so SQL
          ' row ids follow that order.
          Dim _sort As SortDefinition(Of BsonDocument) = _sortBuilder.Ascending("date").Ascending("type")
          Using _cursor = _mongoCollection.Find(_filter).Sort(_sort).ToCursor()
            If _cursor IsNot Nothing Then
              For Each _surveyBson As BsonDocument In _cursor.ToEnumerable()
                Dim _survey As DatabaseMap.Survey = BsonSerializer.Deserialize(Of DatabaseMap.Survey)(_surveyBson)

                '! Concept/TIME Log
                Dim _conceptId As Integer = 0

                '! MSSQL persistence
                Dim _stringBuilder As Text.StringBuilder = New Text.StringBuilder()
                ' SRMOD is fixed at 1 in the VALUES list; SyncOutDenormalizers checks for rows
                ' still carrying this value.
                _stringBuilder.AppendLine("INSERT INTO TMP_SRV_RIL (SRAZI, SRBAR, SRTIP, SRCAU, SRDAT, SRLAV, SRDIP, SRMAC, SRQTB, SRQTE, SRTTT, SRCOL, USINS, DTINS, SRMOD, IDCTM, IDPAR)")
                ' OUTPUT returns the identity of the inserted row as a one-row, one-column result,
                ' which ExecuteScalar reads.
                _stringBuilder.AppendLine("OUTPUT inserted.RECORD_ID")
                _stringBuilder.AppendLine("VALUES (@SRAZI, @SRBAR, @SRTIP, @SRCAU, @SRDAT, @SRLAV, @SRDIP, @SRMAC, @SRQTB, @SRQTE, @SRTTT, @SRCOL, @USINS, @DTINS, 1, @IDCTM, @IDPAR)")
                Using _command As New SqlCommand(_stringBuilder.ToString(), _connection)
                  _command.Parameters.AddWithValue("@SRAZI", _firm)
                  _command.Parameters.AddWithValue("@SRTIP", _survey.type)
                  _command.Parameters.AddWithValue("@SRCAU", _survey.code)
                  ' The survey date is shifted to this machine's local time before it is written.
                  _command.Parameters.AddWithValue("@SRDAT", _survey.date.ToLocalTime())

                  ' Each rule column uses the first rule with the matching code. Array.Find
                  ' returns Nothing when none matches, and that case is sent as DBNull, giving a
                  ' SQL NULL.
                  Dim _rule As DatabaseMap.Survey.Rule = Array.Find(_survey.rules, Function(x As DatabaseMap.Survey.Rule) x.code = "FDP")
                  _command.Parameters.AddWithValue("@SRBAR", If(_rule IsNot Nothing, _rule.value, DBNull.Value))

                  _rule = Array.Find(_survey.rules, Function(x As DatabaseMap.Survey.Rule) x.code = "LAV")
                  _command.Parameters.AddWithValue("@SRLAV", If(_rule IsNot Nothing, _rule.value, DBNull.Value))

                  _rule = Array.Find(_survey.rules, Function(x As DatabaseMap.Survey.Rule) x.code = "DIP")
                  _command.Parameters.AddWithValue("@SRDIP", If(_rule IsNot Nothing, _rule.value, DBNull.Value))

                  _rule = Array.Find(_survey.rules, Function(x As DatabaseMap.Survey.Rule) x.code = "MAC")
                  _command.Parameters.AddWithValue("@SRMAC", If(_rule IsNot Nothing, _rule.value, DBNull.Value))

                  _rule = Array.Find(_survey.rules, Function(x As DatabaseMap.Survey.Rule) x.code = "QTB")
                  _command.Parameters.AddWithValue("@SRQTB", If(_rule IsNot Nothing, _rule.value, DBNull.Value))

                  _rule = Array.Find(_survey.rules, Function(x As DatabaseMap.Survey.Rule) x.code = "QTE")
                  _command.Parameters.AddWithValue("@SRQTE", If(_rule IsNot Nothing, _rule.value, DBNull.Value))

                  _rule = Array.Find(_survey.rules, Function(x As DatabaseMap.Survey.Rule) x.code = "TTT")
                  _command.Parameters.AddWithValue("@SRTTT", If(_rule IsNot Nothing, _rule.value, DBNull.Value))

                  _rule = Array.Find(_survey.rules, Function(x As DatabaseMap.Survey.Rule) x.code = "COL")
                  _command.Parameters.AddWithValue("@SRCOL", If(_rule IsNot Nothing, _rule.value, DBNull.Value))

                  ' A survey without a client is credited to a fixed service user name.
                  _command.Parameters.AddWithValue("@USINS", If(_survey.client IsNot Nothing, _survey.client, "Concept/TIME Service"))
                  _command.Parameters.AddWithValue("@DTINS", Date.Now)
                  ' IDCTM keeps the MongoDB _id, so each SQL row can be traced back to its survey.
                  _command.Parameters.AddWithValue("@IDCTM", _survey._id)

                  ' A parameter whose value is Nothing is not sent at all, so DBNull is passed
                  ' explicitly to get a NULL parent.
                  If _survey.parent_id IsNot Nothing Then
                    _command.Parameters.AddWithValue("@IDPAR", _survey.parent_id)
                  Else
                    _command.Parameters.AddWithValue("@IDPAR", DBNull.Value)
                  End If

                  ' The scalar is converted to Integer; a Nothing result becomes 0 under VB rules,
                  ' which the check below treats as a failed insert.
                  _conceptId = SqlHandler.ExecuteScalar(_command)
                End Using
                ' A failed insert (logged by the handler) leaves the survey for the next run.
                If _conceptId = 0 Then Continue For

                '! Mongo updating
                Dim _filterMongoById As FilterDefinition(Of BsonDocument) = _filterBuilder.Eq("_id", _survey._id)
                ' Setting concept_id makes the filter above exclude this survey on later runs.
                Dim _update As New BsonDocument("$set", New BsonDocument(New BsonElement("concept_id", _conceptId)))
                _mongoCollection.UpdateOne(_filterMongoById, _update)
                ' The count is of surveys only; detail rows are not included.
                _surveysCount += 1

                '! Process details
                If _survey.details IsNot Nothing Then
                  ' Each detail needs the phase id first, read from firm tables keyed by the new
                  ' TMP_SRV_RIL row id.
                  For Each _detail As DatabaseMap.Survey.Detail In _survey.details
                    Dim _idFAS As Integer = 0
                    _stringBuilder = New Text.StringBuilder()

                    ' Only types 2, 4, 9 and 11 have a phase lookup; other types' details have no phase
                    ' and are not written.
                    Select Case _survey.type
                      ' For type 2 the phase comes from A01_RAG_LAR, taken at the row whose
                      ' RECORD_ID equals the new id.
                      Case 2
                        _stringBuilder.AppendLine("SELECT IDFAS FROM A01_RAG_LAR WHERE RECORD_ID = @id")
                      ' For types 4, 9 and 11 the phase comes from the order joined to
                      ' A01_NIC_CAM, where a NIRID of -1 matches any order id and otherwise NIRID
                      ' must equal IDEXT, or IDCPT when IDEXT is NULL.
                      Case 4, 9, 11
                        _stringBuilder.AppendLine("SELECT CMFAS")
                        _stringBuilder.AppendLine("FROM A01_NIC_CAM NIC INNER JOIN A01_ORD_CAM IDF")
                        _stringBuilder.AppendLine("ON NIC.NIRIF = IDF.CMRIF AND (NIC.NIRID = COALESCE(IDF.IDEXT, IDF.IDCPT) OR NIC.NIRID = -1)")
                        _stringBuilder.AppendLine("WHERE NIC.RECORD_ID = @id")
                      Case Else
                        ' Inside Select Case, Continue For moves to the next detail, so every
                        ' detail of a survey of another type is skipped.
                        Continue For
                    End Select

                    ' The query text passes through ConceptHelper.ReplaceFirm with the A01 token
                    ' and the current firm, as every firm-specific query here does.
                    Using _command As New SqlCommand(ConceptHelper.ReplaceFirm(_stringBuilder.ToString(), "A01", _firm), _connection)
                      _command.Parameters.AddWithValue("@id", _conceptId)

                      Dim _scalar As Object = SqlHandler.ExecuteScalar(_command)
                      ' A NULL phase leaves _idFAS at 0, and so does a lookup that finds no row,
                      ' since Nothing converts to 0.
                      If Not IsDBNull(_scalar) Then _idFAS = _scalar
                    End Using

                    ' Details whose phase was not found, or is not positive, are dropped without a
                    ' row.
                    If _idFAS > 0 Then
                      _stringBuilder = New Text.StringBuilder()
                      ' IDRIL links the detail to its TMP_SRV_RIL row; SRQTB and SRQTE hold the
                      ' produced and wrong quantities.
                      _stringBuilder.AppendLine("INSERT INTO TMP_SRV_RID (IDRIL, IDFAS, SRQTB, SRQTE)")
                      _stringBuilder.AppendLine("VALUES (@IDRIL, @IDFAS, @SRQTB, @SRQTE)")

                      Using _command As New SqlCommand(_stringBuilder.ToString(), _connection)
                        _command.Parameters.AddWithValue("@IDRIL", _conceptId)
                        _command.Parameters.AddWithValue("@IDFAS", _idFAS)
                        _command.Parameters.AddWithValue("@SRQTB", _detail.producedQty)
                        _command.Parameters.AddWithValue("@SRQTE", _detail.wrongQty)

                        SqlHandler.ExecuteNonQuery(_command)
                      End Using
                    End If
                  Next
                End If
              Next
            End If
          End Using
        Next
      End Using

      '! Log
      Dim _duration As TimeSpan = TimeSpan.FromSeconds(Date.Now.Subtract(_start).TotalSeconds)
      ' Idle runs log at Debug, and a run that moved at least one survey logs at Information.
      Log.Log(New Log.Message("Surveys from Concept/TIME synced").
              Append("surveys", _surveysCount.ToString()).
              Append(_duration),
              If(_surveysCount > 0, Log.Levels.Information, Log.Levels.Debug))
    Catch ex As Exception
      ' An exception stops the remaining firms; surveys already given a concept_id stay done, and
      ' the rest are retried on the next tick.
      Log.Error(New Log.Message("Error syncing surveys from Concept/TIME"), ex)
    End Try
  End Sub
#End Region

#Region "Sync Service -> Concept/TIME"
  ''' <summary>
  ''' Sync data out to Concept/TIME
  ''' </summary>
  Public Shared Sub SyncOut()
    ' Lists the distinct table and firm pairs in the TMP_CPT_TIM queue and loads the enabled
    ' denormalizer groups. It syncs each pair through SyncOutTable, which may add more groups, and
    ' then runs SyncOutDenormalizers on the combined list.
    Try
      Dim _start As Date = Date.Now
      Log.Debug(New Log.Message("Syncing data To Concept/TIME"))

      '! Syncing
      Dim _tables As DataTable
      Using _connection = New SqlConnection(Settings.Connection.BuildConnectionString())
        _connection.Open()

        Dim _stringBuilder As New Text.StringBuilder()
        ' Tables whose names start with SYS, TAB or TMP get a NULL firm, so DISTINCT folds them
        ' into one row. For example, TAB_X queued for two firms yields a single (TAB_X, NULL) row.
        _stringBuilder.AppendLine("SELECT DISTINCT")
        _stringBuilder.AppendLine("    CTTAB,")
        _stringBuilder.AppendLine("    CASE WHEN LEFT(CTTAB, 3) NOT IN ('SYS', 'TAB', 'TMP') THEN CDAZI END CDAZI")
        _stringBuilder.AppendLine("FROM TMP_CPT_TIM")
        Using _command = New SqlCommand(_stringBuilder.ToString(), _connection)
          ' FillDataTable may return Nothing, and the loop below checks for that.
          _tables = SqlHandler.FillDataTable(_command)
        End Using
      End Using

      Dim _denormalizers As New List(Of DenormalizerGroup)()
      Using _connection = New SqlConnection(Settings.Connection.BuildConnectionString())
        _connection.Open()

        Dim _stringBuilder As New Text.StringBuilder()
        ' Only flags whose value is '1' are read, so a group saved with '0' is not run again
        ' unless a table sync requests it.
        _stringBuilder.AppendLine("SELECT KEYCF, CFUSR FROM SYS_CFG")
        _stringBuilder.AppendLine("WHERE KEYCF LIKE @KEYCF AND CFVAL = @CFVAL")

        Using _command As New SqlCommand(_stringBuilder.ToString(), _connection)
          _command.Parameters.AddWithValue("@KEYCF", CONFIG_DENORMALIZER + "%")
          _command.Parameters.AddWithValue("@CFVAL", "1")

          Using _reader As SqlDataReader = SqlHandler.ExecuteReader(_command)
            While _reader IsNot Nothing AndAlso _reader.Read()
              ' CFUSR is taken as the firm, and the group name is the key with the prefix removed,
              ' matching the argument order SyncOutDenormalizers uses when it saves the flag.
              Dim _denormalizer As New DenormalizerGroup(_reader("CFUSR").ToString(), _reader("KEYCF").ToString().Replace(CONFIG_DENORMALIZER, ""))
              ' List.Contains uses DenormalizerGroup's IEquatable Equals, so the same firm and
              ' name pair is kept only once.
              If Not _denormalizers.Contains(_denormalizer) Then _denormalizers.Add(_denormalizer)
            End While
          End Using
        End Using
      End Using

      Dim _recordsCount As Integer = 0
      If _tables IsNot Nothing Then
        For Each _table As DataRow In _tables.Rows
          ' A NULL CDAZI becomes an empty string, which SyncOutTable treats as a table that is not
          ' firm-specific; the per-table counts are summed.
          _recordsCount += SyncOutTable(TryCast(_table("CTTAB"), String), If(TryCast(_table("CDAZI"), String), String.Empty), _denormalizers)
        Next
      End If

      '! Denormalizers fields updating
      If _denormalizers.Count > 0 Then
        ' Denormalizers run only after every table, because SyncOutTable can add groups to this
        ' list.
        SyncOutDenormalizers(_denormalizers)
      End If

      '! Log
      Dim _duration As TimeSpan = TimeSpan.FromSeconds(Date.Now.Subtract(_start).TotalSeconds)
      ' Logs at Information only when some queue rows were read.
      Log.Log(New Log.Message("Data to Concept/TIME synced").
              Append("records", _recordsCount.ToString()).
              Append(_duration),
              If(_recordsCount > 0, Log.Levels.Information, Log.Levels.Debug))
    Catch ex As Exception
      Log.Error(New Log.Message("Error syncing data to Concept/TIME"), ex)
    End Try
  End Sub

  ''' <summary>
  ''' Sync table out to Concept/TIME
  ''' </summary>
  ''' <param name="table">Table</param>
  ''' <param name="firm">Firm</param>
  ''' <param name="denormalizers">Denormalizers</param>
  ''' <returns>Records count</returns>
  Private Shared Function SyncOutTable(table As String, firm As String, denormalizers As List(Of DenormalizerGroup)) As Integer
    ' First compacts the queue so only the newest change per record remains. It then reads up to
    ' RecordsForTable changes joined to their source rows and builds MongoDB deletes and upserts,
    ' including child arrays and linked-collection deletes. It applies them, and only after that
    ' removes the handled rows from the queue. A failed MongoDB write returns 0 before the queue
    ' cleanup, so the same batch is replayed on the next tick.
    Dim _recordsCount As Integer = 0
    Try
      Dim _start As Date = Date.Now
      Log.Debug(New Log.Message("Syncing table").
                Append("table", table).
                Append("firm", firm))

      '! Data source
      Dim _table As DatabaseMap.Table = DataMap.Tables(table)
      ' A table with a mapped denormalizer adds that group for this firm to the caller's list,
      ' which SyncOut passes on afterwards.
      If _table.Denormalizer IsNot Nothing AndAlso Not denormalizers.Contains(New DenormalizerGroup(firm, _table.Denormalizer)) Then
        '! Allow denormalizers data syncing
        denormalizers.Add(New DenormalizerGroup(firm, _table.Denormalizer))
      End If

      Dim _database As IMongoDatabase = New MongoClient(Settings.Service.Connection.BuildConnectionString()).GetDatabase(Settings.Service.Connection.Database)
      Dim _mongoCollection As IMongoCollection(Of BsonDocument) = _database.GetCollection(Of BsonDocument)(_table.Collection)
      Dim _filterBuilder As FilterDefinitionBuilder(Of BsonDocument) = Builders(Of BsonDocument).Filter

      ' Deletes are collected into one OR filter, upserts into a list, and linked-collection
      ' deletes into one OR filter per collection.
      Dim _deleteFilter As FilterDefinition(Of BsonDocument) = Nothing
      Dim _updateParameters As New List(Of UpdateParameters)
      Dim _updateLinkedDocuments As New Dictionary(Of String, FilterDefinition(Of BsonDocument))

      '! Delete old changes from source
      Using _connection = New SqlConnection(Settings.Connection.BuildConnectionString())
        _connection.Open()

        Dim _deleteString As New Text.StringBuilder()
        _deleteString.AppendLine("DELETE FROM TMP_CPT_TIM")
        ' Keeps only the newest queue row for each record. For example, rows 10 and 12 (updates)
        ' and 15 (delete) for the same CTRID reduce to row 15, so the record is handled once with
        ' its last change. With no firm, neither the WHERE clause nor the partition uses CDAZI.
        _deleteString.AppendLine(String.Concat("WHERE", If(firm.Length > 0, " CDAZI = @CDAZI AND", ""), " CTTAB = @CTTAB AND RECORD_ID NOT IN (")).
                                 AppendLine("  SELECT RECORD_ID FROM (").
                                 AppendLine(String.Concat("    SELECT RECORD_ID, ROW_NUMBER() OVER (PARTITION BY ", If(firm.Length > 0, "CDAZI, ", ""), "CTTAB, CTRID ORDER BY RECORD_ID DESC) _RN")).
                                 AppendLine("    FROM TMP_CPT_TIM").
                                 AppendLine(String.Concat("    WHERE ", If(firm.Length > 0, "CDAZI = @CDAZI AND", ""), " CTTAB = @CTTAB")).
                                 AppendLine("  ) BUF WHERE _RN = 1").
                                 AppendLine(")")

        Using _command As New SqlCommand(_deleteString.ToString(), _connection)
          If firm.Length > 0 Then _command.Parameters.AddWithValue("@CDAZI", firm)
          _command.Parameters.AddWithValue("@CTTAB", table)

          SqlHandler.ExecuteNonQuery(_command)
        End Using
      End Using

      ' If no rows are read this stays 0, and the final cleanup then removes only queue ids up to
      ' 0.
      Dim _lastId As Integer = 0

      '! Update
      Using _connection = New SqlConnection(Settings.Connection.BuildConnectionString())
        _connection.Open()

        ' The inner query takes the oldest queue rows for this table, and the LEFT OUTER JOIN
        ' keeps rows whose source record no longer exists, so their mapped columns come back NULL.
        ' The select lists every mapped column, plus IdField when one is set.
        Dim _queryString As New Text.StringBuilder("SELECT _ID, _TIP, _RID, ")
        _queryString.AppendLine(String.Concat(String.Join(", ", _table.Fields.Keys), If(_table.IdField IsNot Nothing, String.Concat(", ", _table.IdField), ""))).
                     AppendLine("FROM (").
                     AppendLine(String.Concat("  SELECT TOP ", Settings.Service.RecordsForTable)).
                     AppendLine("    RECORD_ID _ID, CTTIP _TIP, CTRID _RID").
                     AppendLine("  FROM TMP_CPT_TIM").
                     AppendLine(String.Concat("  WHERE", If(firm.Length > 0, " CDAZI = @CDAZI AND", ""), " CTTAB = @CTTAB")).
                     AppendLine("  ORDER BY RECORD_ID").
                     AppendLine(") CPT").
                     AppendLine("LEFT OUTER JOIN (")
        ' A mapped query must expose RECORD_ID for the join. Without one, the source is the table
        ' itself, prefixed with the firm when there is one: firm B02 and table CLI give B02_CLI.
        If _table.Query IsNot Nothing Then
          Dim _sourceQuery As String = String.Join(Environment.NewLine, _table.Query)
          If firm.Length > 0 Then
            _sourceQuery = ConceptHelper.ReplaceFirm(_sourceQuery, "A01", firm)
          End If
          _queryString.Append(_sourceQuery)
        Else
          _queryString.AppendLine(String.Concat(If(firm.Length > 0, String.Concat(firm, "_"), ""), table))
        End If
        _queryString.AppendLine(") TAB ON CPT._RID = TAB.RECORD_ID").
                     AppendLine("ORDER BY CPT._ID")

        Using _command As New SqlCommand(_queryString.ToString(), _connection)
          If firm.Length > 0 Then _command.Parameters.AddWithValue("@CDAZI", firm)
          _command.Parameters.AddWithValue("@CTTAB", table)

          Using _reader As SqlDataReader = SqlHandler.ExecuteReader(_command)
            While _reader IsNot Nothing AndAlso _reader.Read()
              Dim _filterByDatabaseId As FilterDefinition(Of BsonDocument)
              ' A row with a non-NULL IdField targets the document whose _id equals that value as
              ' a string. Otherwise the target is found by concept_id equal to the source id and,
              ' for firm tables, by the firm.
              Dim _filterById As Boolean = _table.IdField IsNot Nothing AndAlso Not IsDBNull(_reader(_table.IdField))
              If _filterById Then
                _filterByDatabaseId = _filterBuilder.Eq("_id", _reader(_table.IdField).ToString())
              Else
                _filterByDatabaseId = _filterBuilder.Eq("concept_id", CInt(_reader("_RID")))
                If firm.Length > 0 Then _filterByDatabaseId = _filterByDatabaseId And _filterBuilder.Eq("firm", firm)
              End If

              ' The numeric CTTIP value is converted to RecordType; 0 and 1 are both handled as
              ' upserts below.
              Dim _changeType As RecordType = _reader("_TIP")
              ' Every deleted record is ORed into a single filter, so one DeleteMany removes them
              ' all.
              If _changeType = RecordType.Delete Then
                _deleteFilter = If(_deleteFilter Is Nothing, _filterByDatabaseId, _deleteFilter Or _filterByDatabaseId)

                '! Linked documents updating preparing
                If _table.ForeignKeys IsNot Nothing Then
                  For Each _foreignKey As DatabaseMap.Table.ForeignKey In _table.ForeignKeys
                    ' A Nothing placeholder marks a collection with no filter yet, so the
                    ' assignment below can start its OR chain.
                    If Not _updateLinkedDocuments.ContainsKey(_foreignKey.Collection) Then _updateLinkedDocuments.Add(_foreignKey.Collection, Nothing)

                    Dim _filterLinkedDocuments As FilterDefinition(Of BsonDocument) = Nothing
                    If firm.Length > 0 Then _filterLinkedDocuments = _filterBuilder.Eq("firm", firm)

                    ' Each pair maps a SQL column (Key) to the linked collection's field (Value);
                    ' the linked filter ANDs these equalities with the firm.
                    For Each _keyValuePair As KeyValuePair(Of String, String) In _foreignKey.Fields
                      If _filterLinkedDocuments Is Nothing Then
                        _filterLinkedDocuments = _filterBuilder.Eq(_keyValuePair.Value, _reader(_keyValuePair.Key))
                      Else
                        _filterLinkedDocuments = _filterLinkedDocuments And _filterBuilder.Eq(_keyValuePair.Value, _reader(_keyValuePair.Key))
                      End If
                    Next
                    _updateLinkedDocuments(_foreignKey.Collection) = If(_updateLinkedDocuments(_foreignKey.Collection) Is Nothing, _filterLinkedDocuments, _updateLinkedDocuments(_foreignKey.Collection) Or _filterLinkedDocuments)
                  Next
                End If
              Else
                ' Columns starting with an underscore are the queue columns and are skipped. A
                ' mapped column with a value goes to $set under its MongoDB name, and a NULL one
                ' goes to $unset.
                Dim _hasValues As Boolean = False
                Dim _updateSetValues As New Dictionary(Of String, Object)
                Dim _updateUnsetValues As New Dictionary(Of String, String)
                For _cont As Integer = 0 To _reader.FieldCount - 1
                  Dim _field As String = _reader.GetName(_cont)
                  If Not _field.StartsWith("_") AndAlso _table.Fields.ContainsKey(_field) Then
                    If Not _reader.IsDBNull(_cont) Then
                      _updateSetValues.Add(_table.Fields(_field), _reader(_cont))
                      _hasValues = True
                    Else
                      _updateUnsetValues.Add(_table.Fields(_field), String.Empty)
                    End If
                  End If
                Next

                ' A row whose mapped columns are all NULL, as when the source record is missing
                ' from the join, produces no upsert, so no empty document is created.
                If _hasValues Then
                  ' Id holds the source record id as text; the child pass uses it to find this
                  ' parent.
                  Dim _updateParameter As New UpdateParameters(_reader("_RID").ToString()) With {
                      .Filter = _filterByDatabaseId,
                      .FilterById = _filterById,
                      .Set = _updateSetValues,
                      .[Unset] = _updateUnsetValues
                    }
                  _updateParameters.Add(_updateParameter)
                End If
              End If

              ' Rows come ordered by _ID, so this ends as the highest queue id read, which bounds
              ' the cleanup at the end. The batch holds the oldest changes, so no unread change lies
              ' below it.
              _lastId = _reader("_ID")
              ' Every queue row read is counted, including those that produced no update.
              _recordsCount += 1
            End While
          End Using
        End Using

        ' Children are read with a second query, joined on the same queue _RID, and each parent's
        ' child rows are gathered into one array field.
        If _table.Children IsNot Nothing Then

          '! Reload children info
          _queryString = New Text.StringBuilder("SELECT _ID, _RID, ")
          ' This query excludes deletes before taking TOP, and it returns one row per child whose
          ' RECORD_ID equals the parent's source id.
          _queryString.AppendLine(String.Concat(String.Join(", ", _table.Children.Fields.Keys), If(_table.Children.IdField IsNot Nothing, String.Concat(", ", _table.Children.IdField), ""))).
                       AppendLine("FROM (").
                       AppendLine(String.Concat("  SELECT TOP ", Settings.Service.RecordsForTable)).
                       AppendLine("    RECORD_ID _ID, CTRID _RID").
                       AppendLine("  FROM TMP_CPT_TIM").
                       AppendLine(String.Concat("  WHERE CTTIP <> @CTTIP AND", If(firm.Length > 0, " CDAZI = @CDAZI AND", ""), " CTTAB = @CTTAB")).
                       AppendLine("  ORDER BY RECORD_ID").
                       AppendLine(") CPT").
                       AppendLine("LEFT OUTER JOIN (")
          Dim _sourceChildrenQuery As String = String.Join(Environment.NewLine, _table.Children.Query)
          If firm.Length > 0 Then
            _sourceChildrenQuery = ConceptHelper.ReplaceFirm(_sourceChildrenQuery, "A01", firm)
          End If
          _queryString.Append(_sourceChildrenQuery)
          _queryString.AppendLine(") TAB ON CPT._RID = TAB.RECORD_ID").
                     AppendLine("ORDER BY CPT._ID, CPT._RID")

          Using _command As New SqlCommand(_queryString.ToString(), _connection)
            _command.Parameters.AddWithValue("@CTTIP", RecordType.Delete)
            If firm.Length > 0 Then _command.Parameters.AddWithValue("@CDAZI", firm)
            _command.Parameters.AddWithValue("@CTTAB", table)

            Using _reader As SqlDataReader = SqlHandler.ExecuteReader(_command)
              While _reader IsNot Nothing AndAlso _reader.Read()
                Dim _updateSetValues As New Dictionary(Of String, Object)
                For _cont As Integer = 0 To _reader.FieldCount - 1
                  Dim _field As String = _reader.GetName(_cont)
                  ' Only non-NULL mapped child columns are kept, so a child's missing values are
                  ' left out rather than unset.
                  If Not _field.StartsWith("_") AndAlso _table.Children.Fields.ContainsKey(_field) AndAlso Not _reader.IsDBNull(_cont) Then
                    _updateSetValues.Add(_table.Children.Fields(_field), _reader(_cont))
                  End If
                Next

                '! Assignment of children to his parent
                ' A child row is joined on its parent's queue _RID, which is the parent update's Id.
                Dim _updateParameter As UpdateParameters = _updateParameters.Find(Function(x) x.Id = _reader("_RID").ToString())
                ' Children of a parent that produced no upsert, such as a deleted record, are
                ' dropped.
                If _updateParameter IsNot Nothing Then
                  If _updateSetValues.Count > 0 Then
                    ' Child sub-documents are appended to a list under Children.Field, so $set
                    ' replaces the whole array; three child rows give an array of three. The same
                    ' path is then dropped from Unset, since one update cannot both set and unset
                    ' it.
                    If Not _updateParameter.Set.ContainsKey(_table.Children.Field) Then _updateParameter.Set(_table.Children.Field) = New List(Of Dictionary(Of String, Object))
                    DirectCast(_updateParameter.Set(_table.Children.Field), List(Of Dictionary(Of String, Object))).Add(_updateSetValues)
                    If _updateParameter.Unset.ContainsKey(_table.Children.Field) Then _updateParameter.Unset.Remove(_table.Children.Field)
                  Else
                    ' A child row with no values unsets the array only when no earlier child row
                    ' has set it.
                    If Not _updateParameter.Set.ContainsKey(_table.Children.Field) Then _updateParameter.Unset.Add(_table.Children.Field, String.Empty)
                  End If
                End If
              End While
            End Using
          End Using
        End If
      End Using

      '! Collection preparing
      CreateIndex(_mongoCollection, New String() {"concept_id"}, firm, True, "concept_id")
      '! Collection indexes
      For Each _index As String() In _table.Indices
        ' Each configured field set gets a unique index, with the firm placed first when there is
        ' one.
        CreateIndex(_mongoCollection, _index, firm, True)
      Next
      '! Foreigns indexes
      If _table.ForeignKeys IsNot Nothing Then
        For Each _foreignKey As DatabaseMap.Table.ForeignKey In _table.ForeignKeys
          ' VB array bounds are inclusive, so declaring Count - 1 sizes the array to exactly Count
          ' names.
          Dim _foreignFields(_foreignKey.Fields.Values.Count - 1) As String
          _foreignKey.Fields.Values.CopyTo(_foreignFields, 0)

          ' Linked collections get non-unique indexes on their foreign-key fields, the fields the
          ' linked deletes filter on.
          CreateIndex(_database.GetCollection(Of BsonDocument)(_foreignKey.Collection), _foreignFields, firm, False)
        Next
      End If

      '! Delete linked documents
      Dim _deletedLinked As Long = 0
      For Each _linkedDocumentsUpdating As KeyValuePair(Of String, FilterDefinition(Of BsonDocument)) In _updateLinkedDocuments
        If _linkedDocumentsUpdating.Value IsNot Nothing Then
          Try
            Dim _resultDeleted As DeleteResult = _database.GetCollection(Of BsonDocument)(_linkedDocumentsUpdating.Key).DeleteMany(_linkedDocumentsUpdating.Value)
            If _resultDeleted.IsAcknowledged Then
              _deletedLinked += _resultDeleted.DeletedCount

              ' Linked deletions queue the group named after the linked collection for this firm,
              ' so DataMap.Denormalizers keys are matched against collection names.
              If _deletedLinked > 0 AndAlso Not denormalizers.Contains(New DenormalizerGroup(firm, _linkedDocumentsUpdating.Key)) Then
                '! Allow denormalizers data syncing
                denormalizers.Add(New DenormalizerGroup(firm, _linkedDocumentsUpdating.Key))
              End If
            End If
          Catch ex As Exception
            Log.Error(New Log.Message("Error deleting linked documents").
                      Append("table", table).
                      Append("firm", firm).
                      Append("linked", _linkedDocumentsUpdating.Key), ex)
            ' Returning before the queue cleanup leaves the whole batch queued for the next run.
            Return 0
          End Try
        End If
      Next

      '! Delete documents
      Dim _deleted As Long = 0
      If _deleteFilter IsNot Nothing Then
        Try
          Dim _resultDeleted As DeleteResult = _mongoCollection.DeleteMany(_deleteFilter)
          If _resultDeleted.IsAcknowledged Then
            _deleted = _resultDeleted.DeletedCount
          End If
        Catch ex As Exception
          Log.Error(New Log.Message("Error deleting documents").
                    Append("table", table).
                    Append("firm", firm), ex)
          Return 0
        End Try
      End If

      '! Update documents
      Dim _inserted As Long = 0
      Dim _updated As Long = 0
      If _updateParameters.Count > 0 Then
        Try
          ' Each update merges $set, $unset and, when the filter is not on _id, a $setOnInsert of
          ' a new ObjectId as a string. For example, Set {name} and Unset {note} give
          ' {$set:{name}, $unset:{note}, $setOnInsert:{_id}}. The string form matches the string
          ' _id compared above.
          For Each _parameter As UpdateParameters In _updateParameters
            Dim _update As New BsonDocument()
            If _parameter.Set.Count > 0 Then
              _update.Merge(New BsonDocument("$set", New BsonDocument(_parameter.Set)))
            End If
            If _parameter.Unset.Count > 0 Then
              _update.Merge(New BsonDocument("$unset", New BsonDocument(_parameter.Unset)))
            End If
            ' _id is written only when the upsert inserts; existing documents keep theirs. A filter on
            ' _id gives the new document that _id, which may not be changed.
            If Not _parameter.FilterById Then _update.Merge(New BsonDocument("$setOnInsert", New BsonDocument(New BsonElement("_id", MongoDB.Bson.ObjectId.GenerateNewId().ToString()))))

            ' With upsert on, a missing document is created from the filter's equality fields,
            ' either concept_id and firm or _id, plus the $set values.
            Dim _resultUpdate As UpdateResult = _mongoCollection.UpdateOne(_parameter.Filter, _update, New UpdateOptions() With {.IsUpsert = True})
            ' ModifiedCount is 0 when the new values equal the stored ones, so an unchanged
            ' document counts as neither updated nor inserted.
            If _resultUpdate.IsAcknowledged AndAlso _resultUpdate.IsModifiedCountAvailable Then _updated += _resultUpdate.ModifiedCount
            If _resultUpdate.UpsertedId IsNot Nothing Then _inserted += 1
          Next
        Catch ex As Exception
          Log.Error(New Log.Message("Error updating documents").
                    Append("table", table).
                    Append("firm", firm), ex)
          Return 0
        End Try
      End If

      '! Delete synced changes from source
      Using _connection = New SqlConnection(Settings.Connection.BuildConnectionString())
        _connection.Open()

        Dim _deleteString As New Text.StringBuilder()
        _deleteString.AppendLine("DELETE FROM TMP_CPT_TIM")
        ' Only rows up to the highest id read are removed, so changes queued during this run have
        ' higher ids and wait for the next one.
        _deleteString.AppendLine(String.Concat("WHERE ", If(firm.Length > 0, "CDAZI = @CDAZI AND", ""), " CTTAB = @CTTAB AND RECORD_ID <= @RECORD_ID"))

        Using _command As New SqlCommand(_deleteString.ToString(), _connection)
          If firm.Length > 0 Then _command.Parameters.AddWithValue("@CDAZI", firm)
          _command.Parameters.AddWithValue("@CTTAB", table)
          _command.Parameters.AddWithValue("@RECORD_ID", _lastId)

          SqlHandler.ExecuteNonQuery(_command)
        End Using
      End Using

      '! Log
      Dim _duration As TimeSpan = TimeSpan.FromSeconds(Date.Now.Subtract(_start).TotalSeconds)
      Log.Log(New Log.Message("Table synced").
              Append("table", table).
              Append("firm", firm).
              Append("records", _recordsCount.ToString()).
              Append("inserted", _inserted.ToString()).
              Append("updated", _updated.ToString()).
              Append("deleted", _deleted.ToString()).
              Append("linked", _deletedLinked.ToString()).
              Append(_duration),
              If(_inserted + _updated + _deleted + _deletedLinked > 0, Log.Levels.Information, Log.Levels.Debug))
    Catch ex As Exception
      ' An exception here skips the remaining steps, including the queue cleanup if it had not run
      ' yet, and the count read so far is still returned.
      Log.Error(New Log.Message("Error syncing table").
                Append("table", table).
                Append("firm", firm), ex)
    End Try
    Return _recordsCount
  End Function

#Region "Denormalization"
  ''' <summary>
  ''' Sync denormalizers data out to Concept/TIME
  ''' </summary>
  ''' <param name="denormalizers">Denormalizers</param>
  Private Shared Sub SyncOutDenormalizers(denormalizers As List(Of DenormalizerGroup))
    ' For each denormalizer schema in DataMap, runs every requested group with that name, one per
    ' firm. For each group it checks the survey gate, reads the schema's queries, updates existing
    ' target documents, and saves the group's flag as 0 after success or 1 to retry on the next
    ' SyncOut.
    Try
      Dim _start As Date = Date.Now
      Log.Debug(New Log.Message("Syncing denormalizers"))

      '! Syncing
      Dim _database = New MongoClient(Settings.Service.Connection.BuildConnectionString()).GetDatabase(Settings.Service.Connection.Database)
      Dim _filterBuilder As FilterDefinitionBuilder(Of BsonDocument) = Builders(Of BsonDocument).Filter

      Dim _recordsCount As New Dictionary(Of String, Long)

      '! DataMap iteration...
      For Each _schema As KeyValuePair(Of String, Dictionary(Of String, DatabaseMap.Denormalizer)) In DataMap.Denormalizers
        '! ... for the selected denormalizers
        For Each _group As DenormalizerGroup In denormalizers.FindAll(Function(x) x.Name = _schema.Key)
          '! Query collections
          Dim _queryable As Boolean = True
          ' The surveys group waits while TMP_SRV_RIL still holds rows with SRMOD = 1 and SRTIP
          ' above 0; presenceSurveys waits on the same rows with SRTIP = 0.
          If _group.Name = "surveys" Then
            '! Special case for surveys
            Using _connection = New SqlConnection(Settings.Connection.BuildConnectionString())
              _connection.Open()

              Dim _queryString = "SELECT COUNT(*) [count] FROM TMP_SRV_RIL WHERE SRMOD = 1 AND SRTIP > 0"
              Using _command As New SqlCommand(_queryString, _connection)
                ' A zero count is the only case that lets the group run now.
                _queryable = CInt(SqlHandler.ExecuteScalar(_command)) = 0
              End Using
            End Using
          ElseIf _group.Name = "presenceSurveys" Then
            Using _connection = New SqlConnection(Settings.Connection.BuildConnectionString())
              _connection.Open()

              Dim _queryString = "SELECT COUNT(*) [count] FROM TMP_SRV_RIL WHERE SRMOD = 1 AND SRTIP = 0"
              Using _command As New SqlCommand(_queryString, _connection)
                _queryable = CInt(SqlHandler.ExecuteScalar(_command)) = 0
              End Using
            End Using
          End If

          If Not _queryable Then
            '! Not queryable now
            ConceptHelper.SaveConfig(String.Concat(CONFIG_DENORMALIZER, _group.Name), _group.Firm, "1", "Concept/TIME Service")

            Log.Warning(New Log.Message("Sync denormalizers for group can't be executed").Append("group", _group.Name))
          Else
            '! Queryable, it can be executed now
            '! Denormalizer definitions iteration
            For Each _denormalizer As KeyValuePair(Of String, DatabaseMap.Denormalizer) In _schema.Value
              If Not _recordsCount.ContainsKey(_denormalizer.Key) Then _recordsCount.Add(_denormalizer.Key, 0)

              '! Filling target
              Dim _targetCollection As IMongoCollection(Of BsonDocument) = _database.GetCollection(Of BsonDocument)(_denormalizer.Value.Collection)

              '! Documents updating
              Dim _updateParameters As New List(Of UpdateParameters)
              Using _connection = New SqlConnection(Settings.Connection.BuildConnectionString())
                _connection.Open()

                '! Select of source
                Dim _queryString As String = ConceptHelper.ReplaceFirm(String.Join(Environment.NewLine, _denormalizer.Value.Query), "A01", _group.Firm)

                Using _command As New SqlCommand(_queryString, _connection)
                  Using _reader As SqlDataReader = SqlHandler.ExecuteReader(_command)
                    While _reader IsNot Nothing AndAlso _reader.Read()
                      Dim _filterByDatabaseId As FilterDefinition(Of BsonDocument)
                      ' Target documents are matched by concept_id, taken from the query's _RID
                      ' column, and by firm, so each query must return _RID.
                      _filterByDatabaseId = _filterBuilder.Eq("concept_id", CInt(_reader("_RID")))
                      _filterByDatabaseId = _filterByDatabaseId And _filterBuilder.Eq("firm", _group.Firm)

                      Dim _updateSetValues As New Dictionary(Of String, Object)
                      Dim _updateUnsetValues As New Dictionary(Of String, String)
                      For _cont As Integer = 0 To _reader.FieldCount - 1
                        Dim _field As String = _reader.GetName(_cont)
                        ' As in the table sync, underscore-prefixed columns are skipped, and
                        ' mapped columns go to $set or, when NULL, to $unset.
                        If Not _field.StartsWith("_") AndAlso _denormalizer.Value.Fields.ContainsKey(_field) Then
                          If Not _reader.IsDBNull(_cont) Then
                            _updateSetValues.Add(_denormalizer.Value.Fields(_field), _reader(_cont))
                          Else
                            _updateUnsetValues.Add(_denormalizer.Value.Fields(_field), String.Empty)
                          End If
                        End If
                      Next

                      Dim _updateParameter As New UpdateParameters(_reader("_RID").ToString()) With {
                          .Filter = _filterByDatabaseId,
                          .Set = _updateSetValues,
                          .[Unset] = _updateUnsetValues
                        }
                      _updateParameters.Add(_updateParameter)
                    End While
                  End Using
                End Using
              End Using

              '! Update documents
              If _updateParameters.Count > 0 Then
                Try
                  For Each _parameter As UpdateParameters In _updateParameters
                    '! Set update data
                    Dim _update As New BsonDocument()
                    If _parameter.Set.Count > 0 Then
                      _update.Merge(New BsonDocument("$set", New BsonDocument(_parameter.Set)))
                    End If
                    If _parameter.Unset.Count > 0 Then
                      _update.Merge(New BsonDocument("$unset", New BsonDocument(_parameter.Unset)))
                    End If

                    ' No upsert here: a source row without a matching document changes nothing.
                    Dim _resultUpdate As UpdateResult = _targetCollection.UpdateOne(_parameter.Filter, _update)
                    If _resultUpdate.IsAcknowledged Then
                      ' Counts are summed per denormalizer name across all groups and firms.
                      If _resultUpdate.IsModifiedCountAvailable Then _recordsCount(_denormalizer.Key) += _resultUpdate.ModifiedCount
                    End If
                  Next
                Catch ex As Exception
                  Log.Error(New Log.Message("Error updating denormalizer").
                            Append("name", _group.Name).
                            Append("firm", _group.Firm), ex)

                  ' The group stays flagged for the next run; the remaining groups go on.
                  _queryable = False
                  ' The rest of this group's definitions are skipped on this run.
                  Exit For
                End Try
              End If
            Next

            '! Shut down denormalize config
            ConceptHelper.SaveConfig(String.Concat(CONFIG_DENORMALIZER, _group.Name), _group.Firm, If(_queryable, "0", "1"), "Concept/TIME Service")
          End If
        Next
      Next

      '! Log
      Dim _level As Log.Levels = Log.Levels.Debug
      Dim _message As Log.Message = New Log.Message("Denormalizers synced")
      For Each _item As KeyValuePair(Of String, Long) In _recordsCount
        _message.Append(_item.Key, _item.Value.ToString())
        ' The summary logs at Information when any denormalizer modified documents.
        If _item.Value > 0 Then _level = Log.Levels.Information
      Next
      Dim _duration As TimeSpan = TimeSpan.FromSeconds(Date.Now.Subtract(_start).TotalSeconds)
      Log.Log(_message.Append(_duration), _level)
    Catch ex As Exception
      Log.Error(New Log.Message("Error syncing denormalizers"), ex)
    End Try
  End Sub
#End Region

#Region "Maintenance process"
  ''' <summary>
  ''' Sync expired records out to Concept/TIME
  ''' </summary>
  Public Shared Sub SyncOutExpired(state As Object)
    ' This job has its own lock, so a slow daily run never blocks the table sync, nor the reverse.
    If Monitor.TryEnter(_syncExpiredLock, 0) Then
      Try
        Dim _start As Date = Date.Now
        Log.Debug(New Log.Message("Sync expired records to Concept/TIME"))

        '! Syncing
        Dim _executed As Boolean = False

        '! Execution date/time definition
        Dim _syncTime As Date = Date.Today.AddHours(Settings.Service.SyncExpiredTime)
        Dim _now As Date = Date.Now
        ' The window is one interval wide starting at today's configured hour. With an hour of 2
        ' and an interval of 60, only a tick between 02:00:00 and 02:00:59 runs the job.
        If _now >= _syncTime And _now < _syncTime.AddSeconds(Settings.Service.SyncInterval) Then

          '! Only syncs expired record on the expected date
          Using _connection = New SqlConnection(Settings.Connection.BuildConnectionString())
            _connection.Open()

            '! Firms iteration between all
            For Each _firm As String In ConceptHelper.GetFirms()
              ' The stored procedure name is the firm code followed by _XSB_CPT_TIM_SYN, called
              ' with modality 1 for each firm.
              Using _command = New SqlCommand(_firm + "_XSB_CPT_TIM_SYN", _connection)
                _command.CommandType = CommandType.StoredProcedure
                _command.Parameters.AddWithValue("@modality", 1)

                SqlHandler.ExecuteNonQuery(_command)
              End Using
            Next
          End Using

          _executed = True
        End If

        '! Log
        Dim _duration As TimeSpan = TimeSpan.FromSeconds(Date.Now.Subtract(_start).TotalSeconds)
        ' Ticks outside the window still log at Debug, with the target time and the current time.
        Log.Log(New Log.Message("Expired records synced to Concept/TIME").
                Append("time", _syncTime.ToString()).
                Append("now", _now.ToString()).
                Append(_duration),
                If(_executed, Log.Levels.Information, Log.Levels.Debug))
      Catch ex As Exception
        Log.Error(New Log.Message("Error syncing expired records to Concept/TIME"), ex)
      Finally
        Monitor.Exit(_syncExpiredLock)
      End Try
    Else
      '! Another thread is executing the synchronization
      Log.Warning(New Log.Message("Sync expired records to Concept/TIME is still working, execution aborted"))
    End If
  End Sub
#End Region

#End Region

#Region "Aux. Classes"
  '! Update parameters
  Private Class UpdateParameters
    ''' <summary>
    ''' The source record id as text, matched by the child pass to attach children.
    ''' </summary>
    Public Property Id As String
    ''' <summary>
    ''' MongoDB field name to value; the children field holds a List of dictionaries that becomes an
    ''' array of sub-documents.
    ''' </summary>
    Public Property [Set] As Dictionary(Of String, Object)
    ''' <summary>
    ''' Values are empty strings, since $unset ignores the value and uses only the field name.
    ''' </summary>
    Public Property [Unset] As Dictionary(Of String, String)
    ''' <summary>
    ''' The document filter this update is applied to.
    ''' </summary>
    Public Property Filter As FilterDefinition(Of BsonDocument)
    ''' <summary>
    ''' True when Filter matches on _id from IdField.
    ''' </summary>
    Public Property FilterById As Boolean

    Public Sub New(id As String)
      Me.Id = id
    End Sub
  End Class

  '! Denormalizer group
  Private Class DenormalizerGroup
    Implements IEquatable(Of DenormalizerGroup)
    Public Property Firm As String
    Public Property Name As String

    Public Sub New(firm As String, name As String)
      Me.Firm = firm
      Me.Name = name
    End Sub

    ''' <summary>
    ''' Two groups are equal when firm and name match; List.Contains and FindAll rely on this. VB
    ''' string comparison treats Nothing and an empty string as equal.
    ''' </summary>
    Public Overloads Function Equals(other As DenormalizerGroup) As Boolean Implements IEquatable(Of DenormalizerGroup).Equals
      Return Me.Firm = other.Firm AndAlso Me.Name = other.Name
    End Function
  End Class

  '! Record type
  Private Enum RecordType
    ''' <summary>
    ''' These values match CTTIP in the queue; only Delete is handled apart, and Insert and Update
    ''' both become upserts.
    ''' </summary>
    Insert = 0
    Update = 1
    Delete = 2
  End Enum

#End Region

#Region "Helpers"
  ''' <summary>
  ''' The index keys are the firm ascending (when given) followed by each field descending, and the
  ''' name is the fields joined by underscores. For example, fields code and year with a firm give
  ''' {firm:1, code:-1, year:-1}, named code_year. An index with the same name is never recreated,
  ''' even if its keys differ.
  ''' </summary>
  Private Shared Sub CreateIndex(collection As IMongoCollection(Of BsonDocument), fields As String(), firm As String, unique As Boolean, Optional sparseField As String = Nothing)
    Try
      Dim _keys As BsonDocument = Nothing
      If firm.Length > 0 Then
        '! Add firm to index by default
        _keys = New BsonDocument("firm", 1)
      End If
      Dim _name As String = String.Empty
      For Each _field As String In fields
        _name = String.Concat(_name, If(_name.Length > 0, "_", ""), _field)
        Dim _current As New BsonDocument(_field, -1)
        ' Merge adds to _keys and returns that same document, so the field order is kept.
        _keys = If(_keys Is Nothing, _current, _keys.Merge(_current))
      Next

      '! Check if already exists an index with same name
      Dim _exists As Boolean = False
      Using _cursor = collection.Indexes.List()
        While _cursor.MoveNext()
          For Each _item In _cursor.Current
            If _item.GetValue("name").ToString() = _name Then
              _exists = True
              ' Exit While leaves both the inner For Each and the cursor loop once a match is
              ' found.
              Exit While
            End If
          Next
        End While
      End Using
      If _exists Then Return

      '! Index creation
      Dim _index As New CreateIndexOptions(Of BsonDocument)()
      _index.Name = _name
      _index.Unique = unique
      If sparseField IsNot Nothing Then
        '! To allow unique values = Null
        _index.PartialFilterExpression = New BsonDocument(sparseField, New BsonDocument("$exists", True))
      End If
      collection.Indexes.CreateOne(_keys, _index)
    Catch ex As Exception
      ' Index errors are logged but not rethrown, so the table sync carries on without the index.
      Log.Error(New Log.Message("Error creating index").Append("collection", collection.CollectionNamespace.FullName).Append("firm", firm), ex)
    End Try
  End Sub

  ''' <summary>
  ''' Returns the filter rendered as BSON document text, using the default serializer registry.
  ''' </summary>
  Private Shared Function RenderFilter(filter As FilterDefinition(Of BsonDocument)) As String
    Dim _serializer As MongoDB.Bson.Serialization.IBsonSerializer(Of BsonDocument) = BsonSerializer.SerializerRegistry.GetSerializer(Of BsonDocument)()
    Return filter.Render(_serializer, BsonSerializer.SerializerRegistry).ToString()
  End Function
#End Region

End Class
