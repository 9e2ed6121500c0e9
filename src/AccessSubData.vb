' Persists submission records in a Jet database file through one OleDb connection that the
' constructor opens and keeps in m_Con until Close. Reads turn each row into a SubRecord through
' GenerateSubRec, which converts stored relative file paths to absolute ones. Writes go back
' through SaveSubRec, which uses the nested SQLBuilder to emit a parameterised INSERT for a new
' record, or an UPDATE of only the touched fields for an existing one. The status-changing methods
' load a record, alter it and save it in that same way. Listing methods fill ListViews from
' Submissions and, on request, from ArcSubmissions, into which ArchiveSubmissions moves old rows.
' Most public methods do nothing and return an empty default when the connection is Nothing, and
' they swallow database errors.
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports QuasaRio.SubmissionRecs

Public Class AccessSubData
        Inherits cDataAccess

        ''' <summary>
        ''' The one shared connection used by every query in the class. It is Nothing when the open
        ''' in the constructor failed or after Close, and each method checks for that before using
        ''' it.
        ''' </summary>
        Private m_Con As OleDbConnection
        ''' <summary>
        ''' SQL text for the fixed statements. OleDb binds parameters by position, so the order of
        ''' the ? marks in each string must match the order in which callers add parameters; the
        ''' names given to AddWithValue are not used for matching.
        ''' </summary>
        Private Class Queries
                Public Const DELAWAITSUB As String = "DELETE * FROM Submissions WHERE Status=?;"
                Public Const RECIDFORCORID As String = "SELECT subID FROM Submissions WHERE CorrelationID=?;"
                Public Const SELECTSUBREC As String = "SELECT * FROM Submissions WHERE subID=?;"
                Public Const SELECTSUBRECONCORR As String = "SELECT * FROM Submissions WHERE CorrelationID=?;"
                Public Const SELECTSUBRECS As String = "SELECT * FROM Submissions;"
                Public Const SELECTDISDOCREF As String = "SELECT DISTINCT submissions.documentRef FROM submissions ORDER BY submissions.documentRef;"
                Public Const SELECTDISSUBTYP As String = "SELECT DISTINCT submissions.SubmissionType FROM submissions ORDER BY submissions.SubmissionType;"
                Public Const GETIDENTITY As String = "SELECT @@IDENTITY AS ID"
                ''' <summary>
                ''' Takes two parameters in this order: IRmark first, then SubmissionType. Rows sent
                ''' to the test server or marked as test-in-live, and rows with status ERROR, are
                ''' excluded; a NULL in any of these columns counts as not excluded. Newest first,
                ''' so the first row read is the latest match.
                ''' </summary>
                Public Const RECIDSFORIRMARK As String = "SELECT subID, TimeStamp, Status " &
                                                                 " FROM Submissions WHERE IRmark=? AND SubmissionType=? AND (TestServer IS NULL OR TestServer=0) " &
                                                                 " AND (testInLive IS NULL OR TestInLive=0) AND (Status IS NULL OR Status<>'ERROR')" &
                                                                 " ORDER BY TimeStamp DESC;"
                Public Const SETSUBTOSERVER As String = "UPDATE Submissions SET SubtoServer=1 WHERE CorrelationID=?;"
                Public Const SETDONOTREQRESP As String = "UPDATE Submissions SET doNotRequestResp=1 WHERE subID=?;"
                ''' <summary>
                ''' [sndr] is not a column of Submissions, so Jet treats it as a parameter and fills
                ''' it from the single parameter the caller adds. A NULL doNotRequestResp is treated
                ''' the same as 0, so only rows explicitly flagged with 1 are left out.
                ''' </summary>
                Public Const SUBSAWAITINGRESP As String = "SELECT * FROM Submissions WHERE Submissions.SenderID=[sndr] AND Submissions.Status='AWAITING_RESPONSE' AND " &
                                                                  "(Submissions.doNotRequestResp=0 Or Submissions.doNotRequestResp Is Null) ORDER BY TimeStamp DESC;"
                Public Const GETARCDATE As String = "SELECT SubmissionArchiveDate FROM Version"
                Public Const SETARCDATE As String = "UPDATE Version SET SubmissionArchiveDate=?"
                ''' <summary>
                ''' Copies old rows into ArcSubmissions column by column. DELARCSUBDATA uses the
                ''' same TimeStamp &lt; ? test, so running the two with the same date moves exactly
                ''' the copied rows.
                ''' </summary>
                Public Const ARCHIVESUBDATA As String = "INSERT INTO ArcSubmissions(subID, SubmissionType, SenderID, [TimeStamp], xmlFile, IRmark, Status, ClassString, " &
                                                        "documentRef, CorrelationID, RecFile, ErrorFile, MinDate, MaxDate, SubToServer, TestServer, TestInLive, doNotRequestResp) " &
                                                        "SELECT subID, SubmissionType, SenderID, [TimeStamp], xmlFile, IRmark, Status, ClassString, " &
                                                        "documentRef, CorrelationID, RecFile, ErrorFile, MinDate, MaxDate, SubToServer, TestServer, TestInLive, doNotRequestResp " &
                                                        "FROM Submissions WHERE [TimeStamp]<?;"
                Public Const DELARCSUBDATA As String = "DELETE * FROM Submissions WHERE [TimeStamp]<?;"
        End Class

        ''' <summary>
        ''' Collects column names and string values for one Submissions row and turns them into a
        ''' parameterised INSERT or UPDATE. BuildStatement and SetParameters walk the same arrays in
        ''' the same order, which keeps each ? matched to its value.
        ''' </summary>
        Private Class SQLBuilder
                Private _TableName As String
                Public Property TableName() As String
                        Get
                                Return _TableName
                        End Get
                        Set(ByVal value As String)
                                _TableName = value
                        End Set
                End Property

                Private _IDName As String = ""
                Public Property IDName() As String
                        Get
                                Return _IDName
                        End Get
                        Set(ByVal value As String)
                                _IDName = value
                        End Set
                End Property

                Private _IDValue As String = ""
                Public Property IDValue() As String
                        Get
                                Return _IDValue
                        End Get
                        Set(ByVal value As String)
                                _IDValue = value
                        End Set
                End Property

                ''' <summary>
                ''' _Names and _Values always grow together, one slot per added field, so index i in
                ''' one array matches index i in the other. _Names stays Nothing until the first
                ''' touched field is added.
                ''' </summary>
                Private _Names() As String = Nothing
                Private _Values() As String
                ''' <summary>
                ''' Defaults to insert. IsUpdate is the same flag inverted, so setting either
                ''' property sets both.
                ''' </summary>
                Private _IsInsert As Boolean = True

                Public Property IsInsert() As Boolean
                        Get
                                Return _IsInsert
                        End Get
                        Set(ByVal value As Boolean)
                                _IsInsert = value
                        End Set
                End Property

                Public Property IsUpdate() As Boolean
                        Get
                                Return Not (_IsInsert)
                        End Get
                        Set(ByVal value As Boolean)
                                _IsInsert = Not (value)
                        End Set
                End Property

                ''' <summary>
                ''' Out-of-range indices, and a builder with no fields, return an empty string
                ''' rather than throwing.
                ''' </summary>
                Public ReadOnly Property Name(ByVal i As Integer) As Object
                        Get
                                If _Names Is Nothing OrElse i < 0 OrElse i > UBound(_Names) Then
                                        Return ""
                                Else
                                        Return (_Names(i))
                                End If
                        End Get
                End Property

                Public ReadOnly Property Value(ByVal i As Integer) As Object
                        Get
                                If _Values Is Nothing OrElse i < 0 OrElse i > UBound(_Values) Then
                                        Return ""
                                Else
                                        Return (_Values(i))
                                End If
                        End Get
                End Property

                ''' <summary>
                ''' The count of added fields, which is UBound + 1. It is 0 while no field has been
                ''' added.
                ''' </summary>
                Public ReadOnly Property Count() As Integer
                        Get
                                If _Names Is Nothing Then
                                        Return 0
                                Else
                                        Return UBound(_Names) + 1
                                End If
                        End Get
                End Property


                ''' <summary>
                ''' Fields whose Touched argument is False are skipped entirely, so for an update
                ''' they are not written and keep their stored value. Each added field extends both
                ''' arrays by one slot with ReDim Preserve.
                ''' </summary>
                Public Sub Add(ByVal N As String, ByVal V As String, ByVal Touched As Boolean)
                        If Touched Then
                                Dim i As Long = 0
                                If Not (_Names Is Nothing) Then i = UBound(_Names) + 1
                                ReDim Preserve _Names(i)
                                ReDim Preserve _Values(i)
                                ' Appending "" turns a Nothing value into an empty string, so a
                                ' later comparison with "<NULL>" and the parameter value never see
                                ' Nothing.
                                _Names(i) = N : _Values(i) = V & "" ' & "" to ensure a real.
                        End If
                End Sub

                ''' <summary>
                ''' Adds a flag column as 1 or 0. The value is upper-cased first, so "yes" and
                ''' "True" both give 1. Any other text, including an empty string, gives 0. The
                ''' integer is stored in the string array as "1" or "0".
                ''' </summary>
                Public Sub AddB(ByVal N As String, ByVal V As String, ByVal Touched As Boolean)
                        If Touched Then
                                Dim i As Long = 0
                                If Not (_Names Is Nothing) Then i = UBound(_Names) + 1
                                ReDim Preserve _Names(i)
                                ReDim Preserve _Values(i)
                                _Names(i) = N
                                Select Case UCase(V)
                                        Case "1", "T", "Y", "TRUE", "YES"
                                                _Values(i) = 1
                                        Case Else
                                                _Values(i) = 0
                                End Select
                        End If
                End Sub

                ''' <summary>
                ''' Stores a date-only value as yyyy-MM-dd, dropping any time part. Text that IsDate
                ''' rejects, such as an empty string, becomes the "&lt;NULL&gt;" marker, which
                ''' SetParameters sends as DBNull.
                ''' </summary>
                Public Sub AddD(ByVal N As String, ByVal V As String, ByVal Touched As Boolean)
                        If Touched Then
                                Dim i As Long = 0
                                If Not (_Names Is Nothing) Then i = UBound(_Names) + 1
                                ReDim Preserve _Names(i)
                                ReDim Preserve _Values(i)
                                _Names(i) = N
                                If IsDate(V) Then
                                        _Values(i) = Format(CDate(V), "yyyy-MM-dd")
                                Else
                                        _Values(i) = "<NULL>"
                                End If
                        End If
                End Sub
                ''' <summary>
                ''' Same as AddD but keeps the time to the second. For example, a value read as
                ''' 14:30:07 on a given day is stored as that day's yyyy-MM-dd followed by 14:30:07.
                ''' Unparseable text is stored as NULL.
                ''' </summary>
                Public Sub AddTS(ByVal N As String, ByVal V As String, ByVal Touched As Boolean)
                        If Touched Then
                                Dim i As Long = 0
                                If Not (_Names Is Nothing) Then i = UBound(_Names) + 1
                                ReDim Preserve _Names(i)
                                ReDim Preserve _Values(i)
                                _Names(i) = N
                                If IsDate(V) Then
                                        _Values(i) = Format(CDate(V), "yyyy-MM-dd HH:mm:ss")
                                Else
                                        _Values(i) = "<NULL>"
                                End If
                        End If
                End Sub
                ''' <summary>
                ''' Numeric text is kept as written. Text that is empty or not numeric becomes the
                ''' "&lt;NULL&gt;" marker. And is not short-circuiting, so both tests are always
                ''' evaluated.
                ''' </summary>
                Public Sub AddN(ByVal N As String, ByVal V As String, ByVal Touched As Boolean)
                        If Touched Then
                                Dim i As Long = 0
                                If Not (_Names Is Nothing) Then i = UBound(_Names) + 1
                                ReDim Preserve _Names(i)
                                ReDim Preserve _Values(i)
                                _Names(i) = N
                                If IsNumeric(V) And V <> "" Then
                                        _Values(i) = V
                                Else
                                        _Values(i) = "<NULL>"
                                End If
                        End If
                End Sub

                ''' <summary>
                ''' Returns an empty string when no field was added. That happens for an existing
                ''' record with no touched fields, and executing a command with empty text fails.
                ''' Column names are concatenated into the SQL while every value goes through a ?
                ''' parameter.
                ''' </summary>
                Public Function BuildStatement() As String
                        Dim S As String = ""
                        If _Names IsNot Nothing Then
                                If _IsInsert Then
                                        Dim Cols As String = ""
                                        Dim Vals As String = ""
                                        For i As Integer = 0 To UBound(_Names)
                                                ' Entries with an empty name get no column and no
                                                ' placeholder. The ", " separator is added only once
                                                ' Cols already holds a column, so there is no
                                                ' leading comma.
                                                If _Names(i) <> "" Then
                                                        If Cols <> "" Then
                                                                Cols &= ", "
                                                                Vals &= ", "
                                                        End If
                                                        Cols &= _Names(i)
                                                        Vals &= "?"
                                                End If
                                        Next i
                                        ' For example, fields SenderID and Status give INSERT INTO
                                        ' Submissions(SenderID, Status) VALUES(?, ?).
                                        S = "INSERT INTO " & _TableName & "(" & Cols & ") VALUES(" & Vals & ")"
                                Else
                                        Dim Sets As String = ""
                                        For i As Integer = 0 To UBound(_Names)
                                                If _Names(i) <> "" Then
                                                        If Sets <> "" Then
                                                                Sets &= ", "
                                                        End If
                                                        Sets &= _Names(i) & "=?"
                                                End If
                                        Next i
                                        ' The key comparison comes last, so its parameter must be
                                        ' added after all the SET values. SetParameters does this
                                        ' with _IDValue.
                                        S = "UPDATE " & _TableName & " SET " & Sets & " WHERE " & _IDName & "=?"
                                End If
                        End If
                        Return (S)
                End Function

                ''' <summary>
                ''' Adds one parameter per stored field in array order, the same order
                ''' BuildStatement used for the placeholders. "&lt;NULL&gt;" entries are sent as
                ''' DBNull.Value and every other entry is sent as a string.
                ''' </summary>
                Public Sub SetParameters(ByRef Cmd As OleDbCommand)
                        If _Names IsNot Nothing Then
                                For i As Integer = 0 To UBound(_Names)
                                        If _Values(i) = "<NULL>" Then
                                                Cmd.Parameters.AddWithValue("[" & _Names(i) & "]", DBNull.Value)
                                        Else
                                                AddParam(Cmd, _Names(i), _Values(i))
                                        End If
                                Next i
                                ' For an update, the key value becomes the final parameter,
                                ' matching the trailing WHERE IDName=? in the statement.
                                If Not (_IsInsert) Then AddParam(Cmd, _IDName, _IDValue)
                        End If
                End Sub

                Private Sub AddParam(ByRef Cmd As OleDbCommand, ByVal N As String, ByVal V As String)
                        If N <> "" Then
                                Cmd.Parameters.AddWithValue("[" & N & "]", V)
                        End If
                End Sub

        End Class

