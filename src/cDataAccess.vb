' Provides an abstract base for storing and querying submission records. Derived classes implement
' record creation, status updates, ListView filling and archiving, while the base supplies path
' resolution and settings lookup. Every path grows from the application folder passed to the
' constructor: Settings\xml holds the user settings file, and Settings\Database holds the standard
' Payrolls.mdb. The documents folder comes from the user settings or falls back to UserDocs. The
' settings file is loaded fresh on every lookup, so values such as DocsFolder and PayrollsFile
' reflect disk changes without a restart.
Imports System.IO
Imports System.Xml
Imports System.Data.OleDb

Public MustInherit Class cDataAccess

  ''' <summary>
  ''' Set only by the constructor; it may or may not end in a backslash, which AppPath normalises.
  ''' </summary>
  Protected m_AppPath As String

  Public MustOverride Function GetAwaitingResponseLVI(Senders As Dictionary(Of Integer, String), prID() As Long) As List(Of ListViewItem)
  Public MustOverride Sub SetDoNotReqResp(subID As Long)
  ''' <summary>
  ''' The three CreateRecord overloads differ only in whether a document reference and the status,
  ''' correlation, receipt and error values are passed in; each returns a String to the caller.
  ''' </summary>
  Public MustOverride Function CreateRecord(Sender As String, SubTyp As String, pth As String, IRMark As String, Cls As String, MinDate As String, MaxDate As String, TestServer As String, TestInLive As String) As String
  Public MustOverride Function CreateRecord(Sender As String, SubTyp As String, pth As String, documentRef As String, IRMark As String, Cls As String, MinDate As String, MaxDate As String, TestServer As String, TestInLive As String) As String
  Public MustOverride Function CreateRecord(Sender As String, SubTyp As String, pth As String, documentRef As String, Stat As String, Corr As String, Rec As String, Err As String, IRMark As String, Cls As String, MinDate As String, MaxDate As String, TestServer As String, TestInLive As String) As String
  Public MustOverride Function SaveError(RecID As String, pth As String) As Boolean
  Public MustOverride Function SaveReceipt(RecID As String, pth As String) As Boolean
  Public MustOverride Function SaveCorrelation(RecID As String, CorrelationID As String) As Boolean
  Public MustOverride Function GetSubRec(ID As String) As SubRecord
  Public MustOverride Function GetSubRecOnCID(ID As String) As SubRecord
  Public MustOverride Function SaveSubRec(ByRef Rec As SubRecord) As Boolean


  Public MustOverride Function GetSubRecs(Stat As SubmissionRecs.SubStat, SubFrom As String, SubTo As String, Sender As String, Type As String, ExcTest As Boolean) As SubRecord()
  Public MustOverride Function GetSubRecs(Stat As SubmissionRecs.SubStat, SubFrom As String, SubTo As String, Sender As String, Type As String, Ref As String, ExcTest As Boolean) As SubRecord()
  Public MustOverride Sub FillLVListSubRecs(Senders As Dictionary(Of Integer, String), lv As ListView, Stat As SubmissionRecs.SubStat, SubFrom As String, SubTo As String, Sender As String, Type As String, ExcTest As Boolean, IncArc As Boolean)
  Public MustOverride Sub FillLVListSubRecs(Senders As Dictionary(Of Integer, String), lv As ListView, Stat As SubmissionRecs.SubStat, SubFrom As String, SubTo As String, Sender As String, Type As String, Ref As String, ExcTest As Boolean, IncArc As Boolean)
  Public MustOverride Sub FillLVListSubRecsVAT(Senders As Dictionary(Of Integer, String), lv As ListView, Stat As SubmissionRecs.SubStat, SubFrom As String, SubTo As String, Sender() As String, ExcTest As Boolean, Limit As Integer)
  Public MustOverride Function GetUniqueTypes() As String()
  Public MustOverride Function GetUniqueRefs() As String()

  Public MustOverride Function UpdateFromHist(CorrID As String, TS As String, Stat As SubmissionRecs.SubStat, ErrFile As String, RecFile As String, SenderID As String, Typ As String) As Boolean
  Public MustOverride Function GetRecIDForCorrID(CorrID As String) As String
  Public MustOverride Function DeleteAwaitingSubmission() As Boolean
  Public MustOverride Function UpdateStatusID(RecID As String, Stat As SubmissionRecs.SubStat) As Boolean
  Public MustOverride Function HasMatchingIRMark(DocTyp As String, F As String, ByRef DT As String, ByRef Status As String, IRMark As String) As Boolean

  Public MustOverride Sub SetSubToServer(CorrID As String)

  Public MustOverride Sub ArchiveSubmissions()

  ''' <summary>
  ''' Any failure gives an empty string rather than an exception, including a non-numeric or
  ''' overflowing ID in CInt, a Nothing dictionary and a missing key. For example, "12" with key 12
  ''' mapped to "ABC" gives "ABC", and "x" gives "".
  ''' </summary>
  Protected Function GetSender(Senders As Dictionary(Of Integer, String), ID As String) As String
    Dim sender As String = ""
    Try
      Dim iID As Integer = CInt(ID)
      If Senders.ContainsKey(iID) Then
        sender = Senders(iID)
      End If
    Catch ex As Exception
      sender = ""
    End Try
    Return sender
  End Function

