''' <summary>
''' One filed submission as both stores read and write it. SetOrig makes the current values the
''' baseline; a Touched_ flag is True when its field differs from that baseline, and before any
''' baseline every non-empty field counts as touched.
''' </summary>
Public Class SubRecord

  Public Property RecID As String = ""
  Public Property SenderID As String = ""
  Public Property TimeStamp As String = ""
  Public Property CorrelationID As String = ""
  Public Property SubmissionType As String = ""
  Public Property xmlFile As String = ""
  Public Property RecFile As String = ""
  Public Property ErrorFile As String = ""
  Public Property IRmark As String = ""
  Public Property Status As String = ""
  Public Property ClassString As String = ""
  Public Property documentRef As String = ""
  Public Property MinDate As String = ""
  Public Property MaxDate As String = ""
  Public Property TestServer As String = ""
  Public Property TestInLive As String = ""

  ''' <summary>
  ''' Baseline snapshot taken by SetOrig. While it is Nothing, Touched compares each field with ""
  ''' instead.
  ''' </summary>
  Private m_Orig As SubRecord

  Public Sub New()
  End Sub

  Public Sub New(RecID As String, SenderID As String, TimeStamp As String, CorrelationID As String, SubmissionType As String,
                 xmlFile As String, RecFile As String, ErrorFile As String, IRmark As String, Status As String,
                 ClassString As String, documentRef As String, MinDate As String, MaxDate As String,
                 TestServer As String, TestInLive As String)
    Me.RecID = RecID
    Me.SenderID = SenderID
    Me.TimeStamp = TimeStamp
    Me.CorrelationID = CorrelationID
    Me.SubmissionType = SubmissionType
    Me.xmlFile = xmlFile
    Me.RecFile = RecFile
    Me.ErrorFile = ErrorFile
    Me.IRmark = IRmark
    Me.Status = Status
    Me.ClassString = ClassString
    Me.documentRef = documentRef
    Me.MinDate = MinDate
    Me.MaxDate = MaxDate
    Me.TestServer = TestServer
    Me.TestInLive = TestInLive
  End Sub

  ''' <summary>
  ''' Same as the full constructor, with documentRef left as "".
  ''' </summary>
  Public Sub New(RecID As String, SenderID As String, TimeStamp As String, CorrelationID As String, SubmissionType As String,
                 xmlFile As String, RecFile As String, ErrorFile As String, IRmark As String, Status As String,
                 ClassString As String, MinDate As String, MaxDate As String, TestServer As String, TestInLive As String)
    Me.New(RecID, SenderID, TimeStamp, CorrelationID, SubmissionType, xmlFile, RecFile, ErrorFile, IRmark, Status,
           ClassString, "", MinDate, MaxDate, TestServer, TestInLive)
  End Sub

  Public Sub SetOrig()
    ' Clearing the field first keeps the clone from carrying the previous baseline. Otherwise each
    ' snapshot would hold the one before it in a growing chain.
    m_Orig = Nothing
    ' MemberwiseClone copies every string property as it stands, so later changes to this record
    ' leave the baseline as it was.
    m_Orig = CType(MemberwiseClone(), SubRecord)
  End Sub

  ''' <summary>
  ''' Example: with no baseline, IRmark "X" counts as touched. After SetOrig, changing IRmark to
  ''' "NEW" is touched, and setting it back to "X" is not.
  ''' </summary>
  Private Function Touched(Field As Func(Of SubRecord, String)) As Boolean
    If m_Orig Is Nothing Then Return Field(Me) <> ""
    Return Field(Me) <> Field(m_Orig)
  End Function

  Public ReadOnly Property Touched_SenderID As Boolean
    Get
      Return Touched(Function(R) R.SenderID)
    End Get
  End Property

  Public ReadOnly Property Touched_TimeStamp As Boolean
    Get
      Return Touched(Function(R) R.TimeStamp)
    End Get
  End Property

  Public ReadOnly Property Touched_CorrelationID As Boolean
    Get
      Return Touched(Function(R) R.CorrelationID)
    End Get
  End Property

  Public ReadOnly Property Touched_SubmissionType As Boolean
    Get
      Return Touched(Function(R) R.SubmissionType)
    End Get
  End Property

  Public ReadOnly Property Touched_xmlFile As Boolean
    Get
      Return Touched(Function(R) R.xmlFile)
    End Get
  End Property

  Public ReadOnly Property Touched_RecFile As Boolean
    Get
      Return Touched(Function(R) R.RecFile)
    End Get
  End Property

  Public ReadOnly Property Touched_ErrorFile As Boolean
    Get
      Return Touched(Function(R) R.ErrorFile)
    End Get
  End Property

  Public ReadOnly Property Touched_IRmark As Boolean
    Get
      Return Touched(Function(R) R.IRmark)
    End Get
  End Property

  Public ReadOnly Property Touched_Status As Boolean
    Get
      Return Touched(Function(R) R.Status)
    End Get
  End Property

  Public ReadOnly Property Touched_ClassString As Boolean
    Get
      Return Touched(Function(R) R.ClassString)
    End Get
  End Property

  Public ReadOnly Property Touched_documentRef As Boolean
    Get
      Return Touched(Function(R) R.documentRef)
    End Get
  End Property

  Public ReadOnly Property Touched_MinDate As Boolean
    Get
      Return Touched(Function(R) R.MinDate)
    End Get
  End Property

  Public ReadOnly Property Touched_MaxDate As Boolean
    Get
      Return Touched(Function(R) R.MaxDate)
    End Get
  End Property

  Public ReadOnly Property Touched_TestServer As Boolean
    Get
      Return Touched(Function(R) R.TestServer)
    End Get
  End Property

  Public ReadOnly Property Touched_TestInLive As Boolean
    Get
      Return Touched(Function(R) R.TestInLive)
    End Get
  End Property

  ''' <summary>
  ''' With ExcTest, a test submission (TestServer or TestInLive true) does not match.
  ''' </summary>
  Public Function Matches(ExcTest As Boolean) As Boolean
    ' Either flag read as true by cDataAccess.StoB excludes the record, but only when ExcTest is
    ' set. Without ExcTest every record passes this check.
    Return Not (ExcTest AndAlso (cDataAccess.StoB(TestServer) OrElse cDataAccess.StoB(TestInLive)))
  End Function

  Public Function Matches(Stat As SubStat, SubFrom As String, SubTo As String, Sender As String, Type As String, ExcTest As Boolean) As Boolean
    ' A Ref of "" turns the document reference filter off.
    Return Matches(Stat, SubFrom, SubTo, Sender, Type, "", ExcTest)
  End Function

  ''' <summary>
  ''' Sender, Type and Ref match exactly where they are not "".
  ''' </summary>
  Public Function Matches(Stat As SubStat, SubFrom As String, SubTo As String, Sender As String, Type As String, Ref As String, ExcTest As Boolean) As Boolean
    ' Each of these three filters is skipped when its argument is "".
    If Sender <> "" AndAlso SenderID <> Sender Then Return False
    If Type <> "" AndAlso SubmissionType <> Type Then Return False
    If Ref <> "" AndAlso documentRef <> Ref Then Return False
    ' The sender was already checked singly above, so no sender list is passed on.
    Return MatchesVR(Stat, SubFrom, SubTo, Nothing, ExcTest)
  End Function

  ''' <summary>
  ''' Stat NULL matches any status. Both date bounds are whole days and inclusive, as in
  ''' AccessSubData's SQL; a TimeStamp that is no date fails either bound. A Sender list of
  ''' Nothing matches any sender.
  ''' </summary>
  Public Function MatchesVR(Stat As SubStat, SubFrom As String, SubTo As String, Sender() As String, ExcTest As Boolean) As Boolean
    ' Status must equal the enum's name exactly, for example "SUCCESS".
    If Stat <> SubStat.NULL AndAlso Status <> SubStatString(Stat) Then Return False
    ' SubFrom is cut to midnight. With SubFrom "2026-01-11", a TimeStamp of "2026-01-10 23:59:00"
    ' fails and "2026-01-11 00:00:00" passes. A SubFrom that is no date drops the bound.
    If IsDate(SubFrom) AndAlso Not (IsDate(TimeStamp) AndAlso CDate(TimeStamp) >= CDate(SubFrom).Date) Then Return False
    ' The upper limit is the start of the day after SubTo, exclusive. With SubTo "2026-01-10",
    ' "2026-01-10 23:59:00" passes and "2026-01-11 00:00:00" fails.
    If IsDate(SubTo) AndAlso Not (IsDate(TimeStamp) AndAlso CDate(TimeStamp) < CDate(SubTo).Date.AddDays(1)) Then Return False
    ' The sender must appear exactly in the list. An empty array matches no record.
    If Sender IsNot Nothing AndAlso Array.IndexOf(Sender, SenderID) < 0 Then Return False
    ' The test exclusion is checked last, after every other filter has passed.
    Return Matches(ExcTest)
  End Function

End Class
