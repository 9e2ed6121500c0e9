''' <summary>
''' Runs the shared StoreJobs tests against AccessSubData, plus checks only the Access store has:
''' the awaiting-response list, yearly archiving, the alternative database setting and closing.
''' DbValue reads the database file directly through SQLite to confirm what the store wrote.
''' </summary>
Public Class AccessSubDataTests
  Inherits StoreJobs

  Protected Overrides Function Open() As cDataAccess
    Return New AccessSubData(App.Folder)
  End Function

  Protected Overrides Function SentToServer(CorrID As String) As Boolean
    ' The SubToServer column of the row with this correlation id holds the flag SetSubToServer
    ' sets.
    Return CBool(DbValue("SELECT SubToServer FROM Submissions WHERE CorrelationID='" & CorrID & "'"))
  End Function

  ''' <summary>
  ''' Reads the database file the store keeps, beside the store.
  ''' </summary>
  Private Function DbValue(Sql As String, Optional File As String = "") As Object
    ' The store's default database. When it is missing, the connection builds it from Payrolls.sql
    ' beside it.
    If File = "" Then File = Path.Combine(App.Folder, "Settings", "Database", "Payrolls.mdb")
    Using Con As New SqliteConnection("Data Source=" & File)
      Con.Open()
      Using Cmd As New SqliteCommand(Sql, Con)
        Return Cmd.ExecuteScalar()
      End Using
    End Using
  End Function

  <Fact>
  Public Sub GetAwaitingResponseLVI_ListsEachSendersAwaitedRowsUntilTakenOff()
    Dim A As String = Create("5", "VAT", "R1", TimeStamp:="2026-01-01 10:00:00")
    Dim B As String = Create("5", "VAT", "R2", TimeStamp:="2026-01-02 10:00:00")
    Dim C As String = Create("6", "VAT", "R3", TimeStamp:="2026-01-03 10:00:00")
    Dim D As String = Create("5", "VAT", "R4")
    For Each ID As String In {A, B, C, D}
      Store.SaveCorrelation(ID, "C" & ID)
    Next
    ' The receipt takes D off the awaited list.
    Store.SaveReceipt(D, "")
    Dim Senders As New Dictionary(Of Integer, String)
    ' Only sender 5's awaited rows are listed, newest first.
    Assert.Equal({B, A}, Tags(Store.GetAwaitingResponseLVI(Senders, {5L})))
    Store.SetDoNotReqResp(CLng(A))
    ' With A taken off, sender 5's rows come before sender 6's, so B precedes C even though C is
    ' newer.
    Assert.Equal({B, C}, Tags(Store.GetAwaitingResponseLVI(Senders, {5L, 6L})))
  End Sub

  <Fact>
  Public Sub ArchiveSubmissions_MovesRowsUpToTheCutoffOncePerCutoff()
    ' 5 April two tax years back: a tax year runs from 6 April.
    Dim TaxYear As Integer = If(Today >= New Date(Today.Year, 4, 6), Today.Year, Today.Year - 1)
    ' Example: on 2026-05-01 TaxYear is 2026, so the cutoff is 2025-04-05. Old, stamped 23:00 that
    ' day, is archived because the whole day counts, and Kept, a day later, stays.
    Dim Cutoff As New Date(TaxYear - 1, 4, 5)
    Dim Old As String = Create("5", "VAT", "R1", TimeStamp:=Format(Cutoff.AddHours(23), "yyyy-MM-dd HH:mm:ss"))
    Dim Kept As String = Create("5", "VAT", "R2", TimeStamp:=Format(Cutoff.AddDays(1), "yyyy-MM-dd HH:mm:ss"))
    Store.ArchiveSubmissions()
    Assert.Equal({Kept}, IDs(Store.GetSubRecs(SubStat.NULL, "", "", "", "", False)))
    Assert.Equal(Cutoff, CDate(DbValue("SELECT SubmissionArchiveDate FROM Version")))
    Dim LV As New ListView
    ' With the last flag True the list also shows the archived row, Old after Kept.
    Store.FillLVListSubRecs(New Dictionary(Of Integer, String), LV, SubStat.NULL, "", "", "", "", False, True)
    Assert.Equal({Kept, Old}, Tags(LV.Items))
    ' Late falls on the cutoff day, but the second run leaves it because the recorded archive date
    ' already equals this cutoff.
    Dim Late As String = Create("5", "VAT", "R3", TimeStamp:=Format(Cutoff, "yyyy-MM-dd HH:mm:ss"))
    Store.ArchiveSubmissions()
    Assert.Equal({Kept, Late}, IDs(Store.GetSubRecs(SubStat.NULL, "", "", "", "", False)))
  End Sub

  <Fact>
  Public Sub AlternativeDatabaseSetting_IsTheOneUsed()
    Dim Alt As String = Path.Combine(App.Folder, "Alt")
    Directory.CreateDirectory(Alt)
    ' The schema script has to sit beside the alternative file so that the file can be created on
    ' first use.
    File.Copy(Path.Combine(App.Folder, "Settings", "Database", "Payrolls.sql"), Path.Combine(Alt, "Other.sql"))
    App.SetUserSettings("<Locations><Payroll Type=""Alt"">" & Path.Combine(Alt, "Other.mdb") & "</Payroll></Locations>")
    Dim ID As String = Create("5", "VAT", "R1")
    Assert.Equal("R1", DbValue("SELECT documentRef FROM Submissions WHERE subID=" & ID, Path.Combine(Alt, "Other.mdb")))
    Assert.False(File.Exists(Path.Combine(App.Folder, "Settings", "Database", "Payrolls.mdb")))
  End Sub

  <Fact>
  Public Sub Close_ReleasesTheConnection()
    Dim ID As String = Create("5", "VAT", "R1")
    Store.Close()
    ' After Close a lookup gives Nothing rather than throwing, and a new store can still read the
    ' row.
    Assert.Null(Store.GetSubRec(ID))
    Dim Again As New AccessSubData(App.Folder)
    Assert.Equal(ID, Again.GetSubRec(ID).RecID)
    Again.Close()
  End Sub

End Class
