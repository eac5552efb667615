' The cloud and services part of the Lua API listed in MMain.ComandiLua: accounts and cloud
' databases with their sync, notifications, HTTP requests, e-mail and spreadsheets.
Partial Public Class CLUA

    Partial Public Class LuaDaemon
        ''' <summary>
        ''' Reads the account row through the daemon's own connection, decrypts its data column with
        ''' DECRIPTA and parses it as a JSON object whose email, token, password, id and database
        ''' entries fill the LuaAccount. The database entry is kept as the JArray that listdatabases
        ''' and opendatabasecloud walk. An unknown username gives E300, and a query or parse failure
        ''' gives E301; both return nil to the script.
        ''' </summary>
        Public Function loadaccount(username As String) As LuaAccount
            errormessage = ""
            Try
                ' ComandoParam binds username to the positional ? placeholder, so the name is
                ' never spliced into the SQL text.
                Dim DA As New OleDb.OleDbDataAdapter(ComandoParam("SELECT data FROM accounts WHERE username=?", username))
                Dim TB As New DataTable
                DA.Fill(TB)
                ' Only the first row is used; if several rows share a username, the rest are
                ' ignored.
                If TB.Rows.Count = 0 Then
                    Errore("E300", "Account not found: " & username)
                    ' This Errore returns False, so nil has to be returned on its own line.
                    Return Nothing
                End If
                Dim JA As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(DECRIPTA(TB.Rows(0)("data")))
                ' Owner is passed on so the account's later errors and Lua tables go through the
                ' same CLUA instance.
                Return New LuaAccount With {.Owner = Owner, .username = username, .Email = JA("email"), .token = JA("token"),
                    .Password = JA("password"), .iduser = JA("id"), .ElencoDB = JA("database")}
            Catch ex As Exception
                Errore("E301", ex.Message)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Each call gives a fresh request with no headers, echo off and accept set to
        ''' application/json.
        ''' </summary>
        Public Function newhttprequest() As LuaHttpRequest
            Return New LuaHttpRequest With {.Owner = Owner}
        End Function

        ''' <summary>
        ''' Each call gives a fresh message with empty attachment, CC and BCC lists, port 25 and SSL
        ''' off.
        ''' </summary>
        Public Function newemail() As LuaEmail
            Return New LuaEmail With {.Owner = Owner}
        End Function

        ''' <summary>
        ''' The first row of the first sheet gives the column names, the other rows the rows.
        ''' </summary>
        Public Function loadspreadsheet(path As String) As LuaDataTable
            errormessage = ""
            Try
                ' Loading replaces whatever document SpreadsheetControl1 held before, and only the
                ' worksheet at index 0 is read.
                FM.SpreadsheetControl1.LoadDocument(path)
                Dim WS As DevExpress.Spreadsheet.Worksheet = FM.SpreadsheetControl1.Document.Worksheets(0)
                ' Only the column and row counts of the used range are taken, and cells are then
                ' read from row 0, column 0 of the sheet, so data starting at A1 maps exactly.
                ' Example: a used range of 3 columns and 4 rows gives 3 String columns and 3 data
                ' rows.
                Dim R As DevExpress.Spreadsheet.CellRange = WS.GetUsedRange()
                Dim TB As New DataTable
                For C As Integer = 0 To R.ColumnCount - 1
                    ' Column names are the header cells' shown text, and every column is typed
                    ' String; a repeated name makes Add throw, which ends in E302.
                    TB.Columns.Add(WS.Cells(0, C).DisplayText, GetType(String))
                Next
                For RI As Integer = 1 To R.RowCount - 1
                    Dim Riga As DataRow = TB.NewRow
                    For C As Integer = 0 To R.ColumnCount - 1
                        ' DisplayText is the formatted text, so numbers and dates arrive as
                        ' strings exactly as they look in the sheet.
                        Riga(C) = WS.Cells(RI, C).DisplayText
                    Next
                    TB.Rows.Add(Riga)
                Next
                ' The table has no Database and an empty table name, so its rows can be read and
                ' changed, but LuaDataRow.save refuses them with E403.
                Return New LuaDataTable(Owner, TB, Nothing, "")
            Catch ex As Exception
                Errore("E302", ex.Message)
            End Try
            Return Nothing
        End Function
    End Class

    <MoonSharp.Interpreter.MoonSharpUserData>
    Public Class LuaAccount
        Friend Owner As CLUA
        Friend Email As String = ""
        ''' <summary>
        ''' Email and Password are Friend and so are not visible to Lua; sync passes them to the
        ''' sync component.
        ''' </summary>
        Friend Password As String = ""
        ''' <summary>
        ''' Each element is read as a JSON object with a name entry, and opendatabasecloud also
        ''' reads its label and seed.
        ''' </summary>
        Friend ElencoDB As Newtonsoft.Json.Linq.JArray
        Public username As String = ""
        Public token As String = ""
        Public iduser As Double = 0
        Public errormessage As String = ""

        ''' <summary>
        ''' Returns Nothing typed as Database, so opendatabasecloud can end a failure with a single
        ''' Return Errore(...); the message goes both to errormessage and to the global errorn.
        ''' </summary>
        Private Function Errore(Codice As String, Messaggio As String) As Database
            errormessage = Messaggio
            Owner.SegnalaErrore(Codice, Messaggio)
            Return Nothing
        End Function

        ''' <summary>
        ''' Names come out in the order of the JSON array, in a new Lua table bound to
        ''' Owner.LuaScript on each call.
        ''' </summary>
        Public Function listdatabases() As MoonSharp.Interpreter.Table
            Dim T As New MoonSharp.Interpreter.Table(Owner.LuaScript)
            For Each D As Newtonsoft.Json.Linq.JObject In ElencoDB
                T.Append(MoonSharp.Interpreter.DynValue.NewString(D("name")))
            Next
            Return T
        End Function

        ''' <summary>
        ''' The local copy of the cloud database is PercorsoDataBase &amp; name &amp; ".mdb"; a missing one
        ''' is created empty and gets the tables of the sync from CheckDatabase.
        ''' </summary>
        Public Function opendatabasecloud(name As String) As Database
            errormessage = ""
            Try
                Dim Dati As Newtonsoft.Json.Linq.JObject = Nothing
                ' The loop does not stop at the first match, so when two entries share a name, the
                ' last one is used.
                For Each D As Newtonsoft.Json.Linq.JObject In ElencoDB
                    If D("name").ToString = name Then Dati = D
                Next
                If IsNothing(Dati) Then Return Errore("E303", "The account has no cloud database " & name)
                Dim DB As New Database(Owner)
                ' Both paths derive from the name alone: "sales" gives PercorsoDataBase &
                ' "sales.mdb" and the folder "sales_files". Two accounts with a database of the
                ' same name therefore share one local copy.
                DB.pathdb = PercorsoDataBase & name & ".mdb"
                DB.pathfile = PercorsoDataBase & name & "_files"
                If Not IO.File.Exists(DB.pathdb) Then IO.File.WriteAllBytes(DB.pathdb, New Byte() {})
                If Not IO.Directory.Exists(DB.pathfile) Then IO.Directory.CreateDirectory(DB.pathfile)
                ' No database password is given here, unlike in opendatabaseaccess.
                DB.CN = New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DB.pathdb & ";Persist Security Info=False")
                DB.CN.Open()
                ' SN4 is created only for cloud databases, which is why enablelog, disablelog and
                ' savelog check it for Nothing.
                DB.SN4 = New SyncNios4V2.CSyncNios4
                If DB.SN4.DB.CheckDatabase(DB.CN) = False Then Return Errore("E304", DB.SN4.ErrorN.ErrorMessage)
                DB.cloud = True
                DB.Account = Me
                DB.NomeDatabase = name
                DB.EtichettaDatabase = Dati("label").ToString
                DB.SeedDatabase = Dati("seed").ToString
                ' A database that has never been synced has no tidserver row, so tidserver stays 0
                ' for its first sync.
                Dim TB As DataTable = LeggiSQL("SELECT tid FROM lo_settings WHERE gguid='tidserver'", DB.CN)
                If TB.Rows.Count > 0 Then DB.tidserver = TB.Rows(0)("tid")
                Return DB
            Catch ex As Exception
                Return Errore("E305", ex.Message)
            End Try
        End Function
    End Class

    Partial Public Class Database
        ''' <summary>
        ''' Set only by opendatabasecloud; sync takes the account's e-mail and password from it.
        ''' </summary>
        Friend Account As LuaAccount
        Friend SN4 As SyncNios4V2.CSyncNios4
        Public tidserver As Double = 0

        ''' <summary>
        ''' Two-way sync with the cloud database; the TID it returns is kept in lo_settings so the
        ''' next sync asks only for what changed since.
        ''' </summary>
        Public Function sync() As Boolean
            errormessage = ""
            Try
                ' The cloud check comes first, so an Access database gets E310 before any sync
                ' setting is touched.
                If Not cloud Then Return Errore("E310", "The database is not a cloud database")
                ' These settings are written on every call, so a change to SalvaFileInDB or
                ' pathfile takes effect at the next sync.
                SN4.DownloadFileInSync = True
                SN4.DB.SaveFileInDB = SalvaFileInDB
                SN4.DB.SaveFileDirectory = pathfile
                ' Synchronize works on a local copy, and tidserver is replaced only after it
                ' succeeds, so a failed sync keeps the previous TID for the retry.
                Dim TID As Double = tidserver
                If SN4.Synchronize(Account.Email, Account.Password, NomeDatabase, CN, TID) = False Then
                    Return Errore("E311", SN4.ErrorN.ErrorMessage)
                End If
                tidserver = TID
                Dim CMD As OleDb.OleDbCommand = CN.CreateCommand
                ' Deleting before inserting keeps a single tidserver row, which opendatabasecloud
                ' reads when the database is reopened.
                CMD.CommandText = "DELETE FROM lo_settings WHERE gguid='tidserver'"
                CMD.ExecuteNonQuery()
                CMD.CommandText = "INSERT INTO lo_settings(gguid,tid) VALUES ('tidserver',?)"
                ' OleDb binds parameters by position, so "?" is only a label.
                CMD.Parameters.AddWithValue("?", TID)
                CMD.ExecuteNonQuery()
            Catch ex As Exception
                ' If writing lo_settings throws, tidserver in memory already holds the new TID,
                ' while the stored row keeps the old one.
                Return Errore("E312", ex.Message)
            End Try
            Return True
        End Function

        ''' <summary>
        ''' The log collects the steps of the next syncs; each sync also writes it to the databases
        ''' folder.
        ''' </summary>
        Public Sub enablelog()
            ' PercorsoDataBase is the same folder that holds the local .mdb copies of cloud
            ' databases.
            If Not IsNothing(SN4) Then SN4.UT.ActiveLog(PercorsoDataBase)
        End Sub

        ''' <summary>
        ''' Does nothing on a database from opendatabaseaccess, which has no SN4.
        ''' </summary>
        Public Sub disablelog()
            If Not IsNothing(SN4) Then SN4.UT.DeactiveLog()
        End Sub

        Public Sub savelog(path As String)
            If Not IsNothing(SN4) Then SN4.UT.SaveLog(path)
        End Sub

        ''' <summary>
        ''' The notification is tied to this database, which save hands to SalvaNotifica and adduser
        ''' hands to ElencoUTA.
        ''' </summary>
        Public Function newnotification() As LuaNotification
            Return New LuaNotification With {.Owner = Owner, .DB = Me}
        End Function
    End Class

    <MoonSharp.Interpreter.MoonSharpUserData>
    Public Class LuaNotification
        Friend Owner As CLUA
        Friend DB As Database
        ''' <summary>
        ''' Every property and method below reads or changes N directly; nothing reaches the
        ''' database until save.
        ''' </summary>
        Friend N As New CNotifica
        Public errormessage As String = ""

        Public Sub actionallert()
            ' Each action method overwrites N.Tipo, so the last one called sets the type. An
            ' address set by actionemail stays in Parametri even if another action follows.
            N.Tipo = CNotifica.TipiNotifica.Avviso
        End Sub

        Public Sub actionemail(email As String)
            N.Tipo = CNotifica.TipiNotifica.Mail
            N.Parametri("email") = email
        End Sub

        Public Sub idtemplatemail(value As String)
            N.Parametri("idtemplatemail") = value
        End Sub

        Public Sub addvaluetemplatemail(key As String, value As String)
            ' The values object is created on first use; later calls add keys or overwrite them,
            ' so the last value given for a key wins.
            If IsNothing(N.Parametri("valuestemplatemail")) Then N.Parametri("valuestemplatemail") = New Newtonsoft.Json.Linq.JObject
            N.Parametri("valuestemplatemail")(key) = value
        End Sub

        Public Sub clearvaluetemplatemail()
            ' After removal, the next addvaluetemplatemail starts again from an empty object.
            N.Parametri.Remove("valuestemplatemail")
        End Sub

        Public Sub actionopendataview(tablename As String, gguid As String)
            N.Tipo = CNotifica.TipiNotifica.ApriScheda
            N.TabellaPadre = tablename
            N.GGUIDPadre = gguid
        End Sub

        Public Property read As Boolean
            Get
                Return N.Letto
            End Get
            Set(value As Boolean)
                N.Letto = value
            End Set
        End Property

        Public Property datecreation As Double
            Get
                Return DataLua(N.Data)
            End Get
            Set(value As Double)
                N.Data = DataNet(value)
            End Set
        End Property

        ''' <summary>
        ''' 0 means no end date.
        ''' </summary>
        Public Property dateuntil As Double
            Get
                ' An unset DataFinoA holds Date's default, year 1, and is reported as 0; writing 0
                ' stores that default again, so 0 round-trips.
                If N.DataFinoA.Year = 1 Then Return 0
                Return DataLua(N.DataFinoA)
            End Get
            Set(value As Double)
                If value = 0 Then N.DataFinoA = Nothing Else N.DataFinoA = DataNet(value)
            End Set
        End Property

        Public Property datenotification As Double
            Get
                Return DataLua(N.DataNotifica)
            End Get
            Set(value As Double)
                N.DataNotifica = DataNet(value)
            End Set
        End Property

        Public ReadOnly Property datereminder As Double
            Get
                ' Recomputed from datenotification and typebefore on each read; save stores the
                ' same computation in DataPromemoria.
                Return DataLua(CalcolaTempoPromemoria(N.DataNotifica, N.TempoPromemoria))
            End Get
        End Property

        Public Property repetition As Integer
            Get
                Return N.Ripetizione
            End Get
            Set(value As Integer)
                N.Ripetizione = value
            End Set
        End Property

        Public Property typebefore As Integer
            Get
                Return N.TempoPromemoria
            End Get
            Set(value As Integer)
                N.TempoPromemoria = value
            End Set
        End Property

        Public Property description As String
            Get
                Return N.Descrizione
            End Get
            Set(value As String)
                N.Descrizione = value
            End Set
        End Property

        Public Property title As String
            Get
                Return N.Titolo
            End Get
            Set(value As String)
                N.Titolo = value
            End Set
        End Property

        Public ReadOnly Property gguid As String
            Get
                Return N.GGUID
            End Get
        End Property

        Private Function Utenti() As List(Of String)
            ' Users are kept as one |-separated string with empty pieces dropped, so "a||b|" gives
            ' a and b.
            Return Split(N.Uta, "|").Where(Function(U) U <> "").ToList
        End Function

        Public Function listusers() As MoonSharp.Interpreter.Table
            Dim T As New MoonSharp.Interpreter.Table(Owner.LuaScript)
            For Each U As String In Utenti()
                T.Append(MoonSharp.Interpreter.DynValue.NewString(U))
            Next
            Return T
        End Function

        ''' <summary>
        ''' The user is looked for among the database's users (ElencoUTA) by username or display name;
        ''' the username is what is kept.
        ''' </summary>
        Public Function adduser(username As String) As Boolean
            errormessage = ""
            ' ElencoUTA is queried on every call, and VB's Or evaluates both comparisons for each
            ' entry.
            For Each U As Object() In ElencoUTA("", DB)
                If U(2) = username Or U(0) = username Then
                    Dim L As List(Of String) = Utenti()
                    ' A user already listed is not added twice, but the call still returns True.
                    If Not L.Contains(U(2)) Then L.Add(U(2))
                    ' Rewriting Uta also drops any empty pieces from the stored string.
                    N.Uta = Join(L.ToArray, "|")
                    Return True
                End If
            Next
            errormessage = "User not found: " & username
            Owner.SegnalaErrore("E320", errormessage)
            Return False
        End Function

        Public Function removeuser(username As String) As Boolean
            Dim L As List(Of String) = Utenti()
            ' List.Remove drops only the first exact match. Uta is rewritten even when nothing is
            ' found, which normalises it as in adduser.
            Dim Trovato As Boolean = L.Remove(username)
            N.Uta = Join(L.ToArray, "|")
            Return Trovato
        End Function

        Public Function save() As Boolean
            errormessage = ""
            ' DataPromemoria is recomputed on every save, so changes to datenotification or
            ' typebefore made since the last save reach the stored reminder time.
            N.DataPromemoria = CalcolaTempoPromemoria(N.DataNotifica, N.TempoPromemoria)
            If SalvaNotifica(DB, N) Then Return True
            ' SalvaNotifica's reason may be in the global MessaggioErrore or in the database's
            ' errormessage; the first non-empty one is reported as E321.
            errormessage = If(MessaggioErrore <> "", MessaggioErrore, DB.errormessage)
            Owner.SegnalaErrore("E321", errormessage)
            Return False
        End Function

        Public Function delete() As Boolean
            ' With no gguid, the notification was never stored, so there is nothing to delete and
            ' the call succeeds at once.
            If N.GGUID = "" Then Return True
            ' Deletion is a save with ELI set to 1, so it goes through SalvaNotifica like any
            ' other change.
            N.ELI = 1
            Return save()
        End Function
    End Class

    <MoonSharp.Interpreter.MoonSharpUserData>
    Public Class LuaHttpRequest
        Friend Owner As CLUA
        ''' <summary>
        ''' Headers persist across requests until clearheader, and adding a key again replaces its
        ''' value.
        ''' </summary>
        Friend Intestazioni As New Dictionary(Of String, String)
        ''' <summary>
        ''' While set, the method, URL, body and the response or error text are printed to the
        ''' console.
        ''' </summary>
        Friend Eco As Boolean = False
        Public accept As String = "application/json"
        Public messageerror As String = ""

        Public Sub addheader(key As String, value As String)
            Intestazioni(key) = value
        End Sub

        Public Sub clearheader()
            Intestazioni.Clear()
        End Sub

        Public Sub enableconsole()
            Eco = True
        End Sub

        Public Sub disableconsole()
            Eco = False
        End Sub

        Public Function sendget(url As String, Optional isparse As Boolean = False) As MoonSharp.Interpreter.DynValue
            Return Invia("GET", url, Nothing, isparse)
        End Function

        ''' <summary>
        ''' The Lua table goes as the JSON body.
        ''' </summary>
        Public Function sendpost(url As String, table As MoonSharp.Interpreter.Table, Optional isparse As Boolean = False) As MoonSharp.Interpreter.DynValue
            ' MoonSharp's JsonTableConverter turns the Lua table into the JSON text that Invia
            ' sends.
            Return Invia("POST", url, MoonSharp.Interpreter.Serialization.Json.JsonTableConverter.TableToJson(table), isparse)
        End Function

        Private Function Invia(Metodo As String, Url As String, Corpo As String, Analizza As Boolean) As MoonSharp.Interpreter.DynValue
            messageerror = ""
            Try
                Dim REQ As Net.HttpWebRequest = CreaConnessioneHTTP(Url)
                REQ.Method = Metodo
                ' An empty accept leaves the Accept header unset.
                If accept <> "" Then REQ.Accept = accept
                For Each H As KeyValuePair(Of String, String) In Intestazioni
                    ' Headers the framework keeps for its own properties, such as Content-Type,
                    ' make this assignment throw, which ends in E330 and nil.
                    REQ.Headers(H.Key) = H.Value
                Next
                If Eco Then Owner.GestoreOutput.print(Metodo & " " & Url & If(IsNothing(Corpo), "", vbNewLine & Corpo))
                ' Only sendpost passes a body; a GET goes out with no body and no content type.
                If Not IsNothing(Corpo) Then
                    REQ.ContentType = "application/json"
                    Dim Dati() As Byte = System.Text.Encoding.UTF8.GetBytes(Corpo)
                    Using S As IO.Stream = REQ.GetRequestStream()
                        S.Write(Dati, 0, Dati.Length)
                    End Using
                End If
                Dim Testo As String
                ' GetResponse throws a WebException for error status codes, so such a response
                ' comes back as nil with messageerror set, not as its body.
                Using RES As Net.WebResponse = REQ.GetResponse()
                    Using Reader As New IO.StreamReader(RES.GetResponseStream)
                        Testo = Reader.ReadToEnd
                    End Using
                End Using
                If Eco Then Owner.GestoreOutput.print(Testo)
                If Analizza Then
                    ' With isparse set, the response must be JSON that converts to a Lua table;
                    ' anything else throws, and the call returns nil.
                    Return MoonSharp.Interpreter.DynValue.NewTable(MoonSharp.Interpreter.Serialization.Json.JsonTableConverter.JsonToTable(Testo, Owner.LuaScript))
                End If
                Return MoonSharp.Interpreter.DynValue.NewString(Testo)
            Catch ex As Exception
                messageerror = ex.Message
                If Eco Then Owner.GestoreOutput.print(messageerror)
                Owner.SegnalaErrore("E330", messageerror)
            End Try
            ' Reached only after an exception; nil signals failure, and the details are in
            ' messageerror and errorn.
            Return MoonSharp.Interpreter.DynValue.Nil
        End Function
    End Class

    <MoonSharp.Interpreter.MoonSharpUserData>
    Public Class LuaEmail
        Friend Owner As CLUA
        ''' <summary>
        ''' Attachments, CC and BCC accumulate across sends until cleared, so a reused LuaEmail
        ''' sends them again.
        ''' </summary>
        Friend Allegati As New List(Of String)
        Friend CC As New List(Of String)
        Friend BCC As New List(Of String)
        Public username As String = ""
        Public password As String = ""
        Public smtpserver As String = ""
        Public portserver As Integer = 25
        Public enablessl As Boolean = False
        Public subject As String = ""
        Public body As String = ""
        Public sendfrom As String = ""
        Public sendto As String = ""
        Public messageerror As String = ""

        Public Sub addfile(path As String)
            Allegati.Add(path)
        End Sub

        Public Sub addcc(mail As String)
            CC.Add(mail)
        End Sub

        Public Sub addbcc(mail As String)
            BCC.Add(mail)
        End Sub

        Public Sub clearfile()
            Allegati.Clear()
        End Sub

        Public Sub clearcc()
            CC.Clear()
        End Sub

        Public Sub clearbcc()
            BCC.Clear()
        End Sub

        Public Function send() As Boolean
            messageerror = ""
            Try
                ' MailMessage takes a comma-separated address list, so recipients separated by ";"
                ' in sendto are turned into that form. Disposing the message also closes the
                ' attachment files.
                Using MSG As New Net.Mail.MailMessage(sendfrom, Replace(sendto, ";", ","), subject, body)
                    For Each M As String In CC
                        MSG.CC.Add(M)
                    Next
                    For Each M As String In BCC
                        MSG.Bcc.Add(M)
                    Next
                    For Each F As String In Allegati
                        MSG.Attachments.Add(New Net.Mail.Attachment(F))
                    Next
                    Dim SMTP As New Net.Mail.SmtpClient(smtpserver, portserver)
                    SMTP.EnableSsl = enablessl
                    ' Credentials are set only when username is non-empty; otherwise the client
                    ' sends without authentication.
                    If username <> "" Then SMTP.Credentials = New Net.NetworkCredential(username, password)
                    SMTP.Send(MSG)
                End Using
            Catch ex As Exception
                messageerror = ex.Message
                Owner.SegnalaErrore("E340", messageerror)
                ' Any failure, from a malformed address to the server refusing the message,
                ' returns False with messageerror set and E340.
                Return False
            End Try
            Return True
        End Function
    End Class

End Class
