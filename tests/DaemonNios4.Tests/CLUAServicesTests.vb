' Needs the stand-ins started by stubs/servers.sh with the default seed (demo_db with its customers table).
Public Class CLUAServicesTests

    ''' <summary>
    ''' Shared script prefix that opens demo_db through the demo account. Tests use it only after a
    ''' successful Login.
    ''' </summary>
    Private Const Apri As String = "local db = daemon.loadaccount('demo@example.com').opendatabasecloud('demo_db')" & vbLf

    <Fact>
    Public Sub CloudRowWrittenBySyncReachesASecondCopy()
        StartDaemon()
        Assert.True(Login("demo@example.com", "demo-pass"), MessaggioErrore)
        ' The GUID keeps the name unique, so the row found later belongs to this run even against
        ' server data kept between runs.
        Dim Nome As String = "Scripted " & Guid.NewGuid.ToString
        Dim Testo As String = Esegui("local a = daemon.loadaccount('demo@example.com')" & vbLf &
            "P(a.listdatabases()[1], a.username, a.iduser, a.token)" & vbLf &
            "local db = a.opendatabasecloud('demo_db')" & vbLf &
            "P(db.name(), db.label(), db.see(), db.cloud, db.tidserver, db.sync(), db.tidserver > 0)" & vbLf &
            "local r = db.newdatarow('customers') r.setvalue('name', '" & Nome & "') r.save()" & vbLf &
            "P(db.sync(), daemon.loadaccount('nobody@example.com'), daemon.errormessage)")
        ' Expected: tidserver reads 0 before the first sync and more than 0 after it. Loading an
        ' unknown account gives nil and sets daemon.errormessage.
        Assert.Contains("demo_db demo@example.com 1 tok-demo-0001" & vbNewLine & "demo_db Demo database seed-demo true 0 true true" & vbNewLine &
                        "true nil Account not found: nobody@example.com", Testo)
        ' A second local copy, in another databases folder, gets the row with its own syncs.
        PercorsoDataBase = Path.Combine(StartDaemon(), "altra") & "\"
        Directory.CreateDirectory(PercorsoDataBase)
        ' Login is repeated after the new StartDaemon call, before the script loads the account.
        Assert.True(Login("demo@example.com", "demo-pass"), MessaggioErrore)
        Dim Log As String = PercorsoDataBase & "sync.log"
        ' enablelog is called before sync so the sync is captured by savelog. A count of 1 shows
        ' that the row saved by the first copy arrived.
        Testo = Esegui(Apri & "db.enablelog() P(db.sync(), db.getsql(""SELECT * FROM customers WHERE name='" & Nome & "'"").countrows()) db.savelog([[" & Log & "]])")
        Assert.Contains("true 1" & vbNewLine, Testo)
        Assert.Contains("START SYNC", File.ReadAllText(Log))
        ' The TID kept in the local copy makes the next sync incremental.
        Testo = Esegui(Apri & "local t = db.tidserver P(t > 0, db.sync(), db.tidserver >= t)")
        ' The tidserver read before the sync must be above 0, and the sync must not lower it.
        Assert.Contains("true true true" & vbNewLine & "===", Testo)
    End Sub

    <Fact>
    Public Sub NotificationIsSavedWithItsUsersAndDates()
        StartDaemon()
        Assert.True(Login("demo@example.com", "demo-pass"), MessaggioErrore)
        Dim Testo As String = Esegui(Apri & "db.sync() local n = db.newnotification()" & vbLf &
            "n.title = 'Call ACME' n.description = 'About the order' n.actionallert() n.typebefore = 1 n.repetition = 2" & vbLf &
            "n.datenotification = utility.createdate(2030, 1, 2, 10, 0, 0)" & vbLf &
            "P(n.adduser('second@example.com'), n.adduser('demo@example.com'), n.removeuser('demo@example.com'), #n.listusers(), n.save(), #n.gguid)" & vbLf &
            "P(utility.formatdate(n.datereminder, 'HH:mm'), n.adduser('nobody'), n.errormessage)")
        ' Traced: two adds and one remove leave 1 user, and the gguid has 36 characters. A 10:00
        ' notification with typebefore 1 gets a 09:55 reminder. An unknown user is refused with a
        ' message.
        Assert.Contains("true true true 1 true 36" & vbNewLine & "09:55 false User not found: nobody", Testo)
        ' so_notifications and the users come to the local copy with the sync.
        Dim C As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PercorsoDataBase & "demo_db.mdb")
        C.Open()
        Dim TB As DataTable = LeggiSQL("SELECT * FROM so_notifications WHERE notificationtitle='Call ACME'", C)
        C.Close()
        Dim R As DataRow = TB.Rows(0)
        Assert.Equal("second@example.com", R("uta"))
        Assert.Equal("Call ACME", R("notificationtitle"))
        Assert.Equal(New Date(2030, 1, 2, 10, 0, 0), R("noticedate"))
        ' dateb stores the reminder, 5 minutes before noticedate.
        Assert.Equal(New Date(2030, 1, 2, 9, 55, 0), R("dateb"))
        Assert.Equal(1, R("notificationtype"))
        Assert.Equal(2, R("repeat"))
    End Sub

    <Fact>
    Public Sub EmailReachesTheServerWithItsAttachment()
        Dim Allegato As String = Path.Combine(StartDaemon(), "fattura.txt")
        File.WriteAllText(Allegato, "totale 42")
        ' The mail folder is taken from STUB_STATE when that is set, otherwise from
        ' /tmp/nios-stubs. Files are counted beforehand so growth can be checked at the end.
        Dim Posta As String = Path.Combine(If(Environment.GetEnvironmentVariable("STUB_STATE"), "/tmp/nios-stubs"), "mail", "new")
        Dim Prima As Integer = Directory.GetFiles(Posta).Length
        Dim Oggetto As String = "Report " & Guid.NewGuid.ToString
        Dim Testo As String = Esegui("local m = daemon.newemail()" & vbLf &
            "m.smtpserver = '127.0.0.1' m.portserver = 2525 m.sendfrom = 'daemon@example.com' m.sendto = 'boss@example.com'" & vbLf &
            "m.subject = '" & Oggetto & "' m.body = 'See the file' m.addfile([[" & Allegato & "]]) m.addcc('cc@example.com')" & vbLf &
            "P(m.send(), m.messageerror == '')" & vbLf &
            "m.portserver = 1 P(m.send(), m.messageerror ~= '')")
        ' The send to port 1 fails with messageerror set, and an error block then follows in the
        ' output.
        Assert.Contains("true true" & vbNewLine & "false true" & vbNewLine & "ERROR----", Testo)
        ' Single needs exactly one stored message containing this run's unique subject.
        Dim Messaggio As String = Directory.GetFiles(Posta).Select(Function(F) File.ReadAllText(F)).Single(Function(T) T.Contains(Oggetto))
        Assert.Contains("fattura.txt", Messaggio)
        ' The attachment text appears in the message Base64-encoded from its UTF-8 bytes.
        Assert.Contains(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("totale 42")), Messaggio)
        Assert.Contains("cc@example.com", Messaggio)
        Assert.True(Directory.GetFiles(Posta).Length > Prima)
    End Sub

    <Fact>
    Public Sub HttpGetAndPostReadTheParsedAnswer()
        StartDaemon()
        Dim Porta As Integer
        Dim L As Net.Sockets.TcpListener = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ' Binding port 0 lets the system pick a free port. The listener is stopped straight away
        ' so that HttpListener can take that port.
        L.Start() : Porta = CType(L.LocalEndpoint, Net.IPEndPoint).Port : L.Stop()
        Dim Server As New Net.HttpListener
        Server.Prefixes.Add("http://127.0.0.1:" & Porta & "/")
        Server.Start()
        ' Each request gets a JSON reply echoing the method and the X-Key header, a fixed list
        ' [1,2,3], and the raw body, or null when the body is empty. When Server.Stop makes
        ' GetContext throw, the empty Catch ends the loop.
        Dim T As New Threading.Thread(Sub()
                                          Try
                                              While Server.IsListening
                                                  Dim Ctx As Net.HttpListenerContext = Server.GetContext()
                                                  Dim Corpo As String = New StreamReader(Ctx.Request.InputStream).ReadToEnd
                                                  Dim Risposta As String = "{""method"":""" & Ctx.Request.HttpMethod & """,""key"":""" & Ctx.Request.Headers("X-Key") & """,""list"":[1,2,3],""body"":" & If(Corpo = "", "null", Corpo) & "}"
                                                  Dim B As Byte() = Text.Encoding.UTF8.GetBytes(Risposta)
                                                  Ctx.Response.OutputStream.Write(B, 0, B.Length)
                                                  Ctx.Response.Close()
                                              End While
                                          Catch ex As Exception
                                          End Try
                                      End Sub)
        ' A background thread does not keep the test process alive if the loop is still waiting.
        T.IsBackground = True
        T.Start()
        Try
            Dim Testo As String = Esegui("local h = daemon.newhttprequest() h.addheader('X-Key', 'k1')" & vbLf &
                "local g = h.sendget('http://127.0.0.1:" & Porta & "/a', true) P(g.method, g.key, g.list[3])" & vbLf &
                "local p = h.sendpost('http://127.0.0.1:" & Porta & "/b', {name = 'Alfa', qty = 3}, true) P(p.method, p.body.name, p.body.qty)" & vbLf &
                "h.clearheader() P(string.sub(h.sendget('http://127.0.0.1:" & Porta & "/c', false), 1, 25))")
            ' With true, the reply is parsed into a table, so list[3] is 3 and the posted table
            ' comes back as body. With false, the raw text is returned. After clearheader, key is
            ' empty.
            Assert.Contains("GET k1 3" & vbNewLine & "POST Alfa 3" & vbNewLine & "{""method"":""GET"",""key"":""""", Testo)
        Finally
            ' Stop runs even if an assert fails, which frees the port and ends the listening
            ' thread.
            Server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SpreadsheetLoadsAsRows()
        Dim Foglio As String = Path.Combine(StartDaemon(), "articoli.csv")
        ' The header row names the columns. The quoted field keeps its comma, giving 2 data rows.
        File.WriteAllText(Foglio, "code,description" & vbLf & "A1,Bolt" & vbLf & "B2,""Nut, small""" & vbLf)
        Dim Testo As String = Esegui("local t = daemon.loadspreadsheet([[" & Foglio & "]]) P(t.countrows())" & vbLf &
            "for i, r in ipairs(t.getrows()) do P(r.getvalue('code'), r.getvalue('description')) end")
        ' Nut, small comes back as one value of the description column.
        Assert.Contains("2" & vbNewLine & "A1 Bolt" & vbNewLine & "B2 Nut, small" & vbNewLine, Testo)
    End Sub
End Class
