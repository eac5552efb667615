Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Ionic.Zip
Imports Newtonsoft.Json
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Text.RegularExpressions

''' <summary>
''' Keeps one shared OLE DB connection and builds on it row editing through RowN4, creation of
''' tables and fields registered in so_tables and so_fields, file storage in lo_file or in
''' password-protected zip archives, and JSON export of pending changes. Each method takes an
''' optional connection that SettaConnessione adopts into _CN, so the first call must supply one.
''' Writes go through SetSQL, which parses each executed statement in SaveSQLInSync and queues its
''' table and gguid in lo_syncbox; deletions also leave a lo_cleanbox tombstone. Most methods catch
''' exceptions, set a code and message in ErrorN and return False or Nothing.
''' </summary>
Public Class CDatabaseNios4
    Public UT As New CUtilityNios4
    ''' <summary>
    ''' Must be assigned from outside before RecoverDownloadFile runs, since that method calls
    ''' NT.DownloadFile when a file is found neither in lo_file nor on disk.
    ''' </summary>
    Public NT As CSyncNios4


    ''' <summary>
    ''' One error record for the whole instance: most methods call ResetError on entry and fill
    ''' ErrorCode and ErrorMessage on failure. RowN4 objects made by GetRowN4, GetRowsN4 and
    ''' NewRowN4 receive this same object, so an error on a row overwrites the database's last error
    ''' and the other way round.
    ''' </summary>
    Public ErrorN As New CUtilityNios4.CErrorN
    Public Enum DatabaseType
        NothingType = -1
        Access = 1
        SQLServer = 2
    End Enum
    ''' <summary>
    ''' Stays NothingType until a connection has been adopted, and also for providers TipoDB does
    ''' not recognise; in that state NDATASQL returns an empty string.
    ''' </summary>
    Public DBType As DatabaseType = DatabaseType.NothingType
    ''' <summary>
    ''' The connection every query uses. It is replaced whenever a method passes a non-Nothing
    ''' connection to SettaConnessione, so giving a different connection to one call switches all
    ''' later calls that omit it.
    ''' </summary>
    Private _CN As OleDbConnection = Nothing

    ''' <summary>
    ''' Folder holding the &lt;gguidrif&gt;.filenios4 archives when files are not kept in the
    ''' database. An empty value or a folder that does not exist makes SaveFile fail with E152PP and
    ''' makes RecoverFile return Nothing.
    ''' </summary>
    Public SaveFileDirectory As String = ""
    ''' <summary>
    ''' Passed by RecoverDownloadFile to SaveFile to choose between the lo_file [file] column and a
    ''' zip archive. When True, RecoverFile treats a missing folder as a plain miss and sets no
    ''' error.
    ''' </summary>
    Public SaveFileInDB As Boolean = True


    ''' <summary>
    ''' Codes stored as integers in so_fields.fieldtype. The values are not contiguous (DateField is
    ''' 18 while NumberInteger is 9), so a member's value cannot be inferred from its place in the
    ''' list. CreateFieldInTable maps each member to a column type and PreparaCampoDaSincronizzatore
    ''' maps it to an SQL literal.
    ''' </summary>
    Public Enum FieldType
        NothingType = -1
        Text = 0
        Note = 1
        Image = 2
        Percentage = 3
        Check = 4
        Currency = 5
        Color = 6
        DateField = 18
        NumberInteger = 9
        NumberDecimal = 10
        Separator = 11
        List = 12
        Email = 14
        Counter = 15
        NumberIntegerBIG = 17
        SubTable = 20
        DocumentState = 21
        Tree = 22
        NOTUSED = 23
        GeographicLocation = 24
        Link = 25
        Phone = 26
        StateList = 27
        File = 28
        Distributor = 29
        Sign = 30
        CheckList = 31
        UsersList = 32
        Button = 33

    End Enum
    ''' <summary>
    ''' Stored as an integer in lo_file.[type]. Only Image lets SaveFile accept an Image object and
    ''' encode it; for other types the disk path expects a Byte array and the database path binds
    ''' the value as given.
    ''' </summary>
    Public Enum FileType
        NothingType = 0
        Image = 1
        File = 2
    End Enum

    ''' <summary>
    ''' Wraps one DataRow together with the table it is written to. The default Value property reads
    ''' and writes columns by name and quietly ignores names the row does not have; Save writes the
    ''' whole row back through SaveDataRow of the owning CDatabaseNios4.
    ''' </summary>
    Public Class RowN4
        Public Tablename As String = ""
        Public ErrorN As New CUtilityNios4.CErrorN
        Public DB As CDatabaseNios4 = Nothing
        ''' <summary>
        ''' Default property, so row("total") reads and assigns a column. The getter returns Nothing
        ''' when there is no row, when the column does not exist, or on an exception with the
        ''' message in ErrorN; a NULL database value comes back as DBNull, not Nothing.
        ''' </summary>
        Default Public Property Value(ByVal FieldName As String) As Object
            Get
                ErrorN.ResetError()
                Try
                    If IsNothing(Riga) Then Return Nothing
                    If Riga.Table.Columns.Contains(FieldName) Then Return Riga(FieldName)
                Catch ex As Exception
                    ErrorN.ErrorMessage = ex.Message
                    Return Nothing
                End Try
                Return Nothing
            End Get
            Set(value As Object)
                ' Assignment to an unknown column is dropped without error. A value the column
                ' cannot hold, such as text into a Double column, raises inside DataRow and is
                ' reported as E3 instead of reaching the caller.
                ErrorN.ResetError()
                Try
                    If IsNothing(Riga) = False Then
                        If Riga.Table.Columns.Contains(FieldName) Then Riga(FieldName) = value
                    End If
                    Return
                Catch ex As Exception
                    ErrorN.ErrorCode = "E3"
                    ErrorN.ErrorMessage = ex.Message
                End Try
            End Set
        End Property
        ''' <summary>
        ''' Filled by GetRowN4, GetRowsN4 and NewRowN4. Rows from one GetRowsN4 call share a single
        ''' DataTable, so they also share its schema and key information.
        ''' </summary>
        Friend Riga As DataRow = Nothing
        ''' <summary>
        ''' Returns False without a table name or connection. SaveDataRow decides from the gguid
        ''' whether an INSERT is needed first, and it changes Riga in place: a new gguid if
        ''' inserted, fresh tid, empty ut, and DBNull text, numbers and booleans replaced by
        ''' defaults.
        ''' </summary>
        Public Function Save(Optional ByVal DBConnection As OleDbConnection = Nothing) As Boolean
            ErrorN.ResetError()
            Try

                ' A connection given here becomes the owner's shared connection; SaveDataRow is
                ' then called with Nothing and reuses it.
                If DB.SettaConnessione(DBConnection) = False Then Return False
                If Tablename = "" Then Return False

                If DB.SaveDataRow(Tablename, Riga, Nothing) = False Then Return False

                Return True
            Catch ex As Exception
                ErrorN.ErrorCode = "E4"
                ErrorN.ErrorMessage = ex.Message
                Return False
            End Try
        End Function
    End Class
    ''' <summary>
    ''' Writes a deletion tombstone to lo_cleanbox with a fresh GUID as its own key, the deleted
    ''' row's gguid in gguidrif, the table name, arc 0 and empty ut and uta. Delete calls it before
    ''' removing the row, so the tombstone exists even if the DELETE then fails. The INSERT passes
    ''' through SetSQL, whose sync step skips lo_cleanbox.
    ''' </summary>
    Public Function AddCleanBox(GGUID As String, tablename As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        If SettaConnessione(DBConnection) = False Then Return False

        Try
            Dim SQL As String = "INSERT INTO lo_cleanbox("

            SQL &= "gguid,"
            SQL &= "tid,"
            SQL &= "arc,"
            SQL &= "ut,"
            SQL &= "uta,"

            SQL &= "tablename,"
            SQL &= "gguidrif,"
            ' Each column name was appended with a trailing comma; Mid keeps all but the last
            ' character and closes the list, so "...tablename,gguidrif," becomes
            ' "...tablename,gguidrif)". The same trim ends the VALUES list below.
            SQL = Mid(SQL, 1, Len(SQL) - 1) & ")"

            SQL = SQL & " VALUES('" & Guid.NewGuid.ToString() & "',"

            ' Concatenated without quotes, so the text of UT.NTID lands in the DOUBLE tid column
            ' as a numeric literal.
            SQL &= UT.NTID & ","

            SQL &= "0,"

            SQL &= "'',"

            SQL &= "'',"
            ' Single quotes are doubled, so a value such as it's becomes the literal 'it''s'.
            SQL &= "'" & Replace(tablename, "'", "''") & "',"
            SQL &= "'" & Replace(GGUID, "'", "''") & "',"
            SQL = Mid(SQL, 1, Len(SQL) - 1) & ")"
            If SetSQL(SQL, DBConnection) = False Then Return False

        Catch ex As Exception
            ErrorN.ErrorCode = "E1"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Deletes every row returned by a SELECT, one at a time through Delete(gguid, table), so each
    ''' row gets its own tombstone and its own sync entry. The first failure stops the loop, and
    ''' rows already removed stay removed.
    ''' </summary>
    Public Function Delete(SQLString As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        If SettaConnessione(DBConnection) = False Then Return False

        Try
            Dim Tab1 As DataTable = GetSQL(SQLString, DBConnection)
            If IsNothing(Tab1) Then Return False
            ' Without a gguid column no row can be tombstoned, so the method reports success
            ' having deleted nothing.
            If Tab1.Columns.Contains("gguid") = False Then Return True
            ' The adapter leaves the table unnamed: the name is the one after FROM in the query.
            If Tab1.TableName = "" Then Tab1.TableName = Regex.Match(SQLString, "\bFROM\s+\[?(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
            ' For "SELECT gguid FROM [orders] WHERE arc=1" the match yields orders. When FROM is
            ' not followed by a word the name stays empty and the method again returns True
            ' without deleting anything.
            If Tab1.TableName = "" Then Return True
            For Each Row1 As DataRow In Tab1.Rows
                ' The value is handed to the three-argument overload, so the call goes into the
                ' single-row Delete rather than back into this one.
                If Delete(Row1("gguid"), Tab1.TableName, DBConnection) = False Then Return False
            Next
        Catch ex As Exception
            ErrorN.ErrorCode = "E1"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Order matters: the lo_cleanbox tombstone is written first and the row is removed only if
    ''' that succeeded. The DELETE goes through SetSQL, so for a table outside the system list
    ''' SaveSQLInSync also queues the gguid in lo_syncbox with typeoperation 1.
    ''' </summary>
    Public Function Delete(GGUID As String, tablename As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        If SettaConnessione(DBConnection) = False Then Return False
        Try
            If AddCleanBox(GGUID, tablename, DBConnection) = False Then Return False
            If SetSQL("DELETE FROM " & tablename & " WHERE gguid='" & Replace(GGUID, "'", "''") & "'") = False Then Return False
        Catch ex As Exception
            ErrorN.ErrorCode = "E1"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Runs SQL and wraps each resulting row in a RowN4 tied to TableName; the name is not checked
    ''' against the query, and Save writes to TableName. Returns Nothing if the query fails and an
    ''' empty list if it returns no rows.
    ''' </summary>
    Public Function GetRowsN4(TableName As String, SQL As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As List(Of RowN4)
        Try
            If SettaConnessione(DBConnection) = False Then Return Nothing

            Dim Tabella As DataTable = GetSQL(SQL)
            If IsNothing(Tabella) Then Return Nothing

            Dim Elenco1 As New List(Of RowN4)
            For Each Riga1 As DataRow In Tabella.Rows
                Dim Row As New RowN4
                Row.ErrorN = Me.ErrorN
                Row.DB = Me
                Row.Riga = Riga1
                ' utc and tidc are set only in memory and only when the columns exist, which
                ' tables from CreateTable have and CheckDatabase's system tables lack. SaveDataRow
                ' excludes both from its UPDATE, so they reach the database only through the stub
                ' INSERT of a new row.
                If Row.Riga.Table.Columns.Contains("utc") Then Row.Riga("utc") = ""
                If Row.Riga.Table.Columns.Contains("tidc") Then Row.Riga("tidc") = UT.NTID()
                Row.Tablename = TableName
                Elenco1.Add(Row)
            Next
            Return Elenco1
        Catch ex As Exception
            ErrorN.ErrorCode = "E1B"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Loads a single row by gguid, taking the first when several match. Nothing means either no
    ''' match or a failed query; after a failed query ErrorN holds E11 from GetSQL, after a plain
    ''' miss it is left as GetSQL reset it.
    ''' </summary>
    Public Function GetRowN4(TableName As String, GGUID As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As RowN4
        Try
            If SettaConnessione(DBConnection) = False Then Return Nothing

            Dim Tabella As DataTable = GetSQL("SELECT * FROM " & TableName & " WHERE gguid='" & Replace(GGUID, "'", "''") & "'")
            If IsNothing(Tabella) Then Return Nothing
            If Tabella.Rows.Count = 0 Then Return Nothing

            Dim Row As New RowN4
            Row.ErrorN = Me.ErrorN
            Row.DB = Me
            Row.Riga = Tabella.Rows.Item(0)
            If Row.Riga.Table.Columns.Contains("utc") Then Row.Riga("utc") = ""
            If Row.Riga.Table.Columns.Contains("tidc") Then Row.Riga("tidc") = UT.NTID()
            Row.Tablename = TableName

            Return Row
        Catch ex As Exception
            ErrorN.ErrorCode = "E1"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds an unsaved row: an empty query supplies the column schema and EmptyDataRow adds one
    ''' row of defaults. The row reaches the database only through Save, and its six-character gguid
    ''' is what makes SaveDataRow insert it first.
    ''' </summary>
    Public Function NewRowN4(TableName As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As RowN4
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return Nothing

            ' The filter on 'X' only serves to fetch columns and key information without data; a
            ' real row with that gguid would just sit unused in the table beside the new one.
            Dim Tabella As DataTable = GetSQL("SELECT * FROM " & TableName & " WHERE gguid='X'")
            If IsNothing(Tabella) Then Return Nothing

            Dim Row As New RowN4
            Row.ErrorN = Me.ErrorN
            Row.DB = Me
            Row.Riga = EmptyDataRow(Tabella, DBConnection)
            If Row.Riga.Table.Columns.Contains("utc") Then Row.Riga("utc") = ""
            If Row.Riga.Table.Columns.Contains("tidc") Then Row.Riga("tidc") = UT.NTID()
            Row.Tablename = TableName


            Return Row
        Catch ex As Exception
            ErrorN.ErrorCode = "E1"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Default per CLR column type. gguid receives the first six characters of a new GUID with
    ''' hyphens removed, e.g. 3f2a9c1e-7b40-... gives 3f2a9c; that six-character length is what
    ''' SaveDataRow reads as not stored yet. A column named NN starts True, dates and byte arrays
    ''' start DBNull, and types not listed fall through to Nothing.
    ''' </summary>
    Public Function DefaultValueDataColumn(Column As DataColumn) As Object
        Select Case Column.DataType.ToString
            Case "System.String" : If Column.ColumnName = "gguid" Then Return Mid(Replace(Guid.NewGuid.ToString(), "-", ""), 1, 6) Else Return ""
            Case "System.Double", "System.Int32", "System.Single" : Return 0
            Case "System.Boolean" : If Column.ColumnName = "NN" Then Return True Else Return False
            Case "System.DateTime" : Return System.DBNull.Value
            Case "System.Byte[]" : Return System.DBNull.Value
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Creates a row from the table's schema, fills every column from DefaultValueDataColumn and
    ''' appends it to Table.Rows, so it is in Added state and belongs to the table SaveDataRow
    ''' iterates. Returns Nothing with E2 if a default does not fit a column.
    ''' </summary>
    Public Function EmptyDataRow(Table As DataTable, Optional ByVal DBConnection As OleDbConnection = Nothing) As DataRow
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return Nothing

            Dim Row As DataRow = Table.NewRow()
            For Each Col As DataColumn In Table.Columns
                Row(Col.ColumnName) = DefaultValueDataColumn(Col)
            Next
            Table.Rows.Add(Row)
            Return Row
        Catch ex As Exception
            ErrorN.ErrorCode = "E2"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes one DataRow to TableName. A row whose gguid is empty or six characters long is first
    ''' inserted as a stub under a new full GUID; then tid and ut are refreshed and every column
    ''' except gguid, NN, CC, utc, tidc and byte arrays is sent in one or more UPDATE statements.
    ''' Each statement runs through SetSQL, so it is also queued for sync.
    ''' </summary>
    Public Function SaveDataRow(TableName As String, Row As DataRow, Optional ByVal DBConnection As OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return False

            Dim Tabella As DataTable = Row.Table
            ' A row from NewRowN4 carries a six-character gguid such as 3f2a9c and is inserted
            ' here; a loaded row with a 36-character GUID goes straight to the UPDATE.
            If Row("gguid") = "" Or Len(Row("gguid")) = 6 Then
                Dim Rgguid As String = Guid.NewGuid.ToString()
                ' The stub sets only gguid, utc and tidc; every other column keeps its table
                ' default until the UPDATE below fills it. The new GUID is copied back into the
                ' row so the caller sees the stored key.
                If SetSQL("INSERT INTO " & TableName & "(gguid,utc,tidc) VALUES ('" & Rgguid & "',''," & UT.NTID & ")") = False Then Return False
                Row("gguid") = Rgguid
            End If
            ' tid is replaced with UT.NTID on every save and ut is cleared; both changes land in
            ' the caller's row as well as in the database.
            Row("tid") = UT.NTID()
            Row("ut") = ""
            Dim SQL As String = "UPDATE " & TableName & " SET "
            ' True while assignments are waiting to be sent, despite the name; it keeps an empty
            ' "UPDATE t SET" from being executed.
            Dim NoUpdate As Boolean = False
            For Each Col As DataColumn In Tabella.Columns
                Select Case Col.ColumnName
                    ' These columns are never rewritten by an update. Byte-array columns fall into
                    ' the empty System.Byte[] case below and are left as they are, and types such
                    ' as Decimal or Int16 match no case and are skipped too.
                    Case "gguid", "NN", "CC", "utc", "tidc"
                    Case Else
                        Select Case Col.DataType.ToString
                            Case "System.String"
                                ' A DBNull is replaced in the DataRow itself, so after saving the
                                ' caller's row holds "" there. Quotes are doubled and the name is
                                ' bracketed, so a column called param or a value like it's stays
                                ' valid.
                                If IsDBNull(Row(Col.ColumnName)) Then Row(Col.ColumnName) = ""
                                SQL &= " [" & Col.ColumnName & "]='" & Replace(Row(Col.ColumnName), "'", "''") & "',"
                                NoUpdate = True
                            Case "System.Double", "System.Int32", "System.Single"
                                If IsDBNull(Row(Col.ColumnName)) Then Row(Col.ColumnName) = 0
                                ' ToString follows the current culture, so a decimal comma is
                                ' turned into a dot: 12,5 under an Italian culture becomes 12.5 in
                                ' the SQL.
                                SQL &= " [" & Col.ColumnName & "]=" & (Replace(Row(Col.ColumnName).ToString, ",", ".") & ",")
                                NoUpdate = True
                            Case "System.Boolean"
                                If IsDBNull(Row(Col.ColumnName)) Then Row(Col.ColumnName) = False
                                SQL &= " [" & Col.ColumnName & "]=" & UT.CONVBO(Row(Col.ColumnName)) & ","
                                NoUpdate = True
                            Case "System.DateTime"
                                If IsDBNull(Row(Col.ColumnName)) = False Then
                                    ' Non-null dates go through NDATASQL, whose format depends on
                                    ' DBType; DBNull is written as NULL rather than being replaced
                                    ' in the row.
                                    SQL &= " [" & Col.ColumnName & "]=" & NDATASQL(Row(Col.ColumnName)) & ","
                                Else
                                    SQL &= " [" & Col.ColumnName & "]=" & "NULL" & ","
                                End If
                                NoUpdate = True
                            Case "System.Byte[]"
                        End Select
                        ' Once the statement passes 1000 characters it is flushed as its own
                        ' UPDATE and a new one is started. With "UPDATE orders SET " (18
                        ' characters) and set items of about 60 characters, the first 17 columns
                        ' go out together (18 + 17 × 60 = 1038) and the rest follow in later
                        ' statements.
                        If Len(SQL) > 1000 And NoUpdate Then
                            ' Mid drops the trailing comma of the last assignment before the WHERE
                            ' clause is appended.
                            SQL = Mid(SQL, 1, Len(SQL) - 1) & " WHERE gguid='" & Row("gguid") & "'"
                            If SetSQL(SQL) = False Then Return False
                            SQL = "UPDATE " & TableName & " SET "
                            NoUpdate = False
                        End If
                End Select
            Next
            ' Final flush. If every column was excluded nothing more is sent, a stub INSERT made
            ' above stays, and True is returned.
            If NoUpdate Then
                SQL = Mid(SQL, 1, Len(SQL) - 1) & " WHERE gguid='" & Row("gguid") & "'"
                If SetSQL(SQL) = False Then Return False
            End If
            Return True
        Catch ex As Exception
            ErrorN.ErrorCode = "E5"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Setting the property adopts the connection through SettaConnessione; assigning Nothing keeps
    ''' the current one.
    ''' </summary>
    Public Property DBConnection As OleDbConnection
        Get
            Return _CN
        End Get
        Set(value As OleDbConnection)
            SettaConnessione(value)
        End Set
    End Property
    ''' <summary>
    ''' Classifies by provider string: Jet 4.0 or any ACE provider means Access, an empty provider
    ''' means SQLServer, anything else leaves NothingType.
    ''' </summary>
    Private Sub TipoDB()
        DBType = DatabaseType.NothingType
        If _CN.Provider = "Microsoft.Jet.OLEDB.4.0" Or _CN.Provider.StartsWith("Microsoft.ACE.OLEDB") Then DBType = DatabaseType.Access
        If _CN.Provider = "" Then DBType = DatabaseType.SQLServer
    End Sub

    ''' <summary>
    ''' Creates each missing system table: lo_settings, lo_cleanbox, lo_syncbox, lo_cleanfile,
    ''' lo_file, so_tables, so_fields and so_users. Existing tables are left untouched, columns
    ''' included. Every table except lo_syncbox gets a gguid primary key and an index on gguid; the
    ''' first failing statement stops the method with False and later tables are not created.
    ''' </summary>
    Public Function CheckDatabase(Optional ByVal DBConnection As OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return False

            If ExistsTable("lo_settings") = False Then

                Dim SQL As String = "CREATE TABLE lo_settings(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0"
                SQL &= ",[param] TEXT NOT NULL DEFAULT ''"
                SQL &= ",ut VARCHAR(255) NOT NULL DEFAULT ''"
                SQL &= ")"
                ' CREATE statements also pass through SaveSQLInSync, but contain no insert, update
                ' or delete keyword, so nothing is queued.
                If SetSQL(SQL) = False Then Return False
                If CreateIndex("nindex_lo_settings", "lo_settings", "gguid") = False Then Return False

            End If
            If ExistsTable("lo_cleanbox") = False Then
                Dim SQL As String = "CREATE TABLE lo_cleanbox(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0"
                SQL &= ",uta VARCHAR(255) NOT NULL DEFAULT ''"
                SQL &= ",ut VARCHAR(255) NOT NULL DEFAULT ''"
                SQL &= ",arc INTEGER NOT NULL DEFAULT 0"
                SQL &= ",tablename TEXT NOT NULL DEFAULT ''"

                SQL &= ",gguidrif CHAR(40) NOT NULL DEFAULT ''"
                SQL &= ")"
                If SetSQL(SQL) = False Then Return False
                If CreateIndex("nindex_lo_cleanbox", "lo_cleanbox", "gguid") = False Then Return False
            End If


            If ExistsTable("lo_syncbox") = False Then
                ' lo_syncbox has no key, so the same table and gguid can be queued many times; the
                ' Extract methods collapse duplicates with GROUP BY.
                Dim SQL As String = "CREATE TABLE lo_syncbox(tablename TEXT NOT NULL DEFAULT ''"
                SQL &= ",gguid TEXT NOT NULL DEFAULT ''"
                SQL &= ", typeoperation INTEGER NOT NULL DEFAULT 0"
                SQL &= ")"
                If SetSQL(SQL) = False Then Return False

            End If

            If ExistsTable("lo_cleanfile") = False Then
                Dim SQL As String = "CREATE TABLE lo_cleanfile(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0"
                SQL &= ",uta VARCHAR(255) NOT NULL DEFAULT ''"
                SQL &= ",ut VARCHAR(255) NOT NULL DEFAULT ''"
                SQL &= ",arc INTEGER NOT NULL DEFAULT 0"
                SQL &= ",tablename TEXT NOT NULL DEFAULT ''"

                SQL &= ",gguidrif CHAR(40) NOT NULL DEFAULT ''"
                SQL &= ",type INTEGER NOT NULL DEFAULT 0"
                SQL &= ")"
                If SetSQL(SQL) = False Then Return False
                If CreateIndex("nindex_lo_cleanfile", "lo_cleanfile", "gguid") = False Then Return False
            End If
            If ExistsTable("lo_file") = False Then
                Dim SQL As String = "CREATE TABLE lo_file(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0"
                SQL &= ",uta VARCHAR(255) NOT NULL DEFAULT ''"
                SQL &= ",ut VARCHAR(255) NOT NULL DEFAULT ''"
                SQL &= ",arc INTEGER NOT NULL DEFAULT 0"
                SQL &= ",tablename TEXT NOT NULL DEFAULT ''"
                SQL &= ",gguidrif CHAR(40) NOT NULL DEFAULT ''"
                SQL &= ",[type] INTEGER NOT NULL DEFAULT 0"
                ' OLEOBJECT column that holds the bytes when SaveFile stores in the database; it
                ' stays NULL for files kept in zip archives.
                SQL &= ",[file] OLEOBJECT"
                SQL &= ",filename TEXT NOT NULL DEFAULT ''"
                SQL &= ")"
                If SetSQL(SQL) = False Then Return False
                If CreateIndex("nindex_lo_file", "lo_file", "gguid") = False Then Return False
            End If
            If ExistsTable("so_tables") = False Then
                Dim SQL As String = "CREATE TABLE so_tables (gguid VARCHAR(40) Not NULL Default '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0"
                SQL &= ",eli INTEGER NOT NULL DEFAULT 0"
                SQL &= ",arc INTEGER NOT NULL DEFAULT 0"
                SQL &= ",ut VARCHAR(255) NOT NULL DEFAULT ''"

                SQL &= " , displayable DOUBLE NOT NULL DEFAULT 0"
                SQL &= ",eliminable DOUBLE NOT NULL DEFAULT 0"
                SQL &= ",editable DOUBLE NOT NULL DEFAULT 0"

                SQL &= " , tablename TEXT NOT NULL DEFAULT ''"
                SQL &= ",syncyes DOUBLE NOT NULL DEFAULT 0"
                SQL &= ",syncsel DOUBLE NOT NULL DEFAULT 0"

                SQL &= ",[param] TEXT NOT NULL DEFAULT ''" 'PARAMETRI
                SQL &= ",expressions TEXT NOT NULL DEFAULT ''"
                SQL &= ",tablelabel TEXT NOT NULL DEFAULT ''"
                SQL &= ",newlabel TEXT NOT NULL DEFAULT ''"
                SQL &= ", ind INTEGER NOT NULL DEFAULT 0"
                SQL &= ",lgroup TEXT NOT NULL DEFAULT ''"
                SQL &= ")"
                If SetSQL(SQL) = False Then Return False
                If CreateIndex("nindex_so_tables", "so_tables", "gguid") = False Then Return False
            End If

            If ExistsTable("so_fields") = False Then
                Dim SQL As String = "CREATE TABLE so_fields(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0"

                SQL &= ",eli INTEGER NOT NULL DEFAULT 0"
                SQL &= ",arc INTEGER NOT NULL DEFAULT 0"
                SQL &= ",ut VARCHAR(255) NOT NULL DEFAULT ''"

                SQL &= " , displayable DOUBLE NOT NULL DEFAULT 0"
                SQL &= ",eliminable DOUBLE NOT NULL DEFAULT 0"
                SQL &= ",editable DOUBLE NOT NULL DEFAULT 0"
                SQL &= " , tablename TEXT NOT NULL DEFAULT ''"

                SQL &= ", fieldname TEXT NOT NULL DEFAULT ''"
                SQL &= ", fieldlabel TEXT NOT NULL DEFAULT ''"
                SQL &= ", fieldtype INTEGER NOT NULL DEFAULT 0"
                SQL &= ", viewcolumn INTEGER NOT NULL DEFAULT 0"
                SQL &= ", columnwidth DOUBLE NOT NULL DEFAULT 0"
                SQL &= ", obligatory INTEGER NOT NULL DEFAULT 0"

                SQL &= ", [param] TEXT NOT NULL DEFAULT ''" 'Parametri
                SQL &= ", ofsystem INTEGER NOT NULL DEFAULT 0"
                SQL &= ", expression TEXT NOT NULL DEFAULT ''"
                SQL &= ", style TEXT NOT NULL DEFAULT ''"
                SQL &= ", panel TEXT NOT NULL DEFAULT ''"
                SQL &= ", panelindex INTEGER NOT NULL DEFAULT 0"
                SQL &= ", fieldlabel2 TEXT NOT NULL DEFAULT ''"
                SQL &= ", ind INTEGER NOT NULL DEFAULT 0"
                SQL &= ", columnindex INTEGER NOT NULL DEFAULT 0"

                SQL &= ")"
                If SetSQL(SQL) = False Then Return False
                If CreateIndex("nindex_so_fields", "so_fields", "gguid") = False Then Return False
            End If
            If ExistsTable("so_users") = False Then
                Dim SQL As String = "CREATE TABLE so_users(gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0"

                SQL &= ",eli INTEGER NOT NULL DEFAULT 0"
                SQL &= ",arc INTEGER NOT NULL DEFAULT 0"
                SQL &= ",ut VARCHAR(255) NOT NULL DEFAULT ''"

                SQL &= " , [username] TEXT NOT NULL DEFAULT ''"
                SQL &= ", [password_hash] TEXT NOT NULL DEFAULT ''"
                SQL &= ", [param] TEXT NOT NULL DEFAULT ''"

                SQL &= ", categories DOUBLE NOT NULL DEFAULT 0"
                SQL &= ",[admin] INTEGER NOT NULL DEFAULT 0"
                SQL &= ",id INTEGER NOT NULL DEFAULT 0"

                SQL &= ", ind INTEGER NOT NULL DEFAULT 0"

                SQL &= ")"
                If SetSQL(SQL) = False Then Return False
                If CreateIndex("nindex_so_users", "so_users", "gguid") = False Then Return False
            End If

        Catch ex As Exception
            ErrorN.ErrorCode = "E6"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Adopts a given connection into _CN and reclassifies it with TipoDB; with Nothing it keeps
    ''' the stored one. It fails only when neither exists, setting only the message (the database
    ''' connection is missing) and leaving ErrorCode as it was.
    ''' </summary>
    Private Function SettaConnessione(DBConnection As OleDbConnection) As Boolean
        If IsNothing(DBConnection) And IsNothing(_CN) Then
            ErrorN.ErrorMessage = "Manca la connessione al database"
            Return False
        End If

        If IsNothing(DBConnection) = False Then
            _CN = DBConnection
            TipoDB()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Parses a statement that has just run to find its table and gguid and queues them through
    ''' SaveInSynBox: typeoperation 0 for INSERT and UPDATE, 1 for DELETE. Only the exact upper-case
    ''' keywords are lowered first, so a mixed-case Update is not recognised. Statements on the
    ''' system tables are not queued, and any exception is swallowed without touching ErrorN.
    ''' </summary>
    Public Sub SaveSQLInSync(StringaSQL As String)
        Try
            StringaSQL = Replace(StringaSQL, "GGUID", "gguid")
            StringaSQL = Replace(StringaSQL, "UPDATE", "update")
            StringaSQL = Replace(StringaSQL, "DELETE", "delete")
            StringaSQL = Replace(StringaSQL, "INSERT INTO", "insert into")
            StringaSQL = Replace(StringaSQL, "VALUES", "values")
            Dim Tablename As String = ""
            Dim GGUID As String = ""
            Dim [Type] As Integer = -1

            Dim CheckApice As Boolean = False

            If InStr(StringaSQL, "insert into") > 0 Then
                [Type] = 0
                ' The table is the first non-empty space-separated token after "into", cut at any
                ' "(", so "insert into orders(gguid,tid)" and "insert into orders (gguid,tid)"
                ' both give orders.
                For Each Stringa1 In Split(StringaSQL, " ")
                    If CheckApice And Stringa1 <> "" Then
                        Tablename = Trim(Split(Stringa1, "(")(0))
                        Exit For
                    End If
                    If Stringa1 = "into" Then
                        CheckApice = True
                    End If
                Next

                If Tablename <> "" Then
                    Dim Campi1 As String = ""
                    Dim Valori1 As String = ""
                    Dim Controllo As Boolean = False
                    Dim Controllo2 As Boolean = False
                    ' Characters inside the first pair of parentheses form the column list and
                    ' those inside the next pair form the values. For "insert into
                    ' orders(gguid,tid) values ('ab12',7)" this gives gguid,tid and 'ab12',7.
                    For Each Car In StringaSQL
                        If Car = "(" Then
                            If Campi1 = "" Then
                                Controllo = True
                            Else
                                Controllo2 = True
                            End If
                        End If
                        If Car = ")" Then
                            Controllo = False
                            Controllo2 = False
                        End If
                        If Controllo And Car <> "(" And Car <> ")" Then Campi1 &= Car
                        If Controllo2 And Car <> "(" And Car <> ")" Then Valori1 &= Car

                    Next
                    ' The gguid's position among the columns picks the matching value, whose
                    ' quotes are removed: position 0 above gives ab12. A statement without a gguid
                    ' column leaves GGUID empty, so nothing is queued.
                    Dim PosGGUID As Integer = -1
                    If Campi1 <> "" And Valori1 <> "" Then
                        Dim Elenco1 As String() = Split(Campi1, ",")
                        For C = 0 To Elenco1.Count - 1
                            If LCase(Elenco1(C)) = "gguid" Then
                                PosGGUID = C
                                Exit For
                            End If
                        Next
                        If PosGGUID <> -1 Then
                            Elenco1 = Split(Valori1, ",")
                            GGUID = Replace(Elenco1(PosGGUID), "'", "")
                        End If
                    End If

                End If
            ElseIf InStr(StringaSQL, "update") > 0 Then
                [Type] = 0
                ' For an update the table is the first non-empty token after the word update.
                For Each Stringa1 In Split(StringaSQL, " ")
                    If CheckApice And Stringa1 <> "" Then
                        Tablename = Stringa1
                        Exit For
                    End If
                    If Stringa1 = "update" Then
                        CheckApice = True
                    End If
                Next
                If Tablename <> "" Then
                    ' Finds gguid='value' with optional brackets and spaces, the value made of
                    ' letters, digits and hyphens, searching from the fourth character. For
                    ' "update orders SET a=1 WHERE gguid='ab12'" the text after = with quotes
                    ' stripped gives ab12.
                    Dim RegexGGUID = New Regex("\b\[?gguid\]?\s*=\s*['""""""]([a-zA-Z0-9\-]+)['""""]")
                    Dim MatchGGUID As Match = RegexGGUID.Match(StringaSQL, startat:=3)
                    If MatchGGUID.Success Then
                        GGUID = (Replace(Split(MatchGGUID.Value, "=")(1), "'", ""))
                    End If


                End If
            ElseIf InStr(StringaSQL, "delete") > 0 Then
                [Type] = 1
                ' The table is the first non-empty token after "from", compared without case, so
                ' "delete FROM orders WHERE gguid='ab12'" gives orders, and the same regex gives
                ' ab12.
                For Each Stringa1 In Split(StringaSQL, " ")
                    If CheckApice And Stringa1 <> "" Then
                        Tablename = Stringa1
                        Exit For
                    End If
                    If LCase(Stringa1) = "from" Then
                        CheckApice = True
                    End If
                Next
                If Tablename <> "" Then
                    Dim RegexGGUID = New Regex("\b\[?gguid\]?\s*=\s*['""""""]([a-zA-Z0-9\-]+)['""""]")
                    Dim MatchGGUID As Match = RegexGGUID.Match(StringaSQL, startat:=3)
                    If MatchGGUID.Success Then
                        GGUID = (Replace(Split(MatchGGUID.Value, "=")(1), "'", ""))
                    End If

                End If

            End If
            ' Statements on these eight tables are never queued here; names are compared exactly,
            ' so only these lower-case spellings are excluded.
            Dim Check As Boolean = True
            If Tablename = "lo_file" Then Check = False
            If Tablename = "lo_syncbox" Then Check = False
            If Tablename = "lo_cleanbox" Then Check = False
            If Tablename = "lo_cleanfile" Then Check = False
            If Tablename = "lo_settings" Then Check = False
            If Tablename = "so_tables" Then Check = False
            If Tablename = "so_fields" Then Check = False
            If Tablename = "so_users" Then Check = False

            If Check Then SaveInSynBox(Tablename, GGUID, [Type])
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Inserts one queue row with its own command rather than SetSQL, so the insert is not parsed
    ''' again and cannot recurse. An empty table or gguid is ignored, and any failure is swallowed,
    ''' leaving ErrorN unchanged.
    ''' </summary>
    Public Sub SaveInSynBox(Tablename As String, GGUID As String, Type As Integer)
        Try

            If Tablename = "" Or GGUID = "" Then Exit Sub
            Dim SQL As String = "INSERT INTO lo_syncbox(tablename,gguid,typeoperation)" & " VALUES " _
            & "('" & Replace(Tablename, "'", "''") & "','" & Replace(GGUID, "'", "''") & "'," & Type.ToString() & ")"
            Dim Comando As OleDbCommand = _CN.CreateCommand()
            Comando.CommandText = SQL
            Comando.ExecuteNonQuery()
            Comando.Dispose()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Executes a non-query on the shared connection and, only after it succeeded, hands the text
    ''' to SaveSQLInSync unless SkipSync is True. When UT.LogCreation is set the statement is first
    ''' passed to UT.AddListLog. Errors give E7 and False.
    ''' </summary>
    Public Function SetSQL(SQLString As String, Optional ByVal DBConnection As OleDbConnection = Nothing, Optional ByVal SkipSync As Boolean = False) As Boolean
        ErrorN.ResetError()
        Try
            If SettaConnessione(DBConnection) = False Then Return False
            If UT.LogCreation Then UT.AddListLog("SETSQL - " & SQLString, 1)

            Dim Comando As OleDbCommand = _CN.CreateCommand()
            Comando.CommandText = SQLString
            Comando.ExecuteNonQuery()
            Comando.Dispose()
            If SkipSync = False Then SaveSQLInSync(SQLString)
            Return True
        Catch ex As Exception
            ErrorN.ErrorCode = "E7"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks for the file locally through RecoverFile and, when that yields Nothing, asks
    ''' NT.DownloadFile for it and stores the result with SaveFile according to SaveFileInDB, under
    ''' the given FileName and FileType.
    ''' </summary>
    Public Function RecoverDownloadFile(TableName As String, GGUIDRif As String, FileName As String, FileType As FileType, Optional ByVal DBConnection As OleDbConnection = Nothing) As Byte()
        ErrorN.ResetError()
        If SettaConnessione(DBConnection) = False Then Return Nothing

        Dim RF As Byte() = RecoverFile(TableName, GGUIDRif, DBConnection)
        If IsNothing(RF) Then
            Dim TmpByte As Byte() = NT.DownloadFile(TableName, GGUIDRif, False, "")
            ' Nothing is returned here only when the download gave Nothing and ErrorN holds a code
            ' other than E000 or empty. Nothing without such a code falls through: SaveFile
            ' returns True for a Nothing file and Nothing is returned below anyway.
            If IsNothing(TmpByte) And ErrorN.ErrorCode <> "E000" And ErrorN.ErrorCode <> "" Then
                Return Nothing
            End If

            If SaveFile(FileType, TmpByte, TableName, GGUIDRif, FileName, SaveFileInDB, Nothing) = False Then
                Return Nothing
            End If
            Return TmpByte
        End If
        Return RF
    End Function

    ''' <summary>
    ''' Searches first the lo_file rows for this gguidrif and table name, returning the first
    ''' non-null [file] value, then the archive
    ''' &lt;SaveFileDirectory&gt;\&lt;gguidrif&gt;.filenios4. Surrounding spaces are trimmed from
    ''' gguidrif. Nothing with no error set means the file exists in neither place.
    ''' </summary>
    Public Function RecoverFile(TableName As String, GGUIDRif As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As Byte()
        ErrorN.ResetError()
        If SettaConnessione(DBConnection) = False Then Return Nothing

        Dim TmpGGUID As String = Trim(GGUIDRif)
        Try
            'Prima verifica che l'oggetto non sia gia' nella tabella lo_file
            Dim Tab1 As DataTable = GetSQL("SELECT [file] FROM lo_file WHERE gguidrif='" & Replace(TmpGGUID, "'", "''") & "' and tablename='" & Replace(TableName, "'", "''") & "'")
            For Each R1 As DataRow In Tab1.Rows
                If R1.RowState = DataRowState.Deleted Then Continue For
                If IsDBNull(R1.Item("file")) = False Then
                    Return R1.Item("file")
                End If
            Next

            ' When files are kept in the database a missing folder is just a miss; only with
            ' SaveFileInDB False does it count as error E152PP.
            If SaveFileDirectory = "" Then
                If SaveFileInDB = False Then
                    ErrorN.ErrorCode = "E152PP"
                    ErrorN.ErrorMessage = "The file save location could not be found"
                End If
                Return Nothing
            End If
            If Directory.Exists(SaveFileDirectory) = False Then
                If SaveFileInDB = False Then
                    ErrorN.ErrorCode = "E152PP"
                    ErrorN.ErrorMessage = "The file save location could not be found"
                End If
                Return Nothing
            End If

            ' The archive name uses only gguidrif, so the table name plays no part on disk.
            If File.Exists(SaveFileDirectory & "\" & TmpGGUID & ".filenios4") Then
                ' Reads the password-protected archive written by SaveFile and extracts its first
                ' entry into memory; SaveFile puts exactly one entry, named after gguidrif, in
                ' each archive.
                Using zip = ZipFile.Read(SaveFileDirectory & "\" & TmpGGUID & ".filenios4")
                    zip.Password = "ZIP_PASSWORD_PLACEHOLDER" ' Imposta la password
                    Dim Stream1 As MemoryStream = New MemoryStream()
                    Dim Entry0 As ZipEntry = zip.Entries(0)
                    Entry0.Extract(Stream1)
                    Return Stream1.ToArray()
                End Using
            End If
            Return Nothing
        Catch ex As Exception
            ErrorN.ErrorCode = "E8"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Picks the format to encode an Image with. A known raw format (JPEG, GIF, TIFF, PNG, BMP) is
    ''' kept; an in-memory bitmap such as one made with New Bitmap becomes PNG when it is 32bpp
    ''' ARGB, which keeps the alpha channel, and JPEG otherwise; any other format, Icon for
    ''' instance, becomes JPEG.
    ''' </summary>
    Private Function TipoImmagine(Immagine As Image) As System.Drawing.Imaging.ImageFormat
        If System.Drawing.Imaging.ImageFormat.Jpeg.Equals(Immagine.RawFormat) Then Return System.Drawing.Imaging.ImageFormat.Jpeg
        If System.Drawing.Imaging.ImageFormat.Gif.Equals(Immagine.RawFormat) Then Return System.Drawing.Imaging.ImageFormat.Gif
        If System.Drawing.Imaging.ImageFormat.Tiff.Equals(Immagine.RawFormat) Then Return System.Drawing.Imaging.ImageFormat.Tiff
        If System.Drawing.Imaging.ImageFormat.Png.Equals(Immagine.RawFormat) Then Return System.Drawing.Imaging.ImageFormat.Png
        If System.Drawing.Imaging.ImageFormat.Bmp.Equals(Immagine.RawFormat) Then Return System.Drawing.Imaging.ImageFormat.Bmp

        If System.Drawing.Imaging.ImageFormat.MemoryBmp.Equals(Immagine.RawFormat) Then
            If Immagine.PixelFormat = PixelFormat.Format32bppArgb Then Return System.Drawing.Imaging.ImageFormat.Png Else Return System.Drawing.Imaging.ImageFormat.Jpeg
        Else
            Return System.Drawing.Imaging.ImageFormat.Jpeg
        End If
    End Function
    ''' <summary>
    ''' Stores a file for gguidrif: all lo_file rows with that gguidrif are deleted whatever their
    ''' table, a metadata row with a new GUID, UT.NTID tid, table name, type and file name is
    ''' inserted, and the bytes are then written by the other overload. A Nothing file returns True
    ''' with nothing changed.
    ''' </summary>
    Public Function SaveFile(Type As FileType, File As Object, tablename As String, gguidrif As String, FileName As String, SaveInDB As Boolean, Optional ByVal DBConnection As OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return False

            If IsNothing(File) Then Return True
            If SetSQL("DELETE FROM lo_file WHERE gguidrif='" & Replace(gguidrif, "'", "''") & "'") = False Then Return False
            Dim Rgguid As String = Guid.NewGuid.ToString()
            Dim SQL As String = "INSERT INTO lo_file("

            SQL &= "gguid,"
            SQL &= "tid,"
            SQL &= "arc,"
            SQL &= "ut,"
            SQL &= "uta,"

            SQL &= "tablename,"
            SQL &= "gguidrif,"
            SQL &= "[type],"
            SQL &= "filename,"
            SQL = Mid(SQL, 1, Len(SQL) - 1) & ")"

            SQL = SQL & " VALUES('" & Rgguid & "',"

            SQL &= UT.NTID & ","
            SQL &= "0,"
            SQL &= "'',"
            SQL &= "'',"
            SQL &= "'" & Replace(tablename, "'", "''") & "',"
            SQL &= "'" & Replace(gguidrif, "'", "''") & "',"
            SQL &= CInt(Type) & ","
            SQL &= "'" & UT.CONVAP(FileName) & "',"
            SQL = Mid(SQL, 1, Len(SQL) - 1) & ")"
            If SetSQL(SQL) = False Then Return False
            ' @f is bound as a parameter by the overload when saving in the database. When
            ' SaveInDB is False the UPDATE is never executed and [file] stays NULL, which makes
            ' RecoverFile skip the row and read the archive.
            If SaveFile("UPDATE lo_file SET [file]=@f WHERE gguid='" & Rgguid & "'", Type, File, tablename, gguidrif, SaveInDB, DBConnection) = False Then Return False

            Return True
        Catch ex As Exception
            ErrorN.ErrorCode = "E9"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the bytes. In database mode the given statement runs with one parameter holding them;
    ''' in file mode SQLString and tablename are not used and the bytes go into a single-entry zip
    ''' archive named &lt;gguidrif&gt;.filenios4 in SaveFileDirectory, replacing any earlier
    ''' archive.
    ''' </summary>
    Public Function SaveFile(SQLString As String, Type As FileType, File As Object, tablename As String, gguidrif As String, SaveInDB As Boolean, Optional ByVal DBConnection As OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return False

            If SaveInDB Then


                If Type = FileType.Image Then
                    ' With an empty provider (DBType SQLServer) the named @f is replaced by ?, the
                    ' positional marker of OLE DB commands; for Access the name is kept, and OLE
                    ' DB binds the single parameter by position either way.
                    If DBType = DatabaseType.SQLServer Then SQLString = Replace(SQLString, "@f", "?")
                    Dim CMD As New OleDbCommand(SQLString, _CN)
                    Dim [BYTE] As Byte() = Nothing
                    ' A Byte array is stored as given; any other value is treated as an Image and
                    ' encoded in the format TipoImmagine chooses.
                    If TypeOf File Is Byte() Then
                        [BYTE] = File
                    Else
                        Dim SAVE As New MemoryStream()
                        Dim Immagine As Image = File
                        Immagine.Save(SAVE, TipoImmagine(Immagine))
                        [BYTE] = SAVE.ToArray()
                    End If
                    Dim paramFoto As OleDbParameter = New OleDbParameter("@f", SqlDbType.Image)
                    paramFoto.Value = [BYTE]
                    CMD.Parameters.Add(paramFoto)
                    CMD.ExecuteNonQuery() ' Execute the INSERT query. 

                Else
                    If DBType = DatabaseType.SQLServer Then SQLString = Replace(SQLString, "@f", "?")
                    Dim CMD As New OleDbCommand(SQLString, _CN)
                    Dim paramFoto As OleDbParameter = New OleDbParameter("@f", SqlDbType.Image)
                    ' For non-image types the value is bound as given, without any conversion.
                    paramFoto.Value = File
                    CMD.Parameters.Add(paramFoto)
                    CMD.ExecuteNonQuery() ' Execute the INSERT query. 

                End If

            Else

                If SaveFileDirectory = "" Then
                    ErrorN.ErrorCode = "E152PP"
                    ErrorN.ErrorMessage = "The file save location could not be found"
                    Return False
                End If
                If Directory.Exists(SaveFileDirectory) = False Then
                    ErrorN.ErrorCode = "E152PP"
                    ErrorN.ErrorMessage = "The file save location could not be found"
                    Return False
                End If

                Dim [BYTE] As Byte() = Nothing
                ' A non-array value is encoded only for Image; for any other type it is assigned
                ' to the Byte array directly.
                If TypeOf File Is Byte() = False Then
                    If Type = FileType.Image Then
                        Dim SAVE As New MemoryStream()
                        Dim Immagine As Image = File
                        Immagine.Save(SAVE, TipoImmagine(Immagine))
                        [BYTE] = SAVE.ToArray()
                    Else
                        [BYTE] = File
                    End If

                Else
                    [BYTE] = File
                End If
                Dim PathFile As String = Trim(SaveFileDirectory)
                ' Guarantees one trailing backslash: C:\files becomes C:\files\ and the archive
                ' path C:\files\ab12.filenios4.
                If Mid(PathFile, Len(PathFile), 1) <> "\" Then PathFile = PathFile & "\"
                Try
                    ' A failed delete of the old archive is ignored here.
                    If System.IO.File.Exists(PathFile & gguidrif & ".filenios4") Then System.IO.File.Delete(PathFile & gguidrif & ".filenios4")
                Catch ex As Exception

                End Try

                ' Each archive holds one password-protected entry named after gguidrif, which
                ' RecoverFile reads back as entry 0.
                Using zip = New ZipFile()
                    zip.Password = "ZIP_PASSWORD_PLACEHOLDER" ' Imposta la password
                    zip.AddEntry(gguidrif, [BYTE])
                    zip.Save(PathFile & gguidrif & ".filenios4")
                End Using

            End If
        Catch ex As Exception
            ErrorN.ErrorCode = "E10"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Fills a fresh DataTable from the query. AddWithKey also loads primary-key information, so
    ''' the table knows its key columns even when the query returns no rows, as in NewRowN4. Returns
    ''' an empty table for no rows and Nothing with E11 on failure.
    ''' </summary>
    Public Function GetSQL(SQLString As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As DataTable
        ErrorN.ResetError()
        Try
            If SettaConnessione(DBConnection) = False Then Return Nothing
            If UT.LogCreation Then UT.AddListLog("GETSQL - " & SQLString, 1)

            Dim Tabella As New DataTable()
            Dim Comando As New OleDbCommand()
            ' The explicit connection and _CN are the same object here, since SettaConnessione has
            ' just adopted any given one.
            If IsNothing(DBConnection) = False Then
                Comando = New OleDbCommand(SQLString, DBConnection)
            Else
                Comando = New OleDbCommand(SQLString, _CN)
            End If

            Comando.CommandType = CommandType.Text
            Dim CmdAdapter As New OleDbDataAdapter(Comando)
            CmdAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            CmdAdapter.Fill(Tabella)
            Return Tabella
        Catch ex As Exception
            ErrorN.ErrorCode = "E11"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Exports table deletions: lo_cleanbox rows whose gguidrif is the marker '1', lowest tid
    ''' first, each as {tid, tablename, fieldname} with the tablename column split on |. A stored
    ''' orders|x yields tablename orders and fieldname x. A value without | throws and the method
    ''' returns Nothing with E12; a database without lo_cleanbox gives an empty array.
    ''' </summary>
    Public Function ExtractDelete_Table(Optional ByVal DBConnection As OleDbConnection = Nothing) As JArray
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return Nothing

            Dim Arr As New JArray()

            If ExistsTable("lo_cleanbox") = False Then Return Arr

            Dim Tab1 As DataTable = GetSQL("SELECT * FROM lo_cleanbox WHERE gguidrif = '1' ORDER BY TID", DBConnection)
            For Each Rw1 As DataRow In Tab1.Rows
                Dim JO As New JObject()
                Dim TabMod As String() = Split(Rw1("tablename"), "|")
                JO.Add("tid", CDbl(Rw1("tid")))
                JO.Add("tablename", TabMod(0))
                JO.Add("fieldname", TabMod(1))
                If UT.LogCreation = True Then UT.AddListLog("DELETE (" & Rw1("tablename") & ") - " & JsonConvert.SerializeObject(JO), 1)
                Arr.Add(JO)
            Next

            Return Arr
        Catch ex As Exception
            ErrorN.ErrorCode = "E12"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same export for field deletions, marked by gguidrif '2', again split from a table|field
    ''' value such as orders|total; failures give E13.
    ''' </summary>
    Public Function ExtractDelete_Field(Optional ByVal DBConnection As OleDbConnection = Nothing) As JArray
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return Nothing

            Dim Arr As New JArray()

            If ExistsTable("lo_cleanbox") = False Then Return Arr

            Dim Tab1 As DataTable = GetSQL("SELECT * FROM lo_cleanbox WHERE gguidrif = '2' ORDER BY TID", DBConnection)
            For Each Rw1 As DataRow In Tab1.Rows
                Dim JO As New JObject()
                Dim TabMod As String() = Split(Rw1("tablename"), "|")
                JO.Add("tid", CDbl(Rw1("tid")))
                JO.Add("tablename", TabMod(0))
                JO.Add("fieldname", TabMod(1))
                If UT.LogCreation = True Then UT.AddListLog("DELETE (" & Rw1("tablename") & ") - " & JsonConvert.SerializeObject(JO), 1)
                Arr.Add(JO)
            Next

            Return Arr
        Catch ex As Exception
            ErrorN.ErrorCode = "E13"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the upload record for one row: fixed header keys (gguid, tid, arc, ut, uta, client 0,
    ''' the table name, command insert) plus cvalues, the row's values serialised to a JSON string.
    ''' Because cvalues is already a string, serialising the whole record nests it as escaped text,
    ''' e.g. "cvalues":"{\"total\":5}". Riga must have the five header columns or the method returns
    ''' Nothing with E278A.
    ''' </summary>
    Friend Function EstraiRiga(Riga As DataRow, NomeTabella As String, Tabella As DataTable, Campi As Dictionary(Of String, FieldType), Optional ByVal DBConnection As OleDbConnection = Nothing) As Dictionary(Of String, Object)
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return Nothing

            Dim JO1 As New Dictionary(Of String, Object)
            JO1.Add("gguid", Riga("gguid"))
            JO1.Add("tid", Riga("tid"))
            JO1.Add("arc", Riga("arc"))
            JO1.Add("ut", Riga("ut"))
            JO1.Add("uta", Riga("uta"))
            JO1.Add("client", 0)
            JO1.Add("tablename", NomeTabella)
            JO1.Add("command", "insert")


            Dim JO2 As New Dictionary(Of String, Object)

            ' Campi keys are matched exactly against column names; when Campi comes from
            ' ListTypeFields its keys are lower-case, so a column spelled with capitals takes the
            ' raw path below.
            For Each Col1 As DataColumn In Tabella.Columns
                If Campi.ContainsKey(Col1.ColumnName) Then 'Controlla che la colonna sia contenuta nella lista dei campi richiesti
                    Select Case Campi(Col1.ColumnName)
                        Case FieldType.DateField 'Trasforma le date in numeri (Tid)
                            If IsDBNull(Riga(Col1.ColumnName)) = False Then
                                JO2.Add(Col1.ColumnName, UT.TidToNum(Riga(Col1.ColumnName)))
                            Else
                                ' A NULL date is sent as 0.
                                JO2.Add(Col1.ColumnName, 0)
                            End If
                        Case Else 'Mette vuoto se il campo è null
                            JO2.Add(Col1.ColumnName, UT.ConvertDBNull(Col1, Riga(Col1.ColumnName)))
                    End Select
                Else
                    Select Case Col1.DataType.ToString
                        Case "System.Byte[]" 'Se non è nella lista dei campi e ' un campo Immagine, esclude immagini
                        Case Else
                            JO2.Add(Col1.ColumnName, Riga(Col1.ColumnName)) 'Se non è nella lista dei campi, riporta i campi standard
                    End Select

                End If

            Next

            JO1.Add("cvalues", JsonConvert.SerializeObject(JO2))

            If UT.LogCreation = True Then UT.AddListLog("UPLOAD - " & JsonConvert.SerializeObject(JO1), 1)
            Return JO1
        Catch ex As Exception
            ErrorN.ErrorCode = "E278A"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Exports each so_users row queued in lo_syncbox with typeoperation 0, all columns passed
    ''' through UT.ConvertDBNull. A queued value starting with * names the user by id instead of
    ''' gguid: *42 selects id=42. Queries run on the connection already held in _CN.
    ''' </summary>
    Public Function ExtractSO_Users(Optional ByVal DBConnection As OleDbConnection = Nothing) As JArray
        Dim JOArray As New JArray
        ErrorN.ResetError()
        Try

            ' GROUP BY with HAVING collapses repeated queue entries, so each queued gguid is
            ' exported once per call however often it was queued.
            Dim Tab10 As DataTable = GetSQL("SELECT tablename, gguid, typeoperation FROM lo_syncbox GROUP BY tablename, gguid, typeoperation HAVING typeoperation=0 AND tablename='so_users'")
            Dim ListGGUID As New List(Of String)
            For Each R10 As DataRow In Tab10.Rows
                ListGGUID.Add(R10("gguid"))
            Next

            For Each Stringa1 As String In ListGGUID
                Dim Tab1 As DataTable
                If Mid(Stringa1, 1, 1) = "*" Then
                    Tab1 = GetSQL("SELECT * FROM so_users where id=" & Mid(Stringa1, 2))
                Else
                    Tab1 = GetSQL("SELECT * FROM so_users where gguid='" & Stringa1 & "'")
                End If


                For Each Rw1 As DataRow In Tab1.Rows

                    Dim JO As New JObject()
                    For Each Col1 As DataColumn In Tab1.Columns
                        JO.Add(Col1.ColumnName, New JValue(UT.ConvertDBNull(Col1, Rw1(Col1.ColumnName))))
                    Next
                    If UT.LogCreation = True Then UT.AddListLog("USER (" & Stringa1 & ") - " & JsonConvert.SerializeObject(JO), 1)
                    JOArray.Add(JO)

                Next
            Next

            Return JOArray
        Catch ex As Exception
            ErrorN.ErrorCode = "E14C"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same as ExtractSO_Users for so_fields; a queued *table|field value selects by table and
    ''' field name, so *orders|total matches tablename orders and fieldname total. Failures give
    ''' E14B.
    ''' </summary>
    Public Function ExtractSO_Fields(Optional ByVal DBConnection As OleDbConnection = Nothing) As JArray
        ErrorN.ResetError()
        Try
            If SettaConnessione(DBConnection) = False Then Return Nothing
            Dim Tab10 As DataTable = GetSQL("SELECT tablename, gguid, typeoperation FROM lo_syncbox GROUP BY tablename, gguid, typeoperation HAVING typeoperation=0 AND tablename='so_fields'")
            Dim ListGGUID As New List(Of String)
            For Each R10 As DataRow In Tab10.Rows
                ListGGUID.Add(R10("gguid"))
            Next

            Dim JOArray As New JArray


            For Each Stringa1 As String In ListGGUID
                Dim Tab1 As DataTable
                If Mid(Stringa1, 1, 1) = "*" Then
                    Dim TS1 = Split(Mid(Stringa1, 2), "|")
                    Tab1 = GetSQL("SELECT * FROM so_fields where tablename='" & TS1(0) & "' and fieldname='" & TS1(1) & "'")
                Else
                    Tab1 = GetSQL("SELECT * FROM so_fields where gguid='" & Stringa1 & "'")
                End If

                For Each Rw1 As DataRow In Tab1.Rows

                    Dim JO As New JObject()
                    For Each Col1 As DataColumn In Tab1.Columns
                        JO.Add(Col1.ColumnName, New JValue(UT.ConvertDBNull(Col1, Rw1(Col1.ColumnName))))
                    Next
                    If UT.LogCreation = True Then UT.AddListLog("FIELD (" & Stringa1 & ") - " & JsonConvert.SerializeObject(JO), 1)
                    JOArray.Add(JO)

                Next
            Next

            Return JOArray
        Catch ex As Exception
            ErrorN.ErrorCode = "E14B"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same for so_tables; a queued *orders selects the row whose tablename is orders. Failures
    ''' give E14.
    ''' </summary>
    Public Function ExtractSO_Tables(Optional ByVal DBConnection As OleDbConnection = Nothing) As JArray
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return Nothing

            Dim Tab10 As DataTable = GetSQL("SELECT tablename, gguid, typeoperation FROM lo_syncbox GROUP BY tablename, gguid, typeoperation HAVING typeoperation=0 AND tablename='so_tables'")
            Dim ListGGUID As New List(Of String)
            For Each R10 As DataRow In Tab10.Rows
                ListGGUID.Add(R10("gguid"))
            Next

            Dim JOArray As New JArray


            For Each Stringa1 As String In ListGGUID
                Dim Tab1 As DataTable
                If Mid(Stringa1, 1, 1) = "*" Then
                    Tab1 = GetSQL("SELECT * FROM so_tables where tablename='" & Mid(Stringa1, 2) & "'")
                Else
                    Tab1 = GetSQL("SELECT * FROM so_tables where gguid='" & Stringa1 & "'")
                End If

                For Each Rw1 As DataRow In Tab1.Rows

                    Dim JO As New JObject()
                    For Each Col1 As DataColumn In Tab1.Columns
                        JO.Add(Col1.ColumnName, New JValue(UT.ConvertDBNull(Col1, Rw1(Col1.ColumnName))))
                    Next
                    If UT.LogCreation = True Then UT.AddListLog("TABLE (" & Stringa1 & ") - " & JsonConvert.SerializeObject(JO), 1)
                    JOArray.Add(JO)

                Next
            Next

            Return JOArray
        Catch ex As Exception
            ErrorN.ErrorCode = "E14"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps lower-cased table name to its so_tables tid, but only for tables that both exist as
    ''' ordinary tables in the schema and are registered in so_tables; the first registration wins
    ''' for duplicates. Unregistered tables are absent, and a registration for a missing table is
    ''' ignored.
    ''' </summary>
    Public Function ListTables(Optional ByVal DBConnection As OleDbConnection = Nothing) As Dictionary(Of String, Double)
        ErrorN.ResetError()
        Try
            If SettaConnessione(DBConnection) = False Then Return Nothing
            Dim LN1 As New List(Of String)
            Dim dtSchema As DataTable
            dtSchema = _CN.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
            For C = 0 To dtSchema.Rows.Count - 1
                ' Names starting with ~ are left out of the physical list.
                If Mid(dtSchema.Rows(C)("TABLE_NAME").ToString, 1, 1) <> "~" Then
                    LN1.Add(LCase(dtSchema.Rows(C)("TABLE_NAME").ToString))
                End If
            Next
            Dim Tab1 As DataTable = GetSQL("SELECT tablename,tid FROM so_tables ORDER BY tablename")
            Dim GG1 As New Dictionary(Of String, Double)
            For Each R1 As DataRow In Tab1.Rows
                If R1.RowState = DataRowState.Deleted Then Continue For
                If LN1.Contains(LCase(R1("tablename"))) And GG1.ContainsKey(LCase(R1("tablename"))) = False Then GG1.Add(LCase(R1("tablename")), R1("tid"))
            Next
            Return GG1
        Catch ex As Exception
            ErrorN.ErrorCode = "E15"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps table|field, lower-cased, to a tid: so_fields rows give their stored tid, and any
    ''' physical column without a so_fields row is added with 0. For orders with columns gguid and
    ''' total, where only total is registered with tid 5, the result is orders|total=5 and
    ''' orders|gguid=0. A registered field whose column no longer exists still appears.
    ''' </summary>
    Public Function ListTablesFields(Tablename As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As Dictionary(Of String, Double)
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return Nothing


            Dim LN1 As New List(Of String)
            Dim GG1 As New Dictionary(Of String, Double)

            Dim dtSchema As DataTable
            dtSchema = _CN.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, Tablename, Nothing})

            For C = 0 To dtSchema.Rows.Count - 1
                LN1.Add(LCase(Tablename & "|" & dtSchema.Rows(C)("COLUMN_NAME").ToString))
            Next

            Dim Tab1 As DataTable = GetSQL("SELECT tablename,tid,fieldname FROM so_fields WHERE tablename='" & Replace(Tablename, "'", "''") & "'")
            For Each R1 As DataRow In Tab1.Rows
                If R1.RowState = DataRowState.Deleted Then Continue For
                If GG1.ContainsKey(LCase(R1("tablename") & "|" & R1("fieldname"))) = False _
                Then GG1.Add(LCase(R1("tablename") & "|" & R1("fieldname")), R1("tid"))
            Next

            For Each Chiave As String In LN1
                If GG1.ContainsKey(Chiave) = False Then GG1.Add(Chiave, 0)
            Next

            Return GG1
        Catch ex As Exception
            ErrorN.ErrorCode = "E16"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Merges the maps of several tables; for a key seen twice the first value is kept. If one
    ''' table's lookup fails, its Nothing result makes D1.Keys throw and the whole call returns
    ''' Nothing with E17.
    ''' </summary>
    Public Function ListTablesFields(Tablenames As List(Of String), Optional ByVal DBConnection As OleDbConnection = Nothing) As Dictionary(Of String, Double)
        ErrorN.ResetError()
        Try
            If SettaConnessione(DBConnection) = False Then Return Nothing

            Dim GlobalDic As New Dictionary(Of String, Double)
            For Each Tablename1 As String In Tablenames
                ' Called without a connection, so it runs on the one just adopted; it also resets
                ' ErrorN.
                Dim D1 As Dictionary(Of String, Double) = ListTablesFields(Tablename1)
                Dim KL1 As New List(Of String)(D1.Keys)
                For Each K1 As String In KL1
                    If GlobalDic.ContainsKey(K1) = False Then GlobalDic.Add(K1, D1(K1))
                Next

            Next
            Return GlobalDic

        Catch ex As Exception
            ErrorN.ErrorCode = "E17"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Covers only the tables ListTables returns, that is, tables registered in so_tables; if
    ''' ListTables fails, Dic1 is Nothing and the exception reaches the caller.
    ''' </summary>
    Public Function ListTablesFields(Optional ByVal DBConnection As OleDbConnection = Nothing) As Dictionary(Of String, Double)
        If SettaConnessione(DBConnection) = False Then Return Nothing
        Dim Dic1 As Dictionary(Of String, Double) = ListTables(DBConnection)
        Dim TL1 As New List(Of String)(Dic1.Keys)
        Return ListTablesFields(TL1, DBConnection)

    End Function
    ''' <summary>
    ''' Maps every gguid in the table to its tid. Add throws on a repeated gguid, giving Nothing
    ''' with E18; tables from CreateTable make gguid the primary key, so they cannot hold one.
    ''' </summary>
    Public Function GGUIDLists(Tablename As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As Dictionary(Of String, Double)
        Dim GG1 As New Dictionary(Of String, Double)
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return Nothing
            Dim Tabella As DataTable = GetSQL("SELECT gguid,tid FROM " & Tablename, DBConnection)
            For Each Rw1 As DataRow In Tabella.Rows
                If Rw1.RowState = DataRowState.Deleted Then Continue For
                GG1.Add(Rw1("gguid"), Rw1("tid"))
            Next
        Catch ex As Exception
            ErrorN.ErrorCode = "E18"
            ErrorN.ErrorMessage = ex.Message

            Return Nothing
        End Try
        Return GG1
    End Function
    ''' <summary>
    ''' Returns the FieldType of each field registered in so_fields with eli 0 whose column
    ''' physically exists. Names are lower-cased before the check against ListFields, which keeps
    ''' schema spelling, so a column physically named Total never matches; the first so_fields row
    ''' per name wins.
    ''' </summary>
    Public Function ListTypeFields(Tablename As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As Dictionary(Of String, FieldType)
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return Nothing


            Dim LN1 As List(Of String) = ListFields(Tablename, DBConnection)
            Dim GG1 As New Dictionary(Of String, FieldType)

            Dim Tab1 As DataTable = GetSQL("SELECT fieldname,fieldtype FROM so_fields WHERE tablename='" & Replace(Tablename, "'", "''") & "' AND eli=0 ORDER BY fieldname", DBConnection)
            For Each R1 As DataRow In Tab1.Rows
                If R1.RowState = DataRowState.Deleted Then Continue For
                Dim Col1 As String = LCase(R1("fieldname"))
                If LN1.Contains(Col1) And GG1.ContainsKey(Col1) = False _
                Then GG1.Add(Col1, R1("fieldtype"))
            Next

            Return GG1
        Catch ex As Exception
            ErrorN.ErrorCode = "E19"
            ErrorN.ErrorMessage = ex.Message

            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Physical column names in schema spelling, not lower-cased. There is no error handling, so
    ''' schema errors reach the caller and ErrorN is not reset.
    ''' </summary>
    Public Function ListFields(TableName As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As List(Of String)
        If SettaConnessione(DBConnection) = False Then Return Nothing
        Dim LN1 As New List(Of String)
        Dim dtSchema As DataTable = _CN.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, TableName, Nothing})
        For C = 0 To dtSchema.Rows.Count - 1
            LN1.Add(dtSchema.Rows(C)("COLUMN_NAME").ToString)
        Next
        Return LN1

    End Function
    ''' <summary>
    ''' Table and column names are lower-cased; the index name is used as given. Creating an index
    ''' that already exists fails and returns False with SetSQL's E7.
    ''' </summary>
    Public Function CreateIndex(IndexName As String, TableName As String, FieldName As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return False


            If SetSQL("CREATE INDEX " & IndexName & " ON " & LCase(TableName) & " (" & LCase(FieldName) & ")", DBConnection) = False Then Return False
        Catch ex As Exception
            ErrorN.ErrorCode = "E20"
            ErrorN.ErrorMessage = ex.Message
            Return False

        End Try
        Return True
    End Function
    ''' <summary>
    ''' Adds the physical column for a field type, plus companion columns for some types: thumb_ for
    ''' Image and Sign, file_ for File, gguid_ for SubTable and Tree, dat_ for DocumentState and
    ''' GeographicLocation, and lat_ and lng_ for GeographicLocation. A GeographicLocation field
    ''' named place thus creates place, dat_place, lat_place and lng_place. Steps are not undone on
    ''' failure, so a partial set of columns can remain.
    ''' </summary>
    Public Function CreateFieldInTable(FieldType As FieldType, Tablename As String, Fieldname As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return False
            Dim Table As String = LCase(Tablename)
            Dim Field As String = LCase(Fieldname)

            ' Empty names count as success with nothing created.
            If Table = "" Or Field = "" Then Return True

            Dim SQLCreate As String = ""

            Dim ValoreVuoto As String = ""

            Select Case FieldType
                ' Separator and Button fields have no column at all.
                Case FieldType.Separator, FieldType.Button
                    Return True
                Case FieldType.Text, FieldType.Note, FieldType.Image, FieldType.List, FieldType.Email,
                    FieldType.Counter, FieldType.SubTable, FieldType.DocumentState, FieldType.Tree, FieldType.GeographicLocation,
                    FieldType.Link, FieldType.Phone, FieldType.StateList, FieldType.File, FieldType.Distributor,
                    FieldType.Sign, FieldType.CheckList, FieldType.UsersList
                    ' Text-like types share a MEMO column with an empty default; ValoreVuoto then
                    ' writes the same empty value into every existing row.
                    SQLCreate = "ALTER TABLE " & Table & " ADD [" & Field & "] MEMO NOT NULL DEFAULT ''"
                    ValoreVuoto = "UPDATE " & Table & " SET [" & Field & "]=''"
                Case FieldType.Percentage, FieldType.Currency, FieldType.NumberDecimal, FieldType.NumberIntegerBIG
                    SQLCreate = "ALTER TABLE " & Table & " ADD [" & Field & "] DOUBLE NOT NULL DEFAULT 0"
                    ValoreVuoto = "UPDATE " & Table & " SET [" & Field & "]=0"
                Case FieldType.DateField
                    ' Dates are the only nullable column and get no follow-up UPDATE, so existing
                    ' rows hold NULL.
                    SQLCreate = "ALTER TABLE " & Table & " ADD [" & Field & "] DATETIME"
                    ValoreVuoto = ""
                Case FieldType.Check, FieldType.Color, FieldType.NumberInteger
                    SQLCreate = "ALTER TABLE " & Table & " ADD [" & Field & "] INTEGER NOT NULL DEFAULT 0"
                    ValoreVuoto = "UPDATE " & Table & " SET [" & Field & "]=0"

                ' NothingType and NOTUSED end here with False and a message that the field type is
                ' not handled; ErrorCode is not set.
                Case Else
                    ErrorN.ErrorMessage = "Tipo campo " & FieldType.ToString & " non gestito (CreaCampoInTabella)"
                    Return False
            End Select
            If SetSQL(SQLCreate, DBConnection) = False Then Return False
            If ValoreVuoto <> "" Then
                If SetSQL(ValoreVuoto, DBConnection) = False Then Return False
            End If

            If FieldType = FieldType.Image Or FieldType = FieldType.Sign Then
                If SetSQL("ALTER TABLE " & Table & " ADD thumb_" & Field & " OLEOBJECT", DBConnection) = False Then Return False
            End If

            If FieldType = FieldType.File Then
                If SetSQL("ALTER TABLE " & Table & " ADD file_" & Field & " MEMO NOT NULL DEFAULT ''", DBConnection) = False Then Return False
            End If

            If FieldType = FieldType.SubTable Or FieldType = FieldType.Tree Then
                If SetSQL("ALTER TABLE " & Table & " ADD gguid_" & Field & " MEMO NOT NULL DEFAULT ''", DBConnection) = False Then Return False
                If SetSQL("UPDATE " & Table & " SET gguid_" & Field & "=''", DBConnection) = False Then Return False
            End If

            If FieldType = FieldType.DocumentState Or FieldType = FieldType.GeographicLocation Then
                If SetSQL("ALTER TABLE " & Table & " ADD dat_" & Field & " MEMO NOT NULL DEFAULT ''", DBConnection) = False Then Return False
                If SetSQL("UPDATE " & Table & " SET dat_" & Field & "=''", DBConnection) = False Then Return False
            End If
            If FieldType = FieldType.GeographicLocation Then
                If SetSQL("ALTER TABLE " & Table & " ADD lat_" & Field & " DOUBLE NOT NULL DEFAULT 0", DBConnection) = False Then Return False
                If SetSQL("UPDATE " & Table & " SET lat_" & Field & "=0", DBConnection) = False Then Return False
                If SetSQL("ALTER TABLE " & Table & " ADD lng_" & Field & " DOUBLE NOT NULL DEFAULT 0", DBConnection) = False Then Return False
                If SetSQL("UPDATE " & Table & " SET lng_" & Field & "=0", DBConnection) = False Then Return False
            End If


        Catch ex As Exception
            ErrorN.ErrorCode = "E21"
            ErrorN.ErrorMessage = ex.Message
            Return False

        End Try
        Return True


    End Function

    ''' <summary>
    ''' Makes sure so_localusers and its columns exist, then inserts or updates the user described
    ''' by the JSON object. Presence is tested by username, while the update targets the JSON gguid.
    ''' The param property must hold a JSON object with is_user and is_admin, or the method fails
    ''' with E279.
    ''' </summary>
    Friend Function ControllaEsistenzaUtenteLocale(Utente As JObject, TIDUtente As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return False
            If crea_so_localusers(DBConnection) = False Then Return False
            ' For param {"is_user":true,"is_admin":false} the values arrive as Boolean and
            ' NumeroSQL turns them into optionsbase -1 and optionsadmin 0.
            Dim JOPARAM = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Utente("param").ToString)


            Dim Tab1 As DataTable = GetSQL("SELECT gguid FROM so_localusers where [username]='" & UT.CONVAP(Utente("username").ToString()) & "'", DBConnection)
            Dim SQL1 As String = ""

            ' New user: tid 0, usermail copied from username, color -1, usercloud 1, tidc from
            ' UT.NTID, and the remaining standard columns empty or zero.
            If Tab1.Rows.Count = 0 Then
                SQL1 = "INSERT INTO so_localusers("

                SQL1 &= "gguid,"
                SQL1 &= "tid,"
                SQL1 &= "eli,"
                SQL1 &= "arc,"
                SQL1 &= "ut,"
                SQL1 &= "uta,"

                SQL1 &= "exp,"
                SQL1 &= "gguidp,"
                SQL1 &= "ind,"
                SQL1 &= "[username],"
                SQL1 &= "optionsbase,"

                SQL1 &= "optionsadmin,"
                SQL1 &= "[param],"
                SQL1 &= "usermail,"
                SQL1 &= "color,"
                SQL1 &= "id,"

                SQL1 &= "tap,"
                SQL1 &= "dsp,"
                SQL1 &= "dsc,"
                SQL1 &= "dsq1,"
                SQL1 &= "dsq2,"

                SQL1 &= "utc,"
                SQL1 &= "tidc,"

                SQL1 &= "password_hash,"
                SQL1 &= "usercloud,"

                SQL1 &= "[admin],"
                SQL1 &= "[categories],"
                SQL1 = Mid(SQL1, 1, Len(SQL1) - 1) & ")"

                SQL1 = SQL1 & " VALUES('" & UT.CONVAP(Utente("gguid").ToString) & "',"

                SQL1 &= "0,"

                SQL1 &= "0,"

                SQL1 &= "0,"
                SQL1 &= "'',"
                SQL1 &= "'',"

                SQL1 &= "'',"
                SQL1 &= "'',"

                SQL1 &= "0,"
                SQL1 &= "'" & UT.CONVAP(Utente("username").ToString()) & "',"
                SQL1 &= NumeroSQL(JOPARAM("is_user")) & ","
                SQL1 &= NumeroSQL(JOPARAM("is_admin")) & ","

                SQL1 &= "'" & UT.CONVAP(Utente("param").ToString()) & "',"
                SQL1 &= "'" & UT.CONVAP(Utente("username").ToString()) & "',"
                SQL1 &= "-1,"
                SQL1 &= NumeroSQL(Utente("id")) & ","

                SQL1 &= "'',"
                SQL1 &= "'',"
                SQL1 &= "'',"

                SQL1 &= "0,"
                SQL1 &= "0,"

                SQL1 &= "'',"
                SQL1 &= UT.NTID & ","

                SQL1 &= "'" & UT.CONVAP(Utente("password_hash").ToString) & "',"
                SQL1 &= "1,"

                SQL1 &= NumeroSQL(Utente("admin")) & ","
                SQL1 &= NumeroSQL(Utente("categories")) & ","

                SQL1 = Mid(SQL1, 1, Len(SQL1) - 1) & ")"

                If SetSQL(SQL1, DBConnection) = False Then Return False

            Else
                ' Existing user: tid, eli, id, username, password hash, admin flags and categories
                ' are copied from the JSON and ut is cleared; param, usermail and color keep their
                ' stored values.
                SQL1 = "UPDATE so_localusers SET TID=" & NumeroSQL(Utente("tid")) & ","
                SQL1 &= "eli=" & NumeroSQL(Utente("eli")) & ","
                SQL1 &= "id=" & NumeroSQL(Utente("id")) & ","
                SQL1 &= "ut='',"
                SQL1 &= "[username]='" & UT.CONVAP(Utente("username").ToString()) & "',"
                SQL1 &= "password_hash='" & UT.CONVAP(Utente("password_hash").ToString()) & "',"
                SQL1 &= "[admin]=" & NumeroSQL(Utente("admin")) & ","
                SQL1 &= "optionsadmin=" & NumeroSQL(JOPARAM("is_admin")) & ","
                SQL1 &= "optionsbase=" & NumeroSQL(JOPARAM("is_user")) & ","
                SQL1 &= "[categories]=" & NumeroSQL(Utente("categories"))
                SQL1 &= " WHERE gguid='" & UT.CONVAP(Utente("gguid").ToString()) & "'"
                If SetSQL(SQL1, DBConnection) = False Then Return False
            End If


            Return True
        Catch ex As Exception
            ErrorN.ErrorCode = "E279"
            ErrorN.ErrorMessage = ex.Message

            Return False
        End Try
    End Function

    Private Function NumeroSQL(Valore As Object) As String
        If TypeOf Valore Is JValue Then Valore = DirectCast(Valore, JValue).Value
        If TypeOf Valore Is Boolean Then Return If(CBool(Valore), "-1", "0")
        Return Convert.ToDouble(Valore, System.Globalization.CultureInfo.InvariantCulture).ToString("R", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Creates so_localusers with the name check bypassed, then ensures each extra column with
    ''' CreateField, which leaves existing columns alone. Because the name starts with so_,
    ''' CreateTable registers it in so_tables with full permissions, and each new column gets a
    ''' so_fields entry.
    ''' </summary>
    Friend Function crea_so_localusers(Optional ByVal DBConnection As OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try
            If SettaConnessione(DBConnection) = False Then Return False
            If ExistsTable("so_localusers", DBConnection) = False Then
                If CreateTable("so_localusers", True, DBConnection) = False Then Return False
            End If
            If CreateField(FieldType.Text, "so_localusers", "username", "UserName", DBConnection) = False Then Return False
            If CreateField(FieldType.Check, "so_localusers", "optionsbase", "Base option", DBConnection) = False Then Return False
            If CreateField(FieldType.Check, "so_localusers", "optionsadmin", "Admin option", DBConnection) = False Then Return False

            If CreateField(FieldType.Text, "so_localusers", "usermail", "E-Mail", DBConnection) = False Then Return False
            If CreateField(FieldType.Text, "so_localusers", "param", "Parameter", DBConnection) = False Then Return False
            If CreateField(FieldType.Color, "so_localusers", "color", "User Color", DBConnection) = False Then Return False
            If CreateField(FieldType.NumberIntegerBIG, "so_localusers", "id", "id", DBConnection) = False Then Return False

            If CreateField(FieldType.Text, "so_localusers", "password_hash", "Password", DBConnection) = False Then Return False
            If CreateField(FieldType.Check, "so_localusers", "usercloud", "UtenteCloud", DBConnection) = False Then Return False

            If CreateField(FieldType.Check, "so_localusers", "admin", "Admin", DBConnection) = False Then Return False
            If CreateField(FieldType.NumberIntegerBIG, "so_localusers", "categories", "Categories", DBConnection) = False Then Return False


        Catch ex As Exception
            ErrorN.ErrorCode = "E019B"
            ErrorN.ErrorMessage = ex.Message

            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Compares column names without case. With no connection, or on an error, it answers True, so
    ''' CreateField then takes the column as present and creates nothing.
    ''' </summary>
    Public Function ExistsField(Tablename As String, Fieldname As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return True


            Dim dtSchema As DataTable
            dtSchema = _CN.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, Tablename, Nothing})
            For C = 0 To dtSchema.Rows.Count - 1
                If UCase(dtSchema.Rows(C)("COLUMN_NAME").ToString) = UCase(Fieldname) Then Return True
            Next
            Return False
        Catch ex As Exception
            ErrorN.ErrorCode = "E019B"
            ErrorN.ErrorMessage = ex.Message
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Compares table names without case and sees only ordinary tables; with no connection or on
    ''' error it answers False.
    ''' </summary>
    Public Function ExistsTable(Tablename As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try
            If SettaConnessione(DBConnection) = False Then Return False

            Dim dtSchema As DataTable
            dtSchema = _CN.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})

            For C = 0 To dtSchema.Rows.Count - 1
                If UCase(dtSchema.Rows(C)("TABLE_NAME").ToString) = UCase(Tablename) Then Return True
            Next
            Return False
        Catch ex As Exception
            ErrorN.ErrorCode = "E279"
            ErrorN.ErrorMessage = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a column and registers it in so_fields. An existing column makes it return True at
    ''' once without touching so_fields, so the label and type of an existing field are not updated.
    ''' Registration inserts a stub row with a new GUID, then sets its defaults in one UPDATE:
    ''' displayable, editable, eliminable, not obligatory, width 200.
    ''' </summary>
    Public Function CreateField(FieldType As FieldType, Tablename As String, FieldName As String, FieldLabel As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return False
            ' Missing names or NothingType give E043 with message WRONGFIELD.
            If FieldName = "" Or Tablename = "" Or FieldType = FieldType.NothingType Then
                ErrorN.ErrorCode = "E043"
                ErrorN.ErrorMessage = "WRONGFIELD"
                Return False
            End If
            Dim NomeCampo As String = LCase(FieldName)
            Dim NomeTabella As String = LCase(Tablename)

            If ExistsField(NomeTabella, NomeCampo, DBConnection) = False Then 'Se non esiste il campo

                If CreateFieldInTable(FieldType, NomeTabella, NomeCampo, DBConnection) = False Then Return False 'Crea il campo nella tabella

            Else

                Return True

            End If
            Dim Rgguid As String = Guid.NewGuid.ToString()
            If SetSQL("INSERT INTO so_fields (GGUID) VALUES ('" & Rgguid & "')", DBConnection) = False Then Return False
            Dim OBJFIELD As New Dictionary(Of String, Object)

            Dim OBJPARAM As New Dictionary(Of String, Object)
            Dim OBJEXPR As New Dictionary(Of String, Object)
            Dim SQLUP As String = ""
            Select Case FieldType
                Case FieldType.DateField
                    If OBJFIELD.ContainsKey("dtype") = False Then OBJFIELD.Add("dtype", "dataora")
                ' A SubTable's param serialises as
                ' {"ntab":"","ABBI":[],"cond":"","txt":1,"subtab":[{"ABBI":[],"ntab":"","cond":""}]}.
                Case FieldType.SubTable
                    If OBJPARAM.ContainsKey("ntab") = False Then OBJPARAM.Add("ntab", "")
                    If OBJPARAM.ContainsKey("ABBI") = False Then OBJPARAM.Add("ABBI", New List(Of Dictionary(Of String, String)))
                    If OBJPARAM.ContainsKey("cond") = False Then OBJPARAM.Add("cond", "")
                    If OBJPARAM.ContainsKey("txt") = False Then OBJPARAM.Add("txt", 1)
                    If OBJPARAM.ContainsKey("subtab") = False Then
                        Dim SUBTABOBJ As New Dictionary(Of String, Object)
                        SUBTABOBJ.Add("ABBI", New List(Of Dictionary(Of String, String)))
                        SUBTABOBJ.Add("ntab", "")
                        SUBTABOBJ.Add("cond", "")
                        Dim SUBTABLIST = New List(Of Object)
                        SUBTABLIST.Add(SUBTABOBJ)
                        OBJPARAM.Add("subtab", SUBTABLIST)
                    End If
            End Select

            SQLUP = "UPDATE so_fields SET tid=" & UT.NTID & ","

            SQLUP &= "eli=0,"
            SQLUP &= "arc=0,"
            SQLUP &= "ut='',"

            SQLUP &= "eliminable=1,"
            SQLUP &= "editable=1,"
            SQLUP &= "displayable=1,"

            SQLUP &= "obligatory=0,"
            SQLUP &= "viewcolumn=1,"
            SQLUP &= "ind=0,"
            SQLUP &= "columnindex=0,"
            SQLUP &= "fieldtype=" & CInt(FieldType) & ","
            SQLUP &= "columnwidth=200,"

            SQLUP &= "ofsystem=0,"
            SQLUP &= "panel='',"
            SQLUP &= "panelindex=0,"

            SQLUP &= "tablename='" & NomeTabella & "',"
            SQLUP &= "fieldname='" & NomeCampo & "',"
            ' Item adds L after any dtype key, so a date style becomes {"dtype":"dataora","L":0}
            ' and every other type {"L":0}.
            OBJFIELD.Item("L") = 0
            SQLUP &= "style='" & Replace(JsonConvert.SerializeObject(OBJFIELD), "'", "''") & "',"
            SQLUP &= "[param]='" & Replace(JsonConvert.SerializeObject(OBJPARAM), "'", "''") & "',"
            SQLUP &= "expression='" & Replace(JsonConvert.SerializeObject(OBJEXPR), "'", "''") & "',"
            SQLUP &= "fieldlabel='" & UT.CONVAP(FieldLabel) & "',"
            SQLUP &= "fieldlabel2='" & UT.CONVAP(FieldLabel) & "'"

            SQLUP &= " WHERE gguid='" & Rgguid & "'"
            If SetSQL(SQLUP, DBConnection) = False Then Return False

            Return True
        Catch ex As Exception
            ErrorN.ErrorCode = "E279"
            ErrorN.ErrorMessage = ex.Message

        End Try
        ' Reached only after an exception, whose details are in ErrorN as E279.
        Return False
    End Function
    ''' <summary>
    ''' Creates a user table with the standard columns and registers it in so_tables. The name is
    ''' lower-cased and hyphens become underscores, so My-Orders becomes my_orders; unless
    ''' ByPassControl is set, UT.ISForbiddenName can reject it with E22, and an existing table gives
    ''' E23. Leftover so_tables and so_fields rows with eli 0 for the name are deleted first.
    ''' </summary>
    Public Function CreateTable(Tablename As String, Optional ByVal ByPassControl As Boolean = False, Optional ByVal DBConnection As OleDbConnection = Nothing) As Boolean
        ErrorN.ResetError()
        Try

            If SettaConnessione(DBConnection) = False Then Return False



            Dim NomeTab1 As String = LCase(Tablename)
            NomeTab1 = Replace(NomeTab1, "-", "_")
            If ByPassControl = False Then
                If UT.ISForbiddenName(NomeTab1) Then
                    ErrorN.ErrorCode = "E22"
                    ErrorN.ErrorMessage = "ERRORCREATETABLE1"
                    Return False
                End If
            End If
            If ExistsTable(NomeTab1, DBConnection) Then
                ErrorN.ErrorCode = "E23"
                ErrorN.ErrorMessage = "ERRORCREATETABLE2"
                Return False
            End If
            Dim SQLCreazione As String = ""

            If SetSQL("DELETE From so_tables WHERE eli=0 AND tablename='" & NomeTab1 & "'", DBConnection) = False Then Return False
            If SetSQL("DELETE From so_fields WHERE eli=0 AND tablename='" & NomeTab1 & "'", DBConnection) = False Then Return False

            SQLCreazione = "CREATE TABLE " & LCase(NomeTab1) & " (gguid VARCHAR(40) NOT NULL DEFAULT '' PRIMARY KEY, tid DOUBLE NOT NULL DEFAULT 0"

            SQLCreazione &= ",eli INTEGER NOT NULL DEFAULT 0"
            SQLCreazione &= ",arc INTEGER NOT NULL DEFAULT 0"
            SQLCreazione &= ",ut VARCHAR(255) NOT NULL DEFAULT ''"
            SQLCreazione &= ",uta VARCHAR(255) NOT NULL DEFAULT ''"

            SQLCreazione &= ",exp TEXT NOT NULL DEFAULT ''"
            SQLCreazione &= ",gguidp VARCHAR(40) NOT NULL DEFAULT ''"
            SQLCreazione &= ", ind INTEGER NOT NULL DEFAULT 0"

            SQLCreazione &= ",tap TEXT NOT NULL DEFAULT ''"
            SQLCreazione &= ",dsp TEXT NOT NULL DEFAULT ''"
            SQLCreazione &= ",dsc TEXT NOT NULL DEFAULT ''"
            SQLCreazione &= ", dsq1 SINGLE NOT NULL DEFAULT 0"
            SQLCreazione &= ", dsq2 SINGLE NOT NULL DEFAULT 0"

            SQLCreazione &= ",utc VARCHAR(255) NOT NULL DEFAULT ''"
            SQLCreazione &= ", tidc DOUBLE NOT NULL DEFAULT 0"


            SQLCreazione &= ")"

            If SetSQL(SQLCreazione, DBConnection) = False Then Return False

            ' Indexes on gguid and on gguidp are both created; a failure of either returns False
            ' with the table already in place.
            If CreateIndex("nindex_" & LCase(NomeTab1), LCase(NomeTab1), "gguid", DBConnection) = False Then Return False
            If CreateIndex("nindex2_" & LCase(NomeTab1), LCase(NomeTab1), "gguidp", DBConnection) = False Then Return False


            Dim Rgguid As String = Guid.NewGuid.ToString()
            ' Registration follows the stub-then-update pattern: the INSERT sets only a new GUID
            ' and an empty lgroup, and the UPDATE below fills the rest.
            If SetSQL("INSERT INTO so_tables (GGUID,lgroup) VALUES ('" & Rgguid & "','')", DBConnection) = False Then Return False
            Dim Permessi As Double = 1

            ' User tables get permission value 1; names beginning so_ or lo_ get 2^31 - 1, that is
            ' 2147483647, with every one of the 31 low bits set.
            If LCase(Mid(NomeTab1, 1, 3)) = "so_" Or LCase(Mid(NomeTab1, 1, 3)) = "lo_" Then Permessi = 2 ^ 31 - 1
            SQLCreazione = "UPDATE so_tables SET tid=" & UT.NTID & ","
            SQLCreazione &= "eli=0,"
            SQLCreazione &= "arc=0,"
            ' GetNewIND runs after the stub insert, but the stub's ind is still the default 0, so
            ' with a highest ind of 7 the new table receives 8.
            SQLCreazione &= "ind=" & GetNewIND("so_tables", DBConnection) & ","
            SQLCreazione &= "ut='',"
            SQLCreazione &= "eliminable=" & Permessi.ToString() & ","
            SQLCreazione &= "editable=" & Permessi.ToString() & ","
            SQLCreazione &= "displayable=" & Permessi.ToString() & ","

            SQLCreazione &= "syncsel=" & Permessi.ToString() & ","
            SQLCreazione &= "syncyes=" & Permessi.ToString() & ","
            SQLCreazione &= "lgroup='general',"
            SQLCreazione &= "tablename='" & LCase(NomeTab1) & "',"
            Dim objParam As New Dictionary(Of String, Object)
            objParam.Add("TTYPE", 0) 'DEFAULT
            SQLCreazione &= "[param]='" & UT.CONVAP(JsonConvert.SerializeObject(objParam)) & "',"
            SQLCreazione &= "expressions='',"
            ' newlabel is New followed by the table name, e.g. New my_orders, and tablelabel is
            ' the bare name.
            SQLCreazione &= "newlabel='" & UT.CONVAP("New " & NomeTab1) & "',"
            SQLCreazione &= "tablelabel='" & UT.CONVAP(NomeTab1) & "'"
            SQLCreazione &= " WHERE gguid='" & Rgguid & "'"
            If SetSQL(SQLCreazione, DBConnection) = False Then Return False

        Catch ex As Exception
            ErrorN.ErrorCode = "E279"
            ErrorN.ErrorMessage = ex.Message

            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Highest ind plus one, taken from the first row of a descending sort; an empty table or a
    ''' NULL there gives 1, and no connection gives 0. Without error handling, a failed query leaves
    ''' Tab1 Nothing and the exception reaches the caller.
    ''' </summary>
    Public Function GetNewIND(Tablename As String, Optional ByVal DBConnection As OleDbConnection = Nothing) As Single
        If SettaConnessione(DBConnection) = False Then Return 0
        Dim Tab1 As DataTable = GetSQL("Select ind FROM " & Tablename & " order by ind desc", DBConnection)
        If Tab1.Rows.Count = 0 Then
            Return 1
        Else
            If IsDBNull(Tab1.Rows(0)("ind")) Then
                Return 1
            Else
                Return Tab1.Rows(0)("ind") + 1
            End If
        End If
    End Function
    ''' <summary>
    ''' Maps table|field, lower-cased, to the type of every Image, File or Sign field in so_fields
    ''' with eli 0. A repeated pair makes Add throw to the caller.
    ''' </summary>
    Friend Function ElencoCampiFileImmagini(Optional ByVal DBConnection As OleDbConnection = Nothing) As Dictionary(Of String, FieldType)
        If SettaConnessione(DBConnection) = False Then Return Nothing
        Dim GG1 As New Dictionary(Of String, FieldType)
        Dim Tab1 As DataTable = GetSQL("SELECT tablename,fieldname,fieldtype FROM so_fields WHERE (fieldtype = " & CInt(FieldType.Image) & " or fieldtype =" & CInt(FieldType.File) & " or fieldtype =" & CInt(FieldType.Sign) & ") and eli=0", DBConnection)
        For Each R1 As DataRow In Tab1.Rows
            If R1.RowState = DataRowState.Deleted Then Continue For
            GG1.Add(LCase(R1("tablename") & "|" & R1("fieldname")), R1("fieldtype"))
        Next
        Return GG1
    End Function
    ''' <summary>
    ''' Lists the lower-cased table of every Image, File or Sign field with eli 0; a table with two
    ''' such fields appears twice.
    ''' </summary>
    Friend Function ElencoTabelleFileImmagini(Optional ByVal DBConnection As OleDbConnection = Nothing) As List(Of String)
        If SettaConnessione(DBConnection) = False Then Return Nothing
        Dim GG1 As New List(Of String)
        Dim Tab1 As DataTable = GetSQL("SELECT tablename FROM so_fields WHERE (fieldtype = " & CInt(FieldType.Image) & " or fieldtype =" & CInt(FieldType.File) & " or fieldtype =" & CInt(FieldType.Sign) & ") and eli=0", DBConnection)
        For Each R1 As DataRow In Tab1.Rows
            If R1.RowState = DataRowState.Deleted Then Continue For
            GG1.Add(LCase(R1("tablename")))
        Next
        Return GG1
    End Function
    ''' <summary>
    ''' Turns a value received for a field of the given type into an SQL literal. Nothing becomes
    ''' NULL for dates and '' otherwise; text-like types are quoted with quotes doubled; numeric
    ''' types and Check become 0 when not numeric and otherwise have a decimal comma turned into a
    ''' dot, so 12,5 gives 12.5. Types not listed return an empty string.
    ''' </summary>
    Friend Function PreparaCampoDaSincronizzatore(TipoCampo As FieldType, Valore As Object, Optional ByVal DBConnection As OleDbConnection = Nothing) As String
        If SettaConnessione(DBConnection) = False Then Return Nothing
        If IsNothing(Valore) Then
            If TipoCampo = FieldType.DateField Then Return "NULL" Else Return "''"
        End If


        Select Case TipoCampo
            Case FieldType.Text, FieldType.Note, FieldType.Image,
                FieldType.Separator, FieldType.List, FieldType.Email,
                FieldType.Counter, FieldType.SubTable, FieldType.DocumentState,
                FieldType.Tree, FieldType.GeographicLocation, FieldType.Link,
                FieldType.Phone, FieldType.StateList, FieldType.File,
                FieldType.Distributor, FieldType.Sign, FieldType.CheckList,
                FieldType.UsersList, FieldType.Button
                Return "'" & Replace(Valore.ToString(), "'", "''") & "'"
            Case FieldType.Percentage, FieldType.Currency, FieldType.Color,
                FieldType.NumberInteger, FieldType.NumberDecimal, FieldType.NumberIntegerBIG
                If IsNumeric(Valore) = False Then Return "0"
                Return Replace(Valore.ToString(), ",", ".")
            Case FieldType.Check
                If IsNumeric(Valore) = False Then Return "0"
                Return Replace(Valore.ToString(), ",", ".")
            ' Dates arrive as a number whose digits read yyyyMMddHHmmss; zero, empty or
            ' non-numeric values give NULL, as does any component New Date rejects, such as month
            ' 13. An eight-digit value leaves hour, minute and second at 0, because Mid past the
            ' end gives an empty string, which Val reads as 0.
            Case FieldType.DateField
                Try
                    If IsNumeric(Valore) = False Then Return "NULL"
                    If Valore = 0 Then Return "NULL"
                    If Valore.ToString = "" Then Return "NULL"
                    If Valore.ToString = "''" Then Return "NULL"

                    Dim TT As String = Valore.ToString
                    Dim Anno As Integer = Val(Mid(TT, 1, 4))
                    Dim Mese As Integer = Val(Mid(TT, 5, 2))
                    Dim Giorno As Integer = Val(Mid(TT, 7, 2))
                    Dim Ora As Integer = Val(Mid(TT, 9, 2))
                    Dim Minuto As Integer = Val(Mid(TT, 11, 2))
                    Dim Secondo As Integer = Val(Mid(TT, 13, 2))

                    Return NDATASQL(New Date(Anno, Mese, Giorno, Ora, Minuto, Secondo))
                Catch ex As Exception
                    Return "NULL"
                End Try

        End Select
        Return ""
    End Function
    ''' <summary>
    ''' Access gets ' yyyy-MM-dd HH:mm:ss ' with spaces around it, an empty provider ' yyyyMMdd
    ''' HH:mm:ss', with hours, minutes and seconds zero-padded to two digits in both. With DBType
    ''' NothingType the result is an empty string.
    ''' </summary>
    Public Function NDATASQL(Data As Date) As String
        If DBType = DatabaseType.Access Then
            Return " '" & Format(Data, "yyyy-MM-dd HH:mm:ss") & "' "
        ElseIf DBType = DatabaseType.SQLServer Then
            Return " '" & Format(Data, "yyyyMMdd ") & Format(Data.Hour, "00") & ":" & Format(Data.Minute, "00") & ":" & Format(Data.Second, "00") & "'"
        End If
        Return ""
    End Function


End Class
