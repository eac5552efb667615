' Sync through CSyncNios4.Synchronize against the cloud stand-in (bash stubs/servers.sh start),
' database demo_db of stubs/servers/seed.json: table customers with two rows, one with a logo file.
Public Class SyncTests
    Private Const Utente As String = "demo@example.com"
    Private Const Parola As String = "demo-pass"
    Private Const NomeDB As String = "demo_db"
    Private Const ACME As String = "c0000001-0000-4000-8000-000000000001"

    ' An empty file, as the daemon makes for a new local copy of a cloud database.
    Private Shared Function NuovoDB() As OleDb.OleDbConnection
        ' A fresh GUID in the name gives each call its own temporary file, so tests never share a
        ' local database.
        Dim Percorso As String = Path.Combine(Path.GetTempPath(), "sync_" & Guid.NewGuid.ToString("N") & ".mdb")
        File.WriteAllBytes(Percorso, New Byte() {})
        Dim CN As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Percorso)
        CN.Open()
        Return CN
    End Function

    ''' <summary>
    ''' Wraps Synchronize and fails the test with the error code and message from ErrorN when it
    ''' returns False. TID is ByRef, so the value Synchronize leaves there reaches the caller and is
    ''' passed into that database's next sync.
    ''' </summary>
    Private Shared Function Sincronizza(S As CSyncNios4, CN As OleDb.OleDbConnection, ByRef TID As Double) As Boolean
        Dim Esito As Boolean = S.Synchronize(Utente, Parola, NomeDB, CN, TID)
        Assert.True(Esito, S.ErrorN.ErrorCode & " " & S.ErrorN.ErrorMessage)
        Return Esito
    End Function

    <Fact>
    Public Sub FreshDatabaseGetsTablesFieldsUsersRowsAndFiles()
        ' Pages of one row: the download goes on through RiceviBlocco until all rows have come.
        Dim S As New CSyncNios4 With {.NumberRowSync = 1}
        Dim Stato As JObject = Nothing
        ' Each status event replaces the previous one, so after the sync Stato holds only the last
        ' JObject that was raised.
        AddHandler S.SendStatus, Sub(Mittente, Dati) Stato = Dati
        Dim TID As Double = 0
        Sincronizza(S, NuovoDB(), TID)
        ' Synchronize writes the server's TID back into the ByRef argument, which is why the value
        ' starts at 0 and ends equal to ServerTID.
        Assert.True(TID > 0)
        Assert.Equal(S.ServerTID, TID)
        Dim Riga As DataRow = S.DB.GetSQL("SELECT * FROM customers WHERE gguid='" & ACME & "'").Rows(0)
        Assert.Equal("ACME Ltd", Riga("name"))
        Assert.Equal(1250.5, CDbl(Riga("amount")))
        Assert.Equal(New Date(2024, 3, 5, 14, 7, 9), CDate(Riga("since")))
        Assert.Equal(1, S.DB.GetSQL("SELECT * FROM so_fields WHERE tablename='customers' AND fieldname='logo' AND fieldtype=2").Rows.Count)
        ' Entries have the form table|field; amount is the only field in the list.
        Assert.Equal({"customers|amount"}, S.ListNewFieldCurrency.ToArray)
        Assert.Equal(2, S.DB.GetSQL("SELECT * FROM so_localusers WHERE username='demo@example.com' OR username='second@example.com'").Rows.Count)
        Assert.Equal("Customers", S.DB.GetSQL("SELECT tablelabel FROM so_tables WHERE tablename='customers'").Rows(0)(0))
        ' The file is fetched by table name and file GUID. Only its first four bytes are compared,
        ' against a fixed header.
        Dim Logo As Byte() = S.DB.RecoverFile("customers", "f0000001-0000-4000-8000-000000000001")
        Assert.Equal(New Byte() {&H89, &H50, &H4E, &H47}, Logo.Take(4).ToArray)
        ' The total and download counts in the last status are expected to match once every row
        ' has arrived.
        Assert.Equal(Stato("total").Value(Of Double), Stato("download").Value(Of Double))
        Assert.Contains(S.ListNewData, Function(V) V("gguid").ToString = ACME)
    End Sub

    <Fact>
    Public Sub TwoDatabasesExchangeInsertUpdateDelete()
        ' A downloads in pages of one row, while B keeps the default page size, so both paths are
        ' exercised.
        Dim A As New CSyncNios4 With {.NumberRowSync = 1}, B As New CSyncNios4
        Dim TIDA As Double = 0, TIDB As Double = 0
        Sincronizza(A, NuovoDB(), TIDA)
        Sincronizza(B, NuovoDB(), TIDB)
        Dim G As String = Guid.NewGuid.ToString, H As String = Guid.NewGuid.ToString

        ' New rows carry A.UT.NTID as their tid, so the next upload treats them as local changes.
        Assert.True(A.DB.SetSQL("INSERT INTO customers(gguid,tid,name,amount) VALUES ('" & G & "'," & A.UT.NTID & ",'Initech',10)"))
        Assert.True(A.DB.SetSQL("INSERT INTO customers(gguid,tid,name,amount) VALUES ('" & H & "'," & A.UT.NTID & ",'Hooli',20)"))
        Sincronizza(A, A.DB.DBConnection, TIDA)
        ' Rows that A sent itself are not listed back to A as new or updated data.
        Assert.Empty(A.ListNewData)
        Assert.Empty(A.ListUpdateData)
        Sincronizza(B, B.DB.DBConnection, TIDB)
        ' Only what is newer than B's TID comes down: the new rows.
        Assert.Equal({G, H}.OrderBy(Function(X) X), B.ListNewData.Select(Function(V) V("gguid").ToString).OrderBy(Function(X) X))
        Assert.Empty(B.ListUpdateData)
        Assert.Equal("Initech", B.DB.GetSQL("SELECT name FROM customers WHERE gguid='" & G & "'").Rows(0)(0))

        Assert.True(A.DB.SetSQL("UPDATE customers SET name='Initech Two' WHERE gguid='" & G & "'"))
        Sincronizza(A, A.DB.DBConnection, TIDA)
        Sincronizza(B, B.DB.DBConnection, TIDB)
        ' Assert.Single also checks that exactly one row came down as an update.
        Assert.Equal(G, Assert.Single(B.ListUpdateData)("gguid").ToString)
        Assert.Equal("Initech Two", B.DB.GetSQL("SELECT name FROM customers WHERE gguid='" & G & "'").Rows(0)(0))

        ' Delete records it in lo_cleanbox, a DELETE through SetSQL in lo_syncbox.
        Assert.True(A.DB.Delete(G, "customers"))
        Assert.True(A.DB.SetSQL("DELETE FROM customers WHERE gguid='" & H & "'"))
        Sincronizza(A, A.DB.DBConnection, TIDA)
        Sincronizza(B, B.DB.DBConnection, TIDB)
        ' Both deletions reach B, one made through Delete and one made through SetSQL.
        Assert.Equal(2, B.ListDeleteData.Count)
        Assert.Equal(0, B.DB.GetSQL("SELECT * FROM customers WHERE gguid='" & G & "' OR gguid='" & H & "'").Rows.Count)
        ' Once A has synced, neither change queue holds any rows.
        Assert.Equal(0, A.DB.GetSQL("SELECT * FROM lo_syncbox").Rows.Count + A.DB.GetSQL("SELECT * FROM lo_cleanbox").Rows.Count)
    End Sub

    <Fact>
    Public Sub TidOlderThanTheCloudDataResetsTheLocalCopy()
        Dim S As New CSyncNios4
        Dim TID As Double = 0
        Dim CN As OleDb.OleDbConnection = NuovoDB()
        Sincronizza(S, CN, TID)
        ' The row is written only to the local copy and has no counterpart in the cloud data.
        Assert.True(S.DB.SetSQL("INSERT INTO customers(gguid,name) VALUES ('stale','Gone')", Nothing, True))
        ' The TID is forced back to a value the test treats as older than the cloud data, so the
        ' next sync rebuilds the copy. That removes the local-only row and restores the seeded
        ' ones.
        TID = 20000101000000
        Sincronizza(S, CN, TID)
        Assert.Equal(0, S.DB.GetSQL("SELECT * FROM customers WHERE gguid='stale'").Rows.Count)
        Assert.Equal(1, S.DB.GetSQL("SELECT * FROM customers WHERE gguid='" & ACME & "'").Rows.Count)
        Assert.Equal(S.ServerTID, TID)
    End Sub

    <Fact>
    Public Sub WrongPasswordOrUnknownDatabaseFails()
        Dim S As New CSyncNios4
        Dim TID As Double = 0
        Dim CN As OleDb.OleDbConnection = NuovoDB()
        ' A wrong password and an unknown database name each return False and set a specific
        ' message in ErrorN.
        Assert.False(S.Synchronize(Utente, "wrong", NomeDB, CN, TID))
        Assert.Equal("Wrong password", S.ErrorN.ErrorMessage)
        Assert.False(S.Synchronize(Utente, Parola, "no_such_db", CN, TID))
        Assert.Equal("The requested cloud database does not exist", S.ErrorN.ErrorMessage)
        ' This overload takes a token instead of a user name and password; the token is refused
        ' for second_db with code E403.
        Assert.False(S.Synchronize("tok-demo-0001", "second_db", CN, TID))
        Assert.Equal("E403", S.ErrorN.ErrorCode)
        ' After three failed calls, TID still holds the 0 it started with.
        Assert.Equal(0.0, TID)
    End Sub

    <Fact>
    Public Sub LoginWithATokenGivesTheUserAndItsDatabases()
        Dim S As New CSyncNios4
        ' The reply holds the user under "user" and the list of databases under "db".
        Dim Risposta As JObject = S.Login("tok-demo-0001")
        Assert.Equal(Utente, Risposta("user")("email").ToString)
        Assert.Contains(NomeDB, Risposta("db").Select(Function(D) D("name").ToString))
        ' An unknown token returns Nothing and leaves a non-empty message in ErrorN.
        Assert.Null(S.Login("tok-unknown"))
        Assert.NotEqual("", S.ErrorN.ErrorMessage)
    End Sub
End Class
