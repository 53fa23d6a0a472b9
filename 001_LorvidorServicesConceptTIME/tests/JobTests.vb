''' <summary>
''' The service's jobs, through Main as the service runs them, on the stand-ins.
''' </summary>
Public Class JobTests
  Inherits StandIns

  <Fact>
  Public Sub StartedServiceSyncsOnItsTimerUntilStopped()
    StartService(syncInterval:=1)
    Dim _deadline As Date = Date.Now.AddSeconds(20)
    While Not LogText().Contains("Data to Concept/TIME synced") AndAlso Date.Now < _deadline
      Thread.Sleep(100)
    End While
    Main.Stop()
    Thread.Sleep(1500)
    Dim _log As String = LogText()
    Thread.Sleep(2500)
    Assert.Contains("STARTED", _log)
    Assert.Contains("Data to Concept/TIME synced", _log)
    Assert.Contains("STOPPED", _log)
    Assert.Equal(_log, LogText())
  End Sub

  <Fact>
  Public Sub SurveysAreImportedOnceWithRulesAndDetails()
    StartService()
    Sql("INSERT INTO A01_RAG_LAR (RECORD_ID, IDFAS) VALUES (2, 7)")
    Mongo.GetCollection(Of BsonDocument)("surveys").InsertMany({
      BsonDocument.Parse("{_id: 's1', firm: 'A01', type: 2, code: 'PROD', date: ISODate('2026-12-01T08:00:00Z'), client: 'tablet', note: 'x', rules: [{code: 'FDP', value: 'B12'}, {code: 'LAV', value: 'L1'}, {code: 'QTB', value: 10}, {code: 'QTB', value: 99}], details: [{producedQty: 4, wrongQty: 1, phase: 'F1'}]}"),
      BsonDocument.Parse("{_id: 's2', firm: 'A01', type: 0, code: 'IN', date: ISODate('2026-12-01T07:00:00Z'), rules: []}"),
      BsonDocument.Parse("{_id: 's3', firm: 'B02', type: 0, code: 'IN', date: ISODate('2026-12-01T07:00:00Z'), rules: []}"),
      BsonDocument.Parse("{_id: 's4', firm: 'A01', type: 0, code: 'IN', rules: []}")})

    Main.SyncInSurveys()
    Main.SyncInSurveys()

    Dim _rows As DataRowCollection = Sql("SELECT RECORD_ID, IDCTM, SRAZI, SRTIP, SRCAU, SRDAT, SRBAR, SRLAV, SRQTB, SRQTE, USINS, SRMOD FROM TMP_SRV_RIL ORDER BY RECORD_ID").Rows
    Assert.Equal(2, _rows.Count)
    Assert.Equal({1, "s2", "A01", 0, "IN", New Date(2026, 12, 1, 7, 0, 0, DateTimeKind.Utc).ToLocalTime(), DBNull.Value, DBNull.Value, DBNull.Value, DBNull.Value, "Concept/TIME Service", 1}, _rows(0).ItemArray)
    Assert.Equal({2, "s1", "A01", 2, "PROD", New Date(2026, 12, 1, 8, 0, 0, DateTimeKind.Utc).ToLocalTime(), "B12", "L1", 10.0, DBNull.Value, "tablet", 1}, _rows(1).ItemArray)
    Assert.Equal({2, 7, 4.0, 1.0}, Sql("SELECT IDRIL, IDFAS, SRQTB, SRQTE FROM TMP_SRV_RID").Rows.Cast(Of DataRow).Single().ItemArray)
    Dim _surveys As List(Of BsonDocument) = Documents("surveys")
    Assert.Equal(2, _surveys(0)("concept_id").AsInt32)
    Assert.Equal(1, _surveys(1)("concept_id").AsInt32)
    Assert.False(_surveys(2).Contains("concept_id"))
    Assert.False(_surveys(3).Contains("concept_id"))
  End Sub

  <Fact>
  Public Sub QueuedChangesReachTheirCollections()
    StartService()
    Sql("INSERT INTO A01_LAV (RECORD_ID, CDLAV, DSLAV, TMLAV) VALUES (1, 'L1', 'Cutting', 1.5), (2, 'L2', 'Welding', 2)")
    Sql("INSERT INTO A01_LAV_FAS (IDLAV, CDFAS, DSFAS) VALUES (1, 'F1', 'Prepare'), (1, 'F2', 'Cut')")
    Sql("INSERT INTO TAB_CAU (RECORD_ID, CDCAU, DSCAU) VALUES (5, 'C1', 'Setup')")
    Sql("INSERT INTO TMP_CPT_TIM (CDAZI, CTTAB, CTRID, CTTIP) VALUES ('A01', 'LAV', 1, 0), ('A01', 'LAV', 2, 0), ('A01', 'LAV', 2, 1), ('A01', 'TAB_CAU', 5, 0)")
    Mongo.GetCollection(Of BsonDocument)("workingTimes").InsertOne(New BsonDocument From {{"firm", "A01"}, {"working_id", 1}})

    Main.SyncOut()

    Dim _workings As List(Of BsonDocument) = Documents("workings").OrderBy(Function(x) x("concept_id")).ToList()
    Assert.Equal("{ ""concept_id"" : 1, ""firm"" : ""A01"", ""code"" : ""L1"", ""description"" : ""Cutting"", ""phases"" : [{ ""code"" : ""F1"", ""description"" : ""Prepare"" }, { ""code"" : ""F2"", ""description"" : ""Cut"" }], ""time"" : 1.5 }", Without_id(_workings(0)))
    Assert.Equal("{ ""concept_id"" : 2, ""firm"" : ""A01"", ""code"" : ""L2"", ""description"" : ""Welding"", ""time"" : 2.0 }", Without_id(_workings(1)))
    Assert.Equal("{ ""concept_id"" : 5, ""code"" : ""C1"", ""description"" : ""Setup"" }", Without_id(Documents("causes").Single()))
    Assert.Equal({"_id_", "concept_id", "code"}, Mongo.GetCollection(Of BsonDocument)("workings").Indexes.List().ToList().Select(Function(x) x("name").AsString))
    Assert.Equal(0, Sql("SELECT RECORD_ID FROM TMP_CPT_TIM").Rows.Count)

    Sql("UPDATE A01_LAV SET DSLAV = NULL WHERE RECORD_ID = 2")
    Sql("DELETE FROM A01_LAV WHERE RECORD_ID = 1")
    Sql("INSERT INTO TMP_CPT_TIM (CDAZI, CTTAB, CTRID, CTTIP) VALUES ('A01', 'LAV', 2, 1), ('A01', 'LAV', 1, 2)")

    Main.SyncOut()

    Assert.Equal("{ ""concept_id"" : 2, ""firm"" : ""A01"", ""code"" : ""L2"", ""time"" : 2.0 }", Without_id(Documents("workings").Single()))
    Assert.Empty(Documents("workingTimes"))
    Assert.Equal(0, Sql("SELECT RECORD_ID FROM TMP_CPT_TIM").Rows.Count)
  End Sub

  <Fact>
  Public Sub TableWithIdFieldUpsertsByIdWithItsChildren()
    StartService(databaseMap:="{Tables: {TMP_SRV_RIL: {Collection: 'surveys', Fields: {SRCAU: 'code'}, IdField: 'IDCTM', Query: ['SELECT RECORD_ID, SRCAU, IDCTM FROM TMP_SRV_RIL'], " &
                              "Children: {Field: 'details', Fields: {IDFAS: 'phase', SRQTB: 'producedQty'}, Query: ['SELECT IDRIL RECORD_ID, IDFAS, SRQTB FROM TMP_SRV_RID']}}}}")
    Sql("INSERT INTO TMP_SRV_RIL (SRAZI, SRCAU, IDCTM) VALUES ('A01', 'PROD', 's1')")
    Sql("INSERT INTO TMP_SRV_RID (IDRIL, IDFAS, SRQTB) VALUES (1, 7, 4)")
    Sql("INSERT INTO TMP_CPT_TIM (CDAZI, CTTAB, CTRID, CTTIP) VALUES ('A01', 'TMP_SRV_RIL', 1, 0)")

    Main.SyncOut()

    Assert.Equal("{ ""_id"" : ""s1"", ""code"" : ""PROD"", ""details"" : [{ ""phase"" : 7, ""producedQty"" : 4.0 }] }", Documents("surveys").Single().ToJson())
    Assert.Equal(0, Sql("SELECT RECORD_ID FROM TMP_CPT_TIM").Rows.Count)
  End Sub

  <Fact>
  Public Sub SurveysDenormalizerWaitsWhileSurveysArePending()
    StartService()
    Sql("INSERT INTO TMP_SRV_RIL (SRAZI, SRTIP, SRMOD) VALUES ('A01', 2, 1)")
    Mongo.GetCollection(Of BsonDocument)("surveys").InsertOne(New BsonDocument From {{"_id", "s1"}, {"firm", "A01"}, {"concept_id", 1}})
    Sql("INSERT INTO A01_LAV (RECORD_ID, CDLAV) VALUES (1, 'L1')")
    Sql("INSERT INTO TMP_CPT_TIM (CDAZI, CTTAB, CTRID, CTTIP) VALUES ('A01', 'LAV', 1, 0)")
    Dim _flag As Func(Of Object) = Function() Sql("SELECT CFVAL FROM SYS_CFG WHERE KEYCF = 'CONCEPT_TIME_SERVICE_DENORMALIZER_surveys' AND CFUSR = 'A01'").Rows.Cast(Of DataRow).Single()(0)

    Main.SyncOut()
    Assert.Equal(Of Object)("1", _flag())
    Assert.False(Documents("surveys").Single().Contains("state"))

    Sql("UPDATE TMP_SRV_RIL SET SRMOD = 0")
    Main.SyncOut()
    Assert.Equal(Of Object)("0", _flag())
    Assert.Equal(0, Documents("surveys").Single()("state").AsInt32)
  End Sub

  <Fact>
  Public Sub ExpiredRecordsRunOnlyInsideTheirWindow()
    Dim _runs As Func(Of Integer) = Function() Sql("SELECT CFVAL FROM SYS_CFG WHERE KEYCF = 'XSB_CPT_TIM_SYN' AND CFVAL = '1'").Rows.Count
    StartService(syncExpiredTime:=Date.Now.TimeOfDay.TotalHours + 1)
    Main.SyncOutExpired(Nothing)
    Assert.Equal(0, _runs())
    Main.Stop()

    StartService(syncExpiredTime:=Date.Now.TimeOfDay.TotalHours - 0.01)
    Main.SyncOutExpired(Nothing)
    Assert.Equal(1, _runs())
  End Sub

  <Fact>
  Public Sub FailingCommandIsLoggedAndTheRunGoesOn()
    StartService()
    Sql("INSERT INTO A01_LAV (RECORD_ID, CDLAV) VALUES (1, 'L1')")
    Sql("INSERT INTO TMP_CPT_TIM (CDAZI, CTTAB, CTRID, CTTIP) VALUES ('B02', 'LAV', 1, 0), ('A01', 'LAV', 1, 0)")

    Main.SyncOut()

    Assert.Matches("ERROR Error executing command command=.*B02_LAV", LogText())
    Assert.Equal("L1", Documents("workings").Single()("code").AsString)
    Assert.Equal(Of Object)("B02", Sql("SELECT CDAZI FROM TMP_CPT_TIM").Rows.Cast(Of DataRow).Single()(0))
  End Sub

  <Fact>
  Public Sub SurveyOfATypeWithoutPhaseLookupIsImportedWithoutDetails()
    StartService()
    Mongo.GetCollection(Of BsonDocument)("surveys").InsertOne(BsonDocument.Parse("{_id: 's1', firm: 'A01', type: 5, code: 'X', date: ISODate('2026-12-01T08:00:00Z'), rules: [], details: [{producedQty: 4, wrongQty: 1}]}"))

    Main.SyncInSurveys()

    Assert.Equal(1, Documents("surveys").Single()("concept_id").AsInt32)
    Assert.Equal(0, Sql("SELECT IDRIL FROM TMP_SRV_RID").Rows.Count)
    Assert.DoesNotContain("ERROR", LogText())
  End Sub

  Private Shared Function Without_id(document As BsonDocument) As String
    document.Remove("_id")
    Return document.ToJson()
  End Function
End Class
