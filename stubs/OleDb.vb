' Stand-in for the OLE DB providers that DataStorage names, Microsoft.Jet.OLEDB.4.0 and SQLOLEDB.
' They are Windows components, and under Mono every member of System.Data.OleDb throws. This file,
' compiled into BririLor where the OS is not Windows, declares the three classes that DataStorage
' uses, with only the members it calls, and hands the SQL on to SQLite through Mono.Data.Sqlite.
' A Jet Data Source is the database file, opened only if it exists. An SQLOLEDB Data Source is a
' folder that stands for the server and catalog X is the file X in it; master opens always and
' takes only the CREATE DATABASE that makes a catalog. SELECT TOP n becomes SELECT ... LIMIT n, and
' a TEXT column made by CREATE TABLE is TEXT COLLATE NOCASE, so that `=` ignores case, as in Jet.
' Sign-in (Integrated Security) is not rebuilt.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Private m_Settings As New Common.DbConnectionStringBuilder()
        Private m_Database As SqliteConnection = Nothing
        Private m_MasterOpen As Boolean = False

        Public Sub New(ByVal ConnectionString As String)
            m_Settings.ConnectionString = ConnectionString
        End Sub

        Private Function Setting(ByVal Name As String) As String
            If m_Settings.ContainsKey(Name) Then Return CStr(m_Settings(Name))
            Return String.Empty
        End Function

        Public ReadOnly Property Provider() As String
            Get
                Return Setting("Provider")
            End Get
        End Property

        Friend ReadOnly Property IsMaster() As Boolean
            Get
                Return Provider.StartsWith("SQLOLEDB") And Setting("Initial Catalog").ToLower() = "master"
            End Get
        End Property

        ' The server folder of an SQLOLEDB connection.
        Friend ReadOnly Property Folder() As String
            Get
                Return Setting("Data Source")
            End Get
        End Property

        Friend ReadOnly Property Database() As SqliteConnection
            Get
                Return m_Database
            End Get
        End Property

        Public ReadOnly Property State() As ConnectionState
            Get
                If m_MasterOpen Then Return ConnectionState.Open
                If m_Database Is Nothing Then Return ConnectionState.Closed
                Return m_Database.State
            End Get
        End Property

        Public Sub Open()
            If IsMaster Then
                m_MasterOpen = True
                Return
            End If
            Dim Path As String = Folder
            If Provider.StartsWith("SQLOLEDB") Then Path = IO.Path.Combine(Folder, Setting("Initial Catalog"))
            If m_Database Is Nothing Then m_Database = New SqliteConnection("Data Source=" & Path & ";FailIfMissing=True")
            m_Database.Open()
        End Sub

        Public Sub Close()
            m_MasterOpen = False
            If m_Database IsNot Nothing Then m_Database.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
            If m_Database IsNot Nothing Then m_Database.Dispose()
            m_Database = Nothing
        End Sub

    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Private m_Text As String
        Private m_Connection As OleDbConnection

        Public Sub New(ByVal Text As String, ByVal Connection As OleDbConnection)
            m_Text = Text
            m_Connection = Connection
        End Sub

        ' The statement for SQLite, which has no TOP; it takes LIMIT at the end. Its text columns ignore case.
        Friend Function ToSqlite() As SqliteCommand
            Dim Text As String = Regex.Replace(m_Text, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Regex.IsMatch(Text, "^\s*CREATE\s+TABLE\s", RegexOptions.IgnoreCase) Then Text = Regex.Replace(Text, "\bTEXT\b", "TEXT COLLATE NOCASE", RegexOptions.IgnoreCase)
            Return New SqliteCommand(Text, m_Connection.Database)
        End Function

        Public Function ExecuteNonQuery() As Integer
            If m_Connection.IsMaster Then
                ' A catalog is a file in the server folder.
                Dim Found As Match = Regex.Match(m_Text, "CREATE\s+DATABASE\s+\[((?:[^\]]|\]\])+)\]", RegexOptions.IgnoreCase)
                If Not Found.Success Then Throw New NotSupportedException("master takes only CREATE DATABASE here")
                Dim Path As String = IO.Path.Combine(m_Connection.Folder, Found.Groups(1).Value.Replace("]]", "]"))
                File.Open(Path, FileMode.CreateNew).Dispose()
                Return -1
            End If
            Using Command As SqliteCommand = ToSqlite()
                Return Command.ExecuteNonQuery()
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Private m_Command As OleDbCommand

        Public Sub New(ByVal Text As String, ByVal Connection As OleDbConnection)
            m_Command = New OleDbCommand(Text, Connection)
        End Sub

        Public Function Fill(ByVal DataSet As DataSet, ByVal Table As String) As Integer
            Using Command As SqliteCommand = m_Command.ToSqlite()
                Using Adapter As New SqliteDataAdapter(Command)
                    Return Adapter.Fill(DataSet, Table)
                End Using
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
