Public Class XMLSubDataTests
  Inherits StoreJobs

  Protected Overrides Function Open() As cDataAccess
    Return New XMLSubData(App.Folder)
  End Function

  Protected Overrides Function SentToServer(CorrID As String) As Boolean
    Dim XD As New XmlDocument
    XD.Load(Path.Combine(App.Folder, "UserDocs", "Submission History", "SubData.xml"))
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

End Class
