' Windows Forms under Mono is not safe to drive from several threads at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh app folder for one test, holding a copy of the Settings shipped beside the library.
''' </summary>
Public Class TestApp
  Implements IDisposable

  Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "quasario-" & Guid.NewGuid().ToString("N"))

  Public Sub New()
    Dim Src As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Settings")
    For Each F As String In Directory.GetFiles(Src, "*", SearchOption.AllDirectories)
      Dim T As String = Path.Combine(Folder, "Settings", F.Substring(Src.Length + 1))
      Directory.CreateDirectory(Path.GetDirectoryName(T))
      File.Copy(F, T)
    Next
  End Sub

  ''' <summary>
  ''' Writes UserSettings.xml with these elements under its HSDRTI root.
  ''' </summary>
  Public Sub SetUserSettings(Inner As String)
    File.WriteAllText(Path.Combine(Folder, "Settings", "xml", "UserSettings.xml"), "<HSDRTI>" & Inner & "</HSDRTI>")
  End Sub

  ''' <summary>
  ''' A path in the default docs folder, written as the library writes it.
  ''' </summary>
  Public Function Doc(Name As String) As String
    Return Folder & "\UserDocs\" & Name
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    Directory.Delete(Folder, True)
  End Sub

End Class
