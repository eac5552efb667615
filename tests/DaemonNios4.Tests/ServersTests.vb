' Needs the stand-ins started by stubs/servers.sh with the default seed (stubs/servers/seed.json).
Public Class ServersTests

    <Fact>
    Public Sub LoginStoresTheAccountOfASeededUser()
        StartDaemon()
        Assert.True(Login("demo@example.com", "demo-pass"), MessaggioErrore)
        Dim TB As DataTable = LeggiSQL("SELECT * FROM accounts WHERE username='demo@example.com'")
        Assert.Equal(1, TB.Rows.Count)
        Dim Dati As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(DECRIPTA(TB.Rows(0)("data")))
        Assert.Equal("tok-demo-0001", CStr(Dati("token")))
        Assert.Equal("demo_db", CStr(Dati("database")(0)("name")))
        Assert.Equal("demo@example.com", CStr(Dati("database")(0)("mailowner")))
    End Sub

    <Fact>
    Public Sub LoginWithAWrongPasswordGivesTheServersMessage()
        StartDaemon()
        Assert.False(Login("demo@example.com", "wrong"))
        Assert.Equal("Wrong password", MessaggioErrore)
        Assert.Equal(0, LeggiSQL("SELECT * FROM accounts").Rows.Count)
    End Sub

    <Fact>
    Public Sub NewerPackageIsDownloadedAndTheUpdateButtonStartsIt()
        ' Application.ProductVersion, which the check compares, is the test runner's in this
        ' domain; in a new domain without an entry assembly Mono gives the calling assembly's
        ' (DaemonNios4 1.0.0.0), as in the daemon.
        Dim Dominio As AppDomain = AppDomain.CreateDomain("update", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Dominio.DoCallBack(AddressOf Aggiorna)
            Dim Cartella As String = CStr(Dominio.GetData("cartella"))
            Assert.Equal("True True", CStr(Dominio.GetData("esito")))
            Dim Traccia As String = Path.Combine(Cartella, "tempupdate", "update_ran.txt")
            For I As Integer = 1 To 60
                If File.Exists(Traccia) Then Exit For
                Threading.Thread.Sleep(250)
            Next
            Assert.True(File.Exists(Traccia), "the update program did not run")
        Finally
            AppDomain.Unload(Dominio)
        End Try
    End Sub

    Private Shared Sub Aggiorna()
        AppDomain.CurrentDomain.SetData("cartella", StartDaemon())
        ControllaEScaricaAggiornamento()
        Dim Mostrato As Boolean = False
        NewFMain()
        OnUI(Sub()
                 Dim Pulsante As ToolStripItem = Voce(FM, "Update")
                 Mostrato = Pulsante.Available
                 RispostaMessaggi = DialogResult.Yes
                 Pulsante.PerformClick()
             End Sub)
        AppDomain.CurrentDomain.SetData("esito", Mostrato & " " & FM.IsDisposed)
    End Sub

    Private Shared Function Voce(C As Control, Testo As String) As ToolStripItem
        If TypeOf C Is ToolStrip Then
            For Each V As ToolStripItem In CType(C, ToolStrip).Items
                If V.Text = Testo Then Return V
            Next
        End If
        For Each Figlio As Control In C.Controls
            Dim V As ToolStripItem = Voce(Figlio, Testo)
            If V IsNot Nothing Then Return V
        Next
        Return Nothing
    End Function
End Class
