<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shared set-up of the daemon tests: a fresh copy of the program's folder and database for each
''' test, and one UI thread on which every form of the tests is made and used.
''' </summary>
Public Module TestHelper
    Private UI As Form
    ''' <summary>
    ''' The answer given to every message box that the code under test shows, and the last text shown.
    ''' </summary>
    Public RispostaMessaggi As DialogResult = DialogResult.OK
    Public UltimoMessaggio As String = ""

    Public Sub OnUI(Azione As Action)
        If UI Is Nothing Then
            Dim Pronto As New Threading.ManualResetEvent(False)
            Dim T As New Threading.Thread(Sub()
                                              UI = New Form
                                              Dim H As IntPtr = UI.Handle
                                              Dim Controllo As New Timer With {.Interval = 200}
                                              AddHandler Controllo.Tick, AddressOf ChiudiMessaggi
                                              Controllo.Start()
                                              Pronto.Set()
                                              Application.Run()
                                          End Sub)
            T.SetApartmentState(Threading.ApartmentState.STA)
            T.IsBackground = True
            T.Start()
            Pronto.WaitOne()
        End If
        Dim Errore As Exception = Nothing
        UI.Invoke(Sub()
                      Try
                          Azione()
                      Catch ex As Exception
                          Errore = ex
                      End Try
                  End Sub)
        If Errore IsNot Nothing Then Throw New Exception(Errore.ToString, Errore)
    End Sub

    Private Sub ChiudiMessaggi(sender As Object, e As EventArgs)
        For Each F As Form In Application.OpenForms.Cast(Of Form).ToList
            If F.GetType.Name = "MessageBoxForm" Then
                Dim Campo = F.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                UltimoMessaggio = If(Campo Is Nothing, F.Text, CStr(Campo.GetValue(F)))
                F.DialogResult = RispostaMessaggi
            End If
        Next
    End Sub

    ''' <summary>
    ''' Does what MMain.Main does before the main window, on a fresh copy of the shipped database in
    ''' a new program folder, and returns that folder.
    ''' </summary>
    Public Function StartDaemon() As String
        If CN.State = ConnectionState.Open Then CN.Close()
        Dim Cartella As String = Path.Combine(Path.GetTempPath(), "daemon-test-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(Cartella, "data"))
        Directory.CreateDirectory(Path.Combine(Cartella, "database"))
        Directory.CreateDirectory(Path.Combine(Cartella, "tempupdate"))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "DaemonNios4.mdb"), Path.Combine(Cartella, "data", "DaemonNios4.mdb"))
        PercorsoProgramma = Cartella & "\"
        PercorsoDataBase = PercorsoProgramma & "database\"
        PercorsoTempUpdate = PercorsoProgramma & "tempupdate\"
        SalvaFileInDB = False
        CN.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PercorsoProgramma & "data\DaemonNios4.mdb;Persist Security Info=False"
        CN.Open()
        CaricaTraduzioni()
        CaricaFrammentiLUA()
        LeggiSettaggi()
        UltimoMessaggio = ""
        RispostaMessaggi = DialogResult.OK
        Return Cartella
    End Function

    ''' <summary>
    ''' A new main window on the tests' UI thread, shown as MMain.Main shows it; the previous one is
    ''' closed.
    ''' </summary>
    Public Function NewFMain() As FMain
        OnUI(Sub()
                 If FM IsNot Nothing Then
                     FM.ChiudiProgramma = True
                     FM.Close()
                 End If
                 FM = New FMain
                 FM.Show()
             End Sub)
        Return FM
    End Function

    ' Runs Body as the Run button does and returns the console text; P(...) prints its values on one line.
    Public Function Esegui(Body As String) As String
        Body = "local function P(...) local a, s = table.pack(...), {} for i = 1, a.n do s[i] = tostring(a[i]) end output.print(table.concat(s, ' ')) end " & Body
        Dim F As FMain = NewFMain()
        Dim Testo As String = ""
        OnUI(Sub()
                 F.MemoEdit1.Text = ""
                 F.LanciaScript("prova", Body)
                 Testo = F.MemoEdit1.Text
             End Sub)
        Return Testo
    End Function

    ' The ToolStrip items that show the bars' items, by caption.
    Public Function Voce(Radice As Control, Testo As String) As ToolStripItem
        For Each C As Control In Radice.Controls
            If TypeOf C Is ToolStrip Then
                For Each V As ToolStripItem In CType(C, ToolStrip).Items
                    If V.Text = Testo Then Return V
                Next
            End If
            Dim Trovata As ToolStripItem = Voce(C, Testo)
            If Trovata IsNot Nothing Then Return Trovata
        Next
        Return Nothing
    End Function
End Module
