' Runs Lua scripts from the scripts table on repeating schedules and shows their console output.
' The constructor loads the table into the grid, rolls any overdue nextdate forward and saves it.
' Timer1_Tick launches each Play row whose nextdate falls in the firing window through
' LanciaScript, then moves startdate to the fired time, recomputes nextdate with
' RicalcolaRigaTempoRiga and writes the row back with SalvaRiga; grid edits take the same
' recompute-and-save path. Closing the window hides it to the tray unless ChiudiProgramma was set
' first by the exit or update buttons.
Imports DevExpress.XtraBars
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraGrid.Views.Grid
Imports MoonSharp.Interpreter
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Base

Public Class FMain
    ''' <summary>
    ''' Stays True until the user clicks the tray icon; FMain_Shown hides the window only while it
    ''' is True.
    ''' </summary>
    Public PrimoAvvio As Boolean = True
    ''' <summary>
    ''' Set just before Close by the exit and update buttons, so FormClosing lets the close through
    ''' and disposes the tray icon instead of hiding the window.
    ''' </summary>
    Public ChiudiProgramma As Boolean = False
    ''' <summary>
    ''' Counts the ticks skipped since the last scan; each scan resets it to 0.
    ''' </summary>
    Public ContaSecondi As Integer = 5
    ''' <summary>
    ''' Buttons created by AggiungiVocePopMenu with AggiungiAMenu True; VisualizzaPopMenu hands them
    ''' to PM and ResettaPopMenu removes them from BM again.
    ''' </summary>
    Private BottoniMenuPop As New List(Of BarItem)

    Public Sub New()
        MyBase.New()

        ' Chiamata richiesta da Progettazione Windows Form.
        Me.InitializeComponent()

        ' Aggiungere il codice di inizializzazione dopo la chiamata a InitializeComponent
        ' In this case, set the images for the combo box editor.  
        ' These images are assigned to individual list items.
        Me.RepositoryItemImageComboBox1.SmallImages = Me.ImageCollection1
        Me.RepositoryItemImageComboBox1.LargeImages = Me.ImageCollection1

        ' Create combo box items.
        ' Assign them images and values.
        Dim item0 As New DevExpress.XtraEditors.Controls.ImageComboBoxItem()
        ' These Value strings are what the grid stores in status, and Timer1_Tick fires a row only
        ' when status equals "Play".
        item0.Description = "Play"
        item0.ImageIndex = 0
        item0.Value = "Play"
        Me.RepositoryItemImageComboBox1.Items.Add(item0)

        Dim item1 As New DevExpress.XtraEditors.Controls.ImageComboBoxItem()
        item1.Description = "Pause"
        item1.ImageIndex = 1
        item1.Value = "Pause"
        Me.RepositoryItemImageComboBox1.Items.Add(item1)

        ' These captions are the typestep values RicalcolaRigaTempoRiga accepts, so they must
        ' match its string comparisons exactly.
        RepositoryItemComboBox1.Items.Add("Minutes")
        RepositoryItemComboBox1.Items.Add("Hours")
        RepositoryItemComboBox1.Items.Add("Days")

        BarStaticItem1.Caption = Now
        Me.Text = NomeProgramma + " (" + Me.ProductVersion + " beta)"
        ' The grid must be loaded before AggiornaTempi, which reads its DataSource.
        CaricaTabella()

        AggiornaTempi()
    End Sub

    ''' <summary>
    ''' Rolls every row whose nextdate is already past forward to its next future occurrence and
    ''' saves it, whatever its status, so paused rows are advanced too. Rows with a null nextdate
    ''' are left alone, and any exception, such as a missing DataSource, ends the pass quietly.
    ''' </summary>
    Sub AggiornaTempi()
        Try
            Dim DT As DataTable = GridControl1.DataSource
            For Each rw As DataRow In DT.Rows
                If Not IsDBNull(rw("nextdate")) Then
                    If rw("nextdate") < Now() Then
                        RicalcolaRigaTempoRiga(rw)
                        SalvaRiga(rw)
                    End If
                End If
            Next
            GridControl1.DataSource = DT
        Catch ex As Exception

        End Try

    End Sub
    Private Sub FMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not ChiudiProgramma Then
            ' Unless a real exit was requested, a user closing a Normal window only hides it to the
            ' tray. In any other window state, or on logoff or shutdown, the close goes ahead.
            If Me.WindowState = FormWindowState.Normal And e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
                Me.Hide()
                Me.WindowState = FormWindowState.Minimized
            End If
        Else
            NotifyIcon1.Dispose()
        End If

    End Sub
    Private Sub FMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Icon = My.Resources.logo_dn4
        Timer1.Enabled = True
        ' Collapses the third row of the layout panel to zero height when the form loads.
        TableLayoutPanel1.RowStyles().Item(2).Height = 0


        ' The update button is hidden unless PresenzaAggiornamentiEXE reports an update.
        If Not PresenzaAggiornamentiEXE Then
            BarButtonItem5.Visibility = BarItemVisibility.Never
        End If

    End Sub
    Sub CaricaTabella()
        ' Rows come back ordered by ind, and that order is the order in which the timer scans and
        ' fires them.
        GridControl1.DataSource = LeggiSQL("SELECT * FROM scripts ORDER BY ind", Nothing)
    End Sub

    Private Sub FMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' On the first start outside DebugMode the window goes straight to the tray when at least
        ' one script exists; with an empty table it stays visible.
        If PrimoAvvio Then
            If Not DebugMode Then
                If CType(GridControl1.DataSource, DataTable).Rows.Count > 0 Then
                    Me.Hide()
                End If

            End If
        End If
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick

    End Sub

    Private Sub BarButtonItem1_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem1.ItemClick
        Dim nuovoscript As FScript = New FScript

        nuovoscript.Show()
    End Sub


    Private Sub GridView1_DoubleClick(sender As Object, e As EventArgs) Handles GridView1.DoubleClick
        Dim Mouse As DevExpress.Utils.DXMouseEventArgs = e
        Dim GW As GridView = sender
        If GW.CalcHitInfo(Mouse.Location).InRowCell Then

        End If

    End Sub
    ''' <summary>
    ''' Removing the tracked buttons from BM keeps the items created for one popup from piling up
    ''' before the next.
    ''' </summary>
    Public Sub ResettaPopMenu()
        For Each bt As BarItem In BottoniMenuPop
            BM.Items.Remove(bt)
        Next
        BottoniMenuPop.Clear()
    End Sub

    Public Sub VisualizzaPopMenu(Position As Point)

        ' With no tracked buttons nothing is shown.
        If BottoniMenuPop.Count > 0 Then
            PM.AddItems(BottoniMenuPop.ToArray)
            PM.ShowPopup(Position)
        End If
    End Sub
    ''' <summary>
    ''' Creates the button in BM and stores the Verbo array in its Tag for whoever handles the
    ''' click. A missing image is replaced with the vuoto32 resource. With AggiungiAMenu False the
    ''' button is returned but not tracked, so ResettaPopMenu will not remove it.
    ''' </summary>
    Public Function AggiungiVocePopMenu(Descrizione As String, Verbo As Object(), Immagine As Image, Optional AggiungiAMenu As Boolean = True) As BarItem
        Dim bt As BarItem = BM.Items.CreateButton(Descrizione)
        bt.Tag = Verbo
        If Not IsNothing(Immagine) Then
            bt.Glyph = Immagine
        Else
            bt.Glyph = My.Resources.Resources.vuoto32
        End If

        If AggiungiAMenu Then BottoniMenuPop.Add(bt)
        Return bt
    End Function

    Private Sub BarButtonItem2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem2.ItemClick
        ' Any answer other than No goes ahead; the timer is stopped first so no scan starts while
        ' the form closes.
        If MsgBox("Close program?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, NomeProgramma) <> MsgBoxResult.No Then
            Timer1.Stop()
            ChiudiProgramma = True
            Me.Close()
        End If

    End Sub

    Private Sub GridView1_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles GridView1.CellValueChanged

    End Sub
    ''' <summary>
    ''' Writes the pending editor value into the DataRow at once, so the recompute already sees the
    ''' new startdate, step or typestep. The row is then refreshed and saved, which means every
    ''' value change is written to the database.
    ''' </summary>
    Private Sub GridView1_CellValueChanging(sender As Object, e As CellValueChangedEventArgs) Handles GridView1.CellValueChanging
        Dim Riga As DataRow = GridView1.GetDataRow(GridView1.FocusedRowHandle)

        If Not IsNothing(Riga) Then
            Riga(e.Column.FieldName) = e.Value


            RicalcolaRigaTempoRiga(Riga)

            GridView1.BeginDataUpdate()
            GridView1.RefreshRow(GridView1.FocusedRowHandle)
            GridView1.EndDataUpdate()
            SalvaRiga(Riga)
        End If
    End Sub
    ''' <summary>
    ''' Adds step units to startdate until the result is strictly later than Now, and always adds at
    ''' least one. With startdate 10:00, step 15 and Minutes at 10:40, it tries 10:15, 10:30 and
    ''' 10:45, and stores 10:45. A startdate already in the future still gets one step: tomorrow
    ''' 09:00 with 1 Days gives the day after at 09:00.
    ''' </summary>
    Public Sub RicalcolaRigaTempoRiga(Riga As DataRow)
        Try
            Dim dt As Date = Riga("startdate")
            Dim sp As Integer = Riga("step")
            Dim tp As String = Riga("typestep")
            ' A zero step, or a step type other than Minutes, Hours or Days, leaves nextdate
            ' unchanged. Conversion errors, such as a null startdate, are swallowed and the row
            ' stays as it was.
            If sp = 0 Or (tp <> "Minutes" And tp <> "Hours" And tp <> "Days") Then Exit Sub



            Dim nuovadata As Date = dt
            Dim Continua As Boolean = True

            While Continua = True
                If tp = "Minutes" Then
                    ' A Minutes step below 5 is raised to 5 and written back to the row, so a step
                    ' of 2 is saved as 5.
                    If sp < 5 Then sp = 5
                    nuovadata = nuovadata.AddMinutes(sp)
                End If
                If tp = "Hours" Then
                    nuovadata = nuovadata.AddHours(sp)
                End If
                If tp = "Days" Then
                    nuovadata = nuovadata.AddDays(sp)
                End If
                If nuovadata > Now Then Continua = False
            End While

            Riga("nextdate") = nuovadata
            Riga("step") = sp
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Builds an UPDATE keyed on gguid, doubling single quotes in the text fields and writing both
    ''' dates in a fixed year-month-day pattern. Any failure, such as a null date that CDate cannot
    ''' convert, leaves the row unsaved and is appended to the console with a "!!" prefix.
    ''' </summary>
    Public Sub SalvaRiga(Riga As DataRow)
        Try
            Dim sd As String = Format(CDate(Riga("startdate")), "yyyy-MM-dd HH:mm:ss")
            Dim nd As String = Format(CDate(Riga("nextdate")), "yyyy-MM-dd HH:mm:ss")
            ScriviSQL("UPDATE scripts SET" & _
                      " status='" & Replace(Riga("status").ToString(), "'", "''") & "'," & _
                      " startdate='" & sd & "'," & _
                      " typestep='" & Replace(Riga("typestep").ToString(), "'", "''") & "'," & _
                      " step=" & CStr(Riga("step")) & "," & _
                      " nextdate='" & nd & "'" & _
                      " WHERE gguid='" & Replace(Riga("gguid").ToString(), "'", "''") & "'")
        Catch ex As Exception
            MemoEdit1.Text = MemoEdit1.Text + vbNewLine + "!! " + ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' The scan runs only every sixth tick (about every 6 seconds at the 1000 ms interval). Because
    ''' ContaSecondi starts at 5, the first tick scans at once.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        BarStaticItem1.Caption = Now
        If ContaSecondi < 5 Then
            ContaSecondi +=1
            Exit Sub
        Else
            ContaSecondi=0
        End If

        ' Pushes any edit still open in the grid into the DataTable before the scan reads it.
        GridView1.CloseEditor()
        GridView1.PostEditor()

        Dim DT As DataTable = GridControl1.DataSource
        For Each rw As DataRow In DT.Rows
            ' Reading fields of a Deleted row throws, so such rows and detached ones are skipped.
            If rw.RowState <> DataRowState.Deleted And rw.RowState <> DataRowState.Detached Then
                ' A Play row without a nextdate is skipped, as in AggiornaTempi.
                If rw("status") = "Play" AndAlso Not IsDBNull(rw("nextdate")) Then
                    Dim t As Date = rw("nextdate")
                    ' A script fires when nextdate lies within 5 seconds either side of Now, a
                    ' 10-second window wider than the scan period. A nextdate more than 5 seconds
                    ' in the past, missed while the timer was paused or a script ran long, is not
                    ' run but rolled forward and saved.
                    Dim InizioFinestra As Date = Now.AddSeconds(-5)
                    Dim FineFinestra As Date = InizioFinestra.AddSeconds(10)

                    If t >= InizioFinestra And t <= FineFinestra Then
                        Try
                            LanciaScript(rw("name_script"), rw("body_script"))
                            ' The fired time becomes the new base. An hourly row due at 12:00 that
                            ' fires at 12:00:03 gets startdate 12:00 and nextdate 13:00, so the
                            ' next scan will not fire it again.
                            rw("startdate") = rw("nextdate")
                            RicalcolaRigaTempoRiga(rw)
                            SalvaRiga(rw)
                        Catch ex As Exception

                        End Try
                    ElseIf t < InizioFinestra Then
                        RicalcolaRigaTempoRiga(rw)
                        SalvaRiga(rw)
                    End If

                End If
            End If

        Next


    End Sub
    ''' <summary>
    ''' Uses a new CLUA for each run, so no Lua state carries over between scripts, and routes its
    ''' output to the console. The body passes through PreparaScript before it is run.
    ''' </summary>
    Public Sub LanciaScript(NomeScript As String, Body As String)

        Try
            Dim motoreLua As CLUA = New CLUA
            motoreLua.GestoreErrore.reset()
            motoreLua.GestoreOutput.Testo = MemoEdit1

            Dim lua As Script = motoreLua.InizializzaScript()
            ScriviStartScript("Launch Script - " + NomeScript)
            Dim Comando As String = motoreLua.PreparaScript(Body)
            lua.DoString(Comando)
            ' Together with the next check, any non-empty error code, E000 included, is logged and
            ' skips the end banner, which is written only when the code is empty.
            If motoreLua.GestoreErrore.errorcode <> "" And motoreLua.GestoreErrore.errorcode <> "E000" Then
                ScriviLogErrore(motoreLua.GestoreErrore.errormessage)
                Exit Sub
            End If
            If motoreLua.GestoreErrore.errorcode = "" Then
            Else
                ScriviLogErrore(motoreLua.GestoreErrore.errormessage)
                Exit Sub
            End If
            ScriviStartScript("End Script    - " + NomeScript)
        Catch ex As DynamicExpressionException
            ScriviLogErrore(ex.DecoratedMessage)
            Exit Sub
        Catch ex As InternalErrorException
            ScriviLogErrore(ex.DecoratedMessage)
            Exit Sub
        Catch ex As ScriptRuntimeException
            ScriviLogErrore(ex.DecoratedMessage)
            Exit Sub
        Catch ex As SyntaxErrorException

            ScriviLogErrore(ex.DecoratedMessage)
            Exit Sub
        Catch ex As Exception

            ScriviLogErrore(ex.Message)
            Exit Sub

        End Try
    End Sub
    ''' <summary>
    ''' Appends a timestamped banner to the console and scrolls to the end, so the newest entry
    ''' stays in view.
    ''' </summary>
    Public Sub ScriviStartScript(Testo As String)
        Dim TestoFinale As String = ""
        TestoFinale += "=========================================================================" + vbNewLine
        TestoFinale += Now.ToString + " - " + Testo + vbNewLine
        TestoFinale += "========================================================================="
        MemoEdit1.Text = MemoEdit1.Text + TestoFinale + vbNewLine
        MemoEdit1.SelectionStart = MemoEdit1.Text.Length
        MemoEdit1.ScrollToCaret()
    End Sub
    ''' <summary>
    ''' Writes the same frame as ScriviStartScript, with ERROR rules around it.
    ''' </summary>
    Public Sub ScriviLogErrore(Testo As String)
        Dim TestoFinale As String = ""
        TestoFinale += "ERROR--------------------------------------------------------------------" + vbNewLine
        TestoFinale += Now.ToString + " - " + Testo + vbNewLine
        TestoFinale += "ERROR--------------------------------------------------------------------"
        MemoEdit1.Text = MemoEdit1.Text + TestoFinale + vbNewLine
        MemoEdit1.SelectionStart = MemoEdit1.Text.Length
        MemoEdit1.ScrollToCaret()

    End Sub

    Private Sub BarCheckItem1_CheckedChanged(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarCheckItem1.CheckedChanged
        ' Unchecking stops scheduling and shows Pause; ContaSecondi keeps its value, so the first
        ' scan after resuming comes within six ticks.
        Timer1.Enabled = BarCheckItem1.Checked
        If Timer1.Enabled = False Then
            BarStaticItem1.Caption = "Pause"
        Else
            BarStaticItem1.Caption = Now

        End If

    End Sub

    Private Sub BarButtonItem3_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem3.ItemClick
        ' The account form is modal and is disposed once it closes.
        Dim NS As FAccount = New FAccount
        NS.ShowDialog()
        NS.Dispose()
    End Sub

    Private Sub BarButtonItem4_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem4.ItemClick
        Dim Riga As DataRow = GridView1.GetDataRow(GridView1.FocusedRowHandle)
        If IsNothing(Riga) Then
            MsgBox("Select the script to run", MsgBoxStyle.Exclamation, NomeProgramma)
            Exit Sub
        End If
        ' Runs the focused script at once without touching its startdate or nextdate, so its
        ' schedule stays as it was.
        LanciaScript(Riga("name_script"), Riga("body_script"))

    End Sub

    Private Sub NotifyIcon1_MouseClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseClick
        ' Marks the window as opened by the user, then restores and activates it from the tray.
        PrimoAvvio = False
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.Activate()
        Me.Focus()

    End Sub


    Private Sub BarButtonItem5_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonItem5.ItemClick
        ' When an update file exists and the user confirms, the running executable is first copied
        ' beside itself with an NTID-based ".backup" suffix and the installer is started. A failed
        ' copy does not stop the install. Declining keeps the program running; with no update file
        ' it still exits.
        Dim file As String = PresenzaFileUpdate()
        If file <> "" Then
            If MsgBox("Proceed with installing the update?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, NomeProgramma) <> MsgBoxResult.No Then
                ' backup daemon
                Try
                    Dim File1 As New System.IO.FileInfo(System.Windows.Forms.Application.ExecutablePath)
                    System.IO.File.Copy(System.Windows.Forms.Application.ExecutablePath, File1.DirectoryName + "\" + File1.Name + "." + NTID().ToString + ".backup")
                Catch ex As Exception

                End Try
                Process.Start(file)
            Else
                ' annullato
                Exit Sub
            End If
        End If
        Timer1.Stop()
        ChiudiProgramma = True
        Me.Close()

    End Sub

    Private Sub BarButtonItem6_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonItem6.ItemClick
        Dim NS As FOption = New FOption
        NS.ShowDialog()
        NS.Dispose()
    End Sub

    Private Sub SimpleButton4_Click(sender As Object, e As EventArgs) Handles SimpleButton4.Click
        ' Clears the console.
        MemoEdit1.Text = ""
    End Sub

    Private Sub SimpleButton5_Click(sender As Object, e As EventArgs) Handles SimpleButton5.Click
        Dim sf As New SaveFileDialog()
        sf.Filter = "Text file (*.txt) |*.txt"
        sf.Title = "Save console file"
        sf.CheckPathExists = True
        sf.FileName = "console.txt"

        Dim dr As DialogResult
        dr = sf.ShowDialog()
        ' The console text is saved as it is, and a write failure is shown in a message box.
        If sf.FileName <> "" And dr = DialogResult.OK Then
            Try
                System.IO.File.WriteAllText(sf.FileName, MemoEdit1.Text)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, NomeProgramma)
            End Try

        End If
        sf.Dispose()
    End Sub

    Private Sub BarButtonItem7_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BarButtonItem7.ItemClick
        ' Opens the script editor on the focused row, passing its gguid, name and body, and calls
        ' Aggiorna after the editor is shown.
        Dim Riga As DataRow = GridView1.GetDataRow(GridView1.FocusedRowHandle)
        If IsNothing(Riga) Then
            MsgBox("Select Script to open", MsgBoxStyle.Exclamation, NomeProgramma)
            Exit Sub
        End If
        Dim NS As FScript = New FScript
        NS.GGUID = Riga("gguid")
        NS.Label1.Text = Riga("name_script")
        NS.TestoScript = Riga("body_script")
        NS.Show()
        NS.Aggiorna()
    End Sub
End Class
