' Keeps a local OleDb database in step with a cloud sync service over HTTPS, exchanging JSON with
' the server, and downloads stored files. The credentials overload of Synchronize logs in, checks
' that the requested cloud database is listed in the login reply, and then calls the token-based
' Synchronize overload. If ResetTotale is True after that call, it empties the local tables and
' files and runs a full sync again from TID 0. Helpers report failure by returning Nothing or
' False and filling the shared ErrorN. Token, database name and credentials sit in private fields
' that are reused to build every request URL.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.OleDb
Imports System.IO
Imports System.Net

Partial Public Class CSyncNios4
    ''' <summary>
    ''' Subscribers receive the sender and a JSON payload.
    ''' </summary>
    Public Event SendStatus(Sender As CSyncNios4, PayLoad As JObject)
    Public UT As CUtilityNios4
    Public DB As CDatabaseNios4
    Dim TotaleRigheSYNC As Single = 0
    ''' <summary>
    ''' The constructor hands this same error object to UT and DB, so every layer writes one record.
    ''' Each public call starts with ResetError, so read it right after the call that failed.
    ''' </summary>
    Public ErrorN As New CUtilityNios4.CErrorN
    ''' <summary>
    ''' Block size sent as the partial parameter. It sets how many rows each downloaded block asks
    ''' for, and how many the reply to a non-partial upload asks for.
    ''' </summary>
    Public NumberRowSync As Integer = 1000
    Public ServerTID As Double = 0
    Public DownloadFileInSync As Boolean = True
    Public ListNewData As New JArray
    Public ListUpdateData As New JArray
    Public ListDeleteData As New JArray
    Public ListNewFieldCurrency As New List(Of String)
    Public ListNewFieldCounter As New List(Of String)

    ''' <summary>
    ''' Builds the helper graph. UT and DB share this instance's ErrorN, DB gets the UT instance,
    ''' and both get a back-reference to this object through NT.
    ''' </summary>
    Public Sub New()
        UT = New CUtilityNios4
        UT.ErrorN = ErrorN
        DB = New CDatabaseNios4
        DB.ErrorN = ErrorN
        DB.UT = UT
        DB.NT = Me
        UT.NT = Me
    End Sub

    ''' <summary>
    ''' Possible outcomes of ConfrontaFile. Only Nessuna, EliminaLocale and ScaricaFile are returned
    ''' in this class.
    ''' </summary>
    Private Enum ConfrontoFile
        Nessuna
        Uguali
        EliminaLocale
        InviaFile
        ScaricaFile
    End Enum

    ''' <summary>
    ''' Compares the local value of file field NomeCampo for row GGUIDRiferimento with the incoming
    ''' ValoreConfronto. An empty incoming value gives EliminaLocale, an equal value gives Nessuna,
    ''' and a different value gives ScaricaFile. With no matching row the result stays Nessuna and
    ''' GGUIDOld is left unchanged.
    ''' </summary>
    Private Function ConfrontaFile(NomeTabella As String, NomeCampo As String, GGUIDRiferimento As String, ValoreConfronto As String, ByRef GGUIDOld As String) As ConfrontoFile
        Dim RitornoConfronto As ConfrontoFile = ConfrontoFile.Nessuna
        Dim RowFile As DataRow
        ' Quotes in the gguid are doubled so the value stays inside the SQL literal. The table and
        ' field names are inserted as given.
        Dim DTFile As DataTable = DB.GetSQL("SELECT gguid," & NomeCampo & " FROM " & NomeTabella & " where gguid='" & Replace(GGUIDRiferimento, "'", "''") & "'", Nothing)
        For Each RowFile In DTFile.Rows
            ' Rows marked deleted are skipped, so only live rows decide the outcome.
            If RowFile.RowState = DataRowState.Deleted Then
                Continue For
            End If
            If ValoreConfronto = "" Then
                RitornoConfronto = ConfrontoFile.EliminaLocale
                If RowFile(NomeCampo).ToString <> "" Then
                    ' The stored field is a JSON object whose gguidfile key identifies the current
                    ' file. It is parsed only when the field is not empty.
                    Dim O1 As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(RowFile(NomeCampo))
                    GGUIDOld = O1.Item("gguidfile").ToString
                End If
                Exit For
            End If
            If ValoreConfronto = RowFile(NomeCampo).ToString Then
                RitornoConfronto = ConfrontoFile.Nessuna
                Exit For
            End If
            ' Reached only when the values differ. GGUIDOld then comes from the incoming JSON, not
            ' from the local one.
            If ValoreConfronto <> RowFile(NomeCampo).ToString Then
                RitornoConfronto = ConfrontoFile.ScaricaFile
                Dim O1 As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(ValoreConfronto)
                GGUIDOld = O1.Item("gguidfile").ToString
                Exit For
            End If
        Next
        DTFile.Dispose()
        Return RitornoConfronto
    End Function
    ''' <summary>
    ''' Sets TLS 1.2 for the whole process before creating the request. It also limits its service
    ''' point to 5 connections and drops idle connections after 5000 ms.
    ''' </summary>
    Private Function CreateConnection(url As String) As HttpWebRequest
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim oWebReq As HttpWebRequest
        oWebReq = WebRequest.Create(url)
        oWebReq.ServicePoint.ConnectionLimit = 5
        oWebReq.ServicePoint.MaxIdleTime = 5000
        Return oWebReq
    End Function

    ''' <summary>
    ''' Stores the token before calling, so _token changes even if the login fails. A server-side
    ''' error sets only ErrorMessage and returns Nothing. An exception sets code E24.
    ''' </summary>
    Public Function Login(Token As String) As JObject
        ErrorN.ResetError()
        _token = Token
        Try
            Dim Url As String = "https://app.datacloud.example/_master/?action=user_login" &
                                   "&token=" & Token
            Dim oWebReq As HttpWebRequest = CreateConnection(Url)
            Dim Risultato As JObject
            Using oWebResp As HttpWebResponse = CType(oWebReq.GetResponse(), HttpWebResponse), Reader As New IO.StreamReader(oWebResp.GetResponseStream)
                Risultato = JsonConvert.DeserializeObject(Of JObject)(Reader.ReadToEnd)
            End Using
            ' The reply carries a boolean error flag, and error_message explains it when the flag
            ' is set.
            If CType(Risultato("error"), Boolean) = True Then
                ErrorN.ErrorMessage = CType(Risultato("error_message"), String)
                Return Nothing
            End If
            Return Risultato
        Catch ex As Exception
            ErrorN.ErrorCode = "E24"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Username and password are URL-escaped into the query string. On success the token and user
    ''' id from the reply's user object replace the stored ones, and later block and file requests
    ''' use them.
    ''' </summary>
    Public Function Login(Username As String, Password As String) As JObject
        ErrorN.ResetError()
        _username = Username
        _password = Password
        Try
            Dim Url As String = "https://app.datacloud.example/_master/?action=user_login" &
                                   "&email=" & Uri.EscapeDataString(Username) &
                                   "&password=" & Uri.EscapeDataString(Password)

            Dim oWebReq As HttpWebRequest = CreateConnection(Url)
            Dim Risultato As JObject
            Using oWebResp As HttpWebResponse = CType(oWebReq.GetResponse(), HttpWebResponse), Reader As New IO.StreamReader(oWebResp.GetResponseStream)
                Risultato = JsonConvert.DeserializeObject(Of JObject)(Reader.ReadToEnd)
            End Using
            If CType(Risultato("error"), Boolean) = True Then
                ErrorN.ErrorMessage = Risultato("error_message").ToString
                Return Nothing
            End If
            ' The bang operator reads the JObject by key, so this is the token under the user
            ' object.
            _token = Risultato!user!token.ToString
            _iduser = CType(Risultato!user!id, Int64)
            Return Risultato
        Catch ex As Exception
            ErrorN.ErrorCode = "E25"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function

    Public Sub SetConnection(DBConnection As OleDbConnection)
        DB.DBConnection = DBConnection
    End Sub

    ''' <summary>
    ''' Read after the token-based sync. When True, the server has asked for a full resync, and all
    ''' local data is wiped.
    ''' </summary>
    Dim ResetTotale As Boolean = False
    ''' <summary>
    ''' TID is passed ByRef. Zero requests a complete sync, and any other value is a timestamp that
    ''' UT.NumToTid decodes for the log. The inner overload receives the same variable, so the
    ''' caller gets back whatever TID it leaves.
    ''' </summary>
    Public Function Synchronize(UserName As String, Password As String, DBNameCloud As String, DBConnection As OleDbConnection, ByRef TID As Double) As Boolean
        ErrorN.ResetError()
        _username = UserName
        _password = Password
        _dbnamecloud = DBNameCloud
        DB.DBConnection = DBConnection
        Try
            If UT.LogCreation = True Then
                UT.AddListLog("START SYNC", 0)
                If TID = 0 Then
                    UT.AddListLog("Request complete sync (tid=0)", 1)
                Else
                    Dim ConvTime As Date = UT.NumToTid(TID)
                    UT.AddListLog("Start Sync TID=" & ConvTime.ToShortDateString & " " & ConvTime.ToLongTimeString & " (" & TID.ToString & ")", 1)
                End If
            End If
            Dim Risposta As JObject = Login(UserName, Password)
            If IsNothing(Risposta) Then
                Return False
            Else
                Dim TrovatoDB As Boolean = False
                ' The login reply lists the databases available to the user under db, each with a
                ' name.
                For Each VDB As JObject In Risposta!db 'Controllo che ci sia il db richiesto
                    If VDB!name.ToString = _dbnamecloud Then
                        TrovatoDB = True
                        Exit For
                    End If
                Next
                If TrovatoDB = False Then
                    ErrorN.ErrorMessage = "The requested cloud database does not exist"
                    Return False
                End If
            End If
            ' From here on the token obtained by Login drives the exchange.
            If Synchronize(_token, _dbnamecloud, DBConnection, TID) = False Then
                Return False
            End If
            If ResetTotale = True Then
                If UT.LogCreation = True Then
                    UT.AddListLog("SERVER SEND DELETE ALL DATA FOR RESYNC", 0)
                End If
                Dim RowTable As DataRow
                ' so_tables lists the data tables by tablename. Each one is emptied in turn, and
                ' the first failed DELETE returns False with the earlier tables already cleared.
                Dim DTTable As DataTable = DB.GetSQL("SELECT * FROM so_tables", Nothing)
                For Each RowTable In DTTable.Rows
                    If DB.SetSQL("DELETE FROM " & RowTable("tablename"), Nothing, True) = False Then
                        Return False
                    End If
                Next
                If DB.SetSQL("DELETE FROM so_users", Nothing, True) = False Then
                    Return False
                End If
                If DB.SetSQL("DELETE FROM lo_cleanbox", Nothing, True) = False Then
                    Return False
                End If
                If DB.SetSQL("DELETE FROM lo_cleanfile", Nothing, True) = False Then
                    Return False
                End If
                ' Only runs when DB has a save directory. Each file there is named after its
                ' gguidrif plus a fixed extension. A failure on one file is ignored so the rest
                ' are still removed.
                If DB.SaveFileDirectory <> "" Then 'Cancellazione file se il gestore ha indicato una cartella
                    DTTable = DB.GetSQL("SELECT * FROM lo_file", Nothing)
                    For Each RowTable In DTTable.Rows
                        Try
                            If File.Exists(DB.SaveFileDirectory & "\" & RowTable("gguidrif") & ".filenios4") = True Then
                                File.Delete(DB.SaveFileDirectory & "\" & RowTable("gguidrif") & ".filenios4")
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If
                If DB.SetSQL("DELETE FROM lo_file", Nothing, True) = False Then
                    Return False
                End If
                ' TID goes back to 0 so the second run downloads everything. Its result is
                ' returned directly, so the End Sync log line and SaveLog are skipped on this
                ' path.
                TID = 0
                Return Synchronize(_token, _dbnamecloud, DBConnection, TID)
            Else
                If UT.LogCreation = True Then
                    Dim ConvTime As Date = UT.NumToTid(TID)
                    UT.AddListLog("End Sync TID=" & ConvTime.ToShortDateString & " " & ConvTime.ToLongTimeString & " (" & TID.ToString & ")", 1)
                    ' The log is saved only when the sync finishes without a reset.
                    UT.SaveLog()
                End If
            End If
        Catch ex As Exception
            ErrorN.ErrorCode = "E26"
            ErrorN.ErrorMessage = ex.Message
            Return False
        End Try
        Return True
    End Function

    Dim OperazioniSUFile As New List(Of Dictionary(Of String, Object))
    Dim ContaSYNC_Upload As Single = 0
    Dim ContaSYNC_Download As Single = 0
    Dim ContaSYNC_DownloadNew As Single = 0
    ''' <summary>
    ''' Returns the raw bytes of a stored file, or its thumbnail when DownloadThumb is set. An empty
    ''' TokenUser falls back to the stored token, and the cloud database name must already be set.
    ''' Errors give code E28 and Nothing.
    ''' </summary>
    Public Function DownloadFile(TableName As String, GGUIDRif As String, DownloadThumb As Boolean, Optional TokenUser As String = "") As Byte()
        ErrorN.ResetError()
        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            If TokenUser = "" Then
                TokenUser = _token
            End If
            Dim oWeb As New System.Net.WebClient
            Dim ULink As String = "https://app.datacloud.example/_sync/?action=file_download" &
                                  "&token=" & TokenUser &
                                  "&db=" & _dbnamecloud &
                                  "&dos=Windows" &
                                  "&dmodel=desktop" &
                                  "&gguid=" & GGUIDRif &
                                  "&tablename=" & TableName
            If DownloadThumb Then
                ULink = ULink & "&thumb=1"
            End If
            Return oWeb.DownloadData(ULink)
        Catch ex As Exception
            ErrorN.ErrorCode = "E28"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Requests one block of changes since TID. Partial carries NumberRowSync and partial_from
    ''' carries ContaRighe, so with 1000 and 2000 the URL ends partial=1000&amp;partial_from=2000.
    ''' Returns the parsed reply, or Nothing with ErrorN filled.
    ''' </summary>
    Private Function RiceviBlocco(TID As Double, ContaRighe As Single) As Dictionary(Of String, Object)
        ErrorN.ResetError()
        Try
            ' Stops the client from waiting for a 100-Continue reply before sending the POST body.
            ServicePointManager.Expect100Continue = False
            If UT.LogCreation = True Then
                UT.AddListLog("!!! - DOWNLOAD DATA", 1)
            End If
            Dim ULink As String = ""
            ULink = "https://app.datacloud.example/_sync/?action=sync_all" &
                        "&token=" & _token &
                        "&db=" & _dbnamecloud &
                        "&tid_sync=" & TID &
                        "&dos=Windows" &
                        "&dmodel=desktop" &
                        "&partial=" & NumberRowSync.ToString &
                        "&partial_from=" & ContaRighe.ToString
            Dim oWebReq As HttpWebRequest = CreateConnection(ULink)
            oWebReq.ContentType = "application/json"
            oWebReq.Method = "POST"

            ' The body serializes to {"XXX":[""]}, a fixed payload that carries no local data.
            Dim Dati As New Dictionary(Of String, Object)
            Dim lista As New List(Of String)
            lista.Add("")
            Dati.Add("XXX", lista)

            ' Create the data we want to send
            Dim someString As String = JsonConvert.SerializeObject(Dati)
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(someString)

            ' Set the ContentLength property of the WebRequest.
            oWebReq.ContentLength = byteArray.Length
            ' Get the request stream.
            ' Write the data to the request stream.
            Dim dataStream As Stream = oWebReq.GetRequestStream
            dataStream.Write(byteArray, 0, byteArray.Length)

            dataStream.Close()

            Dim Risultato As Dictionary(Of String, Object)
            ' The reply is decoded with the system default code page, while the request body was
            ' encoded as UTF-8.
            Using oWebResp As HttpWebResponse = CType(oWebReq.GetResponse(), HttpWebResponse), Reader As New IO.StreamReader(oWebResp.GetResponseStream, System.Text.Encoding.Default)
                Risultato = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Reader.ReadToEnd)
            End Using

            ' A result of KO copies the server's code and message into ErrorN. The
            ' Object-to-String comparison is late-bound.
            If Risultato("result") = "KO" Then
                ErrorN.ErrorCode = Risultato("code")
                ErrorN.ErrorMessage = Risultato("message")
                Return Nothing
            End If
            Return Risultato
        Catch ex As Exception
            ErrorN.ErrorCode = "E076D"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Posts Valori as the JSON body. Partial_send carries InvioParziale through UT.CONVBO. When
    ''' the send is not partial, the URL also asks for the first block of the reply, of
    ''' NumberRowSync rows from offset 0.
    ''' </summary>
    Private Function SpedisciBlocco(Valori As Dictionary(Of String, Object), TID As Double, InvioParziale As Boolean) As Dictionary(Of String, Object)
        ErrorN.ResetError()
        Try
            ServicePointManager.Expect100Continue = False
            If UT.LogCreation = True Then
                UT.AddListLog("!!! - UPLOAD DATA", 1)
            End If
            Dim ULink As String = ""
            ULink = "https://app.datacloud.example/_sync/?action=sync_all" &
                        "&token=" & _token &
                        "&db=" & _dbnamecloud &
                        "&tid_sync=" & TID &
                        "&dos=Windows" &
                        "&dmodel=desktop" &
                        "&partial_send=" & UT.CONVBO(InvioParziale)
            If InvioParziale = False Then
                ULink = ULink & "&partial=" & NumberRowSync.ToString & "&partial_from=0"
            End If
            Dim oWebReq As HttpWebRequest = CreateConnection(ULink)
            oWebReq.ContentType = "application/json"
            oWebReq.Method = "POST"

            ' Create the data we want to send
            Dim someString As String = JsonConvert.SerializeObject(Valori)
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(someString)

            ' Set the ContentLength property of the WebRequest.
            oWebReq.ContentLength = byteArray.Length
            ' Get the request stream.
            ' Write the data to the request stream.
            Dim dataStream As Stream = oWebReq.GetRequestStream
            dataStream.Write(byteArray, 0, byteArray.Length)

            dataStream.Close()

            Dim Risultato As Dictionary(Of String, Object)
            ' Same decoding as RiceviBlocco: system default code page for the reply.
            Using oWebResp As HttpWebResponse = CType(oWebReq.GetResponse(), HttpWebResponse), Reader As New IO.StreamReader(oWebResp.GetResponseStream, System.Text.Encoding.Default)
                Risultato = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Reader.ReadToEnd)
            End Using

            If Risultato("result") = "KO" Then
                ErrorN.ErrorCode = Risultato("code")
                ErrorN.ErrorMessage = Risultato("message")
                Return Nothing
            End If
            Return Risultato
        Catch ex As Exception
            ' Any exception here, including a failed connection or unreadable JSON, is reported as
            ' E30.
            ErrorN.ErrorCode = "E30"
            ErrorN.ErrorMessage = ex.Message
            Return Nothing
        End Try
    End Function

    Public Property IdUser As Int64
        Get
            Return _iduser
        End Get
        Set(value As Int64)
            _iduser = value
        End Set
    End Property
    ''' <summary>
    ''' Setting Token directly lets DownloadFile and the block calls run without calling Login
    ''' first.
    ''' </summary>
    Public Property Token As String
        Get
            Return _token
        End Get
        Set(ByVal value As String)
            _token = value
        End Set
    End Property
    Public Property DBNameCloud As String
        Get
            Return _dbnamecloud
        End Get
        Set(value As String)
            _dbnamecloud = value
        End Set
    End Property
    ''' <summary>
    ''' Backing fields shared by the properties, Login, Synchronize and the URL builders. Empty
    ''' strings and zero stand for "not set yet".
    ''' </summary>
    Private _iduser As Int64 = 0
    Private _token As String = ""
    Private _dbnamecloud As String = ""
    Private _username As String = ""
    Public Property Username As String
        Get
            Return _username
        End Get
        Set(value As String)
            _username = value
        End Set
    End Property
    Private _password As String = ""
    Public Property Password As String
        Get
            Return _password
        End Get
        Set(value As String)
            _password = value
        End Set
    End Property
End Class