#Region "Access Properties"

  ''' <summary>
  ''' Only one trailing backslash is removed, so "C:\App\" becomes "C:\App". Callers can then append
  ''' "\Settings" without doubling the separator.
  ''' </summary>
  Protected ReadOnly Property AppPath() As String
    Get
      Dim strPath As String = m_AppPath
      If Right(strPath, 1) = "\" Then
        strPath = Mid(strPath, 1, Len(strPath) - 1)
      End If
      Return strPath
    End Get
  End Property

  Protected ReadOnly Property AppSettingsPath() As String
    Get
      Return AppPath + "\Settings"
    End Get
  End Property

  ''' <summary>
  ''' The result always ends in a backslash, for example "C:\App\Settings\xml\". This lets file
  ''' names be appended directly.
  ''' </summary>
  Protected ReadOnly Property xmlPath() As String
    Get
      Dim Path As String = AppSettingsPath
      If Right(Path, 1) <> "\" Then Path += "\"
      Return Path + "xml\"
    End Get
  End Property

  Protected ReadOnly Property DBPath() As String
    Get
      Dim Path As String = AppSettingsPath
      If Right(Path, 1) <> "\" Then Path += "\"
      Return Path + "Database\"
    End Get
  End Property

  Protected ReadOnly Property UserSettingsFile() As String
    Get
      Dim Path As String = xmlPath + "UserSettings.xml"
      Return Path
    End Get
  End Property

  Protected ReadOnly Property SettingsFile() As String
    Get
      Dim Path As String = xmlPath + "Settings.xml"
      Return Path
    End Get
  End Property

  ''' <summary>
  ''' The user setting wins when non-empty, otherwise UserDocs under the application folder is used.
  ''' A trailing backslash is guaranteed, which ConvertToRelative and ConvertToAbsolute rely on.
  ''' </summary>
  Protected ReadOnly Property DocsFolder() As String
    Get
      Dim Fldr As String = Me("HSDRTI/Folders/DOCS")
      If Fldr = "" Then Fldr = AppPath + "\UserDocs"
      If Right(Fldr, 1) <> "\" Then Fldr += "\"
      Return Fldr
    End Get
  End Property

  ''' <summary>
  ''' Reading this property creates the folder if it is missing, so even a read has a side effect on
  ''' disk.
  ''' </summary>
  Protected ReadOnly Property SubHistFolder() As String
    Get
      Dim Path As String = DocsFolder + "Submission History"
      If Not My.Computer.FileSystem.DirectoryExists(Path) Then
        My.Computer.FileSystem.CreateDirectory(Path)
      End If
      Return Path + "\"
    End Get
  End Property

  ''' <summary>
  ''' Used as Me("xpath"). An attribute node yields its Value, any other node its InnerText, and a
  ''' missing node yields "". XmlDocument.Load throws if UserSettings.xml is absent.
  ''' </summary>
  Default Protected ReadOnly Property UserSetting(ByVal P As String) As String
    Get
      Dim xD As New XmlDocument
      xD.Load(UserSettingsFile)
      Dim xN As XmlNode = xD.SelectSingleNode(P)
      Dim S As String = ""
      If xN IsNot Nothing Then
        If xN.NodeType = XmlNodeType.Attribute Then
          S = xN.Value
        Else
          S = xN.InnerText
        End If
      End If
      Return S
    End Get
  End Property

