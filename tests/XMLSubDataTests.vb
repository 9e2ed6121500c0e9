''' <summary>
''' Runs the shared StoreJobs tests against XMLSubData, whose log is SubData.xml under the docs
''' folder's Submission History. It also checks that the DOCS setting moves that file and that a log
''' which cannot be read is left untouched.
''' </summary>
Public Class XMLSubDataTests
  Inherits StoreJobs

  Protected Overrides Function Open() As cDataAccess
    Return New XMLSubData(App.Folder)
  End Function

  Private ReadOnly Property DataFile As String
    Get
      Return Path.Combine(App.Folder, "UserDocs", "Submission History", "SubData.xml")
    End Get
  End Property

  Protected Overrides Function SentToServer(CorrID As String) As Boolean
    Dim XD As New XmlDocument
    XD.Load(DataFile)
    ' A submission counts as sent once its Sub element has a SubtoServer child.
    Return XD.SelectSingleNode("SubData/Sub[CorrelationID='" & CorrID & "']/SubtoServer") IsNot Nothing
  End Function

  <Fact>
  Public Sub DocsFolderSetting_HoldsTheSubmissionHistory()
    Dim Docs As String = Path.Combine(App.Folder, "Docs")
    App.SetUserSettings("<Folders><DOCS>" & Docs & "</DOCS></Folders>")
    Create("5", "VAT", "R1")
    Assert.True(File.Exists(Path.Combine(Docs, "Submission History", "SubData.xml")))
    Assert.False(Directory.Exists(Path.Combine(App.Folder, "UserDocs")))
  End Sub

  <Fact>
  Public Sub UpdateFromHist_LeavesALogItCannotReadAsItIs()
    Create("5", "VAT", "R1")
    ' Keeping only the first 60 characters leaves a file that no longer parses, so UpdateFromHist
    ' must return False without rewriting it.
    Dim Cut As String = File.ReadAllText(DataFile).Substring(0, 60)
    File.WriteAllText(DataFile, Cut)
    Assert.False(Store.UpdateFromHist("NEW", "2026-02-03 04:05:06", SubStat.SUCCESS, "", "", "7", "EPS"))
    Assert.Equal(Cut, File.ReadAllText(DataFile))
  End Sub

End Class
