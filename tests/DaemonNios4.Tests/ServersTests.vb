' Needs the stand-ins started by stubs/servers.sh with the default seed (stubs/servers/seed.json).
Public Class ServersTests

    <Fact>
    Public Sub LoginStoresTheAccountOfASeededUser()
        StartDaemon()
        ' MessaggioErrore is the failure text, so a refused login shows why.
        Assert.True(Login("demo@example.com", "demo-pass"), MessaggioErrore)
        Dim TB As DataTable = LeggiSQL("SELECT * FROM accounts WHERE username='demo@example.com'")
        Assert.Equal(1, TB.Rows.Count)
        ' The account data is stored encrypted; DECRIPTA gives the JSON with the token and the
        ' database list.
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
        ' A refused login leaves the accounts table empty.
        Assert.Equal(0, LeggiSQL("SELECT * FROM accounts").Rows.Count)
    End Sub

    <Fact>
    Public Sub NewerPackageIsDownloadedAndTheUpdateButtonStartsIt()
        ' The runner's domain for this assembly has no entry assembly, so the Application.ProductVersion
        ' that the check reads is its caller's, DaemonNios4 1.0.0.0; the stand-in offers 1.0.1.0.
        Dim Cartella As String = StartDaemon()
        Try
            ' Sets PresenzaAggiornamentiEXE when a newer package was downloaded.
            ControllaEScaricaAggiornamento()
            Assert.True(PresenzaAggiornamentiEXE)
            NewFMain()
            OnUI(Sub()
                     Dim Pulsante As ToolStripItem = Voce(FM, "Update")
                     Assert.True(Pulsante.Available)
                     ' Yes answers the confirmation that the update item asks for.
                     RispostaMessaggi = DialogResult.Yes
                     Pulsante.PerformClick()
                 End Sub)
            Assert.True(FM.IsDisposed)
            Dim Traccia As String = Path.Combine(Cartella, "tempupdate", "update_ran.txt")
            ' Polls up to 60 × 250 ms, 15 seconds, for the file the update program writes when it
            ' runs.
            For I As Integer = 1 To 60
                If File.Exists(Traccia) Then Exit For
                Threading.Thread.Sleep(250)
            Next
            Assert.True(File.Exists(Traccia), "the update program did not run")
        Finally
            ' The flag is shared state, so it is cleared even when an assert fails.
            PresenzaAggiornamentiEXE = False
        End Try
    End Sub
End Class
