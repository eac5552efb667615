' The script editor, accounts and options forms, driven through their own buttons on the tests' UI
' thread. The account test needs the stand-ins started by stubs/servers.sh with the default seed.
Public Class FormsTests

    Private Function Griglia() As DataTable
        Dim DT As DataTable = Nothing
        ' DataSource is read on the UI thread and taken as the DataTable the grid is bound to.
        OnUI(Sub() DT = FM.GridControl1.DataSource)
        Return DT
    End Function

    <Fact>
    Public Sub NewScriptIsSavedAndShownInTheGrid()
        StartDaemon()
        NewFMain()
        OnUI(Sub()
                 FM.BarButtonItem1.PerformClick()
                 ' The item opens a new FScript; Last takes the one just opened.
                 Dim F As FScript = Application.OpenForms.OfType(Of FScript).Last
                 F.TextBox1.Text = "nuovo"
                 F.MemoEdit1.Text = "print('ciao')"
                 F.SimpleButton1.PerformClick()
                 F.Close()
             End Sub)
        Dim DT As DataTable = Griglia()
        Assert.Equal(1, DT.Rows.Count)
        Dim R As DataRow = DT.Rows(0)
        Assert.Equal("nuovo", R("name_script"))
        Assert.Equal("print('ciao')", R("body_script"))
        Assert.Equal("Pause", R("status"))
        Assert.Equal("Minutes", R("typestep"))
        Assert.Equal(5, CInt(R("step")))
        ' A new script gets Pause, Minutes and step 5, so its nextdate is one 5-minute step after
        ' its start.
        Assert.Equal(CDate(R("startdate")).AddMinutes(5), CDate(R("nextdate")))
    End Sub

    <Fact>
    Public Sub NewScriptWithoutNameIsRefused()
        StartDaemon()
        NewFMain()
        OnUI(Sub()
                 ' Made directly and with no name typed, so the save is refused.
                 Dim F As New FScript
                 F.Show()
                 F.MemoEdit1.Text = "print('ciao')"
                 F.SimpleButton1.PerformClick()
                 F.Close()
             End Sub)
        Assert.Equal("Insert the script name", UltimoMessaggio)
        ' Read from the database: the refusal writes nothing.
        Assert.Equal(0, LeggiSQL("SELECT * FROM scripts").Rows.Count)
    End Sub

    <Fact>
    Public Sub EditScriptOpensTheSelectedScriptAndSavesItsBody()
        StartDaemon()
        NewFMain()
        ' With an empty grid the item only asks for a selection.
        OnUI(Sub() FM.BarButtonItem7.PerformClick())
        Assert.Equal("Select Script to open", UltimoMessaggio)
        ScriviSQL("INSERT INTO scripts(gguid,ind,name_script,body_script) VALUES ('g1',1,'uno','vecchio')")
        Dim Mostrato As String = ""
        OnUI(Sub()
                 ' The reload brings the inserted row into the grid, where the edit item finds it.
                 FM.CaricaTabella()
                 FM.BarButtonItem7.PerformClick()
                 Dim F As FScript = Application.OpenForms.OfType(Of FScript).Last
                 Mostrato = F.Label1.Text & "|" & F.MemoEdit1.Text
                 F.MemoEdit1.Text = "print('nuovo')"
                 F.SimpleButton1.PerformClick()
                 F.Close()
             End Sub)
        Assert.Equal("uno|vecchio", Mostrato)
        Assert.Equal("print('nuovo')", Griglia().Rows(0)("body_script"))
        ' Saving an opened script rewrites its body; the row count staying at 1 shows no copy was
        ' added.
        Assert.Equal(1, LeggiSQL("SELECT * FROM scripts").Rows.Count)
    End Sub

    <Fact>
    Public Sub CommandAndFragmentAreInsertedAtTheCaret()
        StartDaemon()
        Dim Comando As String = ComandiLua("daemon")(0).Comando
        ' The first daemon command and the first fragment body, expected at the first leaves of
        ' the two top tree nodes.
        Dim Frammento As String = FrammentiLUA.Values.First()(0).Corpo
        Dim Testo As String = ""
        OnUI(Sub()
                 Dim F As New FScript
                 F.Show()
                 F.MemoEdit1.Text = "AB"
                 ' The caret sits between A and B.
                 F.MemoEdit1.SelectionStart = 1
                 F.TreeView1.SelectedNode = F.TreeView1.Nodes(0).Nodes(0).Nodes(0)
                 F.SimpleButton2.PerformClick()
                 F.TreeView1.SelectedNode = F.TreeView1.Nodes(1).Nodes(0).Nodes(0)
                 F.SimpleButton2.PerformClick()
                 Testo = F.MemoEdit1.Text
                 F.Close()
             End Sub)
        ' Each insertion goes in at the caret and leaves the caret after it, so the fragment
        ' follows the command.
        Assert.Equal("A" & Comando & Frammento & "B", Testo)
    End Sub

    <Fact>
    Public Sub AccountLogsInAndIsListedAndAWrongPasswordShowsTheServersMessage()
        StartDaemon()
        Dim Elenco As String = ""
        OnUI(Sub()
                 Dim F As New FAccount
                 F.Show()
                 F.TextBox1.Text = "demo@example.com"
                 F.TextBox2.Text = "wrong"
                 ' The wrong password is tried first; its message box, closed by the helper,
                 ' leaves the server's text in UltimoMessaggio.
                 F.SimpleButton1.PerformClick()
                 F.TextBox2.Text = "demo-pass"
                 F.SimpleButton1.PerformClick()
                 Elenco = String.Join(",", F.ListBox1.Items.Cast(Of String))
                 F.Close()
             End Sub)
        Assert.Equal("Wrong password", UltimoMessaggio)
        ' Only the account that logged in is listed.
        Assert.Equal("demo@example.com", Elenco)
    End Sub

    <Fact>
    Public Sub OptionsSavedAreReadBackAtNextStart()
        Dim Cartella As String = StartDaemon()
        Dim Mostrato As String = ""
        OnUI(Sub()
                 Dim F As New FOption
                 F.Show()
                 Mostrato = F.TextBox1.Text
                 ' Typed without a trailing backslash; reading it back shows one added.
                 F.TextBox1.Text = Cartella & "\altri"
                 F.CheckBox1.Checked = True
                 F.SimpleButton2.PerformClick()
             End Sub)
        Assert.Equal(Cartella & "\database\", Mostrato)
        PercorsoDataBase = ""
        SalvaFileInDB = False
        ' The globals are cleared first so the values can only come from the saved settings.
        LeggiSettaggi()
        Assert.Equal(Cartella & "\altri\", PercorsoDataBase)
        Assert.True(SalvaFileInDB)
    End Sub
End Class
