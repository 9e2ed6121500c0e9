''' <summary>
''' The jobs both stores offer, run through cDataAccess as a caller uses it. Each store's test
''' class inherits these and opens its own store on a fresh app folder.
''' </summary>
Public MustInherit Class StoreJobs
  Implements IDisposable

  ''' <summary>
  ''' xUnit builds a new instance for each test, so each test gets its own app folder, which Dispose
  ''' deletes.
  ''' </summary>
  Protected ReadOnly App As New TestApp
  ''' <summary>
  ''' Stays Nothing until Store is first read.
  ''' </summary>
  Private m_Store As cDataAccess

  Protected MustOverride Function Open() As cDataAccess

  ''' <summary>
  ''' True when SetSubToServer has flagged the submission with this correlation id.
  ''' </summary>
  Protected MustOverride Function SentToServer(CorrID As String) As Boolean

  ''' <summary>
  ''' Opened on first use, so that a test can change the settings before.
  ''' </summary>
  Protected ReadOnly Property Store As cDataAccess
    Get
      If m_Store Is Nothing Then m_Store = Open()
      Return m_Store
    End Get
  End Property

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Closes the store before its folder is deleted underneath it.
    If m_Store IsNot Nothing Then m_Store.Close()
    App.Dispose()
  End Sub

  Protected Function Create(Sender As String, Type As String, Ref As String, Optional IRMark As String = "IRM",
                            Optional TestServer As String = "", Optional TimeStamp As String = "") As String
    ' The file path is built from the type, so "VAT" gives UserDocs\VAT.xml. The class string is
    ' always "cls", and TestServer goes in the ninth argument.
    Dim ID As String = Store.CreateRecord(Sender, Type, App.Doc(Type & ".xml"), Ref, IRMark, "cls", "", "", TestServer, "")
    ' CreateRecord stamps the current time. A fixed TimeStamp is written back through GetSubRec
    ' and SaveSubRec, and the save must report success.
    If TimeStamp <> "" Then
      Dim R As SubRecord = Store.GetSubRec(ID)
      R.TimeStamp = TimeStamp
      Assert.True(Store.SaveSubRec(R))
    End If
    Return ID
  End Function

  Protected Shared Function IDs(Recs() As SubRecord) As String()
    ' A Nothing result counts as no records, so Assert.Empty works on a filter that matches
    ' nothing.
    If Recs Is Nothing Then Return {}
    ' Ids are sorted by numeric value, so "10" comes after "9", which lets tests compare without
    ' relying on store order.
    Return Recs.Select(Function(R) R.RecID).OrderBy(Function(S) Val(S)).ToArray()
  End Function

  Protected Shared Function Tags(Items As IEnumerable) As String()
    ' Each list row's Tag holds its record id as text.
    Return Items.Cast(Of ListViewItem).Select(Function(I) CStr(I.Tag)).ToArray()
  End Function

  <Fact>
  Public Sub CreateRecord_EachOverloadRecordsItsSubmission()
    ' Three overloads are called: one with MinDate and MaxDate, one with the document reference,
    ' and one that also sets status, correlation id and receipt file.
    Dim A As String = Store.CreateRecord("5", "VAT", App.Doc("a.xml"), "IRM1", "cls", "2026-04-06", "2027-04-05", "", "")
    Dim B As String = Store.CreateRecord("5", "RTI", App.Doc("b.xml"), "REF1", "IRM2", "cls", "", "", "", "")
    Dim C As String = Store.CreateRecord("6", "EPS", App.Doc("c.xml"), "REF2", SubStatString(SubStat.SUCCESS), "CORR",
                                         App.Doc("r.xml"), "", "IRM3", "cls", "", "", "", "")
    ' All three ids must be non-empty and distinct.
    Assert.Equal(3, {A, B, C}.Where(Function(S) S <> "").Distinct().Count())
    Dim R As SubRecord = Store.GetSubRec(A)
    Assert.Equal({"5", "VAT", App.Doc("a.xml"), "IRM1", "AWAITING_SUBMISSION"}, {R.SenderID, R.SubmissionType, R.xmlFile, R.IRmark, R.Status})
    Assert.Equal(#4/6/2026#, CDate(R.MinDate))
    ' Allows five minutes between the stamp and the assertion.
    Assert.True(Math.Abs((CDate(R.TimeStamp) - Now).TotalMinutes) < 5)
    R = Store.GetSubRec(B)
    Assert.Equal({"REF1", "AWAITING_SUBMISSION"}, {R.documentRef, R.Status})
    R = Store.GetSubRec(C)
    Assert.Equal({"REF2", "SUCCESS", "CORR", App.Doc("r.xml")}, {R.documentRef, R.Status, R.CorrelationID, R.RecFile})
  End Sub

  <Fact>
  Public Sub SaveCorrelationAndSetSubToServer_MarkItSent()
    Dim ID As String = Create("5", "VAT", "R1")
    Assert.True(Store.SaveCorrelation(ID, "CORR1"))
    Dim R As SubRecord = Store.GetSubRec(ID)
    Assert.Equal({"CORR1", "AWAITING_RESPONSE"}, {R.CorrelationID, R.Status})
    ' Saving a correlation sets the status but does not yet flag the submission as sent.
    Assert.False(SentToServer("CORR1"))
    Store.SetSubToServer("CORR1")
    Assert.True(SentToServer("CORR1"))
  End Sub

  <Fact>
  Public Sub SaveReceiptSaveErrorAndUpdateStatusID_RecordTheOutcome()
    Dim A As String = Create("5", "VAT", "R1")
    Dim B As String = Create("5", "VAT", "R2")
    Assert.True(Store.SaveReceipt(A, App.Doc("rec.xml")))
    Assert.True(Store.SaveError(B, App.Doc("err.xml")))
    Dim R As SubRecord = Store.GetSubRec(A)
    Assert.Equal({"SUCCESS", App.Doc("rec.xml")}, {R.Status, R.RecFile})
    R = Store.GetSubRec(B)
    Assert.Equal({"ERROR", App.Doc("err.xml")}, {R.Status, R.ErrorFile})
    ' A record in error can be moved back to awaiting response.
    Assert.True(Store.UpdateStatusID(B, SubStat.AWAITING_RESPONSE))
    Assert.Equal("AWAITING_RESPONSE", Store.GetSubRec(B).Status)
  End Sub

  <Fact>
  Public Sub Lookups_FindBySubmissionOrCorrelationId()
    Create("5", "VAT", "R1")
    Dim ID As String = Create("5", "VAT", "R2")
    Store.SaveCorrelation(ID, "CORR2")
    Assert.Equal("R2", Store.GetSubRec(ID).documentRef)
    Assert.Equal(ID, Store.GetSubRecOnCID("CORR2").RecID)
    Assert.Equal(ID, Store.GetRecIDForCorrID("CORR2"))
    ' Unknown or empty ids give Nothing, and an unknown correlation gives "" as its record id.
    Assert.Null(Store.GetSubRec("99"))
    Assert.Null(Store.GetSubRec(""))
    Assert.Null(Store.GetSubRecOnCID("NONE"))
    Assert.Equal("", Store.GetRecIDForCorrID("NONE"))
  End Sub

  <Fact>
  Public Sub SaveSubRec_WritesOnlyTheChangedFields()
    Dim ID As String = Create("5", "VAT", "R1")
    ' Both copies are loaded before either changes. If SaveSubRec wrote every field, the second
    ' save would put the old IRmark back.
    Dim First As SubRecord = Store.GetSubRec(ID)
    Dim Second As SubRecord = Store.GetSubRec(ID)
    First.IRmark = "NEW"
    Assert.True(Store.SaveSubRec(First))
    Second.documentRef = "R9"
    Assert.True(Store.SaveSubRec(Second))
    Dim R As SubRecord = Store.GetSubRec(ID)
    Assert.Equal({"NEW", "R9", "VAT"}, {R.IRmark, R.documentRef, R.SubmissionType})
  End Sub

  <Fact>
  Public Sub GetSubRecs_FiltersOnEachCriterion()
    ' A is one minute before midnight on the 10th and B is at midnight on the 11th, so the day
    ' bounds split them. C is a test submission.
    Dim A As String = Create("5", "VAT", "R1", TimeStamp:="2026-01-10 23:59:00")
    Dim B As String = Create("5", "RTI", "R2", TimeStamp:="2026-01-11 00:00:00")
    Dim C As String = Create("6", "VAT", "R1", TestServer:="1", TimeStamp:="2026-01-12 12:00:00")
    Store.SaveReceipt(B, "")
    Assert.Equal({A, B, C}, IDs(Store.GetSubRecs(SubStat.NULL, "", "", "", "", False)))
    Assert.Equal({B}, IDs(Store.GetSubRecs(SubStat.SUCCESS, "", "", "", "", False)))
    ' From the 11th gives B and C, up to the 10th gives A, and both bounds on the 11th give only
    ' B.
    Assert.Equal({B, C}, IDs(Store.GetSubRecs(SubStat.NULL, "2026-01-11", "", "", "", False)))
    Assert.Equal({A}, IDs(Store.GetSubRecs(SubStat.NULL, "", "2026-01-10", "", "", False)))
    Assert.Equal({B}, IDs(Store.GetSubRecs(SubStat.NULL, "2026-01-11", "2026-01-11", "", "", False)))
    Assert.Equal({A, B}, IDs(Store.GetSubRecs(SubStat.NULL, "", "", "5", "", False)))
    Assert.Equal({A, C}, IDs(Store.GetSubRecs(SubStat.NULL, "", "", "", "VAT", False)))
    ' The exclusion drops C through its TestServer flag.
    Assert.Equal({A, B}, IDs(Store.GetSubRecs(SubStat.NULL, "", "", "", "", True)))
    ' A Ref of "R1" picks A and C, and adding the exclusion leaves only A.
    Assert.Equal({A, C}, IDs(Store.GetSubRecs(SubStat.NULL, "", "", "", "", "R1", False)))
    Assert.Equal({A}, IDs(Store.GetSubRecs(SubStat.NULL, "", "", "", "", "R1", True)))
    Assert.Empty(IDs(Store.GetSubRecs(SubStat.ERROR, "", "", "", "", False)))
  End Sub

  <Fact>
  Public Sub FillLVListSubRecs_ListsOneRowPerRecordWithSenderNames()
    Dim A As String = Create("5", "VAT", "R1")
    Dim B As String = Create("6", "RTI", "R2")
    Dim Senders As New Dictionary(Of Integer, String) From {{5, "Acme"}}
    Dim LV As New ListView
    ' The leftover row shows that the list is cleared before it is filled.
    LV.Items.Add("stale")
    Store.FillLVListSubRecs(Senders, LV, SubStat.NULL, "", "", "", "", False, False)
    Assert.Equal({A, B}, Tags(LV.Items))
    Dim Cells As String() = LV.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(S) S.Text).ToArray()
    ' The first cell is skipped. Then come the sender name looked up in the dictionary, type,
    ' reference, status, two empty cells and the XML path.
    Assert.Equal({"Acme", "VAT", "R1", "AWAITING_SUBMISSION", "", "", App.Doc("VAT.xml")}, Cells.Skip(1).Take(7))
    ' Sender 6 is not in the dictionary, so its name cell is "".
    Assert.Equal("", LV.Items(1).SubItems(1).Text)
    Store.FillLVListSubRecs(Senders, LV, SubStat.NULL, "", "", "", "", "R2", False, False)
    Assert.Equal({B}, Tags(LV.Items))
  End Sub

  <Fact>
  Public Sub FillLVListSubRecsVAT_ListsTheGivenSendersNewestFirstUpToLimit()
    Dim A As String = Create("5", "VAT", "R1", TimeStamp:="2026-01-01 10:00:00")
    Dim B As String = Create("6", "VAT", "R2", TimeStamp:="2026-01-02 10:00:00")
    Create("7", "VAT", "R3", TimeStamp:="2026-01-03 10:00:00")
    Dim D As String = Create("5", "VAT", "R4", TimeStamp:="2026-01-04 10:00:00")
    Dim LV As New ListView
    Dim Senders As New Dictionary(Of Integer, String)
    ' Only senders 5 and 6 are listed, newest first. A limit of 0 lists them all, while a limit of
    ' 2 keeps the two newest.
    Store.FillLVListSubRecsVAT(Senders, LV, SubStat.NULL, "", "", {"5", "6"}, False, 0)
    Assert.Equal({D, B, A}, Tags(LV.Items))
    Store.FillLVListSubRecsVAT(Senders, LV, SubStat.NULL, "", "", {"5", "6"}, False, 2)
    Assert.Equal({D, B}, Tags(LV.Items))
  End Sub

  <Fact>
  Public Sub GetUniqueTypesAndRefs_GiveEachValueOnceSorted()
    Create("5", "VAT", "R2")
    Create("5", "RTI", "R1")
    Create("6", "VAT", "R2")
    ' Each value appears once, sorted, though "VAT" and "R2" are each on two records.
    Assert.Equal({"RTI", "VAT"}, Store.GetUniqueTypes())
    Assert.Equal({"R1", "R2"}, Store.GetUniqueRefs())
  End Sub

  <Fact>
  Public Sub UpdateFromHist_AddsAnUnknownCorrelationAndUpdatesAKnownOne()
    Dim ID As String = Create("5", "VAT", "R1")
    Store.SaveCorrelation(ID, "KNOWN")
    Store.SaveReceipt(ID, App.Doc("rec.xml"))
    ' For a known correlation, the status and error file change, but the receipt, sender and type
    ' stay, so "9" and "RTI" are ignored.
    Assert.True(Store.UpdateFromHist("KNOWN", "2020-01-01 00:00:00", SubStat.ERROR, App.Doc("err.xml"), "", "9", "RTI"))
    Dim R As SubRecord = Store.GetSubRec(ID)
    Assert.Equal({"ERROR", App.Doc("err.xml"), App.Doc("rec.xml"), "5", "VAT"}, {R.Status, R.ErrorFile, R.RecFile, R.SenderID, R.SubmissionType})
    ' An unknown correlation adds a new record carrying the given timestamp, status, receipt,
    ' sender and type.
    Assert.True(Store.UpdateFromHist("NEW", "2026-02-03 04:05:06", SubStat.SUCCESS, "", App.Doc("r2.xml"), "7", "EPS"))
    R = Store.GetSubRecOnCID("NEW")
    Assert.NotEqual(ID, R.RecID)
    Assert.Equal({"SUCCESS", App.Doc("r2.xml"), "7", "EPS"}, {R.Status, R.RecFile, R.SenderID, R.SubmissionType})
    Assert.Equal(#2/3/2026 4:05:06 AM#, CDate(R.TimeStamp))
  End Sub

  <Fact>
  Public Sub DeleteAwaitingSubmission_PurgesOnlyUnsentSubmissions()
    Dim A As String = Create("5", "VAT", "R1")
    Dim B As String = Create("5", "VAT", "R2")
    Store.SaveCorrelation(B, "CORR")
    ' Only A, which has no correlation yet, is purged. B, which was sent, stays.
    Assert.True(Store.DeleteAwaitingSubmission())
    Assert.Null(Store.GetSubRec(A))
    Assert.Equal(B, Store.GetSubRec(B).RecID)
  End Sub

  <Fact>
  Public Sub HasMatchingIRMark_GivesTheNewestLiveFilingThatDidNotFail()
    ' All five share IRmark "X". A succeeds, B awaits a response, C fails, the fourth is a test
    ' filing and the fifth is of another type.
    Dim A As String = Create("5", "VAT", "R1", "X", TimeStamp:="2026-01-01 10:00:00")
    Dim B As String = Create("5", "VAT", "R1", "X", TimeStamp:="2026-01-02 10:00:00")
    Dim C As String = Create("5", "VAT", "R1", "X", TimeStamp:="2026-01-03 10:00:00")
    Create("5", "VAT", "R1", "X", TestServer:="1", TimeStamp:="2026-01-04 10:00:00")
    Create("5", "RTI", "R1", "X", TimeStamp:="2026-01-05 10:00:00")
    Store.SaveReceipt(A, "")
    Store.SaveCorrelation(B, "CB")
    Store.SaveError(C, "")
    Dim DT As String = "", Status As String = ""
    ' The newest live VAT filing that did not fail is B, so its time and status come back.
    Assert.True(Store.HasMatchingIRMark("VAT", "", DT, Status, "X"))
    Assert.Equal(#1/2/2026 10:00:00 AM#, CDate(DT))
    Assert.Equal("AWAITING_RESPONSE", Status)
    ' With no match the result is False and DT is reset to "". An empty IRmark never matches.
    Assert.False(Store.HasMatchingIRMark("VAT", "", DT, Status, "Y"))
    Assert.Equal("", DT)
    Assert.False(Store.HasMatchingIRMark("VAT", "", DT, Status, ""))
  End Sub

End Class
