Imports Newtonsoft.Json.Linq
Public Class CNotifica
    Public Enum TipiNotifica
        Nessuna = 0
        Avviso = 1
        Mail = 2
        ApriScheda = 3
        MailScheda = 4
        StampaScheda = 5
    End Enum
    Public Enum TipiPromemoria
        Nessuno = 0
        Minuti5 = 1
        Minuti10 = 2
        Minuti30 = 3
        Ora1 = 4
        Ora2 = 5
        Ore12 = 6
        Giorno1 = 7
        Giorni2 = 8
        Settimana1 = 9
    End Enum
    Public ELI As Integer = 0
    Public GGUID As String = ""
    Public TemplateTitolo As String = ""
    Public TemplateDescrizione As String = ""
    Public Titolo As String = ""
    Public Descrizione As String = ""
    ''' <summary>
    ''' Each instance gets its own empty JObject, so parameters never leak between notifications.
    ''' </summary>
    Public Parametri As New JObject
    ''' <summary>
    ''' Each date initializer reads Now separately when the object is created, so Data,
    ''' DataPromemoria and DataNotifica can differ by a few ticks.
    ''' </summary>
    Public Data As Date = Now
    Public DataPromemoria As Date = Now
    Public DataNotifica As Date = Now
    ''' <summary>
    ''' Date is a value type, so Nothing yields Date.MinValue rather than a null reference; check
    ''' against MinValue to detect an unset date.
    ''' </summary>
    Public DataFinoA As Date = Nothing
    Public Uta As String = ""
    Public GGUIDDettaglio As String = ""
    Public TabellaDettaglio As String = ""
    Public TabellaPadre As String = ""
    Public GGUIDPadre As String = ""
    ''' <summary>
    ''' Defaults to Nessuna (0), matching Integer defaults when stored numerically.
    ''' </summary>
    Public Tipo As TipiNotifica = TipiNotifica.Nessuna
    Public CampoData As String = ""
    Public Ripetizione As Integer = 0
    Public Letto As Boolean = False
    Public TempoPromemoria As TipiPromemoria = TipiPromemoria.Nessuno

End Class
