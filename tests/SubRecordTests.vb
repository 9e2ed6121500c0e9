''' <summary>
''' Checks SubRecord's own filters. A TimeStamp that is no date passes when no bounds are given but
''' fails either bound, and any true reading of either test flag excludes a record only when ExcTest
''' is set.
''' </summary>
Public Class SubRecordTests

  <Fact>
  Public Sub DateBounds_FailARecordWhoseTimeStampIsNoDate()
    Dim R As New SubRecord With {.TimeStamp = "not a date"}
    Assert.True(R.Matches(SubStat.NULL, "", "", "", "", False))
    Assert.False(R.Matches(SubStat.NULL, "2026-01-01", "", "", "", False))
    Assert.False(R.MatchesVR(SubStat.NULL, "", "2026-01-01", Nothing, False))
  End Sub

  <Fact>
  Public Sub TestExclusion_ReadsEitherFlagAsTheStoresDo()
    For Each V As String In {"1", " t ", "Yes", "TRUE", "y"}
      Assert.False(New SubRecord With {.TestInLive = V}.Matches(True))
      Assert.False(New SubRecord With {.TestServer = V}.Matches(True))
    Next
    Assert.True(New SubRecord With {.TestServer = "No", .TestInLive = "0"}.Matches(True))
    Assert.True(New SubRecord With {.TestServer = "1"}.Matches(False))
  End Sub

End Class
