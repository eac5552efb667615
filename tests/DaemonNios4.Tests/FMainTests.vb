' The main window driven as a user does: its toolbar items and the cells of its scripts grid, through
' FMain's own handlers, on the tests' UI thread.
Public Class FMainTests

    ' The main window with the scripts table loaded after the given rows were written.
    Private Sub ConRighe(ParamArray Righe As String())
        ' StartDaemon has to come first: it puts in a fresh database copy, so the window NewFMain
        ' builds and the rows inserted after it all use that copy.
        StartDaemon()
        NewFMain()
        For Each R As String In Righe
            ' Each argument is a whole VALUES tuple in the column order listed here, with
            ' apostrophes doubled inside SQL literals; a failed insert stops the test at once.
            Assert.True(ScriviSQL("INSERT INTO scripts(gguid,ind,name_script,body_script,status,startdate,typestep,step,nextdate) VALUES " & R))
        Next
        ' Rows written after the window exists reach the grid only through this reload on the UI
        ' thread.
        OnUI(Sub() FM.CaricaTabella())
    End Sub

    Private Function Griglia() As DataGridView
        Return FM.GridControl1.Controls.OfType(Of DataGridView).First
    End Function

    Private Function Cella(Riga As Integer, Campo As String) As DataGridViewCell
        Dim G As DataGridView = Griglia()
        ' The column is found by the table field it is bound to, so header text and column order
        ' do not matter; First throws if no column is bound to Campo.
        Return G.Rows(Riga).Cells(G.Columns.Cast(Of DataGridViewColumn).First(Function(C) C.DataPropertyName = Campo).Index)
    End Function

    Private Function Riga(GGUID As String) As DataRow
        ' Reads the database, not the grid, so asserts see what was saved; Rows(0) throws when no
        ' row has that gguid.
        Return LeggiSQL("SELECT * FROM scripts WHERE gguid='" & GGUID & "'").Rows(0)
    End Function

    <Fact>
    Public Sub StepTypedInTheGridRecomputesAndSavesNextDate()
        Dim Inizio As Date = Now.AddMinutes(-100)
        ' Sub-second ticks are cut because the date goes through a seconds-only string into the
        ' database and back, and the exact equality checks below would fail on leftover ticks.
        Inizio = Inizio.AddTicks(-(Inizio.Ticks Mod TimeSpan.TicksPerSecond))
        Dim D As String = Format(Inizio, "yyyy-MM-dd HH:mm:ss")
        ConRighe("('g1',1,'uno','x=1','Pause','" & D & "','Minutes',5,'" & D & "')")
        OnUI(Sub()
                 Dim G As DataGridView = Griglia()
                 G.CurrentCell = Cella(0, "step")
                 ' Editing through BeginEdit, the editing control and EndEdit runs the grid's own
                 ' end-of-edit handling, as typing into the cell does.
                 G.BeginEdit(True)
                 G.EditingControl.Text = "30"
                 G.EndEdit()
             End Sub)
        Dim R As DataRow = Riga("g1")
        Assert.Equal(30, CInt(R("step")))
        ' 100 minutes ago + 4 steps of 30 is the first time after now.
        Assert.Equal(Inizio.AddMinutes(120), CDate(R("nextdate")))
        Dim Mostrata As Object = Nothing
        ' The shown value is read too, so the grid row was refreshed as well as the database.
        OnUI(Sub() Mostrata = Cella(0, "nextdate").Value)
        Assert.Equal(Inizio.AddMinutes(120), CDate(Mostrata))
    End Sub

    <Fact>
    Public Sub TypeStepChosenInTheDropDownIsSaved()
        Dim D As String = Format(Now.AddHours(-5), "yyyy-MM-dd HH:mm:ss")
        ConRighe("('g1',1,'uno','x=1','Pause','" & D & "','Minutes',2,'" & D & "')")
        OnUI(Sub()
                 Dim G As DataGridView = Griglia()
                 G.CurrentCell = Cella(0, "typestep")
                 G.BeginEdit(True)
                 ' The typestep column edits through a drop-down, so its editing control is taken
                 ' as a ComboBox; IndexOf gives -1 if Days is not among its items.
                 Dim Lista As ComboBox = G.EditingControl
                 Lista.SelectedIndex = Lista.Items.IndexOf("Days")
                 G.EndEdit()
             End Sub)
        Dim R As DataRow = Riga("g1")
        Assert.Equal("Days", R("typestep"))
        ' A start 5 hours ago plus one step of 2 days is already after now, so a single step is
        ' expected.
        Assert.Equal(CDate(R("startdate")).AddDays(2), CDate(R("nextdate")))
    End Sub

    <Fact>
    Public Sub TimerButtonPausesAndResumesTheScheduler()
        ConRighe()
        Dim Attivo As Boolean
        Dim Stato As String = ""
        OnUI(Sub()
                 Voce(FM, "Timer").PerformClick()
                 Attivo = FM.Timer1.Enabled
                 Stato = FM.Controls.OfType(Of Control).SelectMany(Function(C) C.Controls.OfType(Of StatusStrip)).First.Items(0).Text
             End Sub)
        Assert.False(Attivo)
        Assert.Equal("Pause", Stato)
        OnUI(Sub()
                 Voce(FM, "Timer").PerformClick()
                 Attivo = FM.Timer1.Enabled
                 Stato = FM.BarStaticItem1.Caption
             End Sub)
        Assert.True(Attivo)
        ' After resuming, the status caption holds a date; Stato is passed so a failure shows it.
        Assert.True(IsDate(Stato), Stato)
    End Sub

    <Fact>
    Public Sub RunRunsTheSelectedRow()
        Dim D As String = Format(Now, "yyyy-MM-dd HH:mm:ss")
        ' Both rows are paused, so only the Run click can launch them; Run takes the script from
        ' the current row.
        ConRighe("('g1',1,'uno','output.print(''primo'')','Pause','" & D & "','Minutes',5,'" & D & "')",
                 "('g2',2,'due','output.print(''secondo'')','Pause','" & D & "','Minutes',5,'" & D & "')")
        Dim Testo As String = ""
        OnUI(Sub()
                 Griglia().CurrentCell = Cella(1, "name_script")
                 Voce(FM, "Run").PerformClick()
                 Testo = FM.MemoEdit1.Text
             End Sub)
        Assert.Contains("Launch Script - due", Testo)
        Assert.Contains("secondo", Testo)
        ' The first script's output being absent shows that only the selected row ran.
        Assert.DoesNotContain("primo", Testo)
    End Sub

    <Fact>
    Public Sub RunWithNoScriptAsksToSelectOne()
        ConRighe()
        Dim Testo As String = Nothing
        OnUI(Sub()
                 Voce(FM, "Run").PerformClick()
                 Testo = FM.MemoEdit1.Text
             End Sub)
        Assert.Equal("Select the script to run", UltimoMessaggio)
        Assert.Equal("", Testo)
    End Sub

    <Fact>
    Public Sub TimerRunsAPlayScriptWhenItsNextDateComesAndReschedulesIt()
        Dim Prossima As Date = Now.AddSeconds(2)
        Prossima = Prossima.AddTicks(-(Prossima.Ticks Mod TimeSpan.TicksPerSecond))
        Dim D As String = Format(Prossima, "yyyy-MM-dd HH:mm:ss")
        ' Both rows have the same due time and differ only in status, so the paused one must not
        ' run.
        ConRighe("('g1',1,'uno','output.print(''dal timer'')','Play','" & D & "','Minutes',5,'" & D & "')",
                 "('g2',2,'due','output.print(''in pausa'')','Pause','" & D & "','Minutes',5,'" & D & "')")
        Dim Testo As String = ""
        ' Polls up to 20 × 500 ms, 10 seconds, for the End Script line, reading the console on the
        ' UI thread.
        For I As Integer = 1 To 20
            Threading.Thread.Sleep(500)
            OnUI(Sub() Testo = FM.MemoEdit1.Text)
            If Testo.Contains("End Script") Then Exit For
        Next
        Assert.Contains("Launch Script - uno", Testo)
        Assert.Contains("dal timer", Testo)
        Assert.DoesNotContain("in pausa", Testo)
        Assert.Equal(Prossima, CDate(Riga("g1")("startdate")))
        ' startdate moves to the due time and nextdate one 5-minute step after it.
        Assert.Equal(Prossima.AddMinutes(5), CDate(Riga("g1")("nextdate")))
    End Sub

    <Fact>
    Public Sub TimerSkipsAPlayRowWithoutNextDateAndRollsAMissedOneForward()
        Dim Prossima As Date = Now.AddSeconds(2)
        Prossima = Prossima.AddTicks(-(Prossima.Ticks Mod TimeSpan.TicksPerSecond))
        ' At 40 seconds before the due row, this nextdate is already past when the window is made.
        Dim Persa As Date = Prossima.AddSeconds(-40)
        Dim D As String = Format(Prossima, "yyyy-MM-dd HH:mm:ss"), P As String = Format(Persa, "yyyy-MM-dd HH:mm:ss")
        ' The missed row started one step before its nextdate: rolled forward, it keeps that start.
        ConRighe("('g1',1,'senza data','output.print(''senza data'')','Play','" & D & "','Minutes',5,NULL)",
                 "('g2',2,'persa','output.print(''persa'')','Play','" & Format(Persa.AddMinutes(-5), "yyyy-MM-dd HH:mm:ss") & "','Minutes',5,'" & P & "')",
                 "('g3',3,'dovuta','output.print(''dovuta'')','Play','" & D & "','Minutes',5,'" & D & "')")
        ' Read from the database: a scan that throws leaves the UI thread in the error dialog.
        For I As Integer = 1 To 20
            Threading.Thread.Sleep(500)
            ' g3's nextdate changing marks the scan that launched the due row; the wait is bounded
            ' to 10 seconds.
            If CDate(Riga("g3")("nextdate")) <> Prossima Then Exit For
        Next
        Assert.Equal(Prossima.AddMinutes(5), CDate(Riga("g3")("nextdate")))
        Assert.Equal(Persa.AddMinutes(-5), CDate(Riga("g2")("startdate")))
        ' Worked case: startdate Persa-5 min stays, and nextdate goes from Persa to Persa+5 min,
        ' about 4 min 22 s after the test began.
        Assert.Equal(Persa.AddMinutes(5), CDate(Riga("g2")("nextdate")))
        Assert.True(IsDBNull(Riga("g1")("nextdate")))
        Dim Testo As String = ""
        OnUI(Sub() Testo = FM.MemoEdit1.Text)
        Assert.Contains("Launch Script - dovuta", Testo)
        ' The missed row is rescheduled without being launched, and the row with no nextdate is
        ' neither run nor given one.
        Assert.DoesNotContain("Launch Script - persa", Testo)
        Assert.DoesNotContain("Launch Script - senza data", Testo)
    End Sub

    <Fact>
    Public Sub RecalculationLeavesAStepTypeOtherThanMinutesHoursOrDaysAlone()
        Dim D As String = Format(Now.AddHours(-1), "yyyy-MM-dd HH:mm:ss")
        ConRighe("('g1',1,'uno','x=1','Pause','" & D & "','',5,'" & D & "')")
        Dim R As DataRow = Riga("g1")
        ' Called on a worker task with a 5-second wait, so a recalculation that never returns
        ' fails the test instead of hanging the run.
        Dim Calcolo As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub() FM.RicalcolaRigaTempoRiga(R))
        Assert.True(Calcolo.Wait(5000), "the recalculation does not end")
        Assert.Equal(CDate(D), CDate(R("nextdate")))
    End Sub

    <Fact>
    Public Sub ClosingHidesToTheTrayAndCloseExitsAfterAsking()
        ConRighe()
        Dim Visibile, Chiusa As Boolean
        OnUI(Sub()
                 ' A plain Close is expected to leave the window hidden; it is then restored and
                 ' shown so the close item acts on a visible window.
                 FM.Close()
                 Visibile = FM.Visible
                 FM.WindowState = FormWindowState.Normal
                 FM.Show()
                 ' Yes answers the Close program? question.
                 RispostaMessaggi = DialogResult.Yes
                 FM.BarButtonItem2.PerformClick()
                 Chiusa = FM.IsDisposed Or Not FM.Visible
             End Sub)
        Assert.False(Visibile)
        Assert.Equal("Close program?", UltimoMessaggio)
        Assert.True(Chiusa)
        ' The close item sets ChiudiProgramma, the same flag NewFMain sets before closing a window
        ' for good.
        Assert.True(FM.ChiudiProgramma)
    End Sub

    <Fact>
    Public Sub ConsoleIsClearedByX()
        ConRighe()
        Dim Testo As String = Nothing
        OnUI(Sub()
                 ' A start line is written first so the console has text for the clear to remove.
                 FM.ScriviStartScript("prova")
                 ' The button takes no focus (AllowFocus False), so PerformClick would skip it: click it as the mouse does.
                 GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(FM.SimpleButton4, {EventArgs.Empty})
                 Testo = FM.MemoEdit1.Text
             End Sub)
        Assert.Equal("", Testo)
    End Sub
End Class