#End Region

  Public Sub New(f_AppPath As String)
    m_AppPath = f_AppPath
  End Sub

  ''' <summary>
  ''' The file name is made from i, " - " and the current time to the millisecond. FileMode.Create
  ''' overwrites a same-named file, and a missing target folder makes FileStream throw.
  ''' </summary>
  Protected Sub Saver(XML As String, i As Integer)
    Dim FS As New FileStream("D:\N\" + CStr(i) + " - " + Format(Now, "yyyyMMdd HHmmssfff") + ".xml", FileMode.Create)
    Dim SW As New StreamWriter(FS)
    SW.Write(XML)
    SW.Close()
    FS.Close()
  End Sub

  ''' <summary>
  ''' The strict length check keeps a path equal to the root itself absolute. The prefix match is
  ''' case-sensitive. With root "C:\Docs\", "C:\Docs\A\b.xml" becomes "A\b.xml", while "D:\X.xml" is
  ''' returned unchanged.
  ''' </summary>
  Protected Function ConvertToRelative(Fldr As String) As String
    Dim Root As String = DocsFolder
    Dim LenF As Integer = Len(Fldr)
    Dim LenR As Integer = Len(Root)
    ConvertToRelative = ""
    If LenF > LenR AndAlso LenR > 0 AndAlso Fldr.StartsWith(Root) Then
      ConvertToRelative = Mid(Fldr, LenR + 1) ' Return stuff after the "root directory"
    Else
      ConvertToRelative = Fldr ' Return absolute path: Not under the "root directory"
    End If
  End Function

  ''' <summary>
  ''' A path starting with a drive letter and colon, or with two backslashes, is kept as absolute.
  ''' Any other path is joined to DocsFolder after dropping one leading backslash, so both "A\b.xml"
  ''' and "\A\b.xml" become "C:\Docs\A\b.xml".
  ''' </summary>
  Protected Function ConvertToAbsolute(Fldr As String) As String
    ConvertToAbsolute = ""
    If Fldr = "" Then
      ConvertToAbsolute = ""
    ElseIf System.Text.RegularExpressions.Regex.IsMatch(Fldr, "(^[A-Za-z]:\.*)|(^\\\\.*)") Then
      ConvertToAbsolute = Fldr
    ElseIf Fldr.StartsWith("\") Then
      ConvertToAbsolute = DocsFolder + Mid(Fldr, 2)
    Else
      ConvertToAbsolute = DocsFolder + Fldr
    End If
  End Function

  ''' <summary>
  ''' The alternative file is used only when the Type attribute marks it as alternative and a path
  ''' is given. Type="alt" with text "E:\P.mdb" gives "E:\P.mdb"; an empty text falls back to the
  ''' standard file.
  ''' </summary>
  Protected ReadOnly Property PayrollsFile() As String
    Get
      Dim Type As String = ""
      Dim P As String = ""
      GetAltPayRollLoc(Type, P)
      If P = "" Or Type = "Std" Then
        PayrollsFile = StdPayrollsFile
      Else
        PayrollsFile = P
      End If
    End Get
  End Property

  Protected ReadOnly Property StdPayrollsFile() As String
    Get
      Dim Path As String = DBPath + "Payrolls.mdb"
      Return Path
    End Get
  End Property

  ''' <summary>
  ''' Dir returns "" when the settings file is missing, leaving the defaults Std and "". The Type
  ''' attribute is compared in upper case, so "a", "Alt" and "ALTERNATIVE" all count as alternative.
  ''' The element text is still read when Type ends up Std.
  ''' </summary>
  Protected Sub GetAltPayRollLoc(ByRef Type As String, ByRef P As String)
    Type = "Std"
    P = ""
    If Dir(UserSettingsFile) <> "" Then
      Dim oT As XmlDocument = New XmlDocument
      oT.Load(UserSettingsFile)
      Dim xPath As XmlNode = oT.SelectSingleNode("HSDRTI/Locations/Payroll")
      If xPath IsNot Nothing Then
        Dim xN As XmlNode = xPath.SelectSingleNode("@Type")
        If xN IsNot Nothing Then
          Dim V As String = UCase(xN.Value)
          If V = "A" OrElse V = "ALT" OrElse V = "ALTERNATIVE" Then
            Type = "Alt"
          Else
            Type = "Std"
          End If
        End If
        P = xPath.InnerText
        xN = Nothing
      End If
      xPath = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Non-date input gives "". Valid input is rewritten in sortable form, so "1/2/2003 4:05 PM"
  ''' becomes a value shaped like "yyyy-MM-dd HH:mm:ss" in 24-hour time.
  ''' </summary>
  Protected Function FormatTimeStamp(T As String) As String
    If IsDate(T) Then
      Return Format(CDate(T), "yyyy-MM-dd HH:mm:ss")
    Else
      Return ""
    End If
  End Function

  ''' <summary>
  ''' Input is trimmed and compared case-insensitively, so " yes " and "t" give True. Anything else,
  ''' including "" and "0", gives False.
  ''' </summary>
  Protected Friend Shared Function StoB(S As String) As Boolean
    Dim US As String = UCase(Trim(S))
    If US = "1" OrElse US = "T" OrElse US = "Y" OrElse US = "YES" OrElse US = "TRUE" Then
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Does nothing here; derived classes can override it to release their own resources.
  ''' </summary>
  Public Overridable Sub Close()
  End Sub

End Class
