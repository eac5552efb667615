' Keeps log lines in memory and writes them to text files, and holds an error object whose message
' setter writes into that log. It also has conversion helpers for DBNull values, SQL quoting,
' booleans and decimal separators. Error lines are only recorded after ActiveLog has switched
' logging on with an existing directory. Each recorded error then rewrites the whole accumulated
' list to a file named by the current timestamp. Timestamps are 14-digit yyyyMMddHHmmss numbers
' held in a Double: TidToNum and NTID build them and NumToTid parses them. Names are checked
' against a list of reserved words and prefixes and against the character table that the
' constructor fills.
Imports SyncNios4V2.CSyncNios4
Imports System.IO
Public Class CUtilityNios4

    Public NT As CSyncNios4
    Private _ErrorN As New CErrorN
    ''' <summary>
    ''' The setter links the assigned error object back to this instance, so setting its
    ''' ErrorMessage logs through AddErrorLog. The instance created by the field initialiser keeps
    ''' UT as Nothing, so its messages are not logged until an object is assigned through this
    ''' setter.
    ''' </summary>
    Public Property ErrorN As CErrorN
        Set(value As CErrorN)
            _ErrorN = value
            _ErrorN.UT = Me
        End Set
        Get
            Return _ErrorN
        End Get
    End Property

    ''' <summary>
    ''' Maps accented letters to plain ASCII and punctuation or symbols to an empty string. In the
    ''' shown code only its keys are read, by ISForbiddenChar, which treats them as the set of
    ''' disallowed characters.
    ''' </summary>
    Private RimpiazzaCaratteri As New Dictionary(Of String, String)

    Public ListLog As New List(Of String)
    Public LogCreation As Boolean = False
    Private PercorsoLog As String = ""

    ''' <summary>
    ''' Turns logging off and discards all lines collected so far, including any that have not been
    ''' saved.
    ''' </summary>
    Public Sub DeactiveLog()
        LogCreation = False
        ListLog.Clear()
        PercorsoLog = ""
    End Sub

    ''' <summary>
    ''' An empty or non-existent directory leaves the current state unchanged. Logging is only
    ''' switched on once the directory has been accepted, and any earlier lines are cleared at that
    ''' point.
    ''' </summary>
    Public Sub ActiveLog(DirectoryLog As String)
        Try
            If DirectoryLog = "" Then Exit Sub

            If Not Directory.Exists(DirectoryLog) Then
                Exit Sub
            End If
            PercorsoLog = DirectoryLog
            ListLog.Clear()
            LogCreation = True
        Catch ex As Exception

        End Try
    End Sub
    Private Sub AggiungiSeparatoreLog()
        ListLog.Add("===========================================================================")
    End Sub
    ''' <summary>
    ''' The separator is appended to ListLog itself, not only to the file, so each save leaves one
    ''' more separator in the list. Any write failure is swallowed silently.
    ''' </summary>
    Public Sub SaveLog(filepath As String)
        Try
            Me.AggiungiSeparatoreLog()
            File.WriteAllLines(filepath, ListLog.ToArray)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Builds the path from the directory stored by ActiveLog plus the current time. Two saves
    ''' within the same second use the same name, so the later one overwrites the earlier file with
    ''' the longer list.
    ''' </summary>
    Public Sub SaveLog()
        Try
            Me.AggiungiSeparatoreLog()
            File.WriteAllLines(PercorsoLog + "\LogSyncNios4_" & TidToNum(Now).ToString & ".txt", ListLog.ToArray)

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Requires a non-empty message and active logging. Each error immediately writes the entire
    ''' list to disk, so a crash later on still leaves every error logged up to that point.
    ''' </summary>
    Public Sub AddErrorLog(value As String)
        If value <> "" AndAlso LogCreation Then
            ListLog.Add(Now.ToShortDateString & "!!ERROR!! - " & Now.ToLongTimeString & "  " & value)

            SaveLog()
        End If
    End Sub
    ''' <summary>
    ''' Type 0 frames the text between two separator lines, like a heading. Any other Type adds a
    ''' date and time prefix. Unlike AddErrorLog, this method does not check LogCreation, so lines
    ''' are collected even when logging is off.
    ''' </summary>
    Public Sub AddListLog(Value As String, Type As Integer)
        If Type = 0 Then
            Me.AggiungiSeparatoreLog()
            ListLog.Add(Value)
            Me.AggiungiSeparatoreLog()
        Else
            ListLog.Add(Now.ToShortDateString & " " & Now.ToLongTimeString & "  " & Value)

        End If

    End Sub

    ''' <summary>
    ''' Holds the last error message and code. Setting the message also writes it to the owning log
    ''' when UT is set.
    ''' </summary>
    Public Class CErrorN
        Public UT As CUtilityNios4 = Nothing

        Private _ErrorMessage As String = ""
        Private _ErrorCode As String = ""

        Public Property ErrorMessage As String
            Set(value As String)
                _ErrorMessage = value
                If Not IsNothing(UT) Then
                    UT.AddErrorLog(_ErrorMessage)
                End If

            End Set
            Get
                Return _ErrorMessage
            End Get
        End Property
        ''' <summary>
        ''' Setting the code only stores it and never writes to the log.
        ''' </summary>
        Public Property ErrorCode As String
            Set(value As String)
                _ErrorCode = value
            End Set
            Get
                Return _ErrorCode
            End Get
        End Property
        ''' <summary>
        ''' Clears the backing fields directly, bypassing the ErrorMessage setter, so a reset never
        ''' adds an empty entry to the log.
        ''' </summary>
        Public Sub ResetError()
            _ErrorMessage = ""
            _ErrorCode = ""
        End Sub
    End Class

    ''' <summary>
    ''' The return type is String, so the numeric results become text: DBNull gives "0", True gives
    ''' "1", False gives "0". Any other value is converted to its string form.
    ''' </summary>
    Public Function DBNullNumber(Value As Object) As String
        If IsDBNull(Value) Then
            Return 0
        ElseIf TypeOf Value Is Boolean Then
            If Value = True Then
                Return 1
            Else
                Return 0
            End If

        Else
            Return Value
        End If
    End Function
    ''' <summary>
    ''' Turns DBNull into Nothing and passes every other value through unchanged.
    ''' </summary>
    Public Function DBNull(Value As Object) As Object
        If IsDBNull(Value) Then
            Return Nothing
        Else
            Return Value
        End If
    End Function
    ''' <summary>
    ''' DBNull becomes an empty string. Any other value is converted to String on return.
    ''' </summary>
    Public Function DBNullString(Value As Object) As String
        If IsDBNull(Value) Then
            Return ""
        Else
            Return Value
        End If
    End Function


    ''' <summary>
    ''' Chooses the substitute for DBNull from the full type name of the column. For example, an
    ''' Int32 column with DBNull gives 0, and a String column gives "". Boolean columns and unlisted
    ''' types return the value as it is, even when it is DBNull.
    ''' </summary>
    Public Function ConvertDBNull(Column As DataColumn, Value As Object) As Object


        Dim tipo As String = Column.DataType.ToString

        Select Case tipo
            Case "System.String"
                If IsDBNull(Value) Then
                    Return ""
                Else
                    Return Value
                End If
            Case "System.Double", "System.Int32", "System.Single"
                If IsDBNull(Value) Then
                    Return 0
                Else
                    Return Value
                End If
            Case "System.Boolean"
                Return Value
            Case "System.DateTime"
                ' A null date is replaced by an empty string, not by a DateTime value, so callers
                ' receive a String here.
                If IsDBNull(Value) Then

                    Return ""
                Else
                    Return Value
                End If
            Case "System.Byte[]"
                If IsDBNull(Value) Then
                    Return Nothing
                Else
                    Return Value
                End If
            Case Else
                Return Value

        End Select
    End Function

    ''' <summary>
    ''' Doubles every single quote so the text can sit inside a quoted SQL literal, e.g. l'acqua
    ''' becomes l''acqua.
    ''' </summary>
    Public Function CONVAP(ByVal value As String) As String
        CONVAP = Replace(value, "'", "''")
    End Function
    ''' <summary>
    ''' Any non-zero integer gives True and zero gives False.
    ''' </summary>
    Public Function CONVBO(ByVal value As Integer) As Boolean
        If value Then
            CONVBO = True
        Else
            CONVBO = False
        End If
    End Function
    ''' <summary>
    ''' Only the exact text "1" gives True. "true", "-1", " 1" and an empty string all give False.
    ''' </summary>
    Public Function CONVBO(ByVal value As String) As Boolean

        If value = "1" Then
            CONVBO = True
        Else
            CONVBO = False
        End If
    End Function
    ''' <summary>
    ''' Returns an Integer, 1 or 0, for storing a Boolean in a numeric column. The compiler picks
    ''' this overload when the argument is typed Boolean.
    ''' </summary>
    Public Function CONVBO(ByVal value As Boolean) As Integer

        If value Then
            CONVBO = 1
        Else
            CONVBO = 0
        End If
    End Function

    ''' <summary>
    ''' ToString follows the current culture, so a value shown as 3,5 in a comma-decimal culture
    ''' becomes "3.5".
    ''' </summary>
    Public Function CONVI(ByVal Valore As Double) As String
        CONVI = Replace(Valore.ToString, ",", ".")
    End Function

    ''' <summary>
    ''' The number is converted to its digit string and cut at fixed positions: characters 1-4 give
    ''' the year, 5-6 the month, 7-8 the day, 9-10 the hour, 11-12 the minutes and 13-14 the
    ''' seconds. The input must therefore carry all 14 digits.
    ''' </summary>
    Public Function NumToTid(ByVal NumberDate As Double) As DateTime
        Dim st As String = NumberDate
        Dim Year As String = Left(st, 4)
        Dim Months As String = Mid(st, 5, 2)
        Dim Days As String = Mid(st, 7, 2)
        Dim Hour As String = Mid(st, 9, 2)
        Dim minute As String = Mid(st, 11, 2)
        Dim second As String = Mid(st, 13, 2)

        ' A short input makes Mid return empty parts, and an out-of-range part such as month 13
        ' cannot be converted. Either failure falls into the Catch and yields the current local
        ' time instead of an error.
        Try
            NumToTid = New DateTime(Year, Months, Days, Hour, minute, second)
        Catch ex As Exception
            NumToTid = Now
        End Try

    End Function

    ''' <summary>
    ''' Data is ByRef, so an unset DateTime (Nothing, the minimum value) is replaced by Now in the
    ''' caller's variable as well.
    ''' </summary>
    Public Function TidToNum(ByRef Data As DateTime) As Double
        If Data = Nothing Then
            Data = Now
        End If
        Dim anno As String
        Dim mese As String
        Dim giorno As String
        Dim ora As String
        Dim minuti As String
        Dim secondi As String


        anno = Format(Year(Data), "0000")
        mese = Format(Month(Data), "00")
        giorno = Format(Data, "dd")
        ora = Format(Hour(Data), "00")
        minuti = Format(Minute(Data), "00")
        secondi = Format(Second(Data), "00")

        ' The concatenated digits are converted implicitly to Double. Fourteen digits stay well
        ' below 2^53, so the value is held exactly and NumToTid can read it back.
        Return anno & mese & giorno & ora & minuti & secondi

    End Function
    ''' <summary>
    ''' Builds the same 14-digit yyyyMMddHHmmss form as TidToNum, but from the current time
    ''' converted to UTC, so the result does not depend on the machine's time zone.
    ''' </summary>
    Public Function NTID() As Double
        Dim Data As Date = TimeZone.CurrentTimeZone.ToUniversalTime(Now)


        If Data = Nothing Then
            Data = Now
        End If
        Dim anno As String
        Dim mese As String
        Dim giorno As String
        Dim ora As String
        Dim minuti As String
        Dim secondi As String


        anno = Format(Year(Data), "0000")
        mese = Format(Month(Data), "00")
        giorno = Format(Data, "dd")
        ora = Format(Hour(Data), "00")
        minuti = Format(Minute(Data), "00")
        secondi = Format(Second(Data), "00")

        Return anno & mese & giorno & ora & minuti & secondi

    End Function

    ''' <summary>
    ''' Returns True when a proposed name is unusable. The character check runs first, then a
    ''' leading-digit check, then case-insensitive prefix tests, then exact reserved words. Prefix
    ''' tests reject any name that begins with them, e.g. "Acc_Totale" matches "acc_". Exact words
    ''' reject only a full match, so "id" fails while "ids" passes. An empty name passes every test.
    ''' </summary>
    Public Function ISForbiddenName(Value As String) As Boolean

        Dim NewValue As String = Value
        If Me.ISForbiddenChar(NewValue) Then

            Return True
        End If
        NewValue = Trim(NewValue)
        'Se inizia con un numero o se è UTA non va bene
        If IsNumeric(Mid(NewValue, 1, 1)) Then
            Return True
        End If
        If LCase(NewValue) = "uta" Then
            Return True
        End If
        If Mid(LCase(NewValue), 1, 6) = "gguid_" Then
            Return True
        End If
        If Mid(LCase(NewValue), 1, 4) = "acc_" Then
            Return True
        End If
        If Mid(LCase(NewValue), 1, 3) = "so_" Then
            Return True
        End If
        If Mid(LCase(NewValue), 1, 3) = "lo_" Then
            Return True
        End If
        If Mid(LCase(NewValue), 1, 4) = "dat_" Then
            Return True
        End If
        If Mid(LCase(NewValue), 1, 4) = "lat_" Then
            Return True
        End If
        If Mid(LCase(NewValue), 1, 4) = "lng_" Then
            Return True
        End If
        If Mid(LCase(NewValue), 1, 6) = "thumb_" Then
            Return True
        End If
        If Mid(LCase(NewValue), 1, 5) = "file_" Then
            Return True
        End If
        If Mid(LCase(NewValue), 1, 2) = "xx" Then
            Return True
        End If
        If LCase(NewValue) = "ida" Then
            Return True
        End If
        If LCase(NewValue) = "id" Then
            Return True
        End If
        If LCase(NewValue) = "webid" Then
            Return True
        End If
        If LCase(NewValue) = "nn" Then
            Return True
        End If
        If LCase(NewValue) = "cc" Then
            Return True
        End If
        If LCase(NewValue) = "dd" Then
            Return True
        End If
        If LCase(NewValue) = "qq" Then
            Return True
        End If
        If LCase(NewValue) = "dsc" Then
            Return True
        End If
        If LCase(NewValue) = "dsp" Then
            Return True
        End If
        If LCase(NewValue) = "dsq1" Then
            Return True
        End If
        If LCase(NewValue) = "dsq2" Then
            Return True
        End If
        If LCase(NewValue) = "ind" Then
            Return True
        End If
        If LCase(NewValue) = "indcolonna" Then
            Return True
        End If
        If LCase(NewValue) = "arc" Then
            Return True
        End If
        If LCase(NewValue) = "eli" Then
            Return True
        End If
        If LCase(NewValue) = "gguid" Then
            Return True
        End If
        If LCase(NewValue) = "tid" Then
            Return True
        End If
        If LCase(NewValue) = "gguidp" Then
            Return True
        End If
        If LCase(NewValue) = "ut" Then
            Return True
        End If
        If LCase(NewValue) = "select" Then
            Return True
        End If

        If LCase(NewValue) = "note" Then
            Return True
        End If
        If LCase(NewValue) = "gguid" Then
            Return True
        End If
        If LCase(NewValue) = "gguidp" Then
            Return True
        End If
        If LCase(NewValue) = "tid" Then
            Return True
        End If
        If LCase(NewValue) = "arc" Then
            Return True
        End If
        If LCase(NewValue) = "ind" Then
            Return True
        End If

        If LCase(NewValue) = "memo" Then
            Return True
        End If
        If LCase(NewValue) = "password" Then
            Return True
        End If
        If LCase(NewValue) = "from" Then
            Return True
        End If
        If LCase(NewValue) = "where" Then
            Return True
        End If
        If LCase(NewValue) = "join" Then
            Return True
        End If

        If LCase(NewValue) = "insert" Then
            Return True
        End If
        If LCase(NewValue) = "create" Then
            Return True
        End If

        If LCase(NewValue) = "table" Then
            Return True
        End If
        If LCase(NewValue) = "field" Then
            Return True
        End If
        If LCase(NewValue) = "desc" Then
            Return True
        End If
        If LCase(NewValue) = "order" Then
            Return True
        End If
        If LCase(NewValue) = "by" Then
            Return True
        End If
        If LCase(NewValue) = "descent" Then
            Return True
        End If
        If LCase(NewValue) = "right" Then
            Return True
        End If
        If LCase(NewValue) = "left" Then
            Return True
        End If
        If LCase(NewValue) = "key" Then
            Return True
        End If
        If LCase(NewValue) = "unique" Then
            Return True
        End If
        If LCase(NewValue) = "fulltext" Then
            Return True
        End If

        If LCase(NewValue) = "index" Then
            Return True
        End If

        If LCase(NewValue) = "float" Then
            Return True
        End If
        If LCase(NewValue) = "double" Then
            Return True
        End If
        If LCase(NewValue) = "single" Then
            Return True
        End If

        If LCase(NewValue) = "memo" Then
            Return True
        End If

        If LCase(NewValue) = "text" Then
            Return True
        End If

        If LCase(NewValue) = "database" Then
            Return True
        End If
        If LCase(NewValue) = "right" Then
            Return True
        End If
        If LCase(NewValue) = "left" Then
            Return True
        End If
        If LCase(NewValue) = "trigger" Then
            Return True
        End If

        If LCase(NewValue) = "group" Then
            Return True
        End If
        If LCase(NewValue) = "parameters" Then
            Return True
        End If
        If LCase(NewValue) = "icon" Then
            Return True
        End If
        If LCase(NewValue) = "panel" Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' A leading digit returns True at once. Otherwise the method notes any space, then scans every
    ''' key of the character table, e.g. "prezzo-netto" is rejected for "-". Letters, digits and the
    ''' underscore are not keys, so "cod_art" passes.
    ''' </summary>
    Public Function ISForbiddenChar(Value As String) As Boolean
        Dim Forbidden As Boolean = False
        'Se inizia con un numero non va bene
        If IsNumeric(Mid(Value, 1, 1)) Then
            Return True
        End If
        'Se c'è uno spazio all'interno non va bene
        If InStr(Value, " ") > 0 Then
            Forbidden = True
        End If

        'Se contiene caratteri speciali non va bene
        Dim Keys As New List(Of String)
        Keys.AddRange(Me.RimpiazzaCaratteri.Keys)
        For Each Key As String In Keys
            If InStr(Value, Key) > 0 Then
                Forbidden = True
            End If
        Next
        Return Forbidden
    End Function

    ''' <summary>
    ''' Fills the character table used by ISForbiddenChar. Dictionary.Add throws on a repeated key,
    ''' so adding an entry that is already present would make construction fail.
    ''' </summary>
    Public Sub New()


        RimpiazzaCaratteri.Add("Š", "S")
        RimpiazzaCaratteri.Add("š", "s")
        RimpiazzaCaratteri.Add("Ž", "Z")
        RimpiazzaCaratteri.Add("ž", "z")
        RimpiazzaCaratteri.Add("À", "A")
        RimpiazzaCaratteri.Add("Á", "A")
        RimpiazzaCaratteri.Add("Â", "A")
        RimpiazzaCaratteri.Add("Ã", "A")
        RimpiazzaCaratteri.Add("Ä", "A")
        RimpiazzaCaratteri.Add("Å", "A")
        RimpiazzaCaratteri.Add("Æ", "A")
        RimpiazzaCaratteri.Add("Ç", "C")
        RimpiazzaCaratteri.Add("È", "E")
        RimpiazzaCaratteri.Add("É", "E")
        RimpiazzaCaratteri.Add("Ê", "E")
        RimpiazzaCaratteri.Add("Ë", "E")
        RimpiazzaCaratteri.Add("Ì", "I")
        RimpiazzaCaratteri.Add("Í", "I")
        RimpiazzaCaratteri.Add("Î", "I")
        RimpiazzaCaratteri.Add("Ï", "I")
        RimpiazzaCaratteri.Add("Ñ", "N")
        RimpiazzaCaratteri.Add("Ò", "O")
        RimpiazzaCaratteri.Add("Ó", "O")
        RimpiazzaCaratteri.Add("Ô", "O")
        RimpiazzaCaratteri.Add("Õ", "O")
        RimpiazzaCaratteri.Add("Ö", "O")
        RimpiazzaCaratteri.Add("Ø", "O")
        RimpiazzaCaratteri.Add("Ù", "U")
        RimpiazzaCaratteri.Add("Ú", "U")
        RimpiazzaCaratteri.Add("Û", "U")
        RimpiazzaCaratteri.Add("Ü", "U")
        RimpiazzaCaratteri.Add("Ý", "Y")
        RimpiazzaCaratteri.Add("Þ", "B")
        RimpiazzaCaratteri.Add("ß", "Ss")
        RimpiazzaCaratteri.Add("à", "a")
        RimpiazzaCaratteri.Add("á", "a")
        RimpiazzaCaratteri.Add("â", "a")
        RimpiazzaCaratteri.Add("ã", "a")
        RimpiazzaCaratteri.Add("ä", "a")
        RimpiazzaCaratteri.Add("å", "a")
        RimpiazzaCaratteri.Add("æ", "a")
        RimpiazzaCaratteri.Add("ç", "c")
        RimpiazzaCaratteri.Add("è", "e")
        RimpiazzaCaratteri.Add("é", "e")
        RimpiazzaCaratteri.Add("ê", "e")
        RimpiazzaCaratteri.Add("ë", "e")
        RimpiazzaCaratteri.Add("ì", "i")
        RimpiazzaCaratteri.Add("í", "i")
        RimpiazzaCaratteri.Add("î", "i")
        RimpiazzaCaratteri.Add("ï", "i")
        RimpiazzaCaratteri.Add("ð", "o")
        RimpiazzaCaratteri.Add("ñ", "n")
        RimpiazzaCaratteri.Add("ò", "o")
        RimpiazzaCaratteri.Add("ó", "o")
        RimpiazzaCaratteri.Add("ô", "o")
        RimpiazzaCaratteri.Add("õ", "o")
        RimpiazzaCaratteri.Add("ö", "o")
        RimpiazzaCaratteri.Add("ø", "o")
        RimpiazzaCaratteri.Add("ù", "u")
        RimpiazzaCaratteri.Add("ú", "u")
        RimpiazzaCaratteri.Add("û", "u")
        RimpiazzaCaratteri.Add("ý", "y")
        RimpiazzaCaratteri.Add("þ", "b")
        RimpiazzaCaratteri.Add("ÿ", "y")

        RimpiazzaCaratteri.Add("!", "")
        RimpiazzaCaratteri.Add("""", "")
        RimpiazzaCaratteri.Add("#", "")
        RimpiazzaCaratteri.Add("$", "")
        RimpiazzaCaratteri.Add("%", "")
        RimpiazzaCaratteri.Add("&", "")
        RimpiazzaCaratteri.Add("'", "")

        RimpiazzaCaratteri.Add("*", "")
        RimpiazzaCaratteri.Add("+", "")
        RimpiazzaCaratteri.Add(",", "")
        RimpiazzaCaratteri.Add("-", "")
        RimpiazzaCaratteri.Add(".", "")
        RimpiazzaCaratteri.Add("/", "")

        RimpiazzaCaratteri.Add(":", "")
        RimpiazzaCaratteri.Add(";", "")
        RimpiazzaCaratteri.Add("<", "")
        RimpiazzaCaratteri.Add("=", "")
        RimpiazzaCaratteri.Add(">", "")
        RimpiazzaCaratteri.Add("?", "")
        RimpiazzaCaratteri.Add("@", "")

        RimpiazzaCaratteri.Add("[", "")
        RimpiazzaCaratteri.Add("\", "")
        RimpiazzaCaratteri.Add("]", "")
        RimpiazzaCaratteri.Add("^", "")
        RimpiazzaCaratteri.Add("`", "")

        RimpiazzaCaratteri.Add("{", "")
        RimpiazzaCaratteri.Add("|", "")
        RimpiazzaCaratteri.Add("}", "")
        RimpiazzaCaratteri.Add("~", "")

        RimpiazzaCaratteri.Add("¡", "")
        RimpiazzaCaratteri.Add("¢", "")
        RimpiazzaCaratteri.Add("£", "")
        RimpiazzaCaratteri.Add("¤", "")
        RimpiazzaCaratteri.Add("¥", "")
        RimpiazzaCaratteri.Add("¦", "")
        RimpiazzaCaratteri.Add("§", "")
        RimpiazzaCaratteri.Add("¨", "")
        RimpiazzaCaratteri.Add("©", "")
        RimpiazzaCaratteri.Add("ª", "")
        RimpiazzaCaratteri.Add("«", "")

        RimpiazzaCaratteri.Add("¬", "")

        RimpiazzaCaratteri.Add("®", "")
        RimpiazzaCaratteri.Add("¯", "")
        RimpiazzaCaratteri.Add("°", "")
        RimpiazzaCaratteri.Add("±", "")
        RimpiazzaCaratteri.Add("²", "")
        RimpiazzaCaratteri.Add("³", "")
        RimpiazzaCaratteri.Add("´", "")
        RimpiazzaCaratteri.Add("µ", "")
        RimpiazzaCaratteri.Add("¶", "")
        RimpiazzaCaratteri.Add("·", "")
        RimpiazzaCaratteri.Add("¸", "")
        RimpiazzaCaratteri.Add("¹", "")
        RimpiazzaCaratteri.Add("º", "")
        RimpiazzaCaratteri.Add("»", "")
        RimpiazzaCaratteri.Add("¼", "")
        RimpiazzaCaratteri.Add("½", "")
        RimpiazzaCaratteri.Add("¾", "")
        RimpiazzaCaratteri.Add("¿", "")
        RimpiazzaCaratteri.Add("Ð", "D")

        RimpiazzaCaratteri.Add("×", "x")
        RimpiazzaCaratteri.Add("÷", "")

    End Sub

End Class
