' Keeps submission records as Sub elements under a SubData root in one XML file in the submission
' history folder, and implements the cDataAccess data layer on top of it. Reads load the whole
' file into an XmlDocument, turn each Sub node into a SubRecord through GenerateSubRec, and filter
' the records in memory. Each change to the file opens it with an exclusive FileStream, retrying
' briefly while another process holds it. It then loads the document from that stream, edits it
' through the overloads that take a document, truncates the file, saves back and closes.
' SaveSubRec on a document is the main path by which records become nodes: when a record has no
' RecID it appends a node and assigns the next numeric one, and it writes only the fields the
' record reports as touched.
Imports System.IO
Imports System.Xml

Public Class XMLSubData
    Inherits cDataAccess

    Public Overrides Sub ArchiveSubmissions()
        'Not used
    End Sub

    Public Overrides Function GetAwaitingResponseLVI(Senders As Dictionary(Of Integer, String), prID As Long()) As List(Of ListViewItem)
        'Not Used
        Return New List(Of ListViewItem)
    End Function

    Public Overrides Sub SetDoNotReqResp(subID As Long)
        'Not used
    End Sub
    Public Sub New(ByVal f_AppPath As String)
        MyBase.New(f_AppPath)
    End Sub

    ''' <summary>
    ''' The path is built by plain concatenation, so SubHistFolder must already end with a directory
    ''' separator for the file to land inside that folder.
    ''' </summary>
    Protected ReadOnly Property DataFile() As String
        Get
            Return SubHistFolder & "SubData.xml"
        End Get
    End Property

    ''' <summary>
    ''' Each writer calls this on the stream it has just opened exclusively, so the document it
    ''' edits is the same content it will overwrite. Loading leaves the stream positioned at its
    ''' end.
    ''' </summary>
    Protected ReadOnly Property XMLDoc(ByVal FS As System.IO.FileStream) As XmlDocument
        Get
            Dim XD As New XmlDocument
            Try
                ' A file just created by FileMode.OpenOrCreate is empty and fails to load. Only
                ' then is the exception swallowed, so callers get an empty XmlDocument and
                ' SaveSubRec builds the SubData root. A file with content that fails to load is
                ' passed on to the caller, which leaves it unwritten.
                XD.Load(FS)
            Catch ex As Exception
                If FS.Length > 0 Then Throw
            End Try
            Return XD
        End Get
    End Property

    ''' <summary>
    ''' Each call re-reads the file from disk, so two calls can see different content if a writer
    ''' saves in between.
    ''' </summary>
    Protected ReadOnly Property XMLDoc() As XmlDocument
        Get
            Dim XD As New XmlDocument
            ' Reads the file without any lock. While a writer holds it, the load is tried again
            ' as the writers do. A missing or unreadable file yields an empty document, on which
            ' every lookup returns no nodes.
            For Cnt As Integer = 0 To 10
                Try
                    XD.Load(DataFile)
                    Exit For
                Catch ex As FileNotFoundException
                    Exit For
                Catch ex As IOException
                    ' The load is tried 11 times (0 To 10), with a sleep of 1 to 20 ms after each
                    ' IOException: Rnd in [0,1) times 20 truncates to 0–19, plus one. Randomize
                    ' reseeds so competing processes tend to pick different delays. After the last
                    ' failure the empty document is returned.
                    Randomize()
                    Threading.Thread.Sleep(Int(Rnd() * 20) + 1)
                Catch ex As Exception
                    Exit For
                End Try
            Next
            Return (XD)
        End Get
    End Property

    ''' <summary>
    ''' Reloads the file for each lookup. Writers use the Doc overload instead, because a reload by
    ''' path while they hold the FileShare.None handle would hit IOException on every try and yield
    ''' an empty document.
    ''' </summary>
    Protected ReadOnly Property SubNode(ByVal ID As String) As XmlNode
        Get
            Return SubNode(XMLDoc, ID)
        End Get
    End Property

    ''' <summary>
    ''' An empty ID returns Nothing without querying. The ID is compared as text inside the XPath,
    ''' so "7" matches RecID 7 but "07" does not. With duplicate RecIDs only the first Sub in
    ''' document order is returned.
    ''' </summary>
    Protected ReadOnly Property SubNode(ByVal Doc As XmlDocument, ByVal ID As String) As XmlNode
        Get
            Dim Nd As XmlNode = Nothing
            If ID <> "" Then
                Nd = Doc.SelectSingleNode("SubData/Sub[RecID='" & ID & "']")
            End If
            Return Nd
        End Get
    End Property

    Protected ReadOnly Property SubNodeC(ByVal ID As String) As XmlNode
        Get
            Return SubNodeC(XMLDoc, ID)
        End Get
    End Property

    ''' <summary>
    ''' Same as SubNode but keyed on CorrelationID: an empty ID returns Nothing and the first match
    ''' wins. UpdateFromHist and SetSubToServer use it to find a record from its correlation ID.
    ''' </summary>
    Protected ReadOnly Property SubNodeC(ByVal Doc As XmlDocument, ByVal ID As String) As XmlNode
        Get
            Dim Nd As XmlNode = Nothing
            If ID <> "" Then
                Nd = Doc.SelectSingleNode("SubData/Sub[CorrelationID='" & ID & "']")
            End If
            Return Nd
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when IRMARK is empty. Otherwise it returns a list, possibly empty, of every
    ''' Sub whose IRmark and SubmissionType both equal the given text.
    ''' </summary>
    Protected ReadOnly Property SubNodeIR(ByVal Doc As XmlDocument, ByVal IRMARK As String, ByVal SubmissionType As String) As XmlNodeList
        Get
            Dim Nd As XmlNodeList = Nothing
            If IRMARK <> "" Then
                Nd = Doc.SelectNodes("SubData/Sub[IRmark='" & IRMARK & "' and SubmissionType='" & SubmissionType & "']")
            End If
            Return Nd
        End Get
    End Property

    Protected ReadOnly Property SubNodes() As XmlNodeList
        Get
            Return SubNodes(XMLDoc)
        End Get
    End Property

    ''' <summary>
    ''' A document with no SubData root, such as the empty one returned for a missing file, gives an
    ''' empty list.
    ''' </summary>
    Protected ReadOnly Property SubNodes(ByVal Doc As XmlDocument) As XmlNodeList
        Get
            Return Doc.SelectNodes("SubData/Sub")
        End Get
    End Property

    ''' <summary>
    ''' Gives the highest numeric RecID plus one, as text. Val reads a leading number and gives 0
    ''' for text without one, so RecIDs "3", "7", "5" give "8", and an empty document gives "1".
    ''' SaveSubRec calls this after appending the new Sub, which has no RecID child yet and so does
    ''' not count.
    ''' </summary>
    Protected ReadOnly Property NextSubID(ByVal Doc As XmlDocument) As String
        Get
            Dim M As Integer = 0
            Dim NL As XmlNodeList = Doc.SelectNodes("SubData/Sub/RecID")
            For I As Integer = 0 To NL.Count - 1
                If Val(NL(I).InnerText) > M Then
                    M = Val(NL(I).InnerText)
                End If
            Next
            M += 1
            Return CStr(M)
        End Get
    End Property


    ''' <summary>
    ''' Returns the inner text of child N, or "" when it is missing. In that case SelectSingleNode
    ''' returns Nothing, reading InnerText raises, and On Error Resume Next leaves the "" set first.
    ''' A Nothing Node ends the same way.
    ''' </summary>
    Protected Function GetTextTest(ByRef Node As XmlNode, ByRef N As String) As String
        On Error Resume Next
        GetTextTest = ""

        GetTextTest = Node.SelectSingleNode(N).InnerText

    End Function

    ''' <summary>
    ''' Writes V into child N only when Tchd is True, creating the child at the end of Node if it
    ''' does not exist yet. With Tchd False nothing changes, so an untouched field keeps whatever
    ''' the file already holds. On Error Resume Next means a failing write is not reported to the
    ''' caller.
    ''' </summary>
    Protected Sub SetTextTest(ByRef Node As XmlNode, ByRef N As String, V As String, Tchd As Boolean)
        On Error Resume Next
        If Tchd Then
            Dim Sn As XmlNode
            Sn = Node.SelectSingleNode(N)
            If Sn Is Nothing Then
                Sn = Node.OwnerDocument.CreateElement(N)
                Sn.InnerText = V
                Node.AppendChild(Sn)
            Else
                Sn.InnerText = V
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads each field as text, and a missing element gives "". The three file paths pass through
    ''' ConvertToAbsolute, the counterpart of the ConvertToRelative used when saving. SetOrig is
    ''' called on the new record before it is returned, the same call SaveSubRec makes after
    ''' writing.
    ''' </summary>
    Protected Function GenerateSubRec(ByVal Nd As XmlNode) As SubRecord
        Dim RID As String = GetTextTest(Nd, "RecID")
        Dim Snd As String = GetTextTest(Nd, "SenderID")
        Dim TS As String = GetTextTest(Nd, "TimeStamp")
        Dim CID As String = GetTextTest(Nd, "CorrelationID")
        Dim SubType As String = GetTextTest(Nd, "SubmissionType")
        Dim xmlfn As String = ConvertToAbsolute(GetTextTest(Nd, "xmlFile"))
        Dim Recfn As String = ConvertToAbsolute(GetTextTest(Nd, "RecFile"))
        Dim Errfn As String = ConvertToAbsolute(GetTextTest(Nd, "ErrorFile"))
        Dim IRMark As String = GetTextTest(Nd, "IRmark")
        Dim Stat As String = GetTextTest(Nd, "Status")
        Dim Class_ As String = GetTextTest(Nd, "ClassString")
        Dim DocRef As String = GetTextTest(Nd, "documentRef")
        Dim MinDate As String = GetTextTest(Nd, "MinDate")
        Dim MaxDate As String = GetTextTest(Nd, "MaxDate")
        Dim TestSrv As String = GetTextTest(Nd, "TestServer")
        ' Arguments must stay in the SubRecord constructor's order.
        Dim S As New SubRecord(RID, Snd, TS, CID, SubType, xmlfn, Recfn, Errfn, IRMark, Stat, Class_, DocRef, MinDate,
                               MaxDate, TestSrv, GetTextTest(Nd, "TestInLive"))
        S.SetOrig()
        Return S
    End Function

    ''' <summary>
    ''' Builds a record with an empty RecID so SaveSubRec appends it as a new Sub and assigns the
    ''' ID. It is stamped with local time as yyyy-MM-dd HH:mm:ss and set to the awaiting submission
    ''' status. Returns the assigned RecID, or "" when the file could not be written. This overload
    ''' passes no documentRef.
    ''' </summary>
    Public Overrides Function CreateRecord(ByVal SenderID As String, ByVal SubTyp As String, ByVal pth As String, ByVal IRMark As String, ByVal Cls As String, MinDate As String, MaxDate As String, TestServer As String, TestInLive As String) As String
        Dim Ret As String = ""
        Dim S As New SubRecord("", SenderID, Format(Now, "yyyy-MM-dd HH:mm:ss"), "", SubTyp, pth, "", "", IRMark, SubmissionRecs.SubStatString(SubmissionRecs.SubStat.AWAITING_SUBMISSION), Cls, MinDate, MaxDate, TestServer, TestInLive)
        If SaveSubRec(S) Then Ret = S.RecID
        Return Ret
    End Function

    ''' <summary>
    ''' Same as the overload above, but also stores documentRef.
    ''' </summary>
    Public Overrides Function CreateRecord(ByVal SenderID As String, ByVal SubTyp As String, ByVal pth As String, ByVal documentRef As String, ByVal IRMark As String, ByVal Cls As String, MinDate As String, MaxDate As String, TestServer As String, TestInLive As String) As String
        Dim Ret As String = ""
        Dim S As New SubRecord("", SenderID, Format(Now, "yyyy-MM-dd HH:mm:ss"), "", SubTyp, pth, "", "", IRMark, SubmissionRecs.SubStatString(SubmissionRecs.SubStat.AWAITING_SUBMISSION), Cls, documentRef, MinDate, MaxDate, TestServer, TestInLive)
        If SaveSubRec(S) Then Ret = S.RecID
        Return Ret
    End Function

    ''' <summary>
    ''' Status, correlation ID and the receipt and error files come from the caller instead of
    ''' defaults. Otherwise it works like the other overloads and returns the new RecID or "".
    ''' </summary>
    Public Overrides Function CreateRecord(Sender As String, SubTyp As String, pth As String, documentRef As String,
                                           Stat As String, Corr As String, Rec As String, Err As String, IRMark As String, Cls As String, MinDate As String, MaxDate As String, TestServer As String, TestInLive As String) As String
        Dim Ret As String = ""
        Dim S As New SubRecord("", Sender, Format(Now, "yyyy-MM-dd HH:mm:ss"), Corr, SubTyp, pth, Rec, Err, IRMark, Stat, Cls, documentRef, MinDate, MaxDate, TestServer, TestInLive)
        If SaveSubRec(S) Then Ret = S.RecID
        Return Ret
    End Function

    ''' <summary>
    ''' Loads the file afresh and builds a SubRecord from the first Sub with this RecID. Returns
    ''' Nothing when there is none or ID is empty.
    ''' </summary>
    Public Overrides Function GetSubRec(ByVal ID As String) As SubRecord
        Dim Ret As SubRecord = Nothing
        Dim Nd As XmlNode = SubNode(ID)
        If Not Nd Is Nothing Then
            Ret = GenerateSubRec(Nd)
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' Works on a document already loaded, which the writers need while they hold the file.
    ''' </summary>
    Protected Overloads Function GetSubRec(ByVal Doc As XmlDocument, ByVal ID As String) As SubRecord
        Dim Ret As SubRecord = Nothing
        Dim Nd As XmlNode = SubNode(Doc, ID)
        If Not Nd Is Nothing Then
            Ret = GenerateSubRec(Nd)
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' Lookup by correlation ID on a fresh load. Returns Nothing when no Sub matches or ID is
    ''' empty.
    ''' </summary>
    Public Overrides Function GetSubRecOnCID(ByVal ID As String) As SubRecord
        Dim Ret As SubRecord = Nothing
        Dim Nd As XmlNode = SubNodeC(ID)
        If Not Nd Is Nothing Then
            Ret = GenerateSubRec(Nd)
        End If
        Return Ret
    End Function

    Protected Overloads Function GetSubRecOnCID(ByVal Doc As XmlDocument, ByVal ID As String) As SubRecord
        Dim Ret As SubRecord = Nothing
        Dim Nd As XmlNode = SubNodeC(Doc, ID)
        If Not Nd Is Nothing Then
            Ret = GenerateSubRec(Nd)
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' Builds a SubRecord for every Sub and keeps those SubRecord.Matches accepts, in file order.
    ''' The array grows by one per match and stays Nothing when nothing matches, so callers must
    ''' test for Nothing rather than for a zero length.
    ''' </summary>
    Public Overrides Function GetSubRecs(ByVal Stat As SubmissionRecs.SubStat, ByVal SubFrom As String,
                                         ByVal SubTo As String, ByVal Sender As String,
                                         ByVal Type As String, ByVal ExcTest As Boolean) As SubRecord()
        Dim Nds As XmlNodeList = SubNodes
        Dim N As Integer
        Dim Ret() As SubRecord = Nothing
        For J As Integer = 0 To Nds.Count - 1
            Dim S As SubRecord = GenerateSubRec(Nds(J))
            If S.Matches(Stat, SubFrom, SubTo, Sender, Type, ExcTest) Then
                ReDim Preserve Ret(N)
                Ret(N) = S
                N += 1
            End If
        Next
        Return Ret
    End Function

    ''' <summary>
    ''' Same as above, with Ref passed to the Matches overload that also takes it.
    ''' </summary>
    Public Overrides Function GetSubRecs(ByVal Stat As SubmissionRecs.SubStat, ByVal SubFrom As String,
                                         ByVal SubTo As String, ByVal Sender As String,
                                         ByVal Type As String, ByVal Ref As String, ByVal ExcTest As Boolean) As SubRecord()
        Dim Nds As XmlNodeList = SubNodes
        Dim N As Integer
        Dim Ret() As SubRecord = Nothing
        For J As Integer = 0 To Nds.Count - 1
            Dim S As SubRecord = GenerateSubRec(Nds(J))
            If S.Matches(Stat, SubFrom, SubTo, Sender, Type, Ref, ExcTest) Then
                ReDim Preserve Ret(N)
                Ret(N) = S
                N += 1
            End If
        Next
        Return Ret
    End Function

    ''' <summary>
    ''' Clears the list view and refills it with one row per matching record, in file order, adding
    ''' all rows in one AddRange call. Each row's Tag is the RecID. The sender cell shows the name
    ''' from GetSender and the Senders map, and its Tag holds the raw SenderID. Cells follow in this
    ''' order: sender, type, reference, status, test server, test in live, then the xml, receipt and
    ''' error file paths.
    ''' </summary>
    Public Overrides Sub FillLVListSubRecs(Senders As Dictionary(Of Integer, String), ByVal lv As ListView,
                                           ByVal Stat As SubmissionRecs.SubStat, ByVal SubFrom As String,
                                           ByVal SubTo As String, ByVal Sender As String,
                                           ByVal Type As String, ByVal ExcTest As Boolean, IncArc As Boolean)
        lv.Items.Clear()
        Dim LVIs As New List(Of ListViewItem)
        Dim Nds As XmlNodeList = SubNodes
        For J As Integer = 0 To Nds.Count - 1
            Dim S As SubRecord = GenerateSubRec(Nds(J))
            If S.Matches(Stat, SubFrom, SubTo, Sender, Type, ExcTest) Then
                Dim L As New ListViewItem
                L.Tag = S.RecID
                L.Text = S.TimeStamp
                L.SubItems.Add(GetSender(Senders, S.SenderID)).Tag = S.SenderID
                L.SubItems.Add(S.SubmissionType)
                L.SubItems.Add(S.documentRef)
                L.SubItems.Add(S.Status)
                L.SubItems.Add(CStr(IIf(StoB(S.TestServer), "Yes", "")))
                L.SubItems.Add(CStr(IIf(StoB(S.TestInLive), "Yes", "")))
                L.SubItems.Add(S.xmlFile)
                L.SubItems.Add(S.RecFile)
                L.SubItems.Add(S.ErrorFile)
                LVIs.Add(L)
            End If
        Next
        lv.Items.AddRange(LVIs.ToArray)
    End Sub

    ''' <summary>
    ''' Builds the same rows as the overload above, with Ref passed to Matches as an extra filter.
    ''' </summary>
    Public Overrides Sub FillLVListSubRecs(Senders As Dictionary(Of Integer, String), ByVal lv As ListView,
                                           ByVal Stat As SubmissionRecs.SubStat, ByVal SubFrom As String,
                                           ByVal SubTo As String, ByVal Sender As String,
                                           ByVal Type As String, ByVal Ref As String, ByVal ExcTest As Boolean, IncArc As Boolean)
        lv.Items.Clear()
        Dim LVIs As New List(Of ListViewItem)
        Dim Nds As XmlNodeList = SubNodes
        For J As Integer = 0 To Nds.Count - 1
            Dim S As SubRecord = GenerateSubRec(Nds(J))
            If S.Matches(Stat, SubFrom, SubTo, Sender, Type, Ref, ExcTest) Then
                Dim L As New ListViewItem
                L.Tag = S.RecID
                L.Text = S.TimeStamp
                L.SubItems.Add(GetSender(Senders, S.SenderID)).Tag = S.SenderID
                L.SubItems.Add(S.SubmissionType)
                L.SubItems.Add(S.documentRef)
                L.SubItems.Add(S.Status)
                L.SubItems.Add(CStr(IIf(StoB(S.TestServer), "Yes", "")))
                L.SubItems.Add(CStr(IIf(StoB(S.TestInLive), "Yes", "")))
                L.SubItems.Add(S.xmlFile)
                L.SubItems.Add(S.RecFile)
                L.SubItems.Add(S.ErrorFile)
                LVIs.Add(L)
            End If
        Next
        lv.Items.AddRange(LVIs.ToArray)
    End Sub

    ''' <summary>
    ''' Rows here have no type or test-in-live cell. Walking from the last Sub backwards puts the
    ''' most recently appended records first, since SaveSubRec appends new ones at the end. A Limit
    ''' above zero stops after that many matching rows, so Limit 50 gives the 50 latest matches;
    ''' zero or less shows every match.
    ''' </summary>
    Public Overrides Sub FillLVListSubRecsVAT(Senders As Dictionary(Of Integer, String), ByVal lv As ListView,
                                              ByVal Stat As SubmissionRecs.SubStat, ByVal SubFrom As String,
                                              ByVal SubTo As String, ByVal Sender() As String,
                                              ByVal ExcTest As Boolean, Limit As Integer)
        lv.Items.Clear()
        Dim LVIs As New List(Of ListViewItem)
        Dim Nds As XmlNodeList = SubNodes
        'we're going to fill this list backwards
        For J As Integer = Nds.Count - 1 To 0 Step -1
            Dim S As SubRecord = GenerateSubRec(Nds(J))
            If S.MatchesVR(Stat, SubFrom, SubTo, Sender, ExcTest) Then
                Dim L As New ListViewItem
                L.Tag = S.RecID
                L.Text = S.TimeStamp
                L.SubItems.Add(GetSender(Senders, S.SenderID)).Tag = S.SenderID
                L.SubItems.Add(S.documentRef)
                L.SubItems.Add(S.Status)
                L.SubItems.Add(CStr(IIf(StoB(S.TestServer), "Yes", "")))
                L.SubItems.Add(S.xmlFile)
                L.SubItems.Add(S.RecFile)
                L.SubItems.Add(S.ErrorFile)
                LVIs.Add(L)
                If Limit > 0 Then
                    If LVIs.Count >= Limit Then Exit For
                End If
            End If
        Next
        lv.Items.AddRange(LVIs.ToArray)
    End Sub

    ''' <summary>
    ''' Opens the file exclusively, then records pth as the error file and sets the ERROR status
    ''' string. Returns True whenever the file was opened and no exception followed, including when
    ''' no Sub has this RecID and nothing is written. Returns False when the file stayed locked or a
    ''' later step failed.
    ''' </summary>
    Public Overrides Function SaveError(ByVal RecID As String, ByVal pth As String) As Boolean
        Dim Ret As Boolean = False
        Dim FS As FileStream = Nothing
        Dim Cnt As Integer = 0
        While FS Is Nothing
            Try
                ' FileShare.None keeps other handles off the file from load to save, so no other
                ' process can save between this load and this save. OpenOrCreate makes an empty
                ' file on first use, which XMLDoc(FS) turns into an empty document.
                FS = New FileStream(DataFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            Catch ex As Exception
                Randomize()
                Threading.Thread.Sleep(Int(Rnd() * 20) + 1)
                Cnt += 1
                ' Cnt reaches 11 on the eleventh failure, so the open is tried 11 times, each
                ' failure followed by a 1 to 20 ms sleep, before giving up with FS still Nothing.
                If Cnt > 10 Then Exit While
            End Try
        End While
        If Not FS Is Nothing Then
            Try
                Dim XD As XmlDocument = XMLDoc(FS)
                Dim S As SubRecord = GetSubRec(XD, RecID)
                If Not S Is Nothing Then
                    S.ErrorFile = pth
                    S.Status = SubmissionRecs.SubStatString(SubmissionRecs.SubStat.[ERROR])
                    SaveSubRec(XD, S)
                    ' Loading left the position at the end. SetLength(0) empties the file and
                    ' brings the position back to 0, so the save starts at the beginning and no
                    ' bytes of a longer old document remain after it.
                    FS.SetLength(0)
                    XD.Save(FS)
                End If
                FS.Close()
                Ret = True
            Catch ex As Exception
                If Not FS Is Nothing Then FS.Close()
            End Try
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' Uses the same locking and return rules as SaveError. It records pth as the receipt file and
    ''' sets the SUCCESS status.
    ''' </summary>
    Public Overrides Function SaveReceipt(ByVal RecID As String, ByVal pth As String) As Boolean
        Dim Ret As Boolean = False
        Dim FS As FileStream = Nothing
        Dim Cnt As Integer = 0
        While FS Is Nothing
            Try
                FS = New FileStream(DataFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            Catch ex As Exception
                Randomize()
                Threading.Thread.Sleep(Int(Rnd() * 20) + 1)
                Cnt += 1
                If Cnt > 10 Then Exit While
            End Try
        End While
        If Not FS Is Nothing Then
            Try
                Dim XD As XmlDocument = XMLDoc(FS)
                Dim S As SubRecord = GetSubRec(XD, RecID)
                If Not S Is Nothing Then
                    S.RecFile = pth
                    S.Status = SubmissionRecs.SubStatString(SubmissionRecs.SubStat.SUCCESS)
                    SaveSubRec(XD, S)
                    FS.SetLength(0)
                    XD.Save(FS)
                End If
                FS.Close()
                Ret = True
            Catch ex As Exception
                If Not FS Is Nothing Then FS.Close()
            End Try
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' Wraps the document overload in the same open, load, truncate and save cycle. Unlike the
    ''' other writers, a failure after opening is shown in a message box before False is returned.
    ''' Rec is the same object the document overload fills in, so a new record carries its assigned
    ''' RecID afterwards.
    ''' </summary>
    Public Overrides Function SaveSubRec(ByRef Rec As SubRecord) As Boolean
        Dim Ret As Boolean = False
        Dim FS As FileStream = Nothing
        Dim Cnt As Integer = 0
        While FS Is Nothing
            Try
                FS = New FileStream(DataFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)

            Catch ex As Exception
                Randomize()
                Threading.Thread.Sleep(Int(Rnd() * 20) + 1)
                Cnt += 1
                If Cnt > 10 Then Exit While
            End Try
        End While
        If Not FS Is Nothing Then
            Try
                Dim XD As XmlDocument = XMLDoc(FS)
                SaveSubRec(XD, Rec)
                FS.SetLength(0)
                XD.Save(FS)
                FS.Close()
                Ret = True
            Catch ex As Exception
                If Not FS Is Nothing Then FS.Close()
                MsgBox(ex.Message)
            End Try
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' An empty RecID means a new record. The SubData root is made if missing, replacing any other
    ''' root element since a document holds only one, and an empty Sub is appended before the ID is
    ''' worked out. Otherwise the existing Sub with that RecID is updated. RecID is always written,
    ''' other fields only when their Touched flag is set, and SetOrig is called at the end.
    ''' </summary>
    Public Overloads Sub SaveSubRec(ByRef Doc As XmlDocument, ByRef Rec As SubRecord)
        Dim Nd As XmlNode
        Dim SD As XmlNode
        If Rec.RecID = "" Then
            SD = Doc.SelectSingleNode("SubData")
            If SD Is Nothing Then
                If Not Doc.DocumentElement Is Nothing Then Doc.RemoveChild(Doc.DocumentElement)
                SD = Doc.CreateElement("SubData")
                Doc.AppendChild(SD)
            End If
            Nd = Doc.CreateElement("Sub")
            SD.AppendChild(Nd)
            Rec.RecID = NextSubID(Doc)
        Else
            Nd = SubNode(Doc, Rec.RecID)
        End If

        SetTextTest(Nd, "RecID", Rec.RecID, True)
        SetTextTest(Nd, "SenderID", Rec.SenderID, Rec.Touched_SenderID)
        SetTextTest(Nd, "TimeStamp", Rec.TimeStamp, Rec.Touched_TimeStamp)
        SetTextTest(Nd, "CorrelationID", Rec.CorrelationID, Rec.Touched_CorrelationID)
        SetTextTest(Nd, "SubmissionType", Rec.SubmissionType, Rec.Touched_SubmissionType)
        ' Paths are stored through ConvertToRelative and turned back by ConvertToAbsolute in
        ' GenerateSubRec.
        SetTextTest(Nd, "xmlFile", ConvertToRelative(Rec.xmlFile), Rec.Touched_xmlFile)
        SetTextTest(Nd, "RecFile", ConvertToRelative(Rec.RecFile), Rec.Touched_RecFile)
        SetTextTest(Nd, "ErrorFile", ConvertToRelative(Rec.ErrorFile), Rec.Touched_ErrorFile)
        SetTextTest(Nd, "IRmark", Rec.IRmark, Rec.Touched_IRmark)
        SetTextTest(Nd, "Status", Rec.Status, Rec.Touched_Status)
        SetTextTest(Nd, "ClassString", Rec.ClassString, Rec.Touched_ClassString)
        SetTextTest(Nd, "documentRef", Rec.documentRef, Rec.Touched_documentRef)
        SetTextTest(Nd, "MinDate", Rec.MinDate, Rec.Touched_MinDate)
        SetTextTest(Nd, "MaxDate", Rec.MaxDate, Rec.Touched_MaxDate)
        SetTextTest(Nd, "TestServer", Rec.TestServer, Rec.Touched_TestServer)
        SetTextTest(Nd, "TestInLive", Rec.TestInLive, Rec.Touched_TestInLive)
        Rec.SetOrig()
    End Sub

    ''' <summary>
    ''' Collects the distinct SubmissionType values and sorts them. A Sub without a type contributes
    ''' "", which is kept. Returns Nothing when the file has no Sub nodes. Each record is checked
    ''' against every value collected so far.
    ''' </summary>
    Public Overrides Function GetUniqueTypes() As String()
        Dim Ret As String() = Nothing
        Dim C As Integer
        Dim Nds As XmlNodeList = SubNodes
        For I As Integer = 0 To Nds.Count - 1
            Dim S As String = ""
            S = GetTextTest(Nds(I), "SubmissionType")
            Dim SM As New StringMatcher(S)
            ' Array.Exists needs a one-argument predicate, so a StringMatcher holding S supplies
            ' IsMatch bound to that value. OrElse keeps Array.Exists from being called on a
            ' Nothing array.
            If Ret Is Nothing OrElse Not Array.Exists(Ret, New Predicate(Of String)(AddressOf SM.IsMatch)) Then
                ReDim Preserve Ret(C)
                Ret(C) = S
                C += 1
            End If
        Next
        If Not Ret Is Nothing Then Array.Sort(Ret)
        Return Ret
    End Function

    ''' <summary>
    ''' Works as GetUniqueTypes does but over documentRef, and empty references are skipped, so the
    ''' result is Nothing when no Sub has a reference.
    ''' </summary>
    Public Overrides Function GetUniqueRefs() As String()
        Dim Ret As String() = Nothing
        Dim C As Integer
        Dim Nds As XmlNodeList = SubNodes
        For I As Integer = 0 To Nds.Count - 1
            Dim S As String = ""
            S = GetTextTest(Nds(I), "documentRef")
            If S <> "" Then
                Dim SM As New StringMatcher(S)
                If Ret Is Nothing OrElse Not Array.Exists(Ret, New Predicate(Of String)(AddressOf SM.IsMatch)) Then
                    ReDim Preserve Ret(C)
                    Ret(C) = S
                    C += 1
                End If
            End If
        Next
        If Not Ret Is Nothing Then Array.Sort(Ret)
        Return Ret
    End Function

    ''' <summary>
    ''' Stores the correlation ID and sets the awaiting response status for RecID, with the locking
    ''' and return rules of SaveError.
    ''' </summary>
    Public Overrides Function SaveCorrelation(ByVal RecID As String, ByVal CorrelationID As String) As Boolean
        Dim Ret As Boolean = False
        Dim FS As FileStream = Nothing
        Dim Cnt As Integer = 0
        While FS Is Nothing
            Try
                FS = New FileStream(DataFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)

            Catch ex As Exception
                Randomize()
                Threading.Thread.Sleep(Int(Rnd() * 20) + 1)
                Cnt += 1
                If Cnt > 10 Then Exit While
            End Try
        End While
        If Not FS Is Nothing Then
            Try
                Dim XD As XmlDocument = XMLDoc(FS)
                Dim S As SubRecord = GetSubRec(XD, RecID)
                If Not S Is Nothing Then
                    S.CorrelationID = CorrelationID
                    S.Status = SubmissionRecs.SubStatString(SubmissionRecs.SubStat.AWAITING_RESPONSE)
                    SaveSubRec(XD, S)
                    FS.SetLength(0)
                    XD.Save(FS)
                End If
                FS.Close()
                Ret = True
            Catch ex As Exception
                If Not FS Is Nothing Then FS.Close()
            End Try
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' Finds the record by correlation ID rather than RecID. When none exists, a new SubRecord is
    ''' filled from the arguments and saved through SaveSubRec. When one exists, its status is
    ''' always replaced, but its error and receipt paths change only for a non-empty value, so
    ''' passing "" keeps the stored path. The file is rewritten in both cases.
    ''' </summary>
    Public Overrides Function UpdateFromHist(ByVal CorrID As String, ByVal TS As String,
                                             ByVal Stat As SubmissionRecs.SubStat, ByVal ErrFile As String,
                                             ByVal RecFile As String, ByVal SenderID As String, ByVal Typ As String) As Boolean
        Dim Ret As Boolean = False
        Dim FS As FileStream = Nothing
        Dim Cnt As Integer = 0
        While FS Is Nothing
            Try
                FS = New FileStream(DataFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            Catch ex As Exception
                Randomize()
                Threading.Thread.Sleep(Int(Rnd() * 20) + 1)
                Cnt += 1
                If Cnt > 10 Then Exit While
            End Try
        End While
        If Not FS Is Nothing Then
            Try
                Dim XD As XmlDocument = XMLDoc(FS)
                Dim S As SubRecord = GetSubRecOnCID(XD, CorrID)
                If S Is Nothing Then
                    S = New SubRecord
                    S.SenderID = SenderID
                    S.CorrelationID = CorrID
                    S.TimeStamp = TS
                    S.Status = SubmissionRecs.SubStatString(Stat)
                    S.ErrorFile = ErrFile
                    S.RecFile = RecFile
                    S.SubmissionType = Typ
                Else
                    S.Status = SubmissionRecs.SubStatString(Stat)
                    If ErrFile <> "" Then
                        S.ErrorFile = ErrFile
                    End If
                    If RecFile <> "" Then
                        S.RecFile = RecFile
                    End If
                End If
                SaveSubRec(XD, S)
                FS.SetLength(0)
                XD.Save(FS)
                FS.Close()
                Ret = True
            Catch ex As Exception
                If Not FS Is Nothing Then FS.Close()
            End Try
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' Returns "" when no Sub has this correlation ID.
    ''' </summary>
    Public Overrides Function GetRecIDForCorrID(ByVal CorrID As String) As String
        Dim S As SubRecord = GetSubRecOnCID(CorrID)
        If S Is Nothing Then
            Return ""
        Else
            Return S.RecID
        End If
    End Function

    ''' <summary>
    ''' Removes every Sub whose Status equals the awaiting submission string. The file is rewritten
    ''' even when none matched, and True is returned once that save succeeds.
    ''' </summary>
    Public Overrides Function DeleteAwaitingSubmission() As Boolean
        Dim Ret As Boolean = False
        Dim FS As FileStream = Nothing
        Dim Cnt As Integer = 0
        While FS Is Nothing
            Try
                FS = New FileStream(DataFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)

            Catch ex As Exception
                Randomize()
                Threading.Thread.Sleep(Int(Rnd() * 20) + 1)
                Cnt += 1
                If Cnt > 10 Then Exit While
            End Try
        End While
        If Not FS Is Nothing Then
            Try
                Dim XD As XmlDocument = XMLDoc(FS)
                Dim SD As XmlNode = XD.SelectSingleNode("SubData")
                Dim SL As XmlNodeList = XD.SelectNodes("SubData/Sub[Status='" & SubmissionRecs.SubStatString(SubmissionRecs.SubStat.AWAITING_SUBMISSION) & "']")
                For I As Integer = 0 To SL.Count - 1
                    SD.RemoveChild(SL(I))
                Next

                FS.SetLength(0)
                XD.Save(FS)
                FS.Close()
                Ret = True
            Catch ex As Exception
                If Not FS Is Nothing Then FS.Close()
            End Try
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' Only Status is changed on the record before it is saved. Locking and return value follow
    ''' SaveError.
    ''' </summary>
    Public Overrides Function UpdateStatusID(ByVal RecID As String, ByVal Stat As SubmissionRecs.SubStat) As Boolean
        Dim Ret As Boolean = False
        Dim FS As FileStream = Nothing
        Dim Cnt As Integer = 0
        While FS Is Nothing
            Try
                FS = New FileStream(DataFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)

            Catch ex As Exception
                Randomize()
                Threading.Thread.Sleep(Int(Rnd() * 20) + 1)
                Cnt += 1
                If Cnt > 10 Then Exit While
            End Try
        End While
        If Not FS Is Nothing Then
            Try
                Dim XD As XmlDocument = XMLDoc(FS)
                Dim S As SubRecord = GetSubRec(XD, RecID)
                If Not S Is Nothing Then
                    S.Status = SubmissionRecs.SubStatString(Stat)
                    SaveSubRec(XD, S)
                    FS.SetLength(0)
                    XD.Save(FS)
                End If
                FS.Close()
                Ret = True
            Catch ex As Exception
                If Not FS Is Nothing Then FS.Close()
            End Try
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' Looks for earlier live submissions of this document type with this IRmark. Entries flagged
    ''' TestServer or TestInLive, and entries whose Status is the literal "ERROR", are ignored. Of
    ''' the rest, DT and Status receive the TimeStamp and status of the latest one. Returns True
    ''' when at least one such entry exists; otherwise DT and Status stay "". The exclusive handle
    ''' is held only while reading, and nothing is saved.
    ''' </summary>
    Public Overrides Function HasMatchingIRMark(ByVal DocTyp As String, ByVal F As String, ByRef DT As String, ByRef Status As String, IRMark As String) As Boolean
        Dim Ret As Boolean = False
        DT = ""
        Status = ""
        Dim FS As FileStream = Nothing
        Dim Cnt As Integer = 0
        While FS Is Nothing
            Try
                FS = New FileStream(DataFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            Catch ex As Exception
                Randomize()
                Threading.Thread.Sleep(Int(Rnd() * 20) + 1)
                Cnt += 1
                If Cnt > 10 Then Exit While
            End Try
        End While
        If Not FS Is Nothing Then
            Try
                Dim XD As XmlDocument = XMLDoc(FS)
                Dim L As XmlNodeList = SubNodeIR(XD, IRMark, DocTyp)
                If Not L Is Nothing And L.Count > 0 Then
                    Dim LiveCount As Integer = 0
                    For I As Integer = 0 To L.Count - 1
                        If StoB(GetTextTest(L(I), "TestServer")) Or
                            StoB(GetTextTest(L(I), "TestInLive")) Then
                        Else
                            If GetTextTest(L(I), "Status") = "ERROR" Then
                            Else
                                'Compare Timestamps
                                Dim Tim As String
                                Tim = Trim(GetTextTest(L(I), "TimeStamp"))
                                ' CDate parses the stored yyyy-MM-dd HH:mm:ss text. For example,
                                ' entries stamped 09:00 and 14:30 on the same day leave DT as the
                                ' 14:30 stamp in either order, with Status taken from that entry.
                                If DT = "" OrElse CDate(Tim) > CDate(DT) Then 'get latest submission
                                    DT = Tim
                                    Status = GetTextTest(L(I), "Status")
                                End If
                                LiveCount += 1
                            End If
                        End If
                    Next I
                    Ret = LiveCount > 0
                End If
            Catch ex As Exception
            End Try
            ' Reached whether or not the block above failed, since its Catch is empty.
            FS.Close()
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' Sets a SubtoServer child to "yes" on the Sub with this correlation ID, writing straight onto
    ''' the node rather than through SaveSubRec. GenerateSubRec reads no such field. Nothing is
    ''' written when no Sub matches.
    ''' </summary>
    Public Overrides Sub SetSubToServer(CorrID As String)
        Dim FS As FileStream = Nothing
        Dim Cnt As Integer = 0
        While FS Is Nothing
            Try
                FS = New FileStream(DataFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            Catch ex As Exception
                Randomize()
                Threading.Thread.Sleep(Int(Rnd() * 20) + 1)
                Cnt += 1
                If Cnt > 10 Then Exit While
            End Try
        End While
        If Not FS Is Nothing Then
            Try
                Dim XD As XmlDocument = XMLDoc(FS)
                Dim N As XmlNode = SubNodeC(XD, CorrID)
                If Not N Is Nothing Then
                    SetTextTest(N, "SubtoServer", "yes", True)
                    FS.SetLength(0)
                    XD.Save(FS)
                End If
                FS.Close()
            Catch ex As Exception
                If Not FS Is Nothing Then FS.Close()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Holds one string so its IsMatch can serve as the Predicate(Of String) that Array.Exists
    ''' takes. IsMatch is plain equality with the stored text.
    ''' </summary>
    Private Class StringMatcher
        Private m_Str As String
        Public Property Str() As String
            Get
                Return m_Str
            End Get
            Set(value As String)
                m_Str = value
            End Set
        End Property
        Public Sub New()
            m_Str = ""
        End Sub
        Public Sub New(ByVal f_Str As String)
            m_Str = f_Str
        End Sub

        Public Function IsMatch(ByVal S As String) As Boolean
            Return S = m_Str
        End Function

    End Class

End Class
