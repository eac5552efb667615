' Lua engine of the daemon (MoonSharp): the globals errorn, output, utility and daemon, and the
' database, datatable and datarow objects that scripts get from them.
' Dates travel to and from Lua as timestamps: seconds since 1970-01-01 00:00:00, the Date read as is.
Partial Public Class CLUA

    ''' <summary>
    ''' Both are single objects shared by every script run on this CLUA, and errorn keeps the last
    ''' error until a script calls reset.
    ''' </summary>
    Public GestoreErrore As New LuaErrore
    Public GestoreOutput As New LuaOutput
    ''' <summary>
    ''' Set by InizializzaScript. The Lua tables built by listdatabases, listusers, getrows and
    ''' sendget or sendpost with isparse are bound to it, so InizializzaScript has to run before
    ''' those calls.
    ''' </summary>
    Friend LuaScript As MoonSharp.Interpreter.Script

    Private Shared ReadOnly Epoca As New Date(1970, 1, 1)

    Public Function InizializzaScript() As MoonSharp.Interpreter.Script
        ' Registers every type in this assembly marked MoonSharpUserData so that its objects can
        ' be handed to Lua; this has to come before the Globals assignments.
        MoonSharp.Interpreter.UserData.RegisterAssembly(GetType(CLUA).Assembly)
        LuaScript = New MoonSharp.Interpreter.Script()
        LuaScript.Globals("errorn") = GestoreErrore
        LuaScript.Globals("output") = GestoreOutput
        ' Each call makes a new script with new utility and daemon objects, while errorn and
        ' output stay the same instances.
        LuaScript.Globals("utility") = New LuaUtility(Me)
        LuaScript.Globals("daemon") = New LuaDaemon(Me)
        Return LuaScript
    End Function

    Public Function PreparaScript(Body As String) As String
        Return Body
    End Function

    Friend Sub SegnalaErrore(Codice As String, Messaggio As String)
        ' Only the latest error is kept, and a successful call never clears it, so scripts check
        ' errorn after a call and reset it themselves.
        GestoreErrore.errorcode = Codice
        GestoreErrore.errormessage = Messaggio
    End Sub

    Public Shared Function DataLua(Data As Date) As Double
        ' Floor rounds toward minus infinity: 1970-01-02 00:00:30.5 gives 86430, and half a second
        ' before the epoch gives -1, not 0.
        Return Math.Floor((Data - Epoca).TotalSeconds)
    End Function
    Public Shared Function DataNet(Valore As Double) As Date
        ' The inverse: 86430 gives 1970-01-02 00:00:30.
        Return Epoca.AddSeconds(Valore)
    End Function

    ' A value of a DataRow as Lua gets it: DBNull is nil, a date is a timestamp.
    Friend Shared Function ValoreLua(Valore As Object) As Object
        If IsDBNull(Valore) Then Return Nothing
        If TypeOf Valore Is Date Then Return DataLua(Valore)
        ' Byte arrays and GUIDs reach Lua as the text of ToString; any other value passes through
        ' for MoonSharp to convert.
        If TypeOf Valore Is Byte() OrElse TypeOf Valore Is Guid Then Return Valore.ToString
        Return Valore
    End Function

    <MoonSharp.Interpreter.MoonSharpUserData>
    Partial Public Class LuaDaemon
        Friend Owner As CLUA
        Public errormessage As String = ""

        Friend Sub New(Owner As CLUA)
            Me.Owner = Owner
        End Sub

        ''' <summary>
        ''' Returns False so Boolean methods can Return Errore(...); methods that return objects
        ''' call it and then return nil themselves.
        ''' </summary>
        Friend Function Errore(Codice As String, Messaggio As String) As Boolean
            errormessage = Messaggio
            Owner.SegnalaErrore(Codice, Messaggio)
            Return False
        End Function

        Private Function ComandoParam(SQL As String, ParamArray Valori() As Object) As OleDb.OleDbCommand
            ' OleDb markers are positional, so Valori must follow the order of the ? marks.
            ' Commands run on MMain.CN, the daemon's own database, and never on a Database opened
            ' by a script.
            Dim CMD As New OleDb.OleDbCommand(SQL, MMain.CN)
            For Each V As Object In Valori
                CMD.Parameters.AddWithValue("?", V)
            Next
            Return CMD
        End Function

        ' A nil value removes the parameter.
        Public Function setparam(key As String, value As MoonSharp.Interpreter.DynValue) As Boolean
            errormessage = ""
            Try
                ' Delete then insert keeps at most one row per key; a nil value stops after the
                ' delete.
                ComandoParam("DELETE FROM params WHERE keyparam=?", key).ExecuteNonQuery()
                If Not value.IsNil Then
                    ' ToPrintString turns the value into text, so getparam always returns a
                    ' string: setparam("n", 5) is read back as "5".
                    ComandoParam("INSERT INTO params(keyparam,valueparam) VALUES (?,?)", key, value.ToPrintString).ExecuteNonQuery()
                End If
            Catch ex As Exception
                Return Errore("E101", ex.Message)
            End Try
            Return True
        End Function

        Public Function getparam(key As String) As Object
            errormessage = ""
            Try
                Dim TB As New DataTable
                Dim DA As New OleDb.OleDbDataAdapter(ComandoParam("SELECT valueparam FROM params WHERE keyparam=?", key))
                DA.Fill(TB)
                ' A missing key and a NULL value both give nil.
                If TB.Rows.Count = 0 OrElse IsDBNull(TB.Rows(0)("valueparam")) Then Return Nothing
                Return TB.Rows(0)("valueparam").ToString
            Catch ex As Exception
                Errore("E102", ex.Message)
            End Try
            Return Nothing
        End Function

        Public Function saveconsole(path As String) As Boolean
            errormessage = ""
            Try
                ' Writes the whole current console text; output.clear empties it.
                IO.File.WriteAllText(path, Owner.GestoreOutput.Testo.Text)
            Catch ex As Exception
                Return Errore("E103", ex.Message)
            End Try
            Return True
        End Function

        Public Function opendatabaseaccess(path As String, password As String) As Database
            errormessage = ""
            Try
                Dim DB As New Database(Owner)
                DB.CN = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & path & ";Jet OLEDB:Database Password=" & password)
                DB.CN.Open()
                DB.pathdb = path
                ' For "data\shop.mdb" this gives pathfile "data" and the name and label "shop".
                ' cloud stays False and SN4 unset, so sync refuses this database with E310.
                DB.pathfile = IO.Path.GetDirectoryName(path)
                DB.NomeDatabase = IO.Path.GetFileNameWithoutExtension(path)
                DB.EtichettaDatabase = DB.NomeDatabase
                Return DB
            Catch ex As Exception
                Errore("E104", ex.Message)
            End Try
            Return Nothing
        End Function
    End Class

    <MoonSharp.Interpreter.MoonSharpUserData>
    Partial Public Class Database
        Friend Owner As CLUA
        <MoonSharp.Interpreter.MoonSharpHidden>
        Public CN As OleDb.OleDbConnection
        Public cloud As Boolean = False
        Friend NomeDatabase As String = ""
        Friend EtichettaDatabase As String = ""
        ''' <summary>
        ''' Filled only for cloud databases, from the account's seed entry; see returns it.
        ''' </summary>
        Friend SeedDatabase As String = ""
        Public pathdb As String = ""
        Public pathfile As String = ""
        Public errormessage As String = ""

        Friend Sub New(Owner As CLUA)
            Me.Owner = Owner
        End Sub

        Friend Function Errore(Codice As String, Messaggio As String) As Boolean
            errormessage = Messaggio
            Owner.SegnalaErrore(Codice, Messaggio)
            Return False
        End Function

        Public Function name() As String
            Return NomeDatabase
        End Function
        Public Function label() As String
            Return EtichettaDatabase
        End Function
        Public Function see() As String
            Return SeedDatabase
        End Function

        Public Function fieldexist(tablename As String, fieldname As String) As Boolean
            errormessage = ""
            ' A new helper per call. A non-empty ErrorN message tells a failed check apart from a
            ' plain False, and the result is returned either way.
            Dim DBN As New SyncNios4V2.CDatabaseNios4
            Dim R As Boolean = DBN.ExistsField(tablename, fieldname, CN)
            If DBN.ErrorN.ErrorMessage <> "" Then Errore("E201", DBN.ErrorN.ErrorMessage)
            Return R
        End Function

        Public Function tableexist(tablename As String) As Boolean
            errormessage = ""
            Dim DBN As New SyncNios4V2.CDatabaseNios4
            Dim R As Boolean = DBN.ExistsTable(tablename, CN)
            If DBN.ErrorN.ErrorMessage <> "" Then Errore("E202", DBN.ErrorN.ErrorMessage)
            Return R
        End Function

        Public Function getsql(sql As String) As LuaDataTable
            errormessage = ""
            ' LeggiSQL signals failure with Nothing and leaves the reason in MessaggioErrore.
            Dim TB As DataTable = LeggiSQL(sql, CN)
            If IsNothing(TB) Then
                Errore("E203", MessaggioErrore)
                Return Nothing
            End If
            ' The first word after FROM, with an optional opening bracket, becomes the table name
            ' the rows save to: "SELECT * FROM [orders] o JOIN lines l ON ..." gives orders, so
            ' only the first table counts. With no match, the name is empty.
            Dim M As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(sql, "\bFROM\s+\[?(\w+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return New LuaDataTable(Owner, TB, Me, If(M.Success, M.Groups(1).Value, ""))
        End Function

        Public Function setsql(sql As String) As Boolean
            errormessage = ""
            Try
                Dim CMD As OleDb.OleDbCommand = CN.CreateCommand
                CMD.CommandText = sql
                CMD.ExecuteNonQuery()
            Catch ex As Exception
                Return Errore("E204", ex.Message)
            End Try
            ' On a cloud database, the SQL text itself is handed to SalvainSyncBOX, and only after
            ' it has run without error.
            If cloud Then SalvainSyncBOX(CN, sql)
            Return True
        End Function

        Public Function newdatarow(tablename As String) As LuaDataRow
            errormessage = ""
            ' WHERE 1=0 returns no rows but the full column schema, from which AggiungiRigaVuota
            ' builds the new row.
            Dim TB As DataTable = LeggiSQL("SELECT * FROM " & tablename & " WHERE 1=0", CN)
            If IsNothing(TB) Then
                Errore("E205", MessaggioErrore)
                Return Nothing
            End If
            Dim R As DataRow = AggiungiRigaVuota(TB)
            If IsNothing(R) Then
                Errore("E205", MessaggioErrore)
                Return Nothing
            End If
            ' The row carries this database and the table name, so its save writes back here.
            Return New LuaDataRow(Owner, R, Me, tablename)
        End Function

        Public Function deletedatarow(rigadati As LuaDataRow) As Boolean
            errormessage = ""
            Try
                ' The row must have a gguid column; without one, the lookup throws and the result
                ' is E206.
                Dim GG As String = rigadati.Riga("gguid").ToString
                Dim CMD As New OleDb.OleDbCommand("DELETE FROM " & rigadati.tablename & " WHERE gguid=?", CN)
                CMD.Parameters.AddWithValue("?", GG)
                CMD.ExecuteNonQuery()
                ' Removed rows are passed with 1, here and in deletedatarowsql, whereas
                ' LuaDataRow.save and addsyncbox pass 0.
                If cloud Then SalvainSyncBOX(CN, rigadati.tablename, GG, 1)
            Catch ex As Exception
                Return Errore("E206", ex.Message)
            End Try
            Return True
        End Function

        ' sql is a DELETE statement; on a cloud database each row it removes is recorded for the sync.
        Public Function deletedatarowsql(sql As String) As Boolean
            errormessage = ""
            Try
                Dim Eliminate As New List(Of String)
                Dim Tabella As String = ""
                If cloud Then
                    ' Example: "DELETE * FROM [items] WHERE qty=0" gives group 2 "FROM [items]
                    ' WHERE qty=0" and group 3 "items", so the next query is "SELECT gguid FROM
                    ' [items] WHERE qty=0".
                    Dim M As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(sql, "^\s*DELETE\s+(\*\s+)?(FROM\s+\[?(\w+).*)", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
                    If M.Success Then
                        Tabella = M.Groups(3).Value
                        ' The gguids are read before the delete, because afterwards the rows are
                        ' gone. If the pattern or the SELECT fails, the delete still runs, but
                        ' nothing is recorded.
                        Dim TB As DataTable = LeggiSQL("SELECT gguid " & M.Groups(2).Value, CN)
                        If Not IsNothing(TB) Then
                            For Each R As DataRow In TB.Rows
                                Eliminate.Add(R("gguid").ToString)
                            Next
                        End If
                    End If
                End If
                Dim CMD As OleDb.OleDbCommand = CN.CreateCommand
                CMD.CommandText = sql
                CMD.ExecuteNonQuery()
                ' Rows are recorded only after ExecuteNonQuery has succeeded; on an Access
                ' database the list stays empty.
                For Each GG As String In Eliminate
                    SalvainSyncBOX(CN, Tabella, GG, 1)
                Next
            Catch ex As Exception
                Return Errore("E207", ex.Message)
            End Try
            Return True
        End Function

        Public Function getnewind(tablename As String) As Double
            errormessage = ""
            Try
                ' A failure returns 0 with E208 set.
                Return New SyncNios4V2.CDatabaseNios4().GetNewIND(tablename, CN)
            Catch ex As Exception
                Errore("E208", ex.Message)
            End Try
            Return 0
        End Function

        Public Function dbnull(value As Object) As Boolean
            ' True for both nil from Lua and DBNull, matching ValoreLua, which turns DBNull into
            ' nil.
            Return IsNothing(value) OrElse IsDBNull(value)
        End Function

        Public Sub addsyncbox(tablename As String, gguid As String)
            ' Records the row with 0, as LuaDataRow.save does; does nothing on a database that is
            ' not cloud.
            If cloud Then SalvainSyncBOX(CN, tablename, gguid, 0)
        End Sub
    End Class
End Class

<MoonSharp.Interpreter.MoonSharpUserData>
Public Class LuaErrore
    Public errorcode As String = ""
    Public errormessage As String = ""
    ''' <summary>
    ''' The only way the error fields are cleared; SegnalaErrore merely overwrites them.
    ''' </summary>
    Public Sub reset()
        errorcode = ""
        errormessage = ""
    End Sub
End Class

<MoonSharp.Interpreter.MoonSharpUserData>
Public Class LuaOutput
    ''' <summary>
    ''' Must be set by the host before any print, clear or saveconsole.
    ''' </summary>
    <MoonSharp.Interpreter.MoonSharpHidden>
    Public Testo As DevExpress.XtraEditors.MemoEdit

    Public Sub print(value As Object)
        ' FromObject with no script converts the value, so nil, numbers and tables print as Lua
        ' would show them; the whole text is reassigned for each line.
        Testo.Text = Testo.Text & MoonSharp.Interpreter.DynValue.FromObject(Nothing, value).ToPrintString & vbNewLine
        ' Moving the caret to the end and scrolling keeps the newest line in view.
        Testo.SelectionStart = Testo.Text.Length
        Testo.ScrollToCaret()
    End Sub
    Public Sub clear()
        Testo.Text = ""
    End Sub
End Class

<MoonSharp.Interpreter.MoonSharpUserData>
Public Class LuaDataTable
    Friend Owner As CLUA
    Friend Tabella As DataTable
    Friend DB As CLUA.Database
    ''' <summary>
    ''' The table name the rows inherit; empty when getsql found no FROM and for a spreadsheet.
    ''' </summary>
    Friend NomeTabella As String

    Friend Sub New(Owner As CLUA, Tabella As DataTable, DB As CLUA.Database, NomeTabella As String)
        Me.Owner = Owner
        Me.Tabella = Tabella
        Me.DB = DB
        Me.NomeTabella = NomeTabella
    End Sub

    Public Function countrows() As Integer
        Return Tabella.Rows.Count
    End Function

    Public Function getrows() As MoonSharp.Interpreter.Table
        Dim T As New MoonSharp.Interpreter.Table(Owner.LuaScript)
        For Each R As DataRow In Tabella.Rows
            ' Each call wraps the same DataRows in new LuaDataRow objects, so changes made through
            ' setvalue show in later getrows calls.
            T.Append(MoonSharp.Interpreter.UserData.Create(New LuaDataRow(Owner, R, DB, NomeTabella)))
        Next
        Return T
    End Function

    Public Function adddatarow() As LuaDataRow
        ' The new row joins Tabella, so countrows grows by one, and it carries DB and NomeTabella
        ' for its save.
        Dim R As DataRow = AggiungiRigaVuota(Tabella)
        If IsNothing(R) Then
            Owner.SegnalaErrore("E301", MessaggioErrore)
            Return Nothing
        End If
        Return New LuaDataRow(Owner, R, DB, NomeTabella)
    End Function
End Class

<MoonSharp.Interpreter.MoonSharpUserData>
Public Class LuaDataRow
    Friend Owner As CLUA
    Friend Riga As DataRow
    Friend DB As CLUA.Database
    Public tablename As String

    Friend Sub New(Owner As CLUA, Riga As DataRow, DB As CLUA.Database, NomeTabella As String)
        Me.Owner = Owner
        Me.Riga = Riga
        Me.DB = DB
        Me.tablename = NomeTabella
    End Sub

    Private Function Errore(Codice As String, Messaggio As String) As Boolean
        ' Rows from a spreadsheet have no database, so for them only errorn gets the message.
        If Not IsNothing(DB) Then DB.errormessage = Messaggio
        Owner.SegnalaErrore(Codice, Messaggio)
        Return False
    End Function

    Public Function getvalue(column As String) As Object
        Try
            ' An unknown column makes the indexer throw, giving E401 and nil.
            Return CLUA.ValoreLua(Riga(column))
        Catch ex As Exception
            Errore("E401", ex.Message)
        End Try
        Return Nothing
    End Function

    Public Function setvalue(column As String, value As Object) As Boolean
        Try
            If IsNothing(value) Then
                Riga(column) = DBNull.Value
            ElseIf Riga.Table.Columns(column).DataType Is GetType(Date) AndAlso IsNumeric(value) Then
                Riga(column) = CLUA.DataNet(value)
            Else
                ' Other values rely on DataRow's conversion to the column type; a mismatch throws
                ' and returns False with E402.
                Riga(column) = value
            End If
        Catch ex As Exception
            Return Errore("E402", ex.Message)
        End Try
        Return True
    End Function

    Public Function save() As Boolean
        If IsNothing(DB) Then Return Errore("E403", "The row does not belong to a database")
        DB.errormessage = ""
        ' SalvaDatiRiga gets the literal "daemon" and the database's connection; its failure text
        ' comes from MessaggioErrore.
        If SalvaDatiRiga(tablename, Riga, "daemon", DB.CN) = False Then Return Errore("E403", MessaggioErrore)
        ' On a cloud database the row needs a gguid column, which is read after the save.
        If DB.cloud Then SalvainSyncBOX(DB.CN, tablename, Riga("gguid").ToString, 0)
        Return True
    End Function
End Class

<MoonSharp.Interpreter.MoonSharpUserData>
Public Class LuaUtility
    Friend Owner As CLUA

    Friend Sub New(Owner As CLUA)
        Me.Owner = Owner
    End Sub

    Public Function savefiledialog(title As String, filter As String, filename As String) As String
        Try
            Dim D As New SaveFileDialog With {.Title = title, .Filter = filter, .FileName = filename}
            ' Cancel and a failed dialog both give an empty string; only a failure sets E501.
            If D.ShowDialog() = DialogResult.OK Then Return D.FileName
        Catch ex As Exception
            Owner.SegnalaErrore("E501", ex.Message)
        End Try
        Return ""
    End Function
    Public Function openfiledialog(title As String, filter As String, filename As String) As String
        Try
            Dim D As New OpenFileDialog With {.Title = title, .Filter = filter, .FileName = filename}
            If D.ShowDialog() = DialogResult.OK Then Return D.FileName
        Catch ex As Exception
            Owner.SegnalaErrore("E502", ex.Message)
        End Try
        Return ""
    End Function
    Public Function openfolderdialog() As String
        Dim D As New FolderBrowserDialog
        ' Cancel gives an empty string.
        If D.ShowDialog() = DialogResult.OK Then Return D.SelectedPath
        Return ""
    End Function

    Public Function tid() As Double
        Return NTID()
    End Function
    Public Function gguid() As String
        Return Guid.NewGuid.ToString
    End Function
    Public Function getnow() As Double
        ' Now is local time and is converted as is.
        Return CLUA.DataLua(Now)
    End Function
    Public Function tidtotimestamp(tid As Double) As Double
        ' NumToTid turns the tid into a Date, which then becomes a timestamp like any other.
        Return CLUA.DataLua(NumToTid(tid))
    End Function

    Public Function formatdate(timestamp As Double, format As String) As String
        ' format is a .NET date format string: "yyyy-MM-dd" turns 86400 into "1970-01-02".
        Return CLUA.DataNet(timestamp).ToString(format)
    End Function
    Public Function formatnum(number As Double, numberdecimal As Integer) As String
        ' FormatNumber follows the current culture, so separators depend on the machine settings.
        Return FormatNumber(number, numberdecimal)
    End Function
    Public Function datetostring(timestamp As Double) As String
        Return CLUA.DataNet(timestamp).ToString
    End Function

    Public Function datesecond(timestamp As Double) As Integer
        Return CLUA.DataNet(timestamp).Second
    End Function
    Public Function dateminute(timestamp As Double) As Integer
        Return CLUA.DataNet(timestamp).Minute
    End Function
    Public Function datehour(timestamp As Double) As Integer
        Return CLUA.DataNet(timestamp).Hour
    End Function
    Public Function dateday(timestamp As Double) As Integer
        Return CLUA.DataNet(timestamp).Day
    End Function
    Public Function datemonth(timestamp As Double) As Integer
        Return CLUA.DataNet(timestamp).Month
    End Function
    Public Function dateyear(timestamp As Double) As Integer
        Return CLUA.DataNet(timestamp).Year
    End Function

    Public Function createdate(years As Integer, months As Integer, days As Integer, Optional hours As Integer = 0, Optional minutes As Integer = 0, Optional seconds As Integer = 0) As Double
        Try
            ' An impossible date, such as 31 February, makes the constructor throw; the result is
            ' then 0 with E503, which is also the epoch's own timestamp.
            Return CLUA.DataLua(New Date(years, months, days, hours, minutes, seconds))
        Catch ex As Exception
            Owner.SegnalaErrore("E503", ex.Message)
        End Try
        Return 0
    End Function
    Public Function datedifminutes(timestampstart As Double, timestampend As Double) As Double
        ' Fix truncates toward zero: 150 seconds gives 2, and -150 gives -2.
        Return Fix((timestampend - timestampstart) / 60)
    End Function

    Public Function dateadddays(timestamp As Double, number As Double) As Double
        ' Days, hours, minutes and seconds accept fractions, so dateadddays(0, 1.5) gives 129600;
        ' months and years take whole numbers.
        Return CLUA.DataLua(CLUA.DataNet(timestamp).AddDays(number))
    End Function
    Public Function dateaddmonths(timestamp As Double, number As Integer) As Double
        Return CLUA.DataLua(CLUA.DataNet(timestamp).AddMonths(number))
    End Function
    Public Function dateaddyears(timestamp As Double, number As Integer) As Double
        Return CLUA.DataLua(CLUA.DataNet(timestamp).AddYears(number))
    End Function
    Public Function dateaddhours(timestamp As Double, number As Double) As Double
        Return CLUA.DataLua(CLUA.DataNet(timestamp).AddHours(number))
    End Function
    Public Function dateaddminutes(timestamp As Double, number As Double) As Double
        Return CLUA.DataLua(CLUA.DataNet(timestamp).AddMinutes(number))
    End Function
    Public Function dateaddseconds(timestamp As Double, number As Double) As Double
        Return CLUA.DataLua(CLUA.DataNet(timestamp).AddSeconds(number))
    End Function

    Public Function isnum(value As Object) As Boolean
        Return IsNumeric(value)
    End Function
    Public Function convap(value As String) As String
        Return MMain.CONVAP(value)
    End Function
    ' Decimal comma to point, as numbers are written in SQL.
    Public Function convi(value As Object) As String
        ' "3,5" becomes "3.5".
        Return Replace(CStr(value), ",", ".")
    End Function
    Public Function stringwithspace(value As String, space As Integer) As String
        ' Pads with spaces or cuts to exactly space characters: ("ab", 5) gives "ab   ",
        ' ("abcdef", 3) gives "abc", and a negative space gives "".
        Return Left(value & New String(" "c, Math.Max(space, 0)), Math.Max(space, 0))
    End Function
    Public Function stringreplace(expression As String, find As String, replacement As String) As String
        Return Replace(expression, find, replacement)
    End Function
    Public Function stringtrim(expression As String) As String
        Return Trim(expression)
    End Function

    Public Function savestringtofile(path As String, value As String) As Boolean
        Try
            IO.File.WriteAllText(path, value)
        Catch ex As Exception
            Owner.SegnalaErrore("E504", ex.Message)
            Return False
        End Try
        Return True
    End Function
    Public Function readtringtofile(path As String) As String
        Try
            Return IO.File.ReadAllText(path)
        Catch ex As Exception
            Owner.SegnalaErrore("E505", ex.Message)
        End Try
        ' A failed read returns "", just as an empty file does; errorn tells them apart.
        Return ""
    End Function
    Public Function isexitfile(path As String) As Boolean
        Return IO.File.Exists(path)
    End Function
End Class
