' Stand-in for the Jet OLE DB provider (System.Data.OleDb with Provider=Microsoft.Jet.OLEDB.4.0),
' which Mono does not implement. An "Access database" here is an SQLite file reached through
' Mono.Data.Sqlite; the Jet SQL and the Jet .NET column types that the project relies on are
' translated below. Only the members that the project calls are here.
' It is a module in the global namespace, so that both OleDb.OleDbConnection and the bare
' OleDbConnection (under Imports System.Data.OleDb) name these classes.
Public Module OleDb

    Public Class OleDbConnection
        Private _ConnectionString As String = ""
        Friend Sq As SqliteConnection = Nothing

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Property ConnectionString As String
            Get
                Return _ConnectionString
            End Get
            Set(value As String)
                _ConnectionString = If(value, "")
            End Set
        End Property

        ' One keyword of the connection string (keywords without case); the others
        ' (Persist Security Info, Jet OLEDB:Database Password...) are not needed by SQLite.
        Private Function Part(Key As String) As String
            For Each P As String In _ConnectionString.Split(";"c)
                Dim I As Integer = P.IndexOf("="c)
                If I > 0 AndAlso String.Equals(P.Substring(0, I).Trim(), Key, StringComparison.OrdinalIgnoreCase) Then Return P.Substring(I + 1).Trim()
            Next
            Return ""
        End Function

        Public ReadOnly Property Provider As String
            Get
                Return Part("Provider")
            End Get
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                If Sq Is Nothing Then Return ConnectionState.Closed
                Return ConnectionState.Open
            End Get
        End Property

        Public Sub Open()
            If Sq IsNot Nothing Then Throw New InvalidOperationException("The connection was not closed. The connection's current state is open.")
            ' Provider and the other keywords are never checked here; the real
            ' OleDbConnection.Open fails when the named provider is not installed.
            Dim FileName As String = Part("Data Source")
            If IO.Path.DirectorySeparatorChar = "/"c Then FileName = FileName.Replace("\"c, "/"c)
            ' Jet opens an existing file only; SQLite would create an empty one.
            If FileName = "" OrElse Not IO.File.Exists(FileName) Then Throw New InvalidOperationException("Could not find file '" & FileName & "'.")
            Dim C As New SqliteConnection("Data Source=" & FileName & ";Version=3")
            C.Open()
            Sq = C
        End Sub

        Public Sub Close()
            If Sq IsNot Nothing Then Sq.Close()
            Sq = Nothing
        End Sub

        Public Function CreateCommand() As OleDbCommand
            Return New OleDbCommand("", Me)
        End Function

        ' Tables: restrictions {catalog, schema, TABLE_NAME, TABLE_TYPE}; Columns: {catalog, schema, TABLE_NAME, COLUMN_NAME}.
        Public Function GetOleDbSchemaTable(schema As Guid, restrictions As Object()) As DataTable
            Dim R(3) As String
            If restrictions IsNot Nothing Then
                For I As Integer = 0 To Math.Min(3, restrictions.Length - 1)
                    If restrictions(I) IsNot Nothing AndAlso Not IsDBNull(restrictions(I)) Then R(I) = restrictions(I).ToString()
                Next
            End If
            Dim Names As New List(Of String)
            Using C As SqliteCommand = Connected(Me).CreateCommand()
                C.CommandText = "SELECT name FROM sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite!_%' ESCAPE '!' ORDER BY name"
                Using Rd As SqliteDataReader = C.ExecuteReader()
                    While Rd.Read()
                        If R(2) Is Nothing OrElse String.Equals(R(2), Rd.GetString(0), StringComparison.OrdinalIgnoreCase) Then Names.Add(Rd.GetString(0))
                    End While
                End Using
            End Using
            Dim Tb As New DataTable()
            Tb.Columns.Add("TABLE_NAME", GetType(String))
            ' The result holds only TABLE_NAME with TABLE_TYPE or COLUMN_NAME, every table is
            ' typed TABLE, and the catalog and schema restrictions R(0) and R(1) are ignored; the
            ' Jet provider returns more columns, such as TABLE_CATALOG and TABLE_SCHEMA, and types
            ' system tables and views apart.
            If schema = OleDbSchemaGuid.Tables Then
                Tb.Columns.Add("TABLE_TYPE", GetType(String))
                For Each N As String In Names
                    If R(3) Is Nothing OrElse String.Equals(R(3), "TABLE", StringComparison.OrdinalIgnoreCase) Then Tb.Rows.Add(N, "TABLE")
                Next
            ElseIf schema = OleDbSchemaGuid.Columns Then
                Tb.Columns.Add("COLUMN_NAME", GetType(String))
                For Each N As String In Names
                    Using C As SqliteCommand = Sq.CreateCommand()
                        C.CommandText = "PRAGMA table_info(""" & N.Replace("""", """""") & """)"
                        Using Rd As SqliteDataReader = C.ExecuteReader()
                            While Rd.Read()
                                Dim Col As String = Rd("name").ToString()
                                If R(3) Is Nothing OrElse String.Equals(R(3), Col, StringComparison.OrdinalIgnoreCase) Then Tb.Rows.Add(N, Col)
                            End While
                        End Using
                    End Using
                Next
            Else
                Throw New ArgumentException("Schema not supported: " & schema.ToString())
            End If
            Return Tb
        End Function
    End Class

    Public NotInheritable Class OleDbSchemaGuid
        ''' <summary>
        ''' These are new random values on each run and are compared only with these two fields; the
        ''' real OleDbSchemaGuid fields are fixed identifiers, so a Guid from anywhere else matches
        ''' neither and GetOleDbSchemaTable throws.
        ''' </summary>
        Public Shared ReadOnly Tables As Guid = Guid.NewGuid()
        Public Shared ReadOnly Columns As Guid = Guid.NewGuid()
    End Class

    Public Class OleDbParameter
        Public Property ParameterName As String = ""
        Public Property Value As Object = Nothing

        Public Sub New(name As String, value As Object)
            ParameterName = name
            Me.Value = value
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Items As New List(Of OleDbParameter)

        Public Function Add(value As OleDbParameter) As OleDbParameter
            Items.Add(value)
            Return value
        End Function

        Public Function AddWithValue(parameterName As String, value As Object) As OleDbParameter
            Return Add(New OleDbParameter(parameterName, value))
        End Function
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Property CommandText As String = ""
        ''' <summary>
        ''' Build never reads CommandType, so every command runs as SQL text; the real OleDbCommand
        ''' handles StoredProcedure and TableDirect differently.
        ''' </summary>
        Public Property CommandType As CommandType = CommandType.Text
        Public Property Connection As OleDbConnection = Nothing
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Using C As SqliteCommand = Build()
                Return C.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' This Dispose has an empty body, while the real OleDbCommand.Dispose releases the
        ''' command's resources; here each SqliteCommand is disposed inside ExecuteNonQuery or Fill.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Friend Function Build() As SqliteCommand
            Dim C As SqliteCommand = Connected(Connection).CreateCommand()
            C.CommandText = JetSql(CommandText, Parameters.Items, C)
            Return C
        End Function
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand = Nothing
        Public Property MissingSchemaAction As MissingSchemaAction = MissingSchemaAction.Add

        Public Sub New(selectCommand As OleDbCommand)
            Me.SelectCommand = selectCommand
        End Sub

        ' Columns typed as Jet gives them (from the declared type; computed ones from their
        ' values), rows added unchanged; with AddWithKey the table's primary key becomes PrimaryKey.
        Public Function Fill(dataTable As DataTable) As Integer
            Dim Rows As New List(Of Object())
            Dim Names As New List(Of String), Decl As New List(Of String)
            Dim KeyCols As New List(Of Integer), KeyTables As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim Sq As SqliteConnection = Connected(SelectCommand.Connection)
            Using C As SqliteCommand = SelectCommand.Build()
                Using Rd As SqliteDataReader = C.ExecuteReader()
                    Dim Sch As DataTable = Rd.GetSchemaTable()
                    For I As Integer = 0 To Rd.FieldCount - 1
                        Dim N As String = Rd.GetName(I), K As Integer = 0
                        While Names.Contains(If(K = 0, N, N & K), StringComparer.OrdinalIgnoreCase)
                            K += 1
                        End While
                        Names.Add(If(K = 0, N, N & K))
                        Decl.Add(Rd.GetDataTypeName(I))
                        If Sch.Rows(I)("IsKey") IsNot DBNull.Value AndAlso CBool(Sch.Rows(I)("IsKey")) Then
                            KeyCols.Add(I)
                            KeyTables.Add(Sch.Rows(I)("BaseTableName").ToString())
                        End If
                    Next
                    While Rd.Read()
                        Dim V(Rd.FieldCount - 1) As Object
                        For I As Integer = 0 To Rd.FieldCount - 1
                            V(I) = RawValue(Rd, I)
                        Next
                        Rows.Add(V)
                    End While
                End Using
            End Using

            Dim Cols(Names.Count - 1) As DataColumn
            For I As Integer = 0 To Names.Count - 1
                Cols(I) = dataTable.Columns(Names(I))
                ' A missing column is added whatever MissingSchemaAction holds; the real adapter
                ' throws for Error and leaves the column out for Ignore.
                If Cols(I) Is Nothing Then Cols(I) = dataTable.Columns.Add(Names(I), JetType(Decl(I), Rows, I))
            Next
            ' AddWithKey sets only PrimaryKey here; the real adapter also sets column details such
            ' as AllowDBNull, AutoIncrement and MaxLength.
            If MissingSchemaAction = MissingSchemaAction.AddWithKey AndAlso KeyCols.Count > 0 AndAlso KeyTables.Count = 1 AndAlso dataTable.PrimaryKey.Length = 0 Then
                ' only when every column of the table's key is in the result
                Dim KeyCount As Integer = 0
                Using C As SqliteCommand = Sq.CreateCommand()
                    C.CommandText = "PRAGMA table_info(""" & KeyTables.First().Replace("""", """""") & """)"
                    Using Rd As SqliteDataReader = C.ExecuteReader()
                        While Rd.Read()
                            If CLng(Rd("pk")) > 0 Then KeyCount += 1
                        End While
                    End Using
                End Using
                If KeyCount = KeyCols.Count Then dataTable.PrimaryKey = KeyCols.Select(Function(I) Cols(I)).ToArray()
            End If

            dataTable.BeginLoadData()
            For Each V As Object() In Rows
                Dim Item(dataTable.Columns.Count - 1) As Object
                For I As Integer = 0 To Cols.Length - 1
                    Item(Cols(I).Ordinal) = JetValue(V(I), Cols(I).DataType)
                Next
                dataTable.LoadDataRow(Item, True)
            Next
            dataTable.EndLoadData()
            Return Rows.Count
        End Function
    End Class

    Private Function Connected(Cn As OleDbConnection) As SqliteConnection
        If Cn Is Nothing OrElse Cn.Sq Is Nothing Then Throw New InvalidOperationException("The command requires an open and available Connection. The connection's current state is closed.")
        Return Cn.Sq
    End Function

    ' Jet SQL to SQLite SQL. Parameter markers (? by position, @name by name: Jet binds both in
    ' order of appearance) become @p1, @p2...; "DELETE * FROM" loses the *; in CREATE/ALTER TABLE
    ' the type MEMO is written as its Jet synonym LONGTEXT, which SQLite stores as text, and text
    ' columns compare without case as Jet's do (COLLATE NOCASE). Quoted strings and [names] pass unchanged.
    Private Function JetSql(Sql As String, Pars As List(Of OleDbParameter), C As SqliteCommand) As String
        Sql = Text.RegularExpressions.Regex.Replace(Sql, "^(\s*DELETE)\s*\*\s*(FROM\b)", "$1 $2", Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim Ddl As Boolean = Text.RegularExpressions.Regex.IsMatch(Sql, "^\s*(CREATE|ALTER)\s+TABLE\b", Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim Sb As New StringBuilder(), Named As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim Prev As String = "", N As Integer = 0, I As Integer = 0, Collate As Integer = 0
        While I < Sql.Length
            Dim Ch As Char = Sql(I), J As Integer = I + 1
            ' after a text type and its (size)
            If Collate = 1 AndAlso Not Char.IsWhiteSpace(Ch) Then
                If Ch = "("c Then Collate = 2 Else Sb.Append(" COLLATE NOCASE ") : Collate = 0
            ElseIf Collate = 2 AndAlso Ch = ")"c Then
                Sb.Append(")"c).Append(" COLLATE NOCASE") : Collate = 0 : I = J : Prev = ")" : Continue While
            End If
            If Ch = "'"c OrElse Ch = """"c Then
                While J < Sql.Length
                    If Sql(J) = Ch Then
                        If J + 1 < Sql.Length AndAlso Sql(J + 1) = Ch Then J += 1 Else Exit While
                    End If
                    J += 1
                End While
                J = Math.Min(J + 1, Sql.Length)
                Sb.Append(Sql, I, J - I) : Prev = "'"
            ElseIf Ch = "["c Then
                J = Sql.IndexOf("]"c, I)
                J = If(J < 0, Sql.Length, J + 1)
                Sb.Append(Sql, I, J - I) : Prev = "]"
            ElseIf Ch = "?"c OrElse (Ch = "@"c AndAlso J < Sql.Length AndAlso (Char.IsLetter(Sql(J)) OrElse Sql(J) = "_"c)) Then
                While Ch = "@"c AndAlso J < Sql.Length AndAlso (Char.IsLetterOrDigit(Sql(J)) OrElse Sql(J) = "_"c)
                    J += 1
                End While
                Dim Marker As String = Sql.Substring(I, J - I), Name As String = ""
                If Ch = "?"c OrElse Not Named.TryGetValue(Marker, Name) Then
                    If N >= Pars.Count Then Throw New InvalidOperationException("No value given for one or more required parameters.")
                    N += 1
                    Name = "@p" & N
                    C.Parameters.Add(New SqliteParameter(Name, SqlValue(Pars(N - 1).Value)))
                    If Ch = "@"c Then Named.Add(Marker, Name)
                End If
                Sb.Append(Name) : Prev = "?"
            ElseIf Char.IsLetter(Ch) OrElse Ch = "_"c Then
                While J < Sql.Length AndAlso (Char.IsLetterOrDigit(Sql(J)) OrElse Sql(J) = "_"c)
                    J += 1
                End While
                Dim Word As String = Sql.Substring(I, J - I)
                If Ddl AndAlso (Prev = "]" OrElse (Prev <> "" AndAlso Char.IsLetter(Prev(0)) AndAlso Prev <> "ADD" AndAlso Prev <> "COLUMN" AndAlso Prev <> "TABLE")) Then
                    Select Case Word.ToUpperInvariant()
                        Case "MEMO" : Word = "LONGTEXT" : Collate = 1
                        Case "TEXT", "VARCHAR", "CHAR", "LONGTEXT", "LONGCHAR" : Collate = 1
                    End Select
                End If
                Sb.Append(Word) : Prev = Word.ToUpperInvariant()
            Else
                Sb.Append(Ch)
                If Not Char.IsWhiteSpace(Ch) Then Prev = Ch.ToString()
            End If
            I = J
        End While
        If Collate = 1 Then Sb.Append(" COLLATE NOCASE")
        Return Sb.ToString()
    End Function

    ' A parameter value as SQLite stores it: dates as 'yyyy-MM-dd HH:mm:ss' text, Yes/No as 1/0.
    Private Function SqlValue(V As Object) As Object
        If V Is Nothing OrElse IsDBNull(V) Then Return DBNull.Value
        If TypeOf V Is Date Then Return CDate(V).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        If TypeOf V Is Boolean Then Return If(CBool(V), 1, 0)
        If TypeOf V Is Decimal OrElse TypeOf V Is Single Then Return CDbl(V)
        If TypeOf V Is [Enum] Then Return Convert.ToInt64(V)
        Return V
    End Function

    Private Function RawValue(Rd As SqliteDataReader, I As Integer) As Object
        Try
            If Rd.IsDBNull(I) Then Return DBNull.Value
            Return Rd.GetValue(I)
        Catch ex As Exception
            ' e.g. a DATETIME column holding text that is no date
            Try
                Return Rd.GetString(I)
            Catch ex2 As Exception
                Return DBNull.Value
            End Try
        End Try
    End Function

    ' The .NET type Jet gives a column of the declared type; a computed column (no declared type)
    ' is typed from what it holds: text String, binary Byte(), whole numbers Int32 (Double past
    ' Int32's range), other numbers Double.
    Private Function JetType(Decl As String, Rows As List(Of Object()), Col As Integer) As Type
        Dim W As String = If(Decl, "").Trim().ToUpperInvariant()
        Dim Cut As Integer = W.IndexOfAny(New Char() {"("c, " "c})
        If Cut >= 0 Then W = W.Substring(0, Cut)
        Select Case W
            ' GUID columns come back as String here; the Jet provider gives them as System.Guid.
            Case "TEXT", "VARCHAR", "CHAR", "MEMO", "LONGTEXT", "LONGCHAR", "NOTE", "STRING", "NVARCHAR", "NCHAR", "NTEXT", "GUID" : Return GetType(String)
            Case "INTEGER", "LONG", "INT", "COUNTER", "AUTOINCREMENT" : Return GetType(Integer)
            Case "SMALLINT", "SHORT" : Return GetType(Short)
            Case "BYTE", "TINYINT" : Return GetType(Byte)
            Case "SINGLE", "REAL" : Return GetType(Single)
            Case "DOUBLE", "FLOAT", "NUMBER" : Return GetType(Double)
            Case "CURRENCY", "MONEY", "DECIMAL", "NUMERIC" : Return GetType(Decimal)
            Case "DATETIME", "DATE", "TIME" : Return GetType(Date)
            Case "BIT", "YESNO", "LOGICAL", "BOOLEAN" : Return GetType(Boolean)
            Case "OLEOBJECT", "LONGBINARY", "BINARY", "VARBINARY", "IMAGE", "BLOB", "GENERAL" : Return GetType(Byte())
        End Select
        Dim T As Type = Nothing
        For Each R As Object() In Rows
            Dim V As Object = R(Col)
            If IsDBNull(V) Then Continue For
            If TypeOf V Is String Then Return GetType(String)
            If TypeOf V Is Byte() Then Return GetType(Byte())
            If TypeOf V Is Long AndAlso CLng(V) >= Integer.MinValue AndAlso CLng(V) <= Integer.MaxValue Then
                If T Is Nothing Then T = GetType(Integer)
            Else
                T = GetType(Double)
            End If
        Next
        Return If(T, GetType(Double))
    End Function

    Private Function JetValue(V As Object, T As Type) As Object
        If V Is Nothing OrElse IsDBNull(V) Then Return DBNull.Value
        If V.GetType() Is T Then Return V
        Dim Inv As CultureInfo = CultureInfo.InvariantCulture
        Try
            If T Is GetType(String) Then
                If TypeOf V Is Byte() Then Return Encoding.UTF8.GetString(CType(V, Byte()))
                If TypeOf V Is Double Then Return CDbl(V).ToString("R", Inv)
                If TypeOf V Is Date Then Return CDate(V).ToString("yyyy-MM-dd HH:mm:ss", Inv)
                Return Convert.ToString(V, Inv)
            ElseIf T Is GetType(Byte()) Then
                If TypeOf V Is String Then Return Encoding.UTF8.GetBytes(CStr(V))
                Return DBNull.Value
            ElseIf T Is GetType(Date) Then
                If TypeOf V Is String Then
                    Dim D As Date
                    If Date.TryParse(CStr(V), Inv, DateTimeStyles.None, D) Then Return D
                    Return DBNull.Value
                End If
                Return Date.FromOADate(Convert.ToDouble(V, Inv))
            ElseIf T Is GetType(Boolean) Then
                If TypeOf V Is String Then
                    Dim S As String = CStr(V).Trim().ToLowerInvariant()
                    Dim Num As Double
                    If Double.TryParse(S, NumberStyles.Float, Inv, Num) Then Return Num <> 0
                    Return S = "true" OrElse S = "yes" OrElse S = "on"
                End If
                Return Convert.ToDouble(V, Inv) <> 0
            Else
                If TypeOf V Is String Then
                    Dim Num As Double
                    If Not Double.TryParse(CStr(V), NumberStyles.Float, Inv, Num) Then Return DBNull.Value
                    V = Num
                ElseIf TypeOf V Is Boolean Then
                    V = If(CBool(V), -1, 0)
                ElseIf TypeOf V Is Date Then
                    V = CDate(V).ToOADate()
                End If
                Return Convert.ChangeType(V, T, Inv)
            End If
        Catch ex As Exception
            Return DBNull.Value
        End Try
    End Function

End Module
