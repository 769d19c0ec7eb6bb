''' Stand-in for the Jet database engine, which Mono lacks: DAO's DBEngine and the OLE DB classes that the
''' program calls, on SQLite files through Mono.Data.Sqlite. A database's properties are the rows of its
''' table MSysProperties (Name, Value). SQL in Jet's dialect is turned into SQLite's as it runs.

Namespace dao
    Public Class DBEngine
        Public ReadOnly Workspaces As Workspace() = {New Workspace}
    End Class

    Public Class Workspace
        Public Function OpenDatabase(Name As String) As Database
            Return New Database(JetOleDb.SqliteFile.Open(Name))
        End Function
    End Class

    Public Class Database
        Private ReadOnly Connection As SqliteConnection
        Public ReadOnly Properties As New Properties

        Friend Sub New(Connection As SqliteConnection)
            Me.Connection = Connection
            Using Reader = New SqliteCommand("SELECT Name, Value FROM MSysProperties", Connection).ExecuteReader()
                While Reader.Read()
                    Properties.Add(New [Property] With {.Name = Reader.GetString(0), .Value = Reader.GetValue(1)})
                End While
            End Using
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub
    End Class

    Public Class Properties
        Inherits List(Of [Property])

        Default Public Overloads ReadOnly Property Item(Name As String) As [Property]
            Get
                Return Find(Function(p) String.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Class [Property]
        Public Name As String
        Public Value As Object
    End Class
End Namespace

Namespace JetOleDb
    Public Class OleDbConnection
        Implements IDisposable
        Private ReadOnly DataSource As String
        Friend Sqlite As SqliteConnection

        Public Sub New(ConnectionString As String)
            DataSource = Regex.Match(ConnectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
        End Sub

        Public Sub Open()
            Sqlite = SqliteFile.Open(DataSource)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Sqlite IsNot Nothing Then Sqlite.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly Command As SqliteCommand

        Public Sub New(Sql As String, Connection As OleDbConnection)
            Command = New SqliteCommand(SqliteFile.FromJet(Sql), Connection.Sqlite)
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return Command.ExecuteNonQuery()
        End Function
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly Adapter As SqliteDataAdapter

        Public Sub New(Sql As String, Connection As OleDbConnection)
            Adapter = New SqliteDataAdapter(New SqliteCommand(SqliteFile.FromJet(Sql), Connection.Sqlite))
        End Sub

        Public Function Fill(Table As DataTable) As Integer
            Return Adapter.Fill(Table)
        End Function
    End Class

    Friend Module SqliteFile
        ' Opens an existing database file; native SQLite wants "/" where the program writes "\".
        Function Open(FileName As String) As SqliteConnection
            FileName = FileName.Replace("\", "/")
            If Not IO.File.Exists(FileName) Then Throw New IO.FileNotFoundException("Could not find file '" & FileName & "'.")
            Dim Connection As New SqliteConnection("Data Source=" & FileName)
            Connection.Open()
            Return Connection
        End Function

        ' Jet's dialect as SQLite reads it. Dates, as #literals# or quoted month/day/year text, become one
        ' sortable text form, the one that DATETIME columns hold, so that comparisons and ORDER BY work.
        Function FromJet(Sql As String) As String
            Sql = Regex.Replace(Sql, "([#'])\s*(\d{1,2}/\d{1,2}/\d{4}(?: \d{1,2}:\d{2}(?::\d{2})?(?: ?[AP]M)?)?)\s*\1",
                                Function(m) "'" & Date.Parse(m.Groups(2).Value, Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd HH:mm:ss") & "'",
                                RegexOptions.IgnoreCase)
            Sql = Regex.Replace(Sql, "^\s*DELETE\s+\*\s+FROM", "DELETE FROM", RegexOptions.IgnoreCase)
            Sql = Regex.Replace(Sql, "\[(\w+)\.(\w+)\]", "[$1].[$2]")
            Dim Top As Match = Regex.Match(Sql, "^\s*SELECT\s+TOP\s+(\d+)\s", RegexOptions.IgnoreCase)
            If Top.Success Then Sql = "SELECT " & Sql.Substring(Top.Length) & " LIMIT " & Top.Groups(1).Value
            Return Sql
        End Function
    End Module
End Namespace
