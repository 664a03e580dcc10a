' Stand-in for the host program's data connection: ISAFConnect and ISAFObject over an SQLite
' database (schema.sql beside this file) in place of the host's SQL server.
Imports Mono.Data.Sqlite

Namespace SAFTypeLibNET

    ''' <summary>A connection for one user; it is its own Parent, the maker of objects.</summary>
    Public Class SAFSqliteConnect
        Implements ISAFConnect, ISAFApplication

        Private ReadOnly mDatabaseFile As String

        Public Sub New(DatabaseFile As String, UserID As Integer)
            mDatabaseFile = DatabaseFile
            Me.UserID = UserID
        End Sub

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID

        Public ReadOnly Property Parent As ISAFApplication Implements ISAFConnect.Parent
            Get
                Return Me
            End Get
        End Property

        ''' <summary>Runs a SELECT, T-SQL's "SELECT TOP n" made SQLite's "LIMIT n"; any other first
        ''' argument is a SAF type, read from the view of that name with Filter as its WHERE.</summary>
        Public Function InitObject(SAFTypeOrSQL As String, Fields As String, Filter As String, Order As String, RecordSetType As SAFRecordSetType) As ISAFObject Implements ISAFApplication.InitObject
            Dim sql As String = SAFTypeOrSQL
            Dim top As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If top.Success Then
                sql = "SELECT " & top.Groups(2).Value & " LIMIT " & top.Groups(1).Value
            ElseIf Not Regex.IsMatch(sql, "^\s*SELECT\s", RegexOptions.IgnoreCase) Then
                sql = "SELECT * FROM """ & sql.Replace("""", """""") & """" & If(Trim(Filter) = "", "", " WHERE " & Filter)
            End If
            Using connection As SqliteConnection = Open(), command As New SqliteCommand(sql, connection), reader As SqliteDataReader = command.ExecuteReader()
                Return New SAFSqliteObject(Me, SAFTypeOrSQL, Filter, reader)
            End Using
        End Function

        Public Function GetUserOption(UserID As Integer, Section As String, Key As String, DefaultValue As Object, Reserved As Boolean) As Object Implements ISAFConnect.GetUserOption
            Using connection As SqliteConnection = Open(), command As New SqliteCommand("SELECT OPTIONVALUE FROM SAFOPTIONS WHERE IDUSER=@user AND SECTION=@section AND OPTIONKEY=@key", connection)
                command.Parameters.AddWithValue("@user", UserID)
                command.Parameters.AddWithValue("@section", Section)
                command.Parameters.AddWithValue("@key", Key)
                Dim value As Object = command.ExecuteScalar()
                Return If(value Is Nothing, DefaultValue, value)
            End Using
        End Function

        Public Function GetOption(UserID As Integer, Section As String, Key As String, DefaultValue As Object, Reserved As Boolean) As Object Implements ISAFConnect.GetOption
            Return GetUserOption(UserID, Section, Key, DefaultValue, Reserved)
        End Function

        Public Sub ExecuteSQL(SQL As String, Kind As SQLExecuteEnum) Implements ISAFConnect.ExecuteSQL
            Using connection As SqliteConnection = Open(), command As New SqliteCommand(SQL, connection)
                command.ExecuteNonQuery()
            End Using
        End Sub

        Private Function Open() As SqliteConnection
            Dim connection As New SqliteConnection("Data Source=" & mDatabaseFile)
            connection.Open()
            Return connection
        End Function

    End Class

    ''' <summary>The rows of a query, read at once; SQL NULL is DBNull.Value.</summary>
    Public Class SAFSqliteObject
        Implements ISAFObject

        Private ReadOnly mColumns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mRows As New List(Of Object())
        Private mPosition As Integer

        Public Sub New(Connect As ISAFConnect, SAFType As String, Filter As String, Reader As IDataReader)
            SAFConnect = Connect
            Me.SAFType = SAFType
            Me.Filter = Filter
            For i As Integer = 0 To Reader.FieldCount - 1
                mColumns(Reader.GetName(i)) = i
            Next
            While Reader.Read()
                Dim row(Reader.FieldCount - 1) As Object
                Reader.GetValues(row)
                mRows.Add(row)
            End While
        End Sub

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType

        Public ReadOnly Property Filter As String Implements ISAFObject.Filter

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mPosition >= mRows.Count
            End Get
        End Property

        ''' <summary>The current row's value of a column, whatever the case of its name; an
        ''' unknown column or a read past the end fails, as an ADO field does.</summary>
        Public ReadOnly Property Field(Name As String) As Object Implements ISAFObject.Field
            Get
                If EOF Then Throw New InvalidOperationException("No current record.")
                If Not mColumns.ContainsKey(Name) Then Throw New ArgumentException("Field not found: " & Name)
                Return mRows(mPosition)(mColumns(Name))
            End Get
        End Property

        Public Sub NextRec() Implements ISAFObject.NextRec
            mPosition += 1
        End Sub

        Public Sub FirstRec() Implements ISAFObject.FirstRec
            mPosition = 0
        End Sub

    End Class

End Namespace
