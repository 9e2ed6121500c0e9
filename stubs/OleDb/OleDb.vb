' Stand-in for the Jet OLE DB provider ("Microsoft.Jet.Oledb.4.0"), which runs on Windows only.
' It holds just the members AccessSubData calls and hands the work to SQLite through Mono's
' Mono.Data.Sqlite, speaking Jet's dialect where the two differ. On Windows the real
' System.Data.OleDb takes its place.

Namespace System.Data.OleDb

  Public Class OleDbException
    Inherits Exception

    Public Sub New(Message As String, Optional Inner As Exception = Nothing)
      MyBase.New(Message, Inner)
    End Sub
  End Class

  Public Class OleDbConnectionStringBuilder
    Private ReadOnly m_B As New Common.DbConnectionStringBuilder

    Default Public WriteOnly Property Item(Key As String) As Object
      Set(value As Object)
        m_B(Key) = value
      End Set
    End Property

    Public WriteOnly Property DataSource As String
      Set(value As String)
        m_B("Data Source") = value
      End Set
    End Property

    Public WriteOnly Property Provider As String
      Set(value As String)
        m_B("Provider") = value
      End Set
    End Property

    Public ReadOnly Property ConnectionString As String
      Get
        Return m_B.ConnectionString
      End Get
    End Property
  End Class

  Public Class OleDbConnection
    Private ReadOnly m_File As String
    Friend Sqlite As SqliteConnection
    ''' <summary>
    ''' Every table's column names, read once when the database opens.
    ''' </summary>
    Friend ReadOnly Columns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ConnectionString As String)
      Dim B As New Common.DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
      m_File = CStr(B("Data Source"))
    End Sub

    ''' <summary>
    ''' A missing database is created from the schema script of the same name with ".sql" beside it,
    ''' as the installed database would stand there. Without one it fails as Jet does.
    ''' </summary>
    Public Sub Open()
      Dim F As String = m_File.Replace("\"c, Path.DirectorySeparatorChar)
      Dim Schema As String = Path.ChangeExtension(F, ".sql")
      Dim IsNew As Boolean = Not File.Exists(F)
      If IsNew AndAlso Not File.Exists(Schema) Then Throw New OleDbException("Could not find file '" & m_File & "'.")
      Try
        Sqlite = New SqliteConnection("Data Source=" & F)
        Sqlite.Open()
        If IsNew Then
          Using Cmd As New SqliteCommand(File.ReadAllText(Schema), Sqlite)
            Cmd.ExecuteNonQuery()
          End Using
        End If
        Using Cmd As New SqliteCommand("SELECT p.name FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type='table'", Sqlite)
          Using DR As SqliteDataReader = Cmd.ExecuteReader()
            While DR.Read()
              Columns.Add(DR.GetString(0))
            End While
          End Using
        End Using
      Catch ex As Exception
        Throw New OleDbException(ex.Message, ex)
      End Try
    End Sub

    Public Sub Close()
      Sqlite.Close()
    End Sub

  End Class

  Public Class OleDbParameterCollection
    Friend ReadOnly Values As New List(Of Object)

    ''' <summary>
    ''' As with Jet, the name is ignored: values bind to the placeholders in the order they were added.
    ''' </summary>
    Public Sub AddWithValue(Name As String, Value As Object)
      Values.Add(Value)
    End Sub
  End Class

  Public Class OleDbCommand
    Implements IDisposable

    Private ReadOnly m_Sql As String
    Private ReadOnly m_Con As OleDbConnection
    Public ReadOnly Property Parameters As New OleDbParameterCollection

    Public Sub New(Sql As String, Con As OleDbConnection)
      m_Sql = Sql
      m_Con = Con
    End Sub

    Public Function ExecuteNonQuery() As Integer
      Using Cmd As SqliteCommand = Translate()
        Return Cmd.ExecuteNonQuery()
      End Using
    End Function

    Public Function ExecuteReader() As OleDbDataReader
      Return New OleDbDataReader(Translate().ExecuteReader())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    ''' <summary>
    ''' Jet's dialect in SQLite's words: "DELETE * FROM", "@@IDENTITY", and a bracketed name that
    ''' is no column, which Jet takes as a parameter.
    ''' </summary>
    Private Function Translate() As SqliteCommand
      Dim Sql As String = Regex.Replace(m_Sql, "DELETE \* FROM", "DELETE FROM", RegexOptions.IgnoreCase)
      Sql = Sql.Replace("@@IDENTITY", "last_insert_rowid()")
      Sql = Regex.Replace(Sql, "\[(\w+)\]", Function(M) If(m_Con.Columns.Contains(M.Groups(1).Value), M.Value, "?"))
      Dim Cmd As New SqliteCommand(Sql, m_Con.Sqlite)
      For Each V As Object In Parameters.Values
        Cmd.Parameters.Add(New SqliteParameter With {.Value = V})
      Next
      Return Cmd
    End Function
  End Class

  Public Class OleDbDataReader
    Private ReadOnly m_DR As SqliteDataReader

    Friend Sub New(DR As SqliteDataReader)
      m_DR = DR
    End Sub

    Public Function Read() As Boolean
      Return m_DR.Read()
    End Function

    Public Sub Close()
      m_DR.Close()
    End Sub

    Public ReadOnly Property IsClosed As Boolean
      Get
        Return m_DR.IsClosed
      End Get
    End Property

    Default Public ReadOnly Property Item(Name As String) As Object
      Get
        Return m_DR.GetValue(GetOrdinal(Name))
      End Get
    End Property

    ''' <summary>
    ''' Any case; an unknown name throws, as Jet's reader does.
    ''' </summary>
    Public Function GetOrdinal(Name As String) As Integer
      Dim I As Integer = m_DR.GetOrdinal(Name)
      If I < 0 Then Throw New IndexOutOfRangeException(Name)
      Return I
    End Function

    Public Function IsDBNull(I As Integer) As Boolean
      Return m_DR.IsDBNull(I)
    End Function

    Public Function GetDateTime(I As Integer) As Date
      Return m_DR.GetDateTime(I)
    End Function
  End Class

End Namespace
