''' <summary>
''' Runs short Lua scripts through Esegui, each in the folder StartDaemon returns, and checks both
''' the text each run prints and what it leaves in Access files. NuovoAccess copies the template
''' database from the test output's data folder and adds a clienti table holding one row plus an
''' empty lo_syncbox table. The tests then cover output order, reading and writing rows, parameters
''' kept across runs, the error block, the errorn object, the date functions and the rows recorded
''' for sync.
''' </summary>
Public Class CLUACoreTests

    ' An Access file with one table in the shape SalvaDatiRiga writes, and one row.
    Private Function NuovoAccess() As String
        ' File.Copy is called without overwrite, so it throws if clienti.mdb already exists in the
        ' folder StartDaemon returns.
        Dim Percorso As String = Path.Combine(StartDaemon(), "clienti.mdb")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "DaemonNios4.mdb"), Percorso)
        Dim C As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Percorso)
        C.Open()
        Dim CMD As OleDb.OleDbCommand = C.CreateCommand
        ' gguid is the primary key, and the seeded row leaves nato null. Its ind of 4 is the value
        ' the script test sees before getnewind answers 5.
        CMD.CommandText = "CREATE TABLE clienti(gguid VARCHAR(40) PRIMARY KEY, tid DOUBLE, tidc DOUBLE, utc TEXT, ut TEXT, ragione TEXT, nato DATETIME, ind INTEGER)"
        CMD.ExecuteNonQuery()
        CMD.CommandText = "INSERT INTO clienti(gguid,tid,tidc,utc,ut,ragione,ind) VALUES ('g1',0,0,'t','t','Alfa',4)"
        CMD.ExecuteNonQuery()
        ' lo_syncbox starts empty. Rows appear in it only in the cloud test, where they record
        ' changes to clienti.
        CMD.CommandText = "CREATE TABLE lo_syncbox(tablename TEXT, gguid VARCHAR(40), typeoperation INTEGER)"
        CMD.ExecuteNonQuery()
        C.Close()
        Return Percorso
    End Function

    <Fact>
    Public Sub RunPrintsThroughOutputBetweenStartAndEndLines()
        StartDaemon()
        ' Two print calls share one script line. The second prints the evaluated sum, so the
        ' output is 3.
        Dim Testo As String = Esegui("output.print('ciao') output.print(1+2)")
        Dim Inizio As Integer = Testo.IndexOf("Launch Script - prova")
        Assert.True(Inizio >= 0, Testo)
        ' Both prints must come after the start line, in call order, each followed by a newline.
        Assert.True(Testo.IndexOf("ciao" & vbNewLine & "3" & vbNewLine) > Inizio, Testo)
        Assert.True(Testo.IndexOf("End Script    - prova") > Testo.IndexOf("ciao"), Testo)
        Assert.DoesNotContain("ERROR", Testo)
    End Sub

    <Fact>
    Public Sub ScriptReadsAndWritesAnAccessDatabase()
        Dim Percorso As String = NuovoAccess()
        ' The [[ ]] long string passes the Windows path without treating backslashes as escapes.
        ' Lines are joined with vbLf, so the script is split into separate Lua lines.
        Dim Testo As String = Esegui("local db = daemon.opendatabaseaccess([[" & Percorso & "]], 'pw')" & vbLf &
            "local t = db.getsql('SELECT * FROM clienti')" & vbLf &
            "output.print(db.name() .. ' ' .. t.countrows() .. ' ' .. db.getnewind('clienti'))" & vbLf &
            "for i, r in ipairs(t.getrows()) do output.print(r.getvalue('ragione')) r.setvalue('ragione', 'Alfa2') r.save() end" & vbLf &
            "local n = db.newdatarow('clienti')" & vbLf &
            "n.setvalue('ragione', 'Beta') n.setvalue('nato', utility.createdate(2001, 2, 3, 4, 5, 6))" & vbLf &
            "P(n.save(), n.tablename, db.tableexist('clienti'), db.fieldexist('clienti', 'nato'), db.fieldexist('clienti', 'no'))")
        ' Worked values: the name is clienti, there is 1 row, and getnewind gives 5 with ind 4
        ' seeded. The last line is the save result, the tablename, tableexist, and fieldexist for
        ' nato and for the missing column.
        Assert.Contains("clienti 1 5" & vbNewLine & "Alfa" & vbNewLine & "true clienti true true false", Testo)
        Assert.Contains("End Script", Testo)
        Dim C As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Percorso)
        C.Open()
        Dim TB As DataTable = LeggiSQL("SELECT * FROM clienti ORDER BY ragione", C)
        C.Close()
        Assert.Equal(2, TB.Rows.Count)
        ' ORDER BY ragione puts the edited Alfa2 row before the new Beta row.
        Assert.Equal("Alfa2", TB.Rows(0)("ragione"))
        Assert.Equal("Beta", TB.Rows(1)("ragione"))
        Assert.Equal(New Date(2001, 2, 3, 4, 5, 6), TB.Rows(1)("nato"))
        ' The script never set ut or gguid. Saving the new row filled ut with daemon and gguid
        ' with a 36-character GUID string.
        Assert.Equal("daemon", TB.Rows(1)("ut"))
        Assert.Equal(36, CStr(TB.Rows(1)("gguid")).Length)
    End Sub

    <Fact>
    Public Sub ParamIsKeptFromOneRunToTheNext()
        StartDaemon()
        ' This first run only stores 41, so the next Esegui can only see it if the value outlived
        ' the run.
        Assert.Contains("End Script", Esegui("daemon.setparam('conta', 41)"))
        ' 41 + 1 prints 42. A name that was never set reads back as nil.
        Assert.Contains("42" & vbNewLine, Esegui("output.print(daemon.getparam('conta') + 1) output.print(daemon.getparam('nessuno'))"))
        ' A third run overwrites conta with 43 and reads it back.
        Assert.Contains("43" & vbNewLine & "nil" & vbNewLine, Esegui("daemon.setparam('conta', 43) output.print(daemon.getparam('conta')) output.print(daemon.getparam('nessuno'))"))
    End Sub

    <Fact>
    Public Sub ScriptErrorShowsTheErrorBlock()
        StartDaemon()
        ' error sits on the second Lua line, so the line printing dopo never runs.
        Dim Testo As String = Esegui("output.print('prima')" & vbLf & "error('rotto')" & vbLf & "output.print('dopo')")
        Assert.Contains("prima", Testo)
        Assert.Contains("ERROR----", Testo)
        Assert.Contains("rotto", Testo)
        Assert.DoesNotContain("dopo", Testo)
        Assert.DoesNotContain("End Script", Testo)
    End Sub

    <Fact>
    Public Sub FailingCallSetsErrornAndTheObjectMessage()
        Dim Percorso As String = NuovoAccess()
        ' Inserting into the missing table nessuna makes setsql return false. errorn.errorcode is
        ' checked as empty before that call.
        Dim Testo As String = Esegui("local db = daemon.opendatabaseaccess([[" & Percorso & "]], '')" & vbLf &
            "P(errorn.errorcode == '', db.setsql('INSERT INTO nessuna(gguid) VALUES (1)'))" & vbLf &
            "P(errorn.errorcode ~= '', errorn.errormessage == db.errormessage, db.errormessage ~= '')" & vbLf &
            "P(daemon.opendatabaseaccess('/nessuna/x.mdb', ''), daemon.errormessage ~= '')")
        ' Opening a missing path returns nil and sets daemon.errormessage. After that, an error
        ' block follows even though the script never calls error, and the block names x.mdb.
        Assert.Contains("true false" & vbNewLine & "true true true" & vbNewLine & "nil true" & vbNewLine & "ERROR----", Testo)
        Assert.Contains("x.mdb", Testo)
        Assert.DoesNotContain("End Script", Testo)
    End Sub

    <Fact>
    Public Sub DateFunctionsShareOneTimestamp()
        StartDaemon()
        ' t is 2024-01-31 22:30:15, and the next line compares it with the os.time value for the
        ' same fields.
        Dim Testo As String = Esegui("local t = utility.createdate(2024, 1, 31, 22, 30, 15)" & vbLf &
            "output.print(t == os.time{year=2024, month=1, day=31, hour=22, min=30, sec=15})" & vbLf &
            "output.print(utility.formatdate(utility.dateaddmonths(t, 1), 'yyyy-MM-dd HH:mm:ss'))" & vbLf &
            "P(utility.dateday(utility.dateadddays(t, 1)), utility.datehour(t), utility.dateminute(t), utility.datesecond(t), utility.datemonth(t), utility.dateyear(t))" & vbLf &
            "P(utility.datedifminutes(t, utility.dateaddhours(t, 2)), utility.datedifminutes(t, utility.dateaddseconds(t, 119)))" & vbLf &
            "P(utility.tidtotimestamp(20240131223015) == t, utility.dateaddyears(t, 1) - t == 366 * 86400)")
        ' Traced: one month after Jan 31 2024 gives Feb 29, the last day of that leap month. One
        ' day on gives day 1. Two hours give 120 minutes, while 119 seconds give 1 whole minute.
        ' 20240131223015 parses back to t. A year on spans 366 days because it crosses Feb 29.
        Assert.Contains("true" & vbNewLine & "2024-02-29 22:30:15" & vbNewLine & "1 22 30 15 1 2024" & vbNewLine &
                        "120 1" & vbNewLine & "true true" & vbNewLine, Testo)
    End Sub

    <Fact>
    Public Sub ChangesOnACloudDatabaseAreRecordedForTheSync()
        Dim Percorso As String = NuovoAccess()
        ' g0 is inserted before cloud is set. g2 is inserted after, and then every row except B,
        ' namely g0 and g1, is deleted.
        Dim Testo As String = Esegui("local db = daemon.opendatabaseaccess([[" & Percorso & "]], '')" & vbLf &
            "db.setsql(""INSERT INTO clienti(gguid,ragione) VALUES ('g0','X')"")" & vbLf & "db.cloud = true" & vbLf &
            "db.setsql(""INSERT INTO clienti(gguid,ragione) VALUES ('g2','B')"")" & vbLf &
            "db.deletedatarowsql(""DELETE * FROM [clienti] WHERE ragione <> 'B'"")")
        Assert.True(Testo.Contains("End Script"), Testo)
        Dim C As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Percorso)
        C.Open()
        Dim TB As DataTable = LeggiSQL("SELECT * FROM lo_syncbox ORDER BY gguid", C)
        C.Close()
        ' Expected rows: the deletions of g0 and g1 are recorded with typeoperation 1 and the
        ' insert of g2 with 0. The insert of g0 leaves no row because it happened before cloud was
        ' true.
        Assert.Equal({"clienti g0 1", "clienti g1 1", "clienti g2 0"}, TB.Rows.Cast(Of DataRow).Select(Function(R) R("tablename") & " " & R("gguid") & " " & R("typeoperation")).ToArray)
    End Sub
End Class