#Region "Provider.Connect"
        ''' <summary>
        ''' Builds the connection string on each read. The data source comes from the inherited
        ''' PayrollsFile, and the Jet 4.0 OLE DB provider is used.
        ''' </summary>
        Private ReadOnly Property ConStr() As String
                Get
                        Dim B As New OleDbConnectionStringBuilder()
                        B.DataSource = PayrollsFile
                        B.Provider = "Microsoft.Jet.Oledb.4.0"
                        ' This provider-specific key has no typed property on the builder, so it
                        ' is set through the indexer.
                        B("Jet OLEDB:Database Password") = "<database-password>"
                        Return (B.ConnectionString)
                End Get
        End Property

        ''' <summary>
        ''' Opens a new connection on every read, so the caller owns the returned connection and
        ''' must close it. An OleDbException is reported in a message box and gives Nothing; any
        ''' other exception propagates to the caller.
        ''' </summary>
        Private ReadOnly Property _Connection() As OleDbConnection
                Get
                        Try
                                Dim Con As OleDbConnection = New OleDbConnection(ConStr)
                                Con.Open()
                                Return Con
                        Catch ex As OleDbException
                                MsgBox(ex.Message)
                                Return Nothing
                        End Try
                End Get
        End Property
#End Region

        ''' <summary>
        ''' Opens the connection once for the object's lifetime. If the open fails, m_Con is Nothing
        ''' and every data method becomes a no-op returning its default.
        ''' </summary>
        Public Sub New(ByVal f_AppPath As String)
                MyBase.New(f_AppPath)
                m_Con = _Connection
        End Sub

        ''' <summary>
        ''' Moves submissions older than a cutoff into ArcSubmissions, at most once per cutoff
        ''' period. The cutoff is based on the 5 April that is two years before the next 5 April.
        ''' Any failure, including one rethrown by GetArchiveDate, is reported with a single message
        ''' box.
        ''' </summary>
        Public Overrides Sub ArchiveSubmissions()
                Try
                        Dim LastArc As String = GetArchiveDate()
                        ' Worked example: on a day in June of year Y, 5 April Y has passed, so the
                        ' date moves to 5 April Y+1 and then back to 5 April Y-1. On a day in
                        ' March of Y, or on 5 April Y itself, the first step leaves it at Y and
                        ' the cutoff is 5 April Y-2.
                        Dim LimitDate As Date = New Date(Now.Year, 4, 5)
                        If LimitDate < Now.Date Then LimitDate = LimitDate.AddYears(1)
                        LimitDate = LimitDate.AddYears(-2)
                        ' An empty or non-date stored value counts as never archived. Once the
                        ' stored date equals the current cutoff, later calls skip the work until
                        ' the cutoff moves a year on.
                        If LastArc = "" OrElse Not (IsDate(LastArc)) OrElse CDate(LastArc) < LimitDate Then
                                ' The data cutoff is one day after the limit. With TimeStamp < 6
                                ' April, every row on 5 April, whatever its time, is included. The
                                ' new date is saved only after both archive statements succeed, so
                                ' a failure leaves it unchanged and the archive is tried again on
                                ' the next call.
                                ArchiveData(LimitDate.AddDays(1))
                                SetArchiveDate(LimitDate)
                        End If
                Catch ex As Exception
                        MsgBox("Error Archiving Submissions")
                End Try
        End Sub

        ''' <summary>
        ''' Runs one query per sender ID in prID and appends the rows in that order, each sender's
        ''' rows newest first. An error stops the loop, but the items already collected are still
        ''' returned. A prID of Nothing gives an empty list.
        ''' </summary>
        Public Overrides Function GetAwaitingResponseLVI(ByVal Senders As Dictionary(Of Integer, String), ByVal prID() As Long) As List(Of ListViewItem)
                Dim LVLST As New List(Of ListViewItem)
                Dim DR As OleDbDataReader = Nothing
                Try
                        If prID IsNot Nothing AndAlso m_Con IsNot Nothing Then
                                ' The reader from each pass is closed before the next sender's
                                ' command runs on the same connection.
                                For i As Integer = 0 To UBound(prID)
                                        Dim Cmd As New OleDbCommand(Queries.SUBSAWAITINGRESP, m_Con)
                                        Cmd.Parameters.AddWithValue("[sndr]", prID(i))
                                        ' The sender ID is the only parameter and fills the [sndr]
                                        ' slot in the query.
                                        DR = Cmd.ExecuteReader
                                        Do While DR.Read
                                                Dim Rec As SubRecord = GenerateSubRec(DR)
                                                Dim LVI As New ListViewItem
                                                LVI.Name = Rec.RecID
                                                LVI.Tag = Rec.RecID
                                                LVI.Text = Rec.TimeStamp
                                                ' The first sub-item shows the submission type and
                                                ' carries the raw SenderID as its Tag. This differs
                                                ' from FillLVListSubRecs, where the first sub-item
                                                ' is the sender's display name.
                                                LVI.SubItems.Add(Rec.SubmissionType).Tag = Rec.SenderID
                                                LVI.SubItems.Add(Rec.documentRef)
                                                LVI.SubItems.Add(Rec.Status)
                                                LVI.SubItems.Add(IIf(StoB(Rec.TestServer), "Yes", ""))
                                                LVI.SubItems.Add(IIf(StoB(Rec.TestInLive), "Yes", ""))
                                                LVI.SubItems.Add(Rec.xmlFile)
                                                LVI.SubItems.Add(Rec.RecFile)
                                                LVI.SubItems.Add(Rec.ErrorFile)
                                                LVLST.Add(LVI)
                                        Loop
                                        DR.Close()
                                Next i
                        End If
                Catch ex As Exception
                        ' Closing the reader here frees the connection for later calls even after
                        ' a failed read.
                        If DR IsNot Nothing Then DR.Close()
                End Try
                Return (LVLST)
        End Function

        ''' <summary>
        ''' Flags one record so that GetAwaitingResponseLVI no longer lists it. Errors are
        ''' swallowed, so the caller gets no sign that the update failed.
        ''' </summary>
        Public Overrides Sub SetDoNotReqResp(ByVal subID As Long)
                Try
                        If m_Con IsNot Nothing Then
                                Dim Cmd As New OleDbCommand(Queries.SETDONOTREQRESP, m_Con)
                                Cmd.Parameters.AddWithValue("subID", subID)
                                Cmd.ExecuteNonQuery()
                        End If
                Catch ex As Exception
                End Try
        End Sub

        ''' <summary>
        ''' Creates a new record with status AWAITING_SUBMISSION, stamped with the current time to
        ''' the second, and with no correlation ID, receipt or error file. This overload supplies no
        ''' documentRef.
        ''' </summary>
        Public Overrides Function CreateRecord(ByVal SenderID As String, ByVal SubTyp As String, ByVal pth As String,
                                               ByVal IRMark As String, ByVal Cls As String, ByVal MinDate As String, ByVal MaxDate As String,
                                               ByVal TestServer As String, ByVal TestInLive As String) As String
                Dim RecID As String = ""
                Dim rec As New SubRecord("", SenderID, Format(Now, "yyyy-MM-dd HH:mm:ss"), "", SubTyp,
                                          pth, "", "", IRMark, SubStatString(SubStat.AWAITING_SUBMISSION), Cls,
                                          MinDate, MaxDate, TestServer, TestInLive)
                ' The empty RecID makes SaveSubRec insert the record and then fill RecID from
                ' @@IDENTITY. On failure the method returns an empty string.
                If SaveSubRec(rec) Then RecID = rec.RecID
                Return (RecID)
        End Function

        ''' <summary>
        ''' Same as the overload above, but also sets documentRef.
        ''' </summary>
        Public Overrides Function CreateRecord(ByVal SenderID As String, ByVal SubTyp As String, ByVal pth As String, ByVal documentRef As String,
                                               ByVal IRMark As String, ByVal Cls As String, ByVal MinDate As String, ByVal MaxDate As String,
                                               ByVal TestServer As String, ByVal TestInLive As String) As String
                Dim RecID As String = ""
                Dim rec As New SubRecord("", SenderID, Format(Now, "yyyy-MM-dd HH:mm:ss"), "", SubTyp,
                                          pth, "", "", IRMark, SubStatString(SubStat.AWAITING_SUBMISSION), Cls,
                                          documentRef, MinDate, MaxDate, TestServer, TestInLive)
                If SaveSubRec(rec) Then RecID = rec.RecID
                Return (RecID)
        End Function

        ''' <summary>
        ''' Lets the caller set the status, correlation ID, receipt and error file directly instead
        ''' of starting from AWAITING_SUBMISSION. The time stamp is still the current time.
        ''' </summary>
        Public Overrides Function CreateRecord(ByVal Sender As String, ByVal SubTyp As String, ByVal pth As String,
                                                ByVal documentRef As String, ByVal Stat As String, ByVal Corr As String,
                                                ByVal Rec As String, ByVal Err As String, ByVal IRMark As String,
                                                ByVal Cls As String, ByVal MinDate As String, ByVal MaxDate As String,
                                               ByVal TestServer As String, ByVal TestInLive As String) As String
                Dim RecID As String = ""
                Dim rc As New SubRecord("", Sender, Format(Now, "yyyy-MM-dd HH:mm:ss"), Corr, SubTyp, pth, Rec, Err, IRMark, Stat, Cls, documentRef, MinDate, MaxDate, TestServer, TestInLive)
                If SaveSubRec(rc) Then RecID = rc.RecID
                Return (RecID)
        End Function

        ''' <summary>
        ''' Deletes every record whose status is AWAITING_SUBMISSION. Returns True only when the
        ''' delete ran; it returns the Function's default False when there is no connection or the
        ''' statement fails.
        ''' </summary>
        Public Overrides Function DeleteAwaitingSubmission() As Boolean
                Try
                        If m_Con IsNot Nothing Then
                                Dim Cmd As New OleDbCommand(Queries.DELAWAITSUB, m_Con)
                                Cmd.Parameters.AddWithValue("[Status]", SubStatString(SubStat.AWAITING_SUBMISSION))
                                Cmd.ExecuteNonQuery()
                                DeleteAwaitingSubmission = True
                        End If
                Catch ex As Exception
                End Try
        End Function

        ''' <summary>
        ''' Returns the subID of the first row with the given correlation ID, or an empty string
        ''' when none exists or the query fails.
        ''' </summary>
        Public Overrides Function GetRecIDForCorrID(ByVal CorrID As String) As String
                Dim S As String = ""
                Dim DR As OleDbDataReader = Nothing
                Try
                        If m_Con IsNot Nothing Then
                                Dim Cmd As New OleDbCommand(Queries.RECIDFORCORID, m_Con)
                                Cmd.Parameters.AddWithValue("[CorrID]", CorrID)
                                DR = Cmd.ExecuteReader()
                                If DR.Read Then
                                        S = "" & DR("SubID")
                                End If
                                DR.Close()
                        End If
                Catch ex As Exception
                        If DR IsNot Nothing Then DR.Close()
                End Try
                Return (S)
        End Function

        ''' <summary>
        ''' Public entry point; the overload below does the work on the shared connection. Errors
        ''' and a missing connection both give Nothing.
        ''' </summary>
        Public Overrides Function GetSubRec(ByVal ID As String) As SubRecord
                Dim Rec As SubRecord = Nothing
                Try
                        If m_Con IsNot Nothing Then
                                Rec = GetSubRec(m_Con, ID)
                        End If
                Catch ex As Exception
                End Try
                Return (Rec)
        End Function

        ''' <summary>
        ''' Looks up one row by subID and returns Nothing when no row matches. Only the first row
        ''' read is used.
        ''' </summary>
        Protected Overloads Function GetSubRec(ByVal Con As OleDbConnection, ByVal ID As String) As SubRecord
                Dim Rec As SubRecord = Nothing
                Dim DR As OleDbDataReader = Nothing
                Try
                        Dim Cmd As New OleDbCommand(Queries.SELECTSUBREC, Con)
                        Cmd.Parameters.AddWithValue("[SubID]", ID)
                        DR = Cmd.ExecuteReader()
                        If DR.Read Then
                                Rec = GenerateSubRec(DR)
                        End If
                        DR.Close()
                Catch ex As Exception
                        If DR IsNot Nothing Then DR.Close()
                End Try
                Return (Rec)
        End Function

        ''' <summary>
        ''' Same pattern as GetSubRec, keyed on CorrelationID instead of subID.
        ''' </summary>
        Public Overrides Function GetSubRecOnCID(ByVal ID As String) As SubRecord
                Dim Rec As SubRecord = Nothing
                Try
                        If m_Con IsNot Nothing Then
                                Rec = GetSubRecOnCID(m_Con, ID)
                        End If
                Catch ex As Exception
                End Try
                Return (Rec)
        End Function

        Public Overloads Function GetSubRecOnCID(ByVal Con As OleDbConnection, ByVal ID As String) As SubRecord
                Dim Rec As SubRecord = Nothing
                Dim DR As OleDbDataReader = Nothing
                Try
                        Dim Cmd As New OleDbCommand(Queries.SELECTSUBRECONCORR, Con)
                        Cmd.Parameters.AddWithValue("[CorrID]", ID)
                        DR = Cmd.ExecuteReader()
                        If DR.Read Then
                                Rec = GenerateSubRec(DR)
                        End If
                        DR.Close()
                Catch ex As Exception
                        If DR IsNot Nothing Then DR.Close()
                End Try
                Return (Rec)
        End Function

        ''' <summary>
        ''' Returns Nothing, not an empty array, when nothing matches or the connection is missing,
        ''' so callers must test for Nothing. The SQL filters on status, dates, sender and type;
        ''' each record is then also passed through its Matches method with ExcTest.
        ''' </summary>
        Public Overrides Function GetSubRecs(ByVal Stat As SubStat, ByVal SubFrom As String, ByVal SubTo As String,
                                             ByVal Sender As String, ByVal Type As String, ByVal ExcTest As Boolean) As SubRecord()
                Dim Idx As Integer = 0
                Dim Arr() As SubRecord = Nothing
                Dim DR As OleDbDataReader = Nothing
                Try
                        If m_Con IsNot Nothing Then
                                DR = SubRecs(m_Con, Stat, SubFrom, SubTo, Sender, Type, "", False)
                                Do While DR.Read
                                        Dim Rec As SubRecord = GenerateSubRec(DR)
                                        ' Arr grows by one slot per kept record, and Idx always
                                        ' equals its current length.
                                        If Rec.Matches(ExcTest) Then
                                                ReDim Preserve Arr(Idx)
                                                Arr(Idx) = Rec
                                                Idx += 1
                                        End If
                                Loop
                                DR.Close()
                        End If
                Catch ex As Exception
                        If DR IsNot Nothing Then DR.Close()
                End Try
                Return (Arr)
        End Function

        ''' <summary>
        ''' Builds a SELECT whose WHERE clause holds only the filters actually given: status other
        ''' than NULL, parseable dates, and non-empty sender, type and documentRef. IncArc switches
        ''' the source table to ArcSubmissions. The caller owns the open reader and must close it
        ''' before running anything else on the connection.
        ''' </summary>
        Protected Function SubRecs(ByVal Con As OleDbConnection, ByVal Stat As SubStat, ByVal SubFrom As String,
                                   ByVal SubTo As String, ByVal Sender As String, ByVal Type As String, ByVal documentRef As String, ByVal IncArc As Boolean) As OleDbDataReader
                Dim S0 As String = "SELECT * FROM Submissions"
                If IncArc Then S0 = "SELECT * FROM ArcSubmissions"
                Dim S1 As String = ""
                Dim P() As Object = Nothing
                If Stat <> SubStat.NULL Then AppendToWhere(S1, "Status = ?", P, SubStatString(Stat))
                If IsDate(SubFrom) Then AppendToWhere(S1, "TimeStamp >= ?", P, CDate(SubFrom).Date)
                ' The upper bound is the start of the day after SubTo, so records at any time on
                ' the SubTo day are included. For example, a record at 23:59 on SubTo passes, and
                ' one at 00:00 the next day does not.
                If IsDate(SubTo) Then AppendToWhere(S1, "TimeStamp < ?", P, CDate(SubTo).Date().AddDays(1))
                If Sender <> "" Then AppendToWhere(S1, "SenderID = ?", P, Sender)
                If Type <> "" Then AppendToWhere(S1, "SubmissionType = ?", P, Type)
                If documentRef <> "" Then AppendToWhere(S1, "documentRef = ?", P, documentRef)
                ' With no filters at all, S1 is empty and every row of the table is returned. No
                ' ORDER BY is applied here, unlike SubRecsVR.
                Dim Cmd As New OleDbCommand(S0 & S1 & ";", Con)
                If Not (P Is Nothing) Then
                        For i As Integer = 0 To UBound(P)
                                Cmd.Parameters.AddWithValue("[p" & i & "]", P(i))
                        Next i
                End If
                Return (Cmd.ExecuteReader())
        End Function


        ''' <summary>
        ''' Filters only on status and dates. The sender list is not put into the SQL;
        ''' FillLVListSubRecsVAT checks it through MatchesVR. Rows come newest first, which the
        ''' Limit in that caller relies on.
        ''' </summary>
        Protected Function SubRecsVR(ByVal Con As OleDbConnection, ByVal Stat As SubStat, ByVal SubFrom As String,
                                   ByVal SubTo As String, ByVal Sender() As String) As OleDbDataReader
                Dim S0 As String = "SELECT * FROM Submissions"
                Dim S1 As String = ""
                Dim P() As Object = Nothing
                If Stat <> SubStat.NULL Then AppendToWhere(S1, "Status = ?", P, SubStatString(Stat))
                If IsDate(SubFrom) Then AppendToWhere(S1, "TimeStamp >= ?", P, CDate(SubFrom).Date)
                If IsDate(SubTo) Then AppendToWhere(S1, "TimeStamp < ?", P, CDate(SubTo).Date().AddDays(1))
                Dim Cmd As New OleDbCommand(S0 & S1 & " ORDER BY TimeStamp DESC;", Con)
                If Not (P Is Nothing) Then
                        For i As Integer = 0 To UBound(P)
                                Cmd.Parameters.AddWithValue("[p" & i & "]", P(i))
                        Next i
                End If
                Return (Cmd.ExecuteReader())
        End Function

        ''' <summary>
        ''' Grows the WHERE clause and the parameter array together, so the n-th ? always has the
        ''' n-th value. For example, a status and a sender give " WHERE Status = ? AND SenderID = ?"
        ''' with P holding the status string and then the sender.
        ''' </summary>
        Private Sub AppendToWhere(ByRef Ref As String, ByVal Txt As String, ByRef P() As Object, ByVal v As Object)
                If Ref = "" Then
                        Ref = " WHERE " & Txt
                Else
                        Ref &= " AND " & Txt
                End If
                Dim idx As Integer = 0
                If Not (P Is Nothing) Then idx = UBound(P) + 1
                ReDim Preserve P(idx)
                P(idx) = v
        End Sub

        Public Overrides Function GetSubRecs(ByVal Stat As SubStat, ByVal SubFrom As String, ByVal SubTo As String, ByVal Sender As String, ByVal Type As String, ByVal Ref As String, ByVal ExcTest As Boolean) As SubRecord()
                Dim Idx As Integer = 0
                Dim Arr() As SubRecord = Nothing
                Dim DR As OleDbDataReader = Nothing
                Try
                        If m_Con IsNot Nothing Then
                                DR = SubRecs(m_Con, Stat, SubFrom, SubTo, Sender, Type, Ref, False)
                                Do While DR.Read
                                        Dim Rec As SubRecord = GenerateSubRec(DR)
                                        If Rec.Matches(ExcTest) Then
                                                ReDim Preserve Arr(Idx)
                                                Arr(Idx) = Rec
                                                Idx += 1
                                        End If
                                Loop
                                DR.Close()
                        End If
                Catch ex As Exception
                        If DR IsNot Nothing Then DR.Close()
                End Try
                Return (Arr)
        End Function

        ''' <summary>
        ''' Clears the list first, collects every item, and adds them with one AddRange, even after
        ''' an error partway through. In that case only the rows read before the error are shown.
        ''' </summary>
        Public Overrides Sub FillLVListSubRecs(ByVal Senders As Dictionary(Of Integer, String), ByVal lv As ListView, ByVal Stat As SubStat, ByVal SubFrom As String, ByVal SubTo As String, ByVal Sender As String, ByVal Type As String, ByVal ExcTest As Boolean, ByVal IncArc As Boolean)
                lv.Items.Clear()
                Dim Arr As New List(Of ListViewItem)
                Dim DR As OleDbDataReader = Nothing
                Try
                        If m_Con IsNot Nothing Then
                                Dim P As Boolean = False
                                Do
                                        ' P chooses the table. The first pass always reads
                                        ' Submissions; with IncArc a second pass reads
                                        ' ArcSubmissions, and live rows are listed before archived
                                        ' ones.
                                        DR = SubRecs(m_Con, Stat, SubFrom, SubTo, Sender, Type, "", P)
                                        Do While DR.Read
                                                Dim Rec As SubRecord = GenerateSubRec(DR)
                                                If Rec.Matches(ExcTest) Then
                                                        Dim LVI As New ListViewItem
                                                        LVI.Name = Rec.RecID
                                                        LVI.Tag = Rec.RecID
                                                        LVI.Text = Rec.TimeStamp
                                                        LVI.SubItems.Add(GetSender(Senders, Rec.SenderID)).Tag = Rec.SenderID
                                                        LVI.SubItems.Add(Rec.SubmissionType)
                                                        LVI.SubItems.Add(Rec.documentRef)
                                                        LVI.SubItems.Add(Rec.Status)
                                                        LVI.SubItems.Add(IIf(StoB(Rec.TestServer), "Yes", ""))
                                                        LVI.SubItems.Add(IIf(StoB(Rec.TestInLive), "Yes", ""))
                                                        LVI.SubItems.Add(Rec.xmlFile)
                                                        LVI.SubItems.Add(Rec.RecFile)
                                                        LVI.SubItems.Add(Rec.ErrorFile)
                                                        Arr.Add(LVI)
                                                End If
                                        Loop
                                        DR.Close()
                                        If IncArc Then
                                                P = Not (P) 'Alternate to read from each.
                                        End If
                                Loop While P 'Stop when written twice.
                        End If
                Catch ex As Exception
                        If DR IsNot Nothing Then DR.Close()
                End Try
                ' Adding the items in one batch avoids updating the control once per row.
                lv.Items.AddRange(Arr.ToArray)
        End Sub

        ''' <summary>
        ''' Same as the overload above, with an extra documentRef filter. The records are checked
        ''' with the full Matches overload that repeats every filter, in addition to the SQL WHERE
        ''' clause.
        ''' </summary>
        Public Overrides Sub FillLVListSubRecs(ByVal Senders As Dictionary(Of Integer, String), ByVal lv As ListView,
                                       ByVal Stat As SubStat, ByVal SubFrom As String, ByVal SubTo As String,
                                       ByVal Sender As String, ByVal Type As String, ByVal Ref As String, ByVal ExcTest As Boolean, ByVal IncArc As Boolean)
                lv.Items.Clear()
                Dim Arr As New List(Of ListViewItem)
                Dim DR As OleDbDataReader = Nothing
                Try
                        If m_Con IsNot Nothing Then
                                Dim rTable As Boolean = False
                                Do
                                        DR = SubRecs(m_Con, Stat, SubFrom, SubTo, Sender, Type, Ref, rTable)
                                        Do While DR.Read
                                                Dim Rec As SubRecord = GenerateSubRec(DR)
                                                ' The SQL has already applied these filters. This
                                                ' call is what applies ExcTest and any record-level
                                                ' checks Matches adds.
                                                If Rec.Matches(Stat, SubFrom, SubTo, Sender, Type, Ref, ExcTest) Then
                                                        Dim LVI As New ListViewItem
                                                        LVI.Name = Rec.RecID
                                                        LVI.Tag = Rec.RecID
                                                        LVI.Text = Rec.TimeStamp
                                                        LVI.SubItems.Add(GetSender(Senders, Rec.SenderID)).Tag = Rec.SenderID
                                                        LVI.SubItems.Add(Rec.SubmissionType)
                                                        LVI.SubItems.Add(Rec.documentRef)
                                                        LVI.SubItems.Add(Rec.Status)
                                                        LVI.SubItems.Add(IIf(StoB(Rec.TestServer), "Yes", ""))
                                                        LVI.SubItems.Add(IIf(StoB(Rec.TestInLive), "Yes", ""))
                                                        LVI.SubItems.Add(Rec.xmlFile)
                                                        LVI.SubItems.Add(Rec.RecFile)
                                                        LVI.SubItems.Add(Rec.ErrorFile)
                                                        Arr.Add(LVI)
                                                End If
                                        Loop
                                        DR.Close()
                                        If IncArc Then
                                                rTable = Not (rTable)
                                        End If
                                Loop While rTable
                        End If
                Catch ex As Exception
                        If DR IsNot Nothing Then DR.Close()
                End Try
                lv.Items.AddRange(Arr.ToArray)
        End Sub

        ''' <summary>
        ''' Lists records for the given senders newest first, with fewer columns: no submission type
        ''' and no test-in-live flag. A positive Limit caps the list at that many matches; 0 or a
        ''' negative value means no cap.
        ''' </summary>
        Public Overrides Sub FillLVListSubRecsVAT(ByVal Senders As Dictionary(Of Integer, String), ByVal lv As ListView,
                                       ByVal Stat As SubStat, ByVal SubFrom As String, ByVal SubTo As String,
                                       ByVal Sender() As String, ByVal ExcTest As Boolean, ByVal Limit As Integer)
                lv.Items.Clear()
                Dim Arr As New List(Of ListViewItem)
                Dim DR As OleDbDataReader = Nothing
                Try
                        If m_Con IsNot Nothing Then
                                DR = SubRecsVR(m_Con, Stat, SubFrom, SubTo, Sender)
                                Do While DR.Read
                                        Dim Rec As SubRecord = GenerateSubRec(DR)
                                        If Rec.MatchesVR(Stat, SubFrom, SubTo, Sender, ExcTest) Then
                                                Dim LVI As New ListViewItem
                                                LVI.Name = Rec.RecID
                                                LVI.Tag = Rec.RecID
                                                LVI.Text = Rec.TimeStamp
                                                LVI.SubItems.Add(GetSender(Senders, Rec.SenderID)).Tag = Rec.SenderID
                                                LVI.SubItems.Add(Rec.documentRef)
                                                LVI.SubItems.Add(Rec.Status)
                                                LVI.SubItems.Add(IIf(StoB(Rec.TestServer), "Yes", ""))
                                                LVI.SubItems.Add(Rec.xmlFile)
                                                LVI.SubItems.Add(Rec.RecFile)
                                                LVI.SubItems.Add(Rec.ErrorFile)
                                                Arr.Add(LVI)
                                                ' Because rows arrive newest first, stopping here
                                                ' keeps the newest Limit matching records. For
                                                ' example, with Limit 20 the loop ends as soon as
                                                ' the twentieth match is added.
                                                If Limit > 0 AndAlso Arr.Count >= Limit Then Exit Do
                                        End If
                                Loop
                                DR.Close()
                        End If
                Catch ex As Exception
                        If DR IsNot Nothing Then DR.Close()
                End Try
                lv.Items.AddRange(Arr.ToArray)
        End Sub

        ''' <summary>
        ''' Returns the distinct documentRef values in sorted order, or Nothing when there are none.
        ''' A NULL documentRef comes back as an empty string through GetTextTest.
        ''' </summary>
        Public Overrides Function GetUniqueRefs() As String()
                Dim Idx As Integer = 0
                Dim Arr() As String = Nothing
                Dim DR As OleDbDataReader = Nothing
                Try
                        If m_Con IsNot Nothing Then
                                Dim Cmd As New OleDbCommand(Queries.SELECTDISDOCREF, m_Con)
                                DR = Cmd.ExecuteReader()
                                Do While DR.Read
                                        ReDim Preserve Arr(Idx)
                                        ' The array grows one slot per row because the reader
                                        ' gives no row count in advance.
                                        Arr(Idx) = GetTextTest(DR, "documentRef")
                                        Idx += 1
                                Loop
                                DR.Close()
                        End If
                Catch ex As Exception
                        If DR IsNot Nothing Then DR.Close()
                End Try
                Return (Arr)
        End Function

        ''' <summary>
        ''' Same pattern as GetUniqueRefs for the SubmissionType column.
        ''' </summary>
        Public Overrides Function GetUniqueTypes() As String()
                Dim Idx As Integer = 0
                Dim Arr() As String = Nothing
                Dim DR As OleDbDataReader = Nothing
                Try
                        If m_Con IsNot Nothing Then
                                Dim Cmd As New OleDbCommand(Queries.SELECTDISSUBTYP, m_Con)
                                DR = Cmd.ExecuteReader()
                                Do While DR.Read
                                        ReDim Preserve Arr(Idx)
                                        Arr(Idx) = GetTextTest(DR, "SubmissionType")
                                        Idx += 1
                                Loop
                                DR.Close()
                        End If
                Catch ex As Exception
                        If DR IsNot Nothing Then DR.Close()
                End Try
                Return (Arr)
        End Function

        ''' <summary>
        ''' Records the correlation ID returned for a submission and moves its status to
        ''' AWAITING_RESPONSE. The record was loaded through GenerateSubRec, which calls SetOrig, so
        ''' the save writes only the fields whose Touched flags are set afterwards. Returns False
        ''' when the record is not found.
        ''' </summary>
        Public Overrides Function SaveCorrelation(ByVal RecID As String, ByVal CorrelationID As String) As Boolean
                Dim Res As Boolean = False
                Dim SRec As SubRecord = Nothing
                Try
                        If m_Con IsNot Nothing Then ' Check if given file or within connection.
                                SRec = GetSubRec(m_Con, RecID)
                                If SRec IsNot Nothing Then
                                        SRec.CorrelationID = CorrelationID
                                        SRec.Status = SubStatString(SubStat.AWAITING_RESPONSE)
                                        Res = SaveSubRec(m_Con, SRec)
                                End If
                        End If
                Catch ex As Exception
                End Try
                Return (Res)
        End Function

        ''' <summary>
        ''' Stores the error file path and sets the status to ERROR. That status also takes the row
        ''' out of the duplicate check in HasMatchingIRMark.
        ''' </summary>
        Public Overrides Function SaveError(ByVal RecID As String, ByVal pth As String) As Boolean
                Dim Res As Boolean = False
                Dim SRec As SubRecord = Nothing
                Try
                        If m_Con IsNot Nothing Then
                                SRec = GetSubRec(m_Con, RecID)
                                If SRec IsNot Nothing Then
                                        SRec.ErrorFile = pth
                                        SRec.Status = SubStatString(SubStat.ERROR)
                                        Res = SaveSubRec(m_Con, SRec)
                                End If
                        End If
                Catch ex As Exception
                End Try
                Return (Res)
        End Function

        ''' <summary>
        ''' Stores the receipt file path and sets the status to SUCCESS, using the same
        ''' load-change-save pattern.
        ''' </summary>
        Public Overrides Function SaveReceipt(ByVal RecID As String, ByVal pth As String) As Boolean
                Dim Res As Boolean = False
                Dim Rec As SubRecord = Nothing
                Try
                        If m_Con IsNot Nothing Then
                                Rec = GetSubRec(m_Con, RecID)
                                If Rec IsNot Nothing Then
                                        Rec.RecFile = pth
                                        Rec.Status = SubStatString(SubStat.SUCCESS)
                                        Res = SaveSubRec(m_Con, Rec)
                                End If
                        End If
                Catch ex As Exception
                End Try
                Return (Res)
        End Function

        ''' <summary>
        ''' Public wrapper that saves on the shared connection. Rec is updated in place, so after a
        ''' new insert its RecID holds the new key.
        ''' </summary>
        Public Overrides Function SaveSubRec(ByRef Rec As SubRecord) As Boolean
                Dim Res As Boolean = False
                Try
                        If m_Con IsNot Nothing Then
                                Res = SaveSubRec(m_Con, Rec)
                        End If
                Catch ex As Exception
                End Try
                Return (Res)
        End Function

        ''' <summary>
        ''' Chooses between INSERT and UPDATE from RecID and passes each column with its Touched
        ''' flag. A new record sends every column. SubToServer and doNotRequestResp are never
        ''' written here; they are set only by their own UPDATE statements.
        ''' </summary>
        Protected Overloads Function SaveSubRec(ByVal Con As OleDb.OleDbConnection, ByRef Rec As SubRecord) As Boolean
                Dim Res As Boolean
                Try
                        Dim B As New SQLBuilder
                        B.TableName = "Submissions"
                        B.IDName = "subID"
                        B.IDValue = Rec.RecID
                        ' Val of an empty or non-numeric RecID is 0, so such a record counts as
                        ' new. A RecID of "12", for example, gives an UPDATE ... WHERE subID=?
                        ' with 12 as the last parameter.
                        Dim IsNew As Boolean = Val(Rec.RecID) <= 0
                        B.IsInsert = IsNew
                        ' Or, not OrElse, so both flags are always evaluated; the result is the
                        ' same either way.
                        B.Add("SenderID", Rec.SenderID, Rec.Touched_SenderID Or IsNew)
                        B.AddTS("[TimeStamp]", Rec.TimeStamp, Rec.Touched_TimeStamp Or IsNew)
                        B.Add("CorrelationID", Rec.CorrelationID, Rec.Touched_CorrelationID Or IsNew)
                        B.Add("submissionType", Rec.SubmissionType, Rec.Touched_SubmissionType Or IsNew)
                        ' File paths are stored relative and turned back into absolute paths by
                        ' GenerateSubRec, so a record survives the round trip with the same
                        ' absolute path.
                        B.Add("xmlFile", ConvertToRelative(Rec.xmlFile), Rec.Touched_xmlFile Or IsNew)
                        B.Add("RecFile", ConvertToRelative(Rec.RecFile), Rec.Touched_RecFile Or IsNew)
                        B.Add("ErrorFile", ConvertToRelative(Rec.ErrorFile), Rec.Touched_ErrorFile Or IsNew)
                        B.Add("IRmark", Rec.IRmark, Rec.Touched_IRmark Or IsNew)
                        B.Add("Status", Rec.Status, Rec.Touched_Status Or IsNew)
                        B.Add("ClassString", Rec.ClassString, Rec.Touched_ClassString Or IsNew)
                        B.Add("documentRef", Rec.documentRef, Rec.Touched_documentRef Or IsNew)
                        B.AddD("MinDate", Rec.MinDate, Rec.Touched_MinDate Or IsNew)
                        B.AddD("MaxDate", Rec.MaxDate, Rec.Touched_MaxDate Or IsNew)
                        B.AddB("TestServer", Rec.TestServer, Rec.Touched_TestServer Or IsNew)
                        B.AddB("TestInLive", Rec.TestInLive, Rec.Touched_TestInLive Or IsNew)
                        ' The statement must be built before SetParameters runs, and both read the
                        ' same builder state, so the parameter order matches the placeholders.
                        Dim Cmd As New OleDb.OleDbCommand(B.BuildStatement, Con)
                        B.SetParameters(Cmd)
                        Cmd.ExecuteNonQuery()
                        ' Reading @@IDENTITY right after the insert, on the same connection, gives
                        ' this row's AutoNumber. If the identity query fails, RecID becomes an
                        ' empty string.
                        If B.IsInsert Then
                                Rec.RecID = IDENTITY(Con)
                        End If
                        ' Resets the record's baseline to the saved values so the next save starts
                        ' from them. This is skipped when the save throws, and the method then
                        ' returns False.
                        Rec.SetOrig()
                        Res = True
                Catch ex As Exception
                        Res = False
                End Try
                Return (Res)
        End Function

        ''' <summary>
        ''' Applies a status from the submission history, keyed by correlation ID. When no record
        ''' exists, a new one is built from the arguments and inserted. When one exists, the status
        ''' is always replaced, but an empty file argument leaves the stored path unchanged.
        ''' </summary>
        Public Overrides Function UpdateFromHist(ByVal CorrID As String, ByVal TS As String, ByVal Stat As SubStat, ByVal ErrFile As String, ByVal RecFile As String, ByVal SenderID As String, ByVal Typ As String) As Boolean
                Dim Res As Boolean = False
                Dim Rec As SubRecord = Nothing
                Try
                        If m_Con IsNot Nothing Then
                                Rec = GetSubRecOnCID(m_Con, CorrID)
                                If Rec Is Nothing Then
                                        Rec = New SubRecord
                                        Rec.SenderID = SenderID
                                        Rec.CorrelationID = CorrID
                                        Rec.TimeStamp = TS
                                        Rec.Status = SubStatString(Stat)
                                        Rec.ErrorFile = ErrFile
                                        Rec.RecFile = RecFile
                                        Rec.SubmissionType = Typ
                                Else
                                        Rec.Status = SubStatString(Stat)
                                        If ErrFile <> "" Then Rec.ErrorFile = ErrFile
                                        If RecFile <> "" Then Rec.RecFile = RecFile
                                End If
                                Res = SaveSubRec(m_Con, Rec)
                        End If
                Catch ex As Exception
                End Try
                Return (Res)
        End Function

        ''' <summary>
        ''' Reads a column as text. DBNull concatenated with "" gives an empty string, and any
        ''' error, such as a missing column, leaves the earlier "" in place because of On Error
        ''' Resume Next.
        ''' </summary>
        Protected Function GetTextTest(ByRef DR As OleDbDataReader, ByRef N As String) As String
                On Error Resume Next
                GetTextTest = ""
                GetTextTest = "" & DR(N)
        End Function

        ''' <summary>
        ''' Formats a date column as yyyy-MM-dd HH:mm:ss. A NULL value, a missing column or a
        ''' non-date value gives an empty string.
        ''' </summary>
        Protected Function GetTextTimeStamp(ByRef DR As OleDbDataReader, ByRef N As String) As String
                Dim S As String = ""
                Try
                        Dim I As Integer = DR.GetOrdinal(N)
                        If Not (DR.IsDBNull(I)) Then S = Format(DR.GetDateTime(I), "yyyy-MM-dd HH:mm:ss")
                Catch ex As Exception
                End Try
                Return (S)
        End Function

        ''' <summary>
        ''' Builds a SubRecord from the current reader row with every field read as text. TimeStamp
        ''' and the two date fields are converted with default text conversion, not with
        ''' GetTextTimeStamp. The three file paths are turned from stored relative form into
        ''' absolute paths.
        ''' </summary>
        Protected Function GenerateSubRec(ByRef DR As OleDbDataReader) As SubRecord
                Dim Rec As New SubRecord(
                                 GetTextTest(DR, "SubID"),
                                 GetTextTest(DR, "SenderID"),
                                 GetTextTest(DR, "TimeStamp"),
                                 GetTextTest(DR, "CorrelationID"),
                                 GetTextTest(DR, "SubmissionType"),
                                 ConvertToAbsolute(GetTextTest(DR, "xmlFile")),
                                 ConvertToAbsolute(GetTextTest(DR, "RecFile")),
                                 ConvertToAbsolute(GetTextTest(DR, "ErrorFile")),
                                 GetTextTest(DR, "IRmark"),
                                 GetTextTest(DR, "Status"),
                                 GetTextTest(DR, "ClassString"),
                                 GetTextTest(DR, "documentRef"),
                                 GetTextTest(DR, "MinDate"),
                                 GetTextTest(DR, "MaxDate"),
                                 GetTextTest(DR, "TestServer"),
                                 GetTextTest(DR, "TestInLive"))
                ' Marks the loaded values as the record's baseline, so a later save of an existing
                ' record writes only the fields changed after this point.
                Rec.SetOrig()
                Return (Rec)
        End Function

        ''' <summary>
        ''' Returns the AutoNumber from the last INSERT on this connection as text, or an empty
        ''' string on any failure.
        ''' </summary>
        Protected ReadOnly Property IDENTITY(ByVal DB As OleDbConnection) As String
                Get
                        Dim Res As String = ""
                        Try
                                Dim Cmd As New OleDbCommand(Queries.GETIDENTITY, DB)
                                Dim DR As OleDbDataReader = Cmd.ExecuteReader
                                If Not (DR.IsClosed) Then
                                        If DR.Read() Then
                                                Res = "" & DR("ID")
                                        End If
                                        DR.Close()
                                End If
                        Catch ex As Exception
                        End Try
                        Return (Res)
                End Get
        End Property

        ''' <summary>
        ''' Loads the record through the public GetSubRec and saves only the new status.
        ''' </summary>
        Public Overrides Function UpdateStatusID(ByVal RecID As String, ByVal Stat As SubmissionRecs.SubStat) As Boolean
                Dim Res As Boolean = False
                Dim Rec As SubRecord = Nothing
                Try
                        If m_Con IsNot Nothing Then
                                Rec = GetSubRec(RecID)
                                If Rec IsNot Nothing Then
                                        Rec.Status = SubStatString(Stat)
                                        Res = SaveSubRec(m_Con, Rec)
                                End If
                        End If
                Catch ex As Exception
                End Try
                Return (Res)
        End Function

        ''' <summary>
        ''' Reports whether a live, non-error submission of this type with this IRmark already
        ''' exists. When one does, DT and Status receive the newest one's time stamp and status.
        ''' Both out values are reset to empty strings first, so they are empty whenever the method
        ''' returns False.
        ''' </summary>
        Public Overrides Function HasMatchingIRMark(ByVal DocTyp As String, ByVal F As String, ByRef DT As String, ByRef Status As String, ByVal IRMark As String) As Boolean
                Dim Res As Boolean = False
                DT = ""
                Status = ""
                Dim DR As OleDbDataReader = Nothing
                Try
                        If m_Con IsNot Nothing Then
                                Dim Cmd As New OleDbCommand(Queries.RECIDSFORIRMARK, m_Con)
                                ' The parameters are added in the order of the ? marks in
                                ' RECIDSFORIRMARK: IRmark first, then the document type.
                                Cmd.Parameters.AddWithValue("[IRMARK]", IRMark)
                                Cmd.Parameters.AddWithValue("[DocTyp]", DocTyp)
                                DR = Cmd.ExecuteReader
                                If DR.Read Then
                                        DT = GetTextTimeStamp(DR, "TimeStamp")
                                        Status = GetTextTest(DR, "Status")
                                        Res = True
                                End If
                                DR.Close()
                        End If
                Catch ex As Exception
                        If DR IsNot Nothing Then DR.Close()
                End Try
                Return (Res)
        End Function

        ''' <summary>
        ''' Sets SubtoServer to 1 on every row with this correlation ID. Errors are swallowed.
        ''' </summary>
        Public Overrides Sub SetSubToServer(ByVal CorrID As String)
                Try
                        If m_Con IsNot Nothing Then
                                Dim Cmd As New OleDbCommand(Queries.SETSUBTOSERVER, m_Con)
                                Cmd.Parameters.AddWithValue("[CorrID]", CorrID)
                                Cmd.ExecuteNonQuery()
                        End If
                Catch ex As Exception
                End Try
        End Sub

        ''' <summary>
        ''' After this call m_Con is Nothing, so later calls on the object return their defaults
        ''' instead of touching the database.
        ''' </summary>
        Public Overrides Sub Close()
                If m_Con IsNot Nothing Then
                        m_Con.Close()
                        m_Con = Nothing
                End If
        End Sub

        ''' <summary>
        ''' Reads the stored archive date from Version, taking the first row. A NULL value gives an
        ''' empty string.
        ''' </summary>
        Protected Function GetArchiveDate() As String
                Dim S As String = ""
                Dim DR As OleDbDataReader = Nothing
                Try
                        If m_Con IsNot Nothing Then
                                Dim Cmd As New OleDbCommand(Queries.GETARCDATE, m_Con)
                                DR = Cmd.ExecuteReader()
                                If DR.Read Then
                                        S = "" & DR("SubmissionArchiveDate")
                                End If
                                DR.Close()
                        End If
                Catch ex As Exception
                        If DR IsNot Nothing Then DR.Close()
                        ' Unlike the other readers, this one passes the error on, so
                        ' ArchiveSubmissions stops and reports it instead of archiving against an
                        ' unknown date.
                        Throw ex
                End Try
                Return (S)
        End Function

        ''' <summary>
        ''' The UPDATE has no WHERE clause, so every row of Version receives the date.
        ''' </summary>
        Protected Sub SetArchiveDate(ByVal Dt As Date)
                If m_Con IsNot Nothing Then
                        Using Cmd As New OleDbCommand(Queries.SETARCDATE, m_Con)
                                Cmd.Parameters.AddWithValue("[ArcDate]", Dt)
                                Cmd.ExecuteNonQuery()
                        End Using
                End If
        End Sub

        ''' <summary>
        ''' Copies rows older than Dt to ArcSubmissions, then deletes them from Submissions. Copying
        ''' first means a failed copy throws before anything is deleted.
        ''' </summary>
        Protected Sub ArchiveData(ByVal Dt As Date)
                If m_Con IsNot Nothing Then
                        Using Cmd As New OleDbCommand(Queries.ARCHIVESUBDATA, m_Con)
                                Cmd.Parameters.AddWithValue("[DateLimit]", Dt)
                                Cmd.ExecuteNonQuery()
                        End Using
                        ' Uses the same cutoff as the copy, so the rows deleted are the ones just
                        ' archived.
                        Using Cmd As New OleDbCommand(Queries.DELARCSUBDATA, m_Con)
                                Cmd.Parameters.AddWithValue("[DateLimit]", Dt)
                                Cmd.ExecuteNonQuery()
                        End Using
                End If
        End Sub

End Class
