Partial Public Class CSyncNios4
    ''' <summary>
    ''' One pass with the session token: uploads what lo_syncbox and lo_cleanbox hold (the schema and
    ''' users of the syncbox first), in blocks of NumberRowSync rows, then downloads page by page
    ''' everything the server holds newer than TID. On success TID and ServerTID hold the server's
    ''' tid; ResetTotale is set when the server asks for a complete resync.
    ''' </summary>
    Public Function Synchronize(Token As String, DBNameCloud As String, DBConnection As OleDbConnection, ByRef TID As Double) As Boolean
        ' Every counter and list is reset here, so after a call they describe only that call: new,
        ' updated and deleted rows, new currency and counter fields, and the queued file
        ' operations.
        ErrorN.ResetError()
        _token = Token
        _dbnamecloud = DBNameCloud
        DB.DBConnection = DBConnection
        ResetTotale = False
        TotaleRigheSYNC = 0
        ContaSYNC_Upload = 0
        ContaSYNC_Download = 0
        ContaSYNC_DownloadNew = 0
        ListNewData.Clear()
        ListUpdateData.Clear()
        ListDeleteData.Clear()
        ListNewFieldCurrency.Clear()
        ListNewFieldCounter.Clear()
        OperazioniSUFile.Clear()
        Try
            ' A False from either check ends the call before anything is sent, with TID unchanged.
            If DB.CheckDatabase() = False Then Return False
            If DB.crea_so_localusers() = False Then Return False

            '--- UPLOAD: rows named in lo_syncbox (a row no longer here is sent as deleted), deletions in lo_cleanbox
            If UT.LogCreation = True Then UT.AddListLog("UPLOAD", 0)
            ' Keys are tablename|gguid; they stop a lo_cleanbox deletion from repeating an entry
            ' already taken from lo_syncbox, and later stop downloaded rows from overwriting rows
            ' sent in this pass.
            Dim Inviati As New List(Of String)
            Dim Voci As New List(Of Dictionary(Of String, Object))
            ' Field types are read once per table and reused for each of its rows.
            Dim TipiCampi As New Dictionary(Of String, Dictionary(Of String, CDatabaseNios4.FieldType))
            Dim TabSync As DataTable = DB.GetSQL("SELECT DISTINCT tablename, gguid FROM lo_syncbox")
            If IsNothing(TabSync) Then Return False
            For Each RS As DataRow In TabSync.Rows
                Dim NomeTabella As String = RS("tablename")
                ' The schema and user tables are not sent row by row; they travel as whole lists
                ' in Valori.
                If NomeTabella = "so_tables" Or NomeTabella = "so_fields" Or NomeTabella = "so_users" Then Continue For
                Dim Riga As DataTable = Nothing
                If DB.ExistsTable(NomeTabella) Then
                    ' Only the gguid is a parameter; the table name comes from lo_syncbox.
                    Riga = LeggiSQL("SELECT * FROM " & NomeTabella & " WHERE gguid=?", RS("gguid"))
                    If IsNothing(Riga) Then Return False
                End If
                ' A table missing locally, or a gguid no longer found, is sent as a deletion
                ' stamped with UT.NTID.
                If IsNothing(Riga) OrElse Riga.Rows.Count = 0 Then
                    Voci.Add(VoceEliminata(NomeTabella, RS("gguid"), UT.NTID))
                Else
                    If TipiCampi.ContainsKey(NomeTabella) = False Then TipiCampi.Add(NomeTabella, DB.ListTypeFields(NomeTabella))
                    Dim Voce As Dictionary(Of String, Object) = DB.EstraiRiga(Riga.Rows(0), NomeTabella, Riga, TipiCampi(NomeTabella))
                    If IsNothing(Voce) Then Return False
                    Voci.Add(Voce)
                End If
                Inviati.Add(NomeTabella & "|" & RS("gguid"))
            Next
            ' Ordered by tid, so older deletions are queued first.
            Dim TabClean As DataTable = DB.GetSQL("SELECT * FROM lo_cleanbox ORDER BY tid")
            If IsNothing(TabClean) Then Return False
            For Each RC As DataRow In TabClean.Rows
                If RC("gguidrif") = "1" Or RC("gguidrif") = "2" Or Inviati.Contains(RC("tablename") & "|" & RC("gguidrif")) Then Continue For
                ' Deletions from lo_cleanbox keep the tid they were recorded with.
                Voci.Add(VoceEliminata(RC("tablename"), RC("gguidrif"), RC("tid")))
                Inviati.Add(RC("tablename") & "|" & RC("gguidrif"))
            Next

            Dim Valori As New Dictionary(Of String, Object)
            ' Any extract that gives Nothing ends the call before the first block is sent.
            Valori.Add("so_tables", DB.ExtractSO_Tables())
            If IsNothing(Valori("so_tables")) Then Return False
            Valori.Add("so_fields", DB.ExtractSO_Fields())
            If IsNothing(Valori("so_fields")) Then Return False
            Valori.Add("so_users", DB.ExtractSO_Users())
            If IsNothing(Valori("so_users")) Then Return False
            Valori.Add("delete_tables", DB.ExtractDelete_Table())
            If IsNothing(Valori("delete_tables")) Then Return False
            Valori.Add("delete_fields", DB.ExtractDelete_Field())
            If IsNothing(Valori("delete_fields")) Then Return False
            Dim Risposta As Dictionary(Of String, Object) = Nothing
            Dim Inizio As Integer = 0
            Do
                ' The last block goes without partial_send: its answer is the first page of the download.
                Dim Blocco As List(Of Dictionary(Of String, Object)) = Voci.GetRange(Inizio, Math.Min(NumberRowSync, Voci.Count - Inizio))
                Valori("rows") = Blocco
                Risposta = SpedisciBlocco(Valori, TID, Inizio + Blocco.Count < Voci.Count)
                If IsNothing(Risposta) Then Return False
                ' Only once the first block, which carried them, is accepted are the schema
                ' entries of lo_syncbox and the '1' and '2' rows of lo_cleanbox removed.
                If Inizio = 0 Then
                    If DB.SetSQL("DELETE FROM lo_syncbox WHERE tablename='so_tables' OR tablename='so_fields' OR tablename='so_users'", Nothing, True) = False Then Return False
                    If DB.SetSQL("DELETE FROM lo_cleanbox WHERE gguidrif='1' OR gguidrif='2'", Nothing, True) = False Then Return False
                End If
                ' Queue entries are deleted only after their block is answered, so a failure
                ' leaves later blocks queued for the next call.
                For Each Voce In Blocco
                    If EseguiSQL("DELETE FROM lo_syncbox WHERE tablename=? AND gguid=?", Voce("tablename"), Voce("gguid")) = False Then Return False
                    If EseguiSQL("DELETE FROM lo_cleanbox WHERE tablename=? AND gguidrif=?", Voce("tablename"), Voce("gguid")) = False Then Return False
                Next
                ContaSYNC_Upload += Blocco.Count
                Inizio += Blocco.Count
                ' Later blocks carry only rows; the schema lists went with the first.
                Valori = New Dictionary(Of String, Object)
                RaiseEvent SendStatus(Me, StatoSync())
            Loop Until Inizio >= Voci.Count

            '--- DOWNLOAD
            If UT.LogCreation = True Then UT.AddListLog("DOWNLOAD", 0)
            ' Risposta is the answer to the last upload block, and its total, tid and reset hold
            ' for the whole download.
            TotaleRigheSYNC = CSng(Risposta("total"))
            ServerTID = CDbl(Risposta("tid"))
            ResetTotale = CBool(Risposta("reset"))
            Do
                If RiceviDati(Risposta, Inviati) = False Then Return False
                RaiseEvent SendStatus(Me, StatoSync())
                ' The loop ends when the rows counted reach total or a page is empty; otherwise
                ' the next page starts at ContaSYNC_Download, so with total 250 and pages of 100
                ' rows it asks for offsets 100 and 200.
                If ContaSYNC_Download >= TotaleRigheSYNC Or CType(Risposta("rows"), JArray).Count = 0 Then Exit Do
                Risposta = RiceviBlocco(TID, ContaSYNC_Download)
                If IsNothing(Risposta) Then Return False
            Loop

            '--- FILES
            If DownloadFileInSync Then
                For Each Operazione In OperazioniSUFile
                    ' EliminaLocale removes the lo_file record, and the .filenios4 copy when a
                    ' save directory is set and the file exists; any other operation downloads the
                    ' data and stores it through SaveFile.
                    If Operazione("operation") = ConfrontoFile.EliminaLocale Then
                        If EseguiSQL("DELETE FROM lo_file WHERE gguidrif=?", Operazione("gguidfile")) = False Then Return False
                        If DB.SaveFileDirectory <> "" AndAlso File.Exists(DB.SaveFileDirectory & "\" & Operazione("gguidfile") & ".filenios4") Then
                            File.Delete(DB.SaveFileDirectory & "\" & Operazione("gguidfile") & ".filenios4")
                        End If
                    Else
                        Dim Dati As Byte() = DownloadFile(Operazione("tablename"), Operazione("gguidfile"), False)
                        If IsNothing(Dati) Then Return False
                        If DB.SaveFile(CType(Operazione("filetype"), CDatabaseNios4.FileType), Dati, CStr(Operazione("tablename")), CStr(Operazione("gguidfile")), CStr(Operazione("filename")), DB.SaveFileInDB) = False Then Return False
                    End If
                Next
            End If
            ' TID takes the server's tid only here, so every early False or exception leaves it as
            ' passed in.
            TID = ServerTID
        Catch ex As Exception
            ErrorN.ErrorCode = "E27"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' A deletion entry holds only gguid, tid, tablename and command, with no values.
    ''' </summary>
    Private Function VoceEliminata(NomeTabella As String, GGUID As String, TIDEliminazione As Double) As Dictionary(Of String, Object)
        Dim Voce As New Dictionary(Of String, Object)
        Voce.Add("gguid", GGUID)
        Voce.Add("tid", TIDEliminazione)
        Voce.Add("tablename", NomeTabella)
        Voce.Add("command", "delete")
        If UT.LogCreation = True Then UT.AddListLog("UPLOAD - DELETE " & NomeTabella & " " & GGUID, 1)
        Return Voce
    End Function

    ''' <summary>
    ''' Counter snapshot passed with SendStatus after each upload block and each download page.
    ''' </summary>
    Private Function StatoSync() As JObject
        Dim Stato As New JObject
        Stato.Add("upload", ContaSYNC_Upload)
        Stato.Add("download", ContaSYNC_Download)
        Stato.Add("downloadnew", ContaSYNC_DownloadNew)
        Stato.Add("total", TotaleRigheSYNC)
        Return Stato
    End Function

    ''' <summary>
    ''' Applies one page of the download: tables and fields first (created when missing, their
    ''' so_tables/so_fields records replaced by the server's), users, then rows and deletions. Rows
    ''' sent in this pass, and rows whose tid equals the local one, are skipped. Writes skip
    ''' lo_syncbox, so that downloaded data is not sent back.
    ''' </summary>
    Private Function RiceviDati(Risposta As Dictionary(Of String, Object), Inviati As List(Of String)) As Boolean
        If Risposta.ContainsKey("so_tables") Then
            For Each Tabella As JObject In Risposta("so_tables")
                ' The name is lower-cased for the existence check, the creation and the delete
                ' below.
                Dim NomeTabella As String = LCase(Tabella("tablename").ToString)
                ' When eli is not 0 no table is created, yet its record is still replaced.
                If Tabella.Value(Of Integer)("eli") = 0 And DB.ExistsTable(NomeTabella) = False Then
                    If DB.CreateTable(NomeTabella, True) = False Then Return False
                End If
                ' Delete then insert leaves the server's record; with none locally the delete
                ' touches nothing.
                If EseguiSQL("DELETE FROM so_tables WHERE tablename=?", NomeTabella) = False Then Return False
                If ScriviRiga("so_tables", Tabella, Nothing, False) = False Then Return False
            Next
        End If
        If Risposta.ContainsKey("so_fields") Then
            For Each Campo As JObject In Risposta("so_fields")
                Dim NomeTabella As String = LCase(Campo("tablename").ToString)
                Dim NomeCampo As String = LCase(Campo("fieldname").ToString)
                ' A field is created only when its table exists locally and lacks it; fields of
                ' missing tables just get their record.
                If Campo.Value(Of Integer)("eli") = 0 AndAlso DB.ExistsTable(NomeTabella) AndAlso DB.ExistsField(NomeTabella, NomeCampo) = False Then
                    Dim Tipo As CDatabaseNios4.FieldType = Campo.Value(Of Integer)("fieldtype")
                    If DB.CreateField(Tipo, NomeTabella, NomeCampo, Campo.Value(Of String)("fieldlabel")) = False Then Return False
                    ' Stored as tablename|fieldname, for example orders|total.
                    If Tipo = CDatabaseNios4.FieldType.Currency Then ListNewFieldCurrency.Add(NomeTabella & "|" & NomeCampo)
                    If Tipo = CDatabaseNios4.FieldType.Counter Then ListNewFieldCounter.Add(NomeTabella & "|" & NomeCampo)
                End If
                If EseguiSQL("DELETE FROM so_fields WHERE tablename=? AND fieldname=?", NomeTabella, NomeCampo) = False Then Return False
                If ScriviRiga("so_fields", Campo, Nothing, False) = False Then Return False
            Next
        End If
        If Risposta.ContainsKey("so_users") Then
            For Each Utente As JObject In Risposta("so_users")
                If EseguiSQL("DELETE FROM so_users WHERE gguid=?", Utente("gguid").ToString) = False Then Return False
                If ScriviRiga("so_users", Utente, Nothing, False) = False Then Return False
                ' Each user also goes through ControllaEsistenzaUtenteLocale with its tid; a False
                ' ends the page.
                If DB.ControllaEsistenzaUtenteLocale(Utente, Utente("tid").ToString) = False Then Return False
            Next
        End If

        ' Keys are matched below as the lower-case table name, a |, then the field name.
        Dim CampiFile As Dictionary(Of String, CDatabaseNios4.FieldType) = DB.ElencoCampiFileImmagini()
        ' Per table, each local gguid with its tid, loaded when the table is first met and kept
        ' current as rows are deleted or added.
        Dim Locali As New Dictionary(Of String, Dictionary(Of String, Double))
        Dim TipiCampi As New Dictionary(Of String, Dictionary(Of String, CDatabaseNios4.FieldType))
        For Each Riga As JObject In Risposta("rows")
            ' Counted before any skip, so it tracks what the server sent and serves as the next
            ' page offset.
            ContaSYNC_Download += 1
            Dim NomeTabella As String = Riga("tablename").ToString
            Dim GGUID As String = Riga("gguid").ToString
            ' A row sent in this pass keeps the local copy, not the server's.
            If Inviati.Contains(NomeTabella & "|" & GGUID) Then Continue For
            If Locali.ContainsKey(NomeTabella) = False Then
                ' Rows of tables missing locally are skipped.
                If DB.ExistsTable(NomeTabella) = False Then Continue For
                Locali.Add(NomeTabella, DB.GGUIDLists(NomeTabella))
                If IsNothing(Locali(NomeTabella)) Then Return False
                TipiCampi.Add(NomeTabella, DB.ListTypeFields(NomeTabella))
                If IsNothing(TipiCampi(NomeTabella)) Then Return False
            End If
            Dim Esiste As Boolean = Locali(NomeTabella).ContainsKey(GGUID)
            Dim Voce As New JObject
            Voce.Add("tablename", NomeTabella)
            Voce.Add("gguid", GGUID)
            If UT.LogCreation = True Then UT.AddListLog("DOWNLOAD - " & Riga.ToString(Newtonsoft.Json.Formatting.None), 1)

            If Riga("command").ToString = "delete" Then
                ' A deletion for a gguid not held locally is ignored and not listed.
                If Esiste Then
                    If DB.SetSQL("DELETE FROM " & NomeTabella & " WHERE gguid=" & DB.PreparaCampoDaSincronizzatore(CDatabaseNios4.FieldType.Text, GGUID), Nothing, True) = False Then Return False
                    Locali(NomeTabella).Remove(GGUID)
                    ListDeleteData.Add(Voce)
                End If
                Continue For
            End If
            ' An equal tid means the local copy is current, so the row is neither written nor
            ' listed.
            If Esiste AndAlso Locali(NomeTabella)(GGUID) = CDbl(Riga("tid")) Then Continue For

            ' cvalues comes as a JSON string holding the column values.
            Dim Valori As JObject = JObject.Parse(Riga("cvalues").ToString)
            For Each CampoFile In CampiFile
                If CampoFile.Key.StartsWith(LCase(NomeTabella) & "|") = False Then Continue For
                Dim NomeCampo As String = Split(CampoFile.Key, "|")(1)
                Dim Valore As JToken = Valori.GetValue(NomeCampo, StringComparison.OrdinalIgnoreCase)
                Dim TestoValore As String = If(IsNothing(Valore), "", Valore.ToString)
                Dim GGUIDFile As String = ""
                Dim Esito As ConfrontoFile = ConfrontoFile.Nessuna
                ' For an existing row ConfrontaFile picks the operation and fills GGUIDFile; for a
                ' new row any non-empty value means a download, the gguidfile read from the
                ' value's JSON.
                If Esiste Then
                    Esito = ConfrontaFile(NomeTabella, NomeCampo, GGUID, TestoValore, GGUIDFile)
                ElseIf TestoValore <> "" Then
                    Esito = ConfrontoFile.ScaricaFile
                    GGUIDFile = JObject.Parse(TestoValore)("gguidfile").ToString
                End If
                ' No operation or no file gguid queues nothing.
                If Esito = ConfrontoFile.Nessuna Or GGUIDFile = "" Then Continue For
                Dim Operazione As New Dictionary(Of String, Object)
                Operazione.Add("operation", Esito)
                Operazione.Add("tablename", NomeTabella)
                Operazione.Add("gguidfile", GGUIDFile)
                Operazione.Add("filename", If(TestoValore = "", "", JObject.Parse(TestoValore).Value(Of String)("filename")))
                ' File fields give FileType.File and any other field type in the list gives Image.
                Operazione.Add("filetype", If(CampoFile.Value = CDatabaseNios4.FieldType.File, CDatabaseNios4.FileType.File, CDatabaseNios4.FileType.Image))
                OperazioniSUFile.Add(Operazione)
            Next

            ' Files are only queued here; Synchronize fetches them after the whole download.
            If ScriviRiga(NomeTabella, Valori, TipiCampi(NomeTabella), Esiste) = False Then Return False
            If Esiste Then
                ListUpdateData.Add(Voce)
            Else
                ListNewData.Add(Voce)
                ContaSYNC_DownloadNew += 1
                ' Adding the gguid makes a later page with the same row update it, or skip it when
                ' the tid is equal.
                Locali(NomeTabella).Add(GGUID, CDbl(Riga("tid")))
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Inserts or updates (by gguid) the row with the values of the columns that the local table
    ''' has; the values go through PreparaCampoDaSincronizzatore by the field's type, or for the
    ''' columns that so_fields does not list, by the column's type.
    ''' </summary>
    Private Function ScriviRiga(NomeTabella As String, Valori As JObject, Campi As Dictionary(Of String, CDatabaseNios4.FieldType), Esiste As Boolean) As Boolean
        ' 1=0 returns no rows, only the table's columns with their types.
        Dim Tabella As DataTable = DB.GetSQL("SELECT * FROM " & NomeTabella & " WHERE 1=0")
        If IsNothing(Tabella) Then Return False
        Dim Colonne As String = ""
        Dim Dati As String = ""
        Dim Modifiche As String = ""
        For Each Col As DataColumn In Tabella.Columns
            Dim Valore As JToken = Valori.GetValue(Col.ColumnName, StringComparison.OrdinalIgnoreCase)
            ' Missing and null values leave the column out of both the insert and the update.
            If IsNothing(Valore) OrElse Valore.Type = JTokenType.Null Then Continue For
            ' Without a so_fields type the column type decides: strings are Text, dates DateField,
            ' binary columns are skipped and anything else is a decimal number.
            Dim Tipo As CDatabaseNios4.FieldType = CDatabaseNios4.FieldType.NumberDecimal
            If Not IsNothing(Campi) AndAlso Campi.ContainsKey(Col.ColumnName) Then
                Tipo = Campi(Col.ColumnName)
            Else
                Select Case Col.DataType.ToString
                    Case "System.String" : Tipo = CDatabaseNios4.FieldType.Text
                    Case "System.DateTime" : Tipo = CDatabaseNios4.FieldType.DateField
                    Case "System.Byte[]" : Continue For
                End Select
            End If
            Dim Testo As String = DB.PreparaCampoDaSincronizzatore(Tipo, CType(Valore, JValue).Value)
            Colonne &= "[" & Col.ColumnName & "],"
            Dati &= Testo & ","
            ' gguid is inserted but never set, as it identifies the row in the WHERE.
            If LCase(Col.ColumnName) <> "gguid" Then Modifiche &= "[" & Col.ColumnName & "]=" & Testo & ","
        Next
        Dim SQL As String
        If Esiste Then
            ' An update with nothing to set counts as success without touching the row.
            If Modifiche = "" Then Return True
            ' Mid drops the trailing comma: '[a]=1,[b]=2,' becomes '[a]=1,[b]=2'.
            SQL = "UPDATE " & NomeTabella & " SET " & Mid(Modifiche, 1, Len(Modifiche) - 1) & " WHERE gguid=" & DB.PreparaCampoDaSincronizzatore(CDatabaseNios4.FieldType.Text, Valori("gguid").ToString)
        Else
            SQL = "INSERT INTO " & NomeTabella & "(" & Mid(Colonne, 1, Len(Colonne) - 1) & ") VALUES (" & Mid(Dati, 1, Len(Dati) - 1) & ")"
        End If
        Return DB.SetSQL(SQL, Nothing, True)
    End Function

    ''' <summary>
    ''' OleDb parameters are positional ?, bound in the order of Valori.
    ''' </summary>
    Private Function ComandoSQL(SQL As String, Valori() As Object) As OleDbCommand
        Dim Comando As OleDbCommand = DB.DBConnection.CreateCommand()
        Comando.CommandText = SQL
        For Each Valore In Valori
            Comando.Parameters.AddWithValue("?", Valore)
        Next
        Return Comando
    End Function

    ''' <summary>
    ''' Errors become code E7S with the message and a False result.
    ''' </summary>
    Private Function EseguiSQL(SQL As String, ParamArray Valori() As Object) As Boolean
        Try
            If UT.LogCreation = True Then UT.AddListLog("SETSQL - " & SQL, 1)
            Dim Comando As OleDbCommand = ComandoSQL(SQL, Valori)
            Comando.ExecuteNonQuery()
            Comando.Dispose()
            Return True
        Catch ex As Exception
            ErrorN.ErrorCode = "E7S"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An error sets E11S and gives Nothing; a query with no rows gives an empty table, not
    ''' Nothing.
    ''' </summary>
    Private Function LeggiSQL(SQL As String, ParamArray Valori() As Object) As DataTable
        Try
            If UT.LogCreation = True Then UT.AddListLog("GETSQL - " & SQL, 1)
            Dim Tabella As New DataTable()
            Dim CmdAdapter As New OleDbDataAdapter(ComandoSQL(SQL, Valori))
            CmdAdapter.Fill(Tabella)
            Return Tabella
        Catch ex As Exception
            ErrorN.ErrorCode = "E11S"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function
End Class
