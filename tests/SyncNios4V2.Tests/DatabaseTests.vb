' CDatabaseNios4 on real database files (the Jet stand-in of stubs/JetOleDb): system tables,
' user tables and fields, rows, deletions, files and the sync records that they leave.
Public Class DatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh file name per instance; xUnit makes one instance per test, so tests never share a
    ''' database.
    ''' </summary>
    Private ReadOnly Percorso As String = Path.Combine(Path.GetTempPath(), "db_" & Guid.NewGuid.ToString("N") & ".mdb")
    Private ReadOnly CN As OleDb.OleDbConnection
    Private ReadOnly DB As New CDatabaseNios4

    ' An empty file, made into a database by CheckDatabase, with table "clienti" and fields
    ' "note" (Note), "nato" (DateField) and "visite" (NumberInteger).
    Public Sub New()
        ' Written empty; the tables come from CheckDatabase below.
        File.WriteAllBytes(Percorso, New Byte() {})
        CN = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Percorso & ";Persist Security Info=False")
        CN.Open()
        DB.DBConnection = CN
        ' ErrorN.ErrorMessage is the failure text of each assert.
        Assert.True(DB.CheckDatabase(), DB.ErrorN.ErrorMessage)
        Assert.True(DB.CreateTable("clienti"), DB.ErrorN.ErrorMessage)
        Assert.True(DB.CreateField(CDatabaseNios4.FieldType.Note, "clienti", "note", "Note"), DB.ErrorN.ErrorMessage)
        Assert.True(DB.CreateField(CDatabaseNios4.FieldType.DateField, "clienti", "nato", "Nato"), DB.ErrorN.ErrorMessage)
        Assert.True(DB.CreateField(CDatabaseNios4.FieldType.NumberInteger, "clienti", "visite", "Visite"), DB.ErrorN.ErrorMessage)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closed before the delete, since the file stays open while connected.
        CN.Close()
        File.Delete(Percorso)
    End Sub

    Private Function NuovaRiga(Note As String) As String
        Dim Riga As CDatabaseNios4.RowN4 = DB.NewRowN4("clienti")
        Assert.NotNull(Riga)
        Riga("note") = Note
        Riga("nato") = New Date(1990, 5, 17, 8, 30, 0)
        Riga("visite") = 3
        Assert.True(Riga.Save(), DB.ErrorN.ErrorMessage)
        ' The gguid is returned so tests can find the row again.
        Return Riga("gguid")
    End Function

    <Fact>
    Public Sub CheckDatabase_CreateTable_CreateField_DannoTabelleECampi()
        For Each Tabella As String In {"lo_settings", "lo_cleanbox", "lo_syncbox", "lo_cleanfile", "lo_file", "so_tables", "so_fields", "so_users", "clienti"}
            ' Both the system tables and the user table must exist after the set-up.
            Assert.True(DB.ExistsTable(Tabella), Tabella)
        Next
        Assert.False(DB.ExistsTable("fornitori"))
        ' Table and field names match whatever their case.
        Assert.True(DB.ExistsField("CLIENTI", "Note"))
        Assert.False(DB.ExistsField("clienti", "prezzo"))
        ' a second CheckDatabase finds everything in place
        Assert.True(DB.CheckDatabase(), DB.ErrorN.ErrorMessage)

        Dim Tabelle As Dictionary(Of String, Double) = DB.ListTables()
        ' Only the user table is listed; the lo_ and so_ tables are left out.
        Assert.Equal({"clienti"}, Tabelle.Keys.ToArray())
        ' Only a lower bound of the listed value is checked.
        Assert.True(Tabelle("clienti") > 20000000000000.0)
        Dim Campi As DataTable = DB.GetSQL("SELECT fieldname, fieldtype FROM so_fields WHERE tablename='clienti' ORDER BY fieldname")
        Assert.Equal({"nato", "note", "visite"}, Campi.Rows.Cast(Of DataRow).Select(Function(R) CStr(R("fieldname"))).ToArray())
        ' The first row after ORDER BY is nato, the DateField.
        Assert.Equal(18, Campi.Rows(0)("fieldtype"))
    End Sub

    <Fact>
    Public Sub CreateTable_GiaEsistente_Rifiutata()
        ' An existing name in another case is refused with E23, and so_tables keeps one row.
        Assert.False(DB.CreateTable("Clienti"))
        Assert.Equal("E23", DB.ErrorN.ErrorCode)
        Assert.Equal(1, DB.GetSQL("SELECT * FROM so_tables WHERE tablename='clienti'").Rows.Count)
    End Sub

    <Fact>
    Public Sub CreateField_Esistente_NonDuplicaSoFields()
        ' An existing field in another case is accepted without a second so_fields row.
        Assert.True(DB.CreateField(CDatabaseNios4.FieldType.Note, "clienti", "NOTE", "Note"))
        Assert.Equal(1, DB.GetSQL("SELECT * FROM so_fields WHERE fieldname='note'").Rows.Count)
    End Sub

    <Fact>
    Public Sub NewRowN4_Save_GetRowN4_RileggeValoriETipi()
        Dim GG As String = NuovaRiga("0012 l'altro")
        ' The gguid is 36 characters long.
        Assert.Equal(36, GG.Length)

        Dim Riga As CDatabaseNios4.RowN4 = DB.GetRowN4("clienti", GG)
        Assert.NotNull(Riga)
        Assert.Equal("0012 l'altro", Riga("note"))
        Assert.Equal(New Date(1990, 5, 17, 8, 30, 0), Riga("nato"))
        Assert.Equal(3, Riga("visite"))
        ' tid is set on save; only its lower bound is checked.
        Assert.True(Riga("tid") > 20000000000000.0)
        Assert.Equal(GG, DB.GetSQL("SELECT gguid FROM clienti WHERE tid>0").Rows(0)("gguid"))
        ' An unknown gguid gives Nothing.
        Assert.Null(DB.GetRowN4("clienti", "nessuna"))

        ' an edited row is saved onto the same gguid
        Riga("note") = "012"
        Assert.True(Riga.Save(), DB.ErrorN.ErrorMessage)
        Dim Tab As DataTable = DB.GetSQL("SELECT * FROM clienti")
        Assert.Equal(1, Tab.Rows.Count)
        Assert.Equal("012", Tab.Rows(0)("note"))
        ' The second Save updated the row: there is still one row, with the new note, keyed by
        ' gguid.
        Assert.Equal("gguid", Tab.PrimaryKey.Single().ColumnName)

        ' the insert and the updates are recorded for the sync, once per operation
        Dim Box As DataTable = DB.GetSQL("SELECT tablename, gguid, typeoperation FROM lo_syncbox GROUP BY tablename, gguid, typeoperation HAVING typeoperation=0 AND tablename='clienti'")
        ' Grouping leaves one row per table, gguid and operation, so the single row is the insert
        ' group for this gguid.
        Assert.Equal(1, Box.Rows.Count)
        Assert.Equal(GG, Box.Rows(0)("gguid"))
    End Sub

    <Fact>
    Public Sub Delete_TogliRigaERegistraInCleanbox()
        Dim GG As String = NuovaRiga("da togliere")
        Dim Resta As String = NuovaRiga("resta")
        ' Delete by gguid and table removes only that row.
        Assert.True(DB.Delete(GG, "clienti"), DB.ErrorN.ErrorMessage)

        Assert.Null(DB.GetRowN4("clienti", GG))
        Assert.NotNull(DB.GetRowN4("clienti", Resta))
        Dim Pulizia As DataTable = DB.GetSQL("SELECT tablename, gguidrif FROM lo_cleanbox")
        Assert.Equal(1, Pulizia.Rows.Count)
        Assert.Equal("clienti", Pulizia.Rows(0)("tablename"))
        ' Each deletion leaves one lo_cleanbox record with the table and the deleted gguid.
        Assert.Equal(GG, Pulizia.Rows(0)("gguidrif"))

        ' the rows that a query selects are deleted from the table after its FROM
        Assert.True(DB.Delete("SELECT * FROM clienti WHERE gguid='" & Resta & "'"), DB.ErrorN.ErrorMessage)
        Assert.Null(DB.GetRowN4("clienti", Resta))
        ' The second record is the one not for GG.
        Assert.Equal(Resta, DB.GetSQL("SELECT gguidrif FROM lo_cleanbox WHERE tablename='clienti' AND gguidrif<>'" & GG & "'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CreateTable_PrefissoDiSistema_DaFlagDiSistema()
        Assert.True(DB.CreateTable("so_prova", True), DB.ErrorN.ErrorMessage)
        Assert.True(DB.CreateTable("lo_prova", True), DB.ErrorN.ErrorMessage)
        Dim Flag As DataTable = DB.GetSQL("SELECT tablename, eliminable, syncyes FROM so_tables WHERE tablename IN ('so_prova','lo_prova','clienti') ORDER BY tablename")
        ' The two prefixed tables get the same eliminable and syncyes values, unlike the user
        ' table's 1 and 1.
        Assert.Equal({"clienti|1|1", "lo_prova|2147483647|2147483647", "so_prova|2147483647|2147483647"},
                     Flag.Rows.Cast(Of DataRow).Select(Function(R) R("tablename") & "|" & CDbl(R("eliminable")) & "|" & CDbl(R("syncyes"))).ToArray())
    End Sub

    <Fact>
    Public Sub NewRowN4_Save_ConProviderACE_SalvaLeDate()
        Dim ACE As New OleDb.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & Percorso)
        ACE.Open()
        ' DB is switched to a second connection on the same file; CN stays open for Dispose.
        DB.DBConnection = ACE
        Dim GG As String = NuovaRiga("ace")
        ' The date read back equals the one written through this connection.
        Assert.Equal(New Date(1990, 5, 17, 8, 30, 0), DB.GetRowN4("clienti", GG)("nato"))
        ACE.Close()
    End Sub

    <Fact>
    Public Sub SaveFile_RecoverFile_NelDatabase()
        Dim GG As String = NuovaRiga("con file")
        Dim Dati As Byte() = {0, 1, 2, 39, 255, 64, 63}
        Assert.True(DB.SaveFile(CDatabaseNios4.FileType.File, Dati, "clienti", GG, "a.bin", True), DB.ErrorN.ErrorMessage)
        ' The bytes come back unchanged.
        Assert.Equal(Dati, DB.RecoverFile("clienti", GG))

        ' saved again, the file replaces the previous one
        Dim Nuovi As Byte() = {9, 8, 7}
        Assert.True(DB.SaveFile(CDatabaseNios4.FileType.File, Nuovi, "clienti", GG, "b.bin", True), DB.ErrorN.ErrorMessage)
        Assert.Equal(Nuovi, DB.RecoverFile("clienti", GG))
        ' lo_file keeps one record, holding the latest file name.
        Assert.Equal("b.bin", DB.GetSQL("SELECT filename FROM lo_file").Rows.Cast(Of DataRow).Single()("filename"))
        ' A gguid with no file gives Nothing.
        Assert.Null(DB.RecoverFile("clienti", "altro"))
    End Sub

    <Fact>
    Public Sub SaveFile_RecoverFile_InCartella()
        Dim Cartella As String = Path.Combine(Path.GetTempPath(), "files_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Cartella)
        DB.SaveFileDirectory = Cartella
        ' SaveFileInDB False sends the file to SaveFileDirectory; the gguid need not belong to a
        ' row.
        DB.SaveFileInDB = False
        Dim Dati As Byte() = {5, 4, 3, 2, 1}
        Assert.True(DB.SaveFile(CDatabaseNios4.FileType.File, Dati, "clienti", "abc", "c.bin", False), DB.ErrorN.ErrorMessage)
        Assert.Equal(Dati, DB.RecoverFile("clienti", "abc"))
        ' The folder is removed with its files.
        Directory.Delete(Cartella, True)
    End Sub
End Class
