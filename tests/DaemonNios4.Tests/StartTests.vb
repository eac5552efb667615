''' <summary>
''' Runs the program for real: copies the test output's executables and shipped database to a new
''' folder, starts it under mono, and waits for its main window by counting title matches in the X
''' window tree before and after the launch. Once one more window is found, it checks that the
''' process still runs and that the database and tempupdate folders exist, kills it, then opens the
''' copied database itself and expects one settings row whose decrypted data holds PATHDB. A second
''' test checks NuovoInd and that a failing insert sets MessaggioErrore.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub ProgramStartsShowsMainWindowAndWritesSettings()
        Dim Cartella As String = Path.Combine(Path.GetTempPath(), "daemon-start-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(Cartella, "data"))
        For Each F As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            If F.EndsWith(".exe") Or F.EndsWith(".dll") Then File.Copy(F, Path.Combine(Cartella, Path.GetFileName(F)))
        Next
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "DaemonNios4.mdb"), Path.Combine(Cartella, "data", "DaemonNios4.mdb"))
        Dim Avvio As New ProcessStartInfo("mono", Path.Combine(Cartella, "DaemonNios4.exe")) With {.UseShellExecute = False}
        ' MONO_IOMAP=all lets the runtime resolve backslash paths and differently-cased file
        ' names.
        Avvio.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Main windows made earlier in this process by other tests have the same title: the new
        ' program's window is the one more than before it started.
        Dim Finestre As Func(Of Integer) = Function()
                                                Dim Elenco As New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True}
                                                Dim X As Process = Process.Start(Elenco)
                                                Dim Testo As String = X.StandardOutput.ReadToEnd
                                                X.WaitForExit()
                                                ' Splitting on the title gives one piece more than
                                                ' its matches; only the change in count matters.
                                                Return Split(Testo, "Daemon Nios4 (1.0.0.0 beta)").Length
                                            End Function
        Dim Prima As Integer = Finestre()
        Dim Programma As Process = Process.Start(Avvio)
        Try
            Dim Finestra As Boolean = False
            For I As Integer = 1 To 60
                Threading.Thread.Sleep(500)
                If Finestre() > Prima Then Finestra = True : Exit For
            Next
            Assert.True(Finestra, "the main window did not appear")
            Assert.False(Programma.HasExited)
            Assert.True(Directory.Exists(Path.Combine(Cartella, "database")))
            Assert.True(Directory.Exists(Path.Combine(Cartella, "tempupdate")))
        Finally
            ' Killed in Finally so a failed assert does not leave the program running.
            If Not Programma.HasExited Then Programma.Kill()
        End Try
        Dim Verifica As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Path.Combine(Cartella, "data", "DaemonNios4.mdb"))
        Verifica.Open()
        Dim TB As DataTable = LeggiSQL("SELECT * FROM settings", Verifica)
        Verifica.Close()
        Assert.Equal(1, TB.Rows.Count)
        Assert.Contains("PATHDB", DECRIPTA(TB.Rows(0)("data")))
    End Sub

    <Fact>
    Public Sub NewIndFollowsTheHighestInd()
        StartDaemon()
        ' The next ind is the highest plus one: 1 on an empty table, 8 after a row with ind 7.
        Assert.Equal("1", NuovoInd("scripts"))
        Assert.True(ScriviSQL("INSERT INTO scripts(gguid,ind,name_script) VALUES ('a',7,'uno')"))
        Assert.Equal("8", CStr(NuovoInd("scripts")))
        Assert.False(ScriviSQL("INSERT INTO nowhere(gguid) VALUES ('a')"))
        Assert.NotEqual("", MessaggioErrore)
    End Sub
End Class
