' Stand-in for the Access database engine (Jet/ACE) behind System.Data.OleDb, which Mono does not
' have: the SQL is handed on, as written, to SQLite through Mono.Data.Sqlite. Only what the callers
' use is here. The classes are Friend and compiled into each project that reads Access files, so a
' name such as System.Data.OleDb.OleDbConnection finds this type, not System.Data.dll's, and no
' type of Mono's own OleDb is ever made.
Imports Mono.Data.Sqlite
Imports System.IO

Namespace Global.System.Data.OleDb

    ''' <summary>"Provider=…;Data source=/path/x.mdb": the file named after "Data source=" is opened with SQLite.</summary>
    Friend Class OleDbConnection
        Implements IDisposable

        Private m_Sqlite As SqliteConnection

        ''' <summary>The last reader opened; while it is open the connection takes no other command.</summary>
        Friend OpenReader As SqliteDataReader
        ''' <summary>The commands run on it, whose prepared statements would keep the file open.</summary>
        Friend ReadOnly Commands As New List(Of SqliteCommand)

        Public Property ConnectionString As String = ""

        Public Sub New()
        End Sub

        Public Sub New(sConnectionString As String)
            ConnectionString = sConnectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                If m_Sqlite Is Nothing Then Return ConnectionState.Closed
                Return m_Sqlite.State
            End Get
        End Property

        Friend ReadOnly Property Sqlite As SqliteConnection
            Get
                Return m_Sqlite
            End Get
        End Property

        ''' <summary>The file after "Data source=" (any case), up to the next ";", quotes taken off.</summary>
        Private Function DataSource() As String
            Dim sText As String = If(ConnectionString, "")
            Dim i As Integer = InStr(sText, "Data source=", CompareMethod.Text)
            If i = 0 Then Return ""
            sText = Mid(sText, i + Len("Data source="))
            sText = Trim(Left(sText, InStr(sText & ";", ";") - 1))
            If Len(sText) >= 2 AndAlso Left(sText, 1) = """" AndAlso Right(sText, 1) = """" Then sText = Mid(sText, 2, Len(sText) - 2)
            Return sText
        End Function

        ''' <summary>Throws, as the Access engine does, when the file is missing or is no database.</summary>
        Public Sub Open()
            If State <> ConnectionState.Closed Then Throw New InvalidOperationException("The connection is already open.")
            Dim sFile As String = DataSource()
            If Len(sFile) = 0 Then Throw New InvalidOperationException("The connection string names no data source.")
            ' A Windows-style path such as "/app/dir\Areas.lib" is tried with "/" where it is not
            ' there as written.
            If Not File.Exists(sFile) AndAlso Path.DirectorySeparatorChar = "/"c AndAlso File.Exists(sFile.Replace("\"c, "/"c)) Then
                sFile = sFile.Replace("\"c, "/"c)
            End If
            If Not File.Exists(sFile) Then Throw New FileNotFoundException("Could not find file '" & sFile & "'.", sFile)

            Dim xBuilder As New SqliteConnectionStringBuilder()
            xBuilder.DataSource = sFile
            xBuilder.Version = 3
            xBuilder.FailIfMissing = True
            Dim xSqlite As New SqliteConnection(xBuilder.ConnectionString)
            Try
                xSqlite.Open()
                ' A file that is not an SQLite database fails here rather than at the first query.
                Using xCheck As New SqliteCommand("SELECT count(*) FROM sqlite_master", xSqlite)
                    xCheck.ExecuteScalar()
                End Using
            Catch
                xSqlite.Dispose()
                Throw
            End Try
            m_Sqlite = xSqlite
        End Sub

        ''' <summary>Closes its reader and commands too, and so the file, as the Access engine does.</summary>
        Public Sub Close()
            If OpenReader IsNot Nothing Then OpenReader.Close()
            For Each xCommand As SqliteCommand In Commands
                xCommand.Dispose()
            Next
            Commands.Clear()
            If m_Sqlite IsNot Nothing Then
                m_Sqlite.Dispose()
                m_Sqlite = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    ''' <summary>SQL as written (SQLite accepts [names], @names and "not Column").</summary>
    Friend Class OleDbCommand
        Implements IDisposable

        Private ReadOnly m_Command As SqliteCommand
        Private ReadOnly m_Connection As OleDbConnection

        Public ReadOnly Property Parameters As OleDbParameterCollection

        Public Sub New(sSql As String, xConnection As OleDbConnection)
            m_Command = New SqliteCommand(sSql)
            m_Connection = xConnection
            Parameters = New OleDbParameterCollection(m_Command.Parameters)
        End Sub

        ''' <summary>The connection is taken when the command runs, so it may be opened after New.</summary>
        Private Sub Attach()
            If m_Connection Is Nothing OrElse m_Connection.State <> ConnectionState.Open Then
                Throw New InvalidOperationException("The command requires an open and available Connection.")
            End If
            If m_Connection.OpenReader IsNot Nothing AndAlso Not m_Connection.OpenReader.IsClosed Then
                Throw New InvalidOperationException("There is already an open DataReader associated with this Connection which must be closed first.")
            End If
            m_Command.Connection = m_Connection.Sqlite
            If Not m_Connection.Commands.Contains(m_Command) Then m_Connection.Commands.Add(m_Command)
        End Sub

        Public Function ExecuteReader() As OleDbDataReader
            Attach()
            m_Connection.OpenReader = m_Command.ExecuteReader()
            Return New OleDbDataReader(m_Connection.OpenReader)
        End Function

        Public Function ExecuteNonQuery() As Integer
            Attach()
            Return m_Command.ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Command.Dispose()
        End Sub
    End Class

    Friend Class OleDbParameterCollection
        Private ReadOnly m_Parameters As SqliteParameterCollection

        Friend Sub New(xParameters As SqliteParameterCollection)
            m_Parameters = xParameters
        End Sub

        ''' <summary>
        ''' Bound by name. A date is stored as the clock time it shows, whatever its Kind, and
        ''' so read back unchanged, as the Access engine does.
        ''' </summary>
        Public Sub AddWithValue(sName As String, oValue As Object)
            If oValue Is Nothing Then
                oValue = DBNull.Value
            ElseIf TypeOf oValue Is Date Then
                oValue = Date.SpecifyKind(CDate(oValue), DateTimeKind.Unspecified)
            End If
            m_Parameters.AddWithValue(sName, oValue)
        End Sub
    End Class

    ''' <summary>Item gives a Date for a DATETIME column, Long for INTEGER, DBNull for NULL.</summary>
    Friend Class OleDbDataReader
        Private ReadOnly m_Reader As SqliteDataReader

        Friend Sub New(xReader As SqliteDataReader)
            m_Reader = xReader
        End Sub

        Public Function Read() As Boolean
            Return m_Reader.Read()
        End Function

        Default Public ReadOnly Property Item(sName As String) As Object
            Get
                Return m_Reader(sName)
            End Get
        End Property

        Public Sub Close()
            m_Reader.Close()
        End Sub
    End Class

End Namespace
