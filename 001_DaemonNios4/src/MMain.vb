Imports System.Text.RegularExpressions

''' <summary>
''' Holds the process-wide state that every routine here reads and writes: the shared connection,
''' folder paths, the error pair and loaded settings. Main fills these in before any form is
''' created, so other code can assume the paths end with a backslash and CN is open.
''' </summary>
Module MMain

    ''' <summary>
    ''' Default key for CRIPTA and DECRIPTA when no key is passed. TripleDES accepts only 16- or
    ''' 24-byte keys, so its UTF-8 encoding must be one of those lengths or setting the key throws.
    ''' </summary>
    Private Const SKEY As String = "YOUR-24-CHAR-SECRET-KEY!"

    ''' <summary>
    ''' Created by Main and handed to Application.Run, so it lives for the whole message loop.
    ''' </summary>
    Public FM As FMain


    ''' <summary>
    ''' Shared Jet connection that Main opens once. ScriviSQL always uses it, and LeggiSQL uses it
    ''' when no other connection is passed. It stays open for the life of the process.
    ''' </summary>
    Public CN As New OleDb.OleDbConnection
    Public NomeProgramma As String = "Daemon Nios4"
    ''' <summary>
    ''' Read once when the module is first used, so attaching a debugger later does not change it.
    ''' </summary>
    Public DebugMode As Boolean = System.Diagnostics.Debugger.IsAttached


    Public DarkModeLUA As Boolean = True

    ''' <summary>
    ''' CodiceErrore and MessaggioErrore together form the shared error state. Most routines clear
    ''' them through ResetErrore on entry and fill them on failure, so a caller must read them right
    ''' after a False or Nothing result, before the next call wipes them.
    ''' </summary>
    Public CodiceErrore As String = ""
    Public MessaggioErrore As String = ""
    ''' <summary>
    ''' Folder of the running executable, always stored with a trailing backslash so file names can
    ''' be appended directly.
    ''' </summary>
    Public PercorsoProgramma As String = ""
    ''' <summary>
    ''' Starts as the program folder's database subfolder with a trailing backslash. LeggiSettaggi
    ''' replaces it with the PATHDB value when the stored settings contain one.
    ''' </summary>
    Public PercorsoDataBase As String = ""
    ''' <summary>
    ''' Folder where update archives are downloaded and extracted, stored with a trailing backslash.
    ''' SvuotaTEMPUPDATE and PresenzaFileUpdate only look at files directly inside it.
    ''' </summary>
    Public PercorsoTempUpdate As String = ""
    ''' <summary>
    ''' Loaded from and saved to the settings row under the SAVEFILEDB key.
    ''' </summary>
    Public SalvaFileInDB As Boolean = False
    ''' <summary>
    ''' Prefix that ControllaEScaricaAggiornamento compares, case-insensitively, with the part of
    ''' each remote file name before the first underscore.
    ''' </summary>
    Public SiglaAggiornamento As String = "DAEMONN4V2"

    ''' <summary>
    ''' Two-letter ISO language code of the current culture; CaricaTraduzioni lowercases it.
    ''' </summary>
    Public Lingua As String = System.Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName
    ''' <summary>
    ''' Written by the update thread; set True only after an extracted archive leaves a file whose
    ''' name contains _update and ends in exe.
    ''' </summary>
    Public PresenzaAggiornamentiEXE As Boolean = False

    ''' <summary>
    ''' Translation table that TR looks keys up in; replaced wholesale by CaricaTraduzioni.
    ''' </summary>
    Dim Traduzioni As New Dictionary(Of String, String)
    ''' <summary>
    ''' Equals 2^31 - 1, so all 31 low bits are set. ElencoUTA uses it as the permission mask when
    ''' no table name is given, which lets any user with a nonzero category value through the
    ''' bitwise test.
    ''' </summary>
    Public PermessoTotale As Double = 2147483647

    ''' <summary>
    ''' Clears both error fields. Routines call it first so that a stale message from an earlier
    ''' call is never read as their own.
    ''' </summary>
    Public Sub ResetErrore()
        CodiceErrore = ""
        MessaggioErrore = ""
    End Sub
    ''' <summary>
    ''' Startup sequence. It configures UI rendering, builds and creates the working folders, clears
    ''' leftover update files, opens the database, and loads translations and Lua fragments. It then
    ''' discards a stale pending update, starts the update check on a second thread, loads settings,
    ''' and finally runs the main form. Settings load only after CN is open, because LeggiSettaggi
    ''' queries through it.
    ''' </summary>
    Sub Main()
        DevExpress.UserSkins.BonusSkins.Register()
        Application.EnableVisualStyles()

        ' SetCompatibleTextRenderingDefault must run before the first window is created, otherwise
        ' WinForms throws. That is why all skin and rendering setup comes ahead of everything
        ' else.
        Application.SetCompatibleTextRenderingDefault(False)
        DevExpress.Skins.SkinManager.EnableFormSkins()


        ' The directory is taken from the executing assembly's location rather than the working
        ' directory, so the data and update folders are found however the program is launched.
        Dim FI As New IO.FileInfo(Reflection.Assembly.GetExecutingAssembly.Location)
        PercorsoProgramma = FI.DirectoryName & "\"
        PercorsoDataBase = PercorsoProgramma & "database"
        If Not IO.Directory.Exists(PercorsoDataBase) Then
            IO.Directory.CreateDirectory(PercorsoDataBase)
        End If
        ' The trailing backslash is added only after the existence test and creation, which work
        ' on the plain folder path.
        PercorsoDataBase = PercorsoDataBase & "\"
        PercorsoTempUpdate = PercorsoProgramma & "tempupdate"
        If Not IO.Directory.Exists(PercorsoTempUpdate) Then
            IO.Directory.CreateDirectory(PercorsoTempUpdate)
        End If
        PercorsoTempUpdate = PercorsoTempUpdate & "\"
        ' Removes files left in the update folder by an earlier run before anything looks for a
        ' pending update.
        SvuotaTEMPUPDATE()

        ' Uses the Jet 4.0 OLE DB provider on data\DaemonNios4.mdb under the program folder. This
        ' provider is available only to 32-bit processes. Open throws here if the file is missing,
        ' and no handler catches it, so startup stops.
        CN.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & PercorsoProgramma & "data\DaemonNios4.mdb;Persist Security Info=False"
        CN.Open()
        ' Translations load before anything can call ComandiLua, because building the command
        ' catalog calls TR for many descriptions.
        CaricaTraduzioni()
        CaricaFrammentiLUA()


        ' A pending update is an exe in the update folder whose name contains _update. Its
        ' ProductVersion is compared with the running one using the same numeric form.
        If PresenzaFileUpdate() <> "" Then
            Dim VersioneUpdate As String = Diagnostics.FileVersionInfo.GetVersionInfo(PresenzaFileUpdate).ProductVersion.ToString.Trim
            Dim VersioneAttuale As String = Application.ProductVersion
            If SistemaNumeroVersione(VersioneAttuale) >= SistemaNumeroVersione(VersioneUpdate) Then
                Try
                    ' Mid drops the trailing backslash before passing the folder to GetFiles.
                    Dim FileIn() As String = IO.Directory.GetFiles(Mid(PercorsoTempUpdate, 1, Len(PercorsoTempUpdate) - 1))
                    For I As Integer = 0 To UBound(FileIn)
                        IO.File.Delete(FileIn(I))
                    Next
                Catch ex As Exception

                End Try
            End If
        End If

        ' Threads are foreground by default, so the process does not exit until the update check
        ' finishes, even after the form closes. The check writes PresenzaAggiornamentiEXE, which
        ' other code can read later.
        Dim Thread As New Threading.Thread(AddressOf ControllaEScaricaAggiornamento)
        Thread.Start()
        ' Runs after CN is open and before the form is built, so the form sees PercorsoDataBase
        ' and SalvaFileInDB as stored in the settings row.
        LeggiSettaggi()

        ' Any exception from building the form or from the message loop ends up in a critical
        ' message box instead of an unhandled crash dialog.
        Try
            FM = New FMain
            Application.Run(FM)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, NomeProgramma)
        End Try

    End Sub
    ''' <summary>
    ''' Deletes only the files directly inside the update folder; subfolders are left alone. Any
    ''' failure, such as a locked file, is silently ignored, and files after the failing one are not
    ''' deleted.
    ''' </summary>
    Public Sub SvuotaTEMPUPDATE()
        Try
            Dim FileIn() As String = IO.Directory.GetFiles(Mid(PercorsoTempUpdate, 1, Len(PercorsoTempUpdate) - 1))
            For I As Integer = 0 To UBound(FileIn)
                IO.File.Delete(FileIn(I))
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Fills Traduzioni from JSON dictionaries embedded as resources. Each deserialize replaces the
    ''' whole dictionary rather than merging into it.
    ''' </summary>
    Public Sub CaricaTraduzioni()
        Lingua = Lingua.ToLower
        Traduzioni = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.Resources.IT)
        Traduzioni = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Resources.Resources.EN)
    End Sub
    ''' <summary>
    ''' One entry of the Lua help catalog. Comando is a usage template in which names between
    ''' asterisks are placeholders, and Descrizione is either literal English text or the result of
    ''' TR.
    ''' </summary>
    Public Structure TipComandoLua
        Public Comando As String
        Public Descrizione As String
    End Structure
    ''' <summary>
    ''' Catalog keyed by lowercase object name. It is empty until the first call to ComandiLua fills
    ''' it.
    ''' </summary>
    Public ElencoComandiLUA As New Dictionary(Of String, List(Of TipComandoLua))

    ''' <summary>
    ''' Returns the usage entries for one Lua object name, for example "database" or "email". The
    ''' lookup is case-insensitive because the name is lowercased and every key is stored in
    ''' lowercase.
    ''' </summary>
    Public Function ComandiLua(Oggetto As String) As List(Of TipComandoLua)
        ' The catalog is built lazily, only when it is empty, so later calls reuse it. Because Add
        ' would throw on a duplicate key, the fill must happen only once.
        If ElencoComandiLUA.Count = 0 Then
            Dim Key As String = ""
            Key = "daemon"
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*account* = daemon.loadaccount(*username*)", .Descrizione = "Activate a Nios4 account"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*database* = daemon.opendatabaseaccess(*path*,*password*)", .Descrizione = "Create a connection with a database Access"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = daemon.errormessage", .Descrizione = "Return any error messages"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "daemon.setparam(*key*,*value*)", .Descrizione = "Save a parameter"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = daemon.getparam(*key*)", .Descrizione = "Reads a parameter"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*datatable* = daemon.loadspreadsheet(*pathfile*)", .Descrizione = "Load excel or csv file in database"})
            ' TR runs while the catalog is built. Descriptions are therefore fixed in whatever
            ' language Traduzioni held at that moment, and a missing key shows up as the key text
            ' itself, such as "LUA184".
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*httprequest* = daemon.newhttprequest()", .Descrizione = TR("LUA184")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email* = daemon.newemail()", .Descrizione = TR("LUA187B")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "daemon.saveconsole(*pathfile*)", .Descrizione = "Save the console text to a file"})

            Key = "account"
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*list* = *account*.listdatabases()", .Descrizione = "The list of cloud database names returns"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*database* = *account*.opendatabasecloud(*name*)", .Descrizione = "Create connection to a cloud database"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *account*.errormessage", .Descrizione = "Return any error messages"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *account*.username", .Descrizione = "Returns the username"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *account*.token", .Descrizione = "Returns the user's token"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *account*.iduser", .Descrizione = "Returns the user's id"})

            Key = "database"

            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *database*.name()", .Descrizione = TR("LUA36")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *database*.label()", .Descrizione = "Returns the database label"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *database*.see()", .Descrizione = "Returns the database seed"})

            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *database*.fieldexist(*tablename*,*fieldname*)", .Descrizione = TR("LUA39")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *database*.tableexist(*tablename*)", .Descrizione = TR("LUA40")})

            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*database*.deletedatarowsql(*sql*)", .Descrizione = TR("LUA42")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*database*.deletedatarow(*datarow*)", .Descrizione = TR("LUA43")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*datatable* = *database*.getsql(*sql*)", .Descrizione = TR("LUA44")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "database.setsql(*sql*)", .Descrizione = TR("LUA45")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*datarow* = *database*.newdatarow(*tablename*)", .Descrizione = TR("LUA47")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*database*.addsyncbox(*tablename*,*gguid*)", .Descrizione = TR("LUA49")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *database*.getnewind(*tablename*)", .Descrizione = TR("LUA145")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*boolean* = *database*.dbnull(value)", .Descrizione = TR("LUA160")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*boolean* = *database*.cloud", .Descrizione = TR("LUA162")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *database*.errormessage", .Descrizione = "Return any error messages"})

            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *database*.pathdb", .Descrizione = "Returns the database file path"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *database*.pathfile", .Descrizione = "Returns The path where the database files are saved"})

            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*boolean* = *database*.sync()", .Descrizione = "Sync cloud database"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*double* = *database*.tidserver", .Descrizione = "The last time value from the server"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*notification* = *database*.newnotification()", .Descrizione = TR("LUA244")})

            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*database*.enablelog()", .Descrizione = "Enable synchronization logging"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*database*.disablelog()", .Descrizione = "Disable sync logginge"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*database*.savelog(*pathfile*)", .Descrizione = "Save the sync log to a file"})

            Key = "output"
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "output.print(*value*)", .Descrizione = TR("LUA54")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "output.clear()", .Descrizione = TR("LUA55")})

            Key = "errorn"
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "errorn.errorcode", .Descrizione = TR("LUA105")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "errorn.errormessage", .Descrizione = TR("LUA106")})

            Key = "utility"
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*path* = utility.savefiledialog(*title*,*filter*,*filename*)", .Descrizione = TR("LUA56")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*path* = utility.openfiledialog(*title*,*filter*,*filename*)", .Descrizione = TR("LUA57")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*path* = utility.openfolderdialog()", .Descrizione = TR("LUA58")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.tid()", .Descrizione = TR("LUA59")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.gguid()", .Descrizione = TR("LUA60")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.getnow()", .Descrizione = TR("LUA61")})

            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.formatdate(*timestamp*,*format*)", .Descrizione = TR("LUA62")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.formatnum(*number*,*numberdecimal*)", .Descrizione = TR("LUA63")})

            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.datetostring(*timestamp*)", .Descrizione = TR("LUA64")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.datesecond(*timestamp*)", .Descrizione = TR("LUA176")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.dateminute(*timestamp*)", .Descrizione = TR("LUA177")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.datehour(*timestamp*)", .Descrizione = TR("LUA178")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.dateday(*timestamp*)", .Descrizione = TR("LUA165")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.datemonth(*timestamp*)", .Descrizione = TR("LUA166")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.dateyear(*timestamp*)", .Descrizione = TR("LUA167")})

            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.createdate(*years*,*months*,*days*,*hours*,*minutes*,*seconds*)", .Descrizione = TR("LUA175")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.datedifminutes(*timestampstart*,*timestampend*)", .Descrizione = TR("LUA179")})


            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*timestamp* = utility.dateadddays(*timestamp*,*number*)", .Descrizione = TR("LUA168")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*timestamp* = utility.dateaddmonths(*timestamp*,*number*)", .Descrizione = TR("LUA169")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*timestamp* = utility.dateaddyears(*timestamp*,*number*)", .Descrizione = TR("LUA170")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*timestamp* = utility.dateaddhours(*timestamp*,*number*)", .Descrizione = TR("LUA171")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*timestamp* = utility.dateaddminutes(*timestamp*,*number*)", .Descrizione = TR("LUA172")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*timestamp* = utility.dateaddseconds(*timestamp*,*number*)", .Descrizione = TR("LUA173")})


            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.tidtotimestamp(*tid*)", .Descrizione = TR("LUA65")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.isnum(*value*)", .Descrizione = TR("LUA66")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.convap(*value*)", .Descrizione = TR("LUA67")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.convi(*value*)", .Descrizione = TR("LUA174")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.stringwithspace(*value*,*space*)", .Descrizione = TR("LUA68")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.stringreplace(*expression*,*find*,*replacement*)", .Descrizione = TR("LUA69")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.stringtrim(*expression*)", .Descrizione = TR("LUA70")})

            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*boolean* = utility.savestringtofile(*path*,*value*)", .Descrizione = "Write string in file"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.readtringtofile(*path*)", .Descrizione = "Read string to file"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*boolean* = utility.isexitfile(*path*)", .Descrizione = "Check if file exists"})

            Key = "datatable"
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = datatable.countrows()", .Descrizione = TR("LUA23")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = datatable.getrows()", .Descrizione = TR("LUA24")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*datarow* = datatable.adddatarow()", .Descrizione = TR("LUA25")})

            Key = "datarow"
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = datarow.getvalue(*columnname*)", .Descrizione = TR("LUA32")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "datarow.setvalue(*columnname*,*value*)", .Descrizione = TR("LUA33")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = datarow.tablename", .Descrizione = TR("LUA34")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = datarow.save()", .Descrizione = TR("LUA35")})

            Key = "httprequest"
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *httprequest*.sendget(*url*,*boolean_isparse*)", .Descrizione = TR("LUA185")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *httprequest*.sendpost(*url*,*table*,*boolean_isparse*)", .Descrizione = TR("LUA186")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *httprequest*.addheader(*key*,*value*)", .Descrizione = TR("LUA247")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *httprequest*.clearheader()", .Descrizione = TR("LUA248")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *httprequest*.messageerror", .Descrizione = TR("LUA249")})

            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = " *value* = *httprequest*.accept", .Descrizione = TR("LUA250")})

            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*httprequest*.enableconsole()", .Descrizione = "Enable output to console"})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*httprequest*.disableconsole()", .Descrizione = "Disable output to console"})

            Key = "notification"
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*notification*.actionallert()", .Descrizione = TR("LUA227")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*notification*.actionemail(*email*)", .Descrizione = TR("LUA264")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*notification*.idtemplatemail(*value*)", .Descrizione = TR("LUA276")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*notification*.addvaluetemplatemail(*key*,*value*)", .Descrizione = TR("LUA277")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*notification*.clearvaluetemplatemail()", .Descrizione = TR("LUA278")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*notification*.actionopendataview(*tablename*,*gguid*)", .Descrizione = TR("LUA228")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *notification*.read", .Descrizione = TR("LUA229")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *notification*.datecreation", .Descrizione = TR("LUA230")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *notification*.dateuntil", .Descrizione = TR("LUA231")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *notification*.datenotification", .Descrizione = TR("LUA232")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *notification*.datereminder", .Descrizione = TR("LUA233")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *notification*.listusers()", .Descrizione = TR("LUA234")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *notification*.removeuser(*username*)", .Descrizione = TR("LUA235")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *notification*.adduser(*username*)", .Descrizione = TR("LUA236")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *notification*.repetition", .Descrizione = TR("LUA237")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *notification*.typebefore", .Descrizione = TR("LUA238")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *notification*.description", .Descrizione = TR("LUA239")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *notification*.title", .Descrizione = TR("LUA240")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *notification*.delete()", .Descrizione = TR("LUA241")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *notification*.save()", .Descrizione = TR("LUA242")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *notification*.gguid", .Descrizione = TR("LUA243")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *notification*.errormessage", .Descrizione = "Return any error messages"})


            Key = "xmldocument"
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*xmldocument*.appendchild(*element*)", .Descrizione = TR("LUA83")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*xmldocument*.appendchild(*target*,*data*)", .Descrizione = TR("LUA84")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*xmlelement* = *xmldocument*.createelement(*elementname*)", .Descrizione = TR("LUA85")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*xmlelement* = *xmldocument*.createelement(*prefix*,*elementname*,*url*)", .Descrizione = TR("LUA86")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*xmlelement* = *xmldocument*.getelementbyname(*elementname*)", .Descrizione = TR("LUA87")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*xmlelement* = *xmldocument*.getelementsbyname(*elementname*)", .Descrizione = TR("LUA88")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*xmlattribute* = *xmldocument*.createattribute(*attributename*)", .Descrizione = TR("LUA89")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*xmlattribute* = *xmldocument*.createattribute(*prefix*,*attributename*,*url*)", .Descrizione = TR("LUA89")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*xmldocument*.save(*filename*)", .Descrizione = TR("LUA90")})

            Key = "xmlelement"
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*list* = *xmlelement*.getattributes()", .Descrizione = TR("LUA91")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*xmlelement*.appendattribute(*xmlattribute*)", .Descrizione = TR("LUA92")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*xmlelement*.removeattribute(*xmlattribute*)", .Descrizione = TR("LUA93")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*xmlelement*.appendchild(*xmlelement*)", .Descrizione = TR("LUA94")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*xmlelement*.setvalue(*value*)", .Descrizione = TR("LUA95")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *xmlelement*.getvalue()", .Descrizione = TR("LUA96")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*xmlelement* = *xmlelement*.getelementbyname(*elementname*)", .Descrizione = TR("LUA97")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*xmlelement* = *xmlelement*.getelementsbyname(*elementname*)", .Descrizione = TR("LUA98")})

            Key = "xmlattribute"
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*xmlattribute*.setvalue(*value*)", .Descrizione = TR("LUA99")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *xmlattribute*.getvalue()", .Descrizione = TR("LUA100")})


            Key = "fileinfo"
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *fileinfo*.name()", .Descrizione = TR("LUA101")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *fileinfo*.dimension()", .Descrizione = TR("LUA102")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *fileinfo*.convertfiletobase64()", .Descrizione = TR("LUA103")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *fileinfo*.convertfiletobase64zip()", .Descrizione = TR("LUA104")})

            Key = "email"
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.username = *value*", .Descrizione = TR("LUA188")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.password = *value*", .Descrizione = TR("LUA189")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.smtpserver = *value*", .Descrizione = TR("LUA190")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.portserver = *integer*", .Descrizione = TR("LUA191")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.enablessl = *bool*", .Descrizione = TR("LUA192")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.subject = *value*", .Descrizione = TR("LUA193")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.body = *value*", .Descrizione = TR("LUA194")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.sendfrom = *value*", .Descrizione = TR("LUA195")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.sendto = *value*", .Descrizione = TR("LUA196")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*value* = *email*.messageerror", .Descrizione = TR("LUA197")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.adddocument(*document*,*filename*)", .Descrizione = TR("LUA198")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.bodydocument= *document*", .Descrizione = TR("LUA213")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.addfile(*path*)", .Descrizione = TR("LUA199")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.addcc(*mail*)", .Descrizione = TR("LUA200")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.addbcc(*mail*)", .Descrizione = TR("LUA201")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.cleardocument()", .Descrizione = TR("LUA202")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.clearfile()", .Descrizione = TR("LUA203")})

            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.clearcc()", .Descrizione = TR("LUA204")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*email*.clearbcc()", .Descrizione = TR("LUA205")})
            ElencoComandiLUA(Key).Add(New TipComandoLua With {.Comando = "*bool* = *email*.send()", .Descrizione = TR("LUA206")})


        End If
        ' Oggetto is lowercased before lookup, so "Database" and "DATABASE" both hit the
        ' "database" entry.
        If ElencoComandiLUA.ContainsKey(LCase(Oggetto)) Then
            Return ElencoComandiLUA(LCase(Oggetto))
        Else
            ' An unknown name gets a new empty list that is not stored. Callers can iterate it
            ' without a null check, and adding to it does not change the catalog.
            Return New List(Of TipComandoLua)
        End If
    End Function
    ''' <summary>
    ''' One Lua code snippet grouped by category. Tipo is 0 for snippets from the embedded resource
    ''' and 1 for those read from data\fragments_lua.xml.
    ''' </summary>
    Friend Structure DatFrammento
        Public Categoria As String
        Public Descrizione As String
        Public Corpo As String
        Public Tipo As Integer
    End Structure
    ''' <summary>
    ''' Stays Nothing until CaricaFrammentiLUA runs. Main calls it at startup.
    ''' </summary>
    Public FrammentiLUA As Dictionary(Of String, List(Of DatFrammento)) = Nothing

    ''' <summary>
    ''' Loads the snippet library in two passes: first the embedded XML resource, then an optional
    ''' XML file with the same layout in the program's data folder. Both passes add to the same
    ''' per-category lists, built-in entries first. Any exception ends loading silently and keeps
    ''' whatever was added before it.
    ''' </summary>
    Public Sub CaricaFrammentiLUA()
        ' A fresh dictionary is created on each call, so reloading replaces the old library rather
        ' than duplicating entries.
        FrammentiLUA = New Dictionary(Of String, List(Of DatFrammento))
        Try
            Dim XMLD As New Xml.XmlDocument
            XMLD.LoadXml(My.Resources.fragments_lua)
            Dim Fragments As Xml.XmlNodeList = XMLD.DocumentElement.GetElementsByTagName("fragment")
            Dim Categoria As String
            Dim Descrizione As String
            Dim Corpo As String

            Dim Elemento As DatFrammento

            For Each Frammento As Xml.XmlNode In Fragments
                ' No null-conditional here: a built-in fragment that lacks the category or
                ' description attribute throws. The outer Catch then stops both passes, including
                ' the external file.
                Categoria = Frammento.Attributes("category").Value
                Descrizione = Frammento.Attributes("description").Value
                Corpo = Frammento.InnerText
                ' Fragments with an empty category are skipped, so every stored list has a
                ' non-empty key.
                If Categoria <> "" Then
                    Elemento = New DatFrammento
                    Elemento.Categoria = Categoria
                    Elemento.Descrizione = Descrizione
                    Elemento.Corpo = Corpo
                    ' Tipo 0 marks the fragment as coming from the embedded resource.
                    Elemento.Tipo = 0
                    If Not FrammentiLUA.ContainsKey(Categoria) Then FrammentiLUA.Add(Categoria, New List(Of DatFrammento))
                    FrammentiLUA(Categoria).Add(Elemento)
                End If
            Next

            ' The external file is optional; when it is absent only the built-in fragments are
            ' loaded.
            If IO.File.Exists(PercorsoProgramma & "data\fragments_lua.xml") Then
                XMLD = New Xml.XmlDocument
                XMLD.Load(PercorsoProgramma & "data\fragments_lua.xml")
                Fragments = XMLD.DocumentElement.GetElementsByTagName("fragment")

                For Each Frammento As Xml.XmlNode In Fragments
                    ' The ?. operator turns a missing attribute into Nothing instead of an
                    ' exception. In VB, Nothing compared as a string equals "", so such a fragment
                    ' fails the category test below and is skipped.
                    Categoria = Frammento.Attributes("category")?.Value
                    Descrizione = Frammento.Attributes("description")?.Value
                    Corpo = Frammento.InnerText
                    If Categoria <> "" Then
                        Elemento = New DatFrammento
                        Elemento.Categoria = Categoria
                        Elemento.Descrizione = Descrizione
                        Elemento.Corpo = Corpo
                        ' Tipo 1 marks the fragment as coming from the external file.
                        Elemento.Tipo = 1
                        ' External fragments are appended after the built-in ones of the same
                        ' category, and new categories are created on demand.
                        If Not FrammentiLUA.ContainsKey(Categoria) Then FrammentiLUA.Add(Categoria, New List(Of DatFrammento))
                        FrammentiLUA(Categoria).Add(Elemento)
                    End If
                Next

            End If
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Returns the translation for Chiave, or Chiave itself when it is missing. Callers always get
    ''' a displayable string, and an untranslated key stays visible as its code.
    ''' </summary>
    Public Function TR(Chiave As String) As String
        If Traduzioni.ContainsKey(Chiave) Then
            Return Traduzioni(Chiave)
        End If
        Return Chiave
    End Function


    ''' <summary>
    ''' Runs a non-query statement on the shared CN. It returns True on success; on failure it
    ''' returns False with MessaggioErrore set and CodiceErrore left empty. The text is executed as
    ''' given, so callers escape string literals with CONVAP.
    ''' </summary>
    Public Function ScriviSQL(StringaSQL As String) As Boolean
        ResetErrore()

        Try
            Dim CMD As OleDb.OleDbCommand
            CMD = CN.CreateCommand
            CMD.CommandText = StringaSQL
            CMD.ExecuteNonQuery()

        Catch ex As Exception
            MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Runs a query and returns its rows as a new DataTable. It uses CON when given and the shared
    ''' CN otherwise, which lets callers read from a database other than the daemon's own. It
    ''' returns Nothing with MessaggioErrore set on any failure.
    ''' </summary>
    Public Function LeggiSQL(StringaSQL As String, Optional CON As OleDb.OleDbConnection = Nothing) As DataTable
        ResetErrore()

        Try
            Dim TB As New DataTable
            Dim CMD As New OleDb.OleDbCommand
            If IsNothing(CON) Then
                CMD = New OleDb.OleDbCommand(StringaSQL, CN)
            Else
                CMD = New OleDb.OleDbCommand(StringaSQL, CON)
            End If

            CMD.CommandType = CommandType.Text
            Dim DA As New OleDb.OleDbDataAdapter(CMD)
            ' AddWithKey also loads primary-key and column constraints from the schema, so the
            ' returned table knows its key columns and their types.
            DA.MissingSchemaAction = MissingSchemaAction.AddWithKey
            DA.Fill(TB)
            Return TB
        Catch ex As Exception
            MessaggioErrore = ex.Message
        End Try

        ' Reached only when the Try failed, so a Nothing result always pairs with a filled
        ' MessaggioErrore.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the next value of the ind column as a string. It reads the column sorted descending
    ''' and adds 1 to the first row; a table holding 3, 41 and 7 gives "42", and an empty table
    ''' gives "1".
    ''' </summary>
    Public Function NuovoInd(NomeTabella As String) As String
        Dim TB As DataTable = LeggiSQL("SELECT ind FROM " & NomeTabella & " ORDER BY ind DESC")
        If TB.Rows.Count = 0 Then
            Return "1"
        Else
            ' The field value comes back as Object. VB late binding adds 1 numerically, then
            ' converts the result to String for the return.
            Return TB.Rows(0)("ind") + 1
        End If
    End Function
    ''' <summary>
    ''' Doubles every apostrophe so a value can sit inside a single-quoted SQL literal; O'Neil
    ''' becomes O''Neil.
    ''' </summary>
    Public Function CONVAP(valore As String) As String
        Return Replace(valore, "'", "''")
    End Function

    ''' <summary>
    ''' Reverses CRIPTA. The input is Base64, decrypted with TripleDES in ECB mode under Chiave or
    ''' SKEY, and the bytes are read back as UTF-8. Nothing, an empty string, bad Base64 and any
    ''' failure during decryption all return "".
    ''' </summary>
    Public Function DECRIPTA(sOut As String, Optional ByVal Chiave As String = "") As String

        If IsNothing(sOut) Then Return ""
        If sOut = "" Then Return ""
        Dim desEncryptor As New System.Security.Cryptography.TripleDESCryptoServiceProvider
        Dim KeyS As String = ""
        ' An empty Chiave means the module default SKEY, matching CRIPTA, so text stored by one is
        ' readable by the other only when both use the same key choice.
        If Chiave <> "" Then KeyS = Chiave Else KeyS = SKEY
        ' Setting Key happens outside the Try. A key whose UTF-8 length is not 16 or 24 bytes
        ' throws to the caller instead of returning "".
        desEncryptor.Key = System.Text.Encoding.UTF8.GetBytes(KeyS)
        ' ECB uses no IV, so no IV has to be stored with the ciphertext. The same key and
        ' plaintext always produce the same output.
        desEncryptor.Mode = System.Security.Cryptography.CipherMode.ECB
        Try
            Dim encryptor As System.Security.Cryptography.ICryptoTransform = desEncryptor.CreateDecryptor()
            Dim byteInput() As Byte = Convert.FromBase64String(sOut)
            ' TransformFinalBlock removes the provider's default PKCS7 padding. A wrong key
            ' usually fails that padding check and lands in the Catch.
            Return System.Text.Encoding.UTF8.GetString(encryptor.TransformFinalBlock(byteInput, 0, byteInput.Length))
        Catch ex As Exception
            ' Every decryption failure collapses to "", so callers cannot tell a bad key from bad
            ' input.
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Encrypts the UTF-8 bytes of sIn with TripleDES in ECB mode under Chiave or SKEY and returns
    ''' Base64. Nothing or empty input returns "". There is no Try, so a key of the wrong length
    ''' throws to the caller.
    ''' </summary>
    Public Function CRIPTA(sIn As String, Optional ByVal Chiave As String = "") As String
        If IsNothing(sIn) = True Then Return ""

        If sIn = "" Then Return ""
        Dim desEncryptor As New System.Security.Cryptography.TripleDESCryptoServiceProvider
        Dim KeyS As String = ""
        If Chiave <> "" Then KeyS = Chiave Else KeyS = SKEY
        desEncryptor.Key = System.Text.Encoding.UTF8.GetBytes(KeyS)
        desEncryptor.Mode = System.Security.Cryptography.CipherMode.ECB
        Dim encryptor As System.Security.Cryptography.ICryptoTransform = desEncryptor.CreateEncryptor()
        Dim bytearrayinput() As Byte = System.Text.Encoding.UTF8.GetBytes(sIn)
        ' Base64 output contains only letters, digits, +, / and =. That lets callers place it
        ' inside single-quoted SQL even without CONVAP.
        Return Convert.ToBase64String(encryptor.TransformFinalBlock(bytearrayinput, 0, bytearrayinput.Length))

    End Function
    ''' <summary>
    ''' Signs in through CSyncNios4 and caches the account locally. It keeps a reduced copy of the
    ''' server reply (user fields plus a list of databases), encrypts it with CRIPTA, and replaces
    ''' any earlier row for the same username in the accounts table. It returns False with
    ''' MessaggioErrore set when the server call or either statement fails.
    ''' </summary>
    Public Function Login(nomeutente As String, password As String) As Boolean
        ResetErrore()

        Try
            Dim SN4V2 As New SyncNios4V2.CSyncNios4
            Dim JR As Newtonsoft.Json.Linq.JObject = SN4V2.Login(nomeutente, password)
            ' A Nothing reply means the login was refused or failed, and the library's own ErrorN
            ' message is copied into the shared error field.
            If IsNothing(JR) Then
                MessaggioErrore = SN4V2.ErrorN.ErrorMessage
                Return False
            End If
            ' Only these user fields are kept. Every key read below must exist in the reply,
            ' otherwise the indexer on a missing key throws and the outer Catch reports it.
            Dim JRA As New Newtonsoft.Json.Linq.JObject
            JRA.Add("email", CStr(JR.Item("user")("email")))
            JRA.Add("token", CStr(JR.Item("user")("token")))
            JRA.Add("password", CStr(JR.Item("user")("password")))
            ' CSng stores the id as a single-precision float.
            JRA.Add("id", CSng(JR.Item("user")("id")))

            Dim JRARR As New Newtonsoft.Json.Linq.JArray
            ' Each entry of the reply's db array becomes one object with the database's name,
            ' label, seed and the owner's id and email flattened out of the nested owner object.
            For Each db As Newtonsoft.Json.Linq.JObject In JR.Item("db")
                Dim JR2 As New Newtonsoft.Json.Linq.JObject
                JR2.Add("name", db("name"))
                JR2.Add("label", db("label"))
                JR2.Add("seed", db("seed"))
                JR2.Add("idowner", db("owner")("id"))
                JR2.Add("mailowner", db("owner")("email"))
                JRARR.Add(JR2)
            Next
            JRA.Add("database", JRARR)
            ' The whole cached account is one encrypted JSON string, so its fields can only be
            ' read back through DECRIPTA with the default key.
            Dim Res As String = CRIPTA(Newtonsoft.Json.JsonConvert.SerializeObject(JRA))
            ' Deleting first keeps at most one accounts row per username. If the delete fails,
            ' nothing is inserted.
            If ScriviSQL("DELETE * FROM accounts WHERE username='" & CONVAP(nomeutente) & "'") = False Then Return False
            ' A new random gguid is generated on every login, so the row's gguid changes each time
            ' the account is refreshed.
            If ScriviSQL("INSERT into accounts(gguid,username,data) VALUES (" & "'" & Guid.NewGuid.ToString & "'," & "'" & CONVAP(nomeutente) & "'," & "'" & CONVAP(Res) & "')") = False Then Return False


        Catch ex As Exception
            MessaggioErrore = ex.Message
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Writes one DataRow back to NomeTabella through the given connection, which hides the
    ''' module-level CN. An unsaved row, with an empty or six-character gguid, first gets a real row
    ''' inserted with a fresh GUID. Then one UPDATE rewrites every eligible column. The passed row
    ''' is changed in place: gguid, tid and ut are set, nulls become defaults, and NN and CC are
    ''' reset after success.
    ''' </summary>
    Public Function SalvaDatiRiga(NomeTabella As String, ByRef Riga As System.Data.DataRow, Username As String, ByVal CN As OleDb.OleDbConnection) As Boolean
        ResetErrore()

        Try


            Dim TBC As DataTable = Riga.Table
            ' SalvaDB starts True and nothing in this routine sets it False, so the UPDATE always
            ' runs.
            Dim SalvaDB As Boolean = True



            ' A six-character gguid is the short placeholder GGUIDCORTO produces, so it is treated
            ' the same as an empty one: the row is not yet in the table. A DBNull gguid fails this
            ' comparison with an exception, caught as E039.
            If Riga("gguid") = "" Or Len(Riga("gguid")) = 6 Then
                SalvaDB = True
                Dim NUOVOGUID As String = Guid.NewGuid.ToString
                Try
                    Dim CMD As OleDb.OleDbCommand
                    CMD = CN.CreateCommand
                    ' The insert sets only the key, creator and creation stamp; every other column
                    ' gets its value from the UPDATE that follows.
                    CMD.CommandText = "INSERT INTO " & NomeTabella & "(gguid,utc,tidc) VALUES ('" & NUOVOGUID & "','" & CONVAP(Username) & "'," & NTID() & ")"
                    CMD.ExecuteNonQuery()
                Catch ex As Exception
                    CodiceErrore = "E152"
                    MessaggioErrore = ex.Message
                    Return False
                End Try
                ' The real GUID is put back into the row so the UPDATE's WHERE clause and the
                ' caller both see the stored key.
                Riga("gguid") = NUOVOGUID

            End If

            If SalvaDB Then
                ' tid and ut are set on the row before the column loop, so they are written by the
                ' same UPDATE as the data.
                Riga("tid") = NTID()
                Riga("ut") = Username
                Dim SQLS As String = "UPDATE " & NomeTabella & " SET "
                For Each Colonna As DataColumn In TBC.Columns
                    Select Case Colonna.ColumnName
                        ' These columns are never rewritten. gguid is the key, utc and tidc are
                        ' creation data set only by the insert, and NN and CC are handled after
                        ' the save.
                        Case "gguid", "NN", "CC", "utc", "tidc"

                        Case Else

                            Dim NOMECAMPO As String = Colonna.ColumnName
                            ' The null test happens before the row is changed, so each type branch
                            ' knows whether it is replacing a DBNull.
                            Dim VUOTO As Boolean = IsDBNull(Riga(Colonna.ColumnName))
                            Select Case Colonna.DataType.ToString
                                Case "System.String"
                                    If VUOTO Then
                                        Riga(Colonna.ColumnName) = ""
                                    End If
                                    ' A null string column is set to "" in the row itself as well
                                    ' as in SQL, and apostrophes are doubled for the literal.
                                    SQLS = SQLS & " [" & Colonna.ColumnName & "]='" & Replace(Riga(Colonna.ColumnName), "'", "''") & "',"
                                Case "System.Double", "System.Int32", "System.Single"
                                    If VUOTO Then
                                        Riga(Colonna.ColumnName) = 0
                                    End If
                                    ' Commas become dots because ToString follows the current
                                    ' culture. With a comma decimal separator, 3,5 would otherwise
                                    ' break the SQL; it is written as 3.5.
                                    SQLS = SQLS & " [" & Colonna.ColumnName & "]=" & Replace(Riga(Colonna.ColumnName).ToString, ",", ".") & ","
                                Case "System.Boolean"
                                    If VUOTO Then
                                        Riga(Colonna.ColumnName) = False
                                    End If
                                    ' Booleans are written as 1 or 0 through CONVBO.
                                    SQLS = SQLS & " [" & Colonna.ColumnName & "]=" & CONVBO(Riga(Colonna.ColumnName)) & ","
                                Case "System.DateTime"
                                    If Not IsDBNull(Riga(Colonna.ColumnName)) Then
                                        ' Date columns keep NULL when empty instead of getting a
                                        ' default value.
                                        SQLS = SQLS & " [" & Colonna.ColumnName & "]=" & NDATASQL(Riga(Colonna.ColumnName)) & ","
                                    Else
                                        SQLS = SQLS & " [" & Colonna.ColumnName & "]=" & "NULL" & ","
                                    End If
                                ' Binary columns and any unlisted type are left out of the UPDATE,
                                ' so their stored values are not touched.
                                Case "System.Byte[]"

                                Case Else

                            End Select

                    End Select

                Next

                ' Mid drops the trailing comma left by the last column before the WHERE clause is
                ' added.
                SQLS = Mid(SQLS, 1, Len(SQLS) - 1) & " WHERE gguid='" & Riga("gguid") & "'"
                Try
                    Dim CMD As OleDb.OleDbCommand
                    CMD = CN.CreateCommand
                    CMD.CommandText = SQLS
                    CMD.ExecuteNonQuery()
                Catch ex As Exception
                    CodiceErrore = "E152"
                    MessaggioErrore = ex.Message
                    Return False
                End Try

                ' After a successful write, NN goes False and CC goes to 0 on the row, the
                ' opposite of the NN True default that ValoreDefaultRiga gives a new row.
                If TBC.Columns.Contains("NN") Then Riga("NN") = False
                If TBC.Columns.Contains("CC") Then Riga("CC") = 0

            End If

        Catch ex As Exception
            ' E039 covers failures outside the two commands, such as a missing gguid column or a
            ' failed conversion. Both commands report E152.
            CodiceErrore = "E039"
            MessaggioErrore = ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Builds a time stamp from the current UTC time as four year digits followed by two digits
    ''' each for month, day, hour, minute and second. The resulting 14-digit string is converted to
    ''' Double on return, so later times always compare as larger numbers. NumToTid reverses it.
    ''' </summary>
    Public Function NTID() As Double
        Dim DataO As Date = ORA()
        ' Comparing a Date with Nothing tests for the default value DateTime.MinValue; only then
        ' is local time used.
        If DataO = Nothing Then DataO = Now
        Dim AAAA As String = Format(Year(DataO), "0000")
        Dim MM As String = Format(Month(DataO), "00")
        Dim DD As String = Format(DataO, "dd")
        Dim HH As String = Format(Hour(DataO), "00")
        Dim NN As String = Format(Minute(DataO), "00")
        Dim SS As String = Format(Second(DataO), "00")
        ' The concatenated string is converted to Double implicitly by the return type.
        Return AAAA & MM & DD & HH & NN & SS
    End Function
    ''' <summary>
    ''' Converts the local clock to UTC through the system time zone.
    ''' </summary>
    Public Function ORA() As Date
        Return TimeZone.CurrentTimeZone.ToUniversalTime(Now)
    End Function
    ''' <summary>
    ''' Returns the date as a single-quoted literal in year-month-day hour:minute:second form,
    ''' padded with spaces so it can be concatenated into SQL directly.
    ''' </summary>
    Public Function NDATASQL(Data As Date) As String
        Return " '" & Format(Data, "yyyy-MM-dd HH:mm:ss") & "' "
    End Function
    ''' <summary>
    ''' Maps True to 1 and False to 0 for numeric SQL columns.
    ''' </summary>
    Public Function CONVBO(Valore As Boolean) As Integer
        If Valore Then Return 1 Else Return 0
    End Function

    ''' <summary>
    ''' Returns the first six hex characters of a new GUID with dashes removed. SalvaDatiRiga treats
    ''' any six-character gguid as a row not yet saved.
    ''' </summary>
    Public Function GGUIDCORTO() As String
        Dim GG As String = Replace(Guid.NewGuid.ToString, "-", "")
        Return Mid(GG, 1, 6)
    End Function

    ''' <summary>
    ''' Creates a row whose every column holds the ValoreDefaultRiga default and adds it to the
    ''' table. It returns the row, or Nothing with E038 set when a default is rejected, for example
    ''' by a constraint.
    ''' </summary>
    Public Function AggiungiRigaVuota(ByRef Tabella As DataTable) As DataRow
        ResetErrore()

        Try
            Dim Riga As DataRow
            Riga = Tabella.NewRow
            For Each Colonna As DataColumn In Tabella.Columns
                ' Defaults are assigned column by column so no field is DBNull except dates, which
                ' keeps the row ready for SalvaDatiRiga.
                Riga(Colonna.ColumnName) = ValoreDefaultRiga(Colonna)
            Next
            ' The row is added to the table's Rows collection, so it belongs to the caller's table
            ' as well as being returned.
            Tabella.Rows.Add(Riga)
            Return Riga
        Catch ex As Exception
            CodiceErrore = "E038"
            MessaggioErrore = ex.Message

        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Default value for a column by its .NET type: "" for strings and unknown types, 0 for
    ''' numbers, False for booleans, DBNull for dates and Nothing for byte arrays.
    ''' </summary>
    Public Function ValoreDefaultRiga(Colonna As DataColumn) As Object
        Select Case Colonna.DataType.ToString
            Case "System.String"
                Return ""
            Case "System.Double", "System.Int32", "System.Single"
                Return 0
            Case "System.Boolean"
                ' NN is the one boolean that defaults to True; SalvaDatiRiga sets it back to False
                ' after saving.
                If Colonna.ColumnName = "NN" Then
                    Return True
                Else
                    Return False
                End If
            Case "System.DateTime"
                ' Dates start as DBNull, which SalvaDatiRiga writes as SQL NULL.
                Return DBNull.Value
            Case "System.Byte[]"
                Return Nothing
            Case Else
                Return ""
        End Select
    End Function


    ''' <summary>
    ''' Derives the table name, gguid and operation type from a SQL statement and records them in
    ''' lo_syncbox through the overload below. INSERT and UPDATE are recorded as type 0 and DELETE
    ''' as type 1. Statements on the lo_ tables it skips, or ones where no table or gguid can be
    ''' found, add nothing, and every failure is swallowed.
    ''' </summary>
    Public Sub SalvainSyncBOX(CN As OleDb.OleDbConnection, StringaSQL As String)
        Try
            ' Only these exact spellings are lowercased, so the keyword tests below match
            ' statements written either all uppercase or all lowercase.
            StringaSQL = Replace(StringaSQL, "GGUID", "gguid")
            StringaSQL = Replace(StringaSQL, "UPDATE", "update")
            StringaSQL = Replace(StringaSQL, "DELETE FROM", "delete from")
            StringaSQL = Replace(StringaSQL, "INSERT INTO", "insert into")
            StringaSQL = Replace(StringaSQL, "VALUES", "values")

            Dim Tabella As String = ""
            Dim GG As String = ""
            Dim Tipo As Integer = -1
            Dim FT As Boolean = False

            ' The tests run in this order on the whole text: a statement containing "insert into"
            ' is handled as an insert even if "update" or "delete" also appears in it.
            If InStr(StringaSQL, "insert into") > 0 Then
                Tipo = 0

                ' The table is the first non-empty word after "into", cut at any "(". Both "insert
                ' into t(a,b)" and "insert into t (a,b)" give t.
                Dim Parti() As String = Split(StringaSQL, " ")
                For Each S As String In Parti
                    If FT And S <> "" Then
                        Tabella = Trim(Split(S, "(")(0))
                        Exit For
                    End If
                    If S = "into" Then FT = True
                Next
                If Tabella <> "" Then
                    Dim SQLS1 As String = ""
                    Dim SQLS2 As String = ""
                    Dim RACCOGLI1 As Boolean = False
                    Dim RACCOGLI2 As Boolean = False
                    ' Characters inside the first parenthesized group go to SQLS1, the column
                    ' list. Characters inside every later group go to SQLS2, the values. For
                    ' insert into t(gguid,name) values ('ab-1','x'), SQLS1 is gguid,name and SQLS2
                    ' is 'ab-1','x'.
                    For Each C As String In StringaSQL
                        If C = "(" Then
                            If SQLS1 = "" Then
                                RACCOGLI1 = True
                            Else
                                RACCOGLI2 = True
                            End If
                        End If
                        If C = ")" Then
                            RACCOGLI1 = False
                            RACCOGLI2 = False
                        End If
                        If RACCOGLI1 And C <> "(" And C <> ")" Then
                            SQLS1 = SQLS1 & C
                        End If
                        If RACCOGLI2 And C <> "(" And C <> ")" Then
                            SQLS2 = SQLS2 & C
                        End If
                    Next
                    Dim IGG As Integer = -1
                    If SQLS1 <> "" And SQLS2 <> "" Then
                        ' The position of gguid in the column list picks the value at the same
                        ' position. In the example it is at index 0, so GG becomes ab-1 once the
                        ' quotes are removed.
                        Dim PARTI3() As String = Split(SQLS1, ",")
                        For I As Integer = 0 To PARTI3.Count - 1
                            If LCase(PARTI3(I)) = "gguid" Then
                                IGG = I : Exit For
                            End If
                        Next
                        If IGG <> -1 Then
                            PARTI3 = Split(SQLS2, ",")
                            GG = Replace(PARTI3(IGG), "'", "")
                        End If
                    End If
                End If
            ElseIf InStr(StringaSQL, "update") > 0 Then
                ' Updates count as type 0, the same as inserts.
                Tipo = 0
                Dim Parti() As String = Split(StringaSQL, " ")
                For Each S As String In Parti
                    If FT And S <> "" Then
                        Tabella = S : Exit For
                    End If
                    If S = "update" Then FT = True
                Next
                If Tabella <> "" Then
                    ' Matches gguid, optionally in brackets, followed by = and a quoted value of
                    ' letters, digits and dashes.
                    Dim RegexGG As Regex = New Regex("\b\[?gguid\]?\s*=\s*['""""""]([a-zA-Z0-9\-]+)['""""]")
                    ' The search starts at character 3, so a match at the very start of the text
                    ' is not considered.
                    Dim MatchGG As Match = RegexGG.Match(StringaSQL, 3)
                    If MatchGG.Success Then
                        ' The value is the text after "=" with apostrophes removed. For update t
                        ' set x=1 where gguid='ab-1' the table is t and GG is ab-1.
                        GG = Replace(Split(MatchGG.Value, "=")(1), "'", "")
                    End If
                End If
            ElseIf InStr(StringaSQL, "delete") > 0 Then
                ' Deletes are recorded as type 1, and the table is the first word after "from".
                Tipo = 1
                Dim Parti() As String = Split(StringaSQL, " ")
                For Each S As String In Parti
                    If FT And S <> "" Then
                        Tabella = S : Exit For
                    End If
                    If S = "from" Then FT = True
                Next
                If Tabella <> "" Then
                    Dim RegexGG As Regex = New Regex("\b\[?gguid\]?\s*=\s*['""""""]([a-zA-Z0-9\-]+)['""""]")
                    Dim MatchGG As Match = RegexGG.Match(StringaSQL, 3)
                    If MatchGG.Success Then
                        GG = Replace(Split(MatchGG.Value, "=")(1), "'", "")
                    End If

                End If


            End If

            ' These local tables are never queued for sync.
            Dim SalvaNosyncBox As Boolean = True
            If Tabella = "lo_file" Then SalvaNosyncBox = False
            If Tabella = "lo_syncbox" Then SalvaNosyncBox = False
            If Tabella = "lo_cleanbox" Then SalvaNosyncBox = False
            If Tabella = "lo_cleanfile" Then SalvaNosyncBox = False
            If Tabella = "lo_settings" Then SalvaNosyncBox = False
            If SalvaNosyncBox Then SalvainSyncBOX(CN, Tabella, GG, Tipo)


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Inserts one row into lo_syncbox with the table, gguid and operation type on the given
    ''' connection. Empty input is ignored and any database error is swallowed.
    ''' </summary>
    Public Sub SalvainSyncBOX(CN As OleDb.OleDbConnection, NomeTabella As String, GGUID As String, Tipo As Integer)
        Try


            ' An empty table name or gguid means there is nothing to identify, so nothing is
            ' written.
            If NomeTabella = "" Or GGUID = "" Then Exit Sub
            Dim SQLS As String = "INSERT INTO lo_syncbox(tablename,gguid,typeoperation) VALUES ('" & CONVAP(NomeTabella) & "','" & CONVAP(GGUID) & "'," & Tipo.ToString & ")"
            Dim cmd As OleDb.OleDbCommand
            cmd = CN.CreateCommand
            cmd.CommandText = SQLS
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reverses NTID: digits 1 to 4 are the year, then month, day, hour, minute and second in
    ''' pairs. A number that does not form a valid date returns the current UTC time instead of
    ''' throwing.
    ''' </summary>
    Public Function NumToTid(DataNumero As Double) As Date
        Dim STR As String = DataNumero
        Dim AAAA As String = Left(STR, 4)
        Dim MM As String = Mid(STR, 5, 2)
        Dim GG As String = Mid(STR, 7, 2)
        Dim HH As String = Mid(STR, 9, 2)
        Dim NN As String = Mid(STR, 11, 2)
        Dim SS As String = Mid(STR, 13, 2)
        Try
            ' The string parts are converted to Integer implicitly by the Date constructor, which
            ' throws on an impossible month or day and sends control to the Catch.
            Return New Date(AAAA, MM, GG, HH, NN, SS)
        Catch ex As Exception
            Return ORA()
        End Try
    End Function

    ''' <summary>
    ''' Returns the full path of the first exe in the update folder whose name contains _update in
    ''' any letter case, or "" when there is none. GetFiles throws if the folder does not exist,
    ''' which Main avoids by creating it first.
    ''' </summary>
    Public Function PresenzaFileUpdate() As String
        Dim files() As String = IO.Directory.GetFiles(PercorsoTempUpdate, "*.exe")
        For Each f As String In files
            Dim dat As DatPercorsoFile = SmontaPercorso(f)
            ' The extension test keeps only names whose last extension is exactly exe, on top of
            ' the GetFiles pattern.
            If InStr(LCase(dat.NomeFile), "_update") > 0 And LCase(dat.EstensioneFile) = "exe" Then
                Return dat.PercorsoCompleto
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Pieces of a file path as produced by SmontaPercorso.
    ''' </summary>
    Public Structure DatPercorsoFile
        Dim PercorsoCompleto As String
        Dim PercorsoFile As String
        Dim NomeFile As String
        Dim NomeFileCompleto As String
        Dim EstensioneFile As String
    End Structure
    ' Percorsofile = D:\CARTELLA1\CARTELLA2\file.txt
    ' PercorsoFile senza il nome finale
    ' NomeFile senza estensione
    ' NomeFileCompleto
    ' EstensioneFile

    Public Function SmontaPercorso(NomeFile As String) As DatPercorsoFile
        ' Splits a path at its last backslash and then at its last dot. For
        ' C:\app\tempupdate\x_update.exe it gives PercorsoFile C:\app\tempupdate\, NomeFile
        ' x_update, EstensioneFile exe and NomeFileCompleto x_update.exe.
        Dim NomeFileA(4) As String

        Dim Pos As Integer = Len(NomeFile)
        ' The scan runs from the end, so Pos ends at the last backslash, or at 0 when there is
        ' none; then PercorsoFile is empty and the whole string is the name.
        While Pos >= 1
            If Mid(NomeFile, Pos, 1) = "\" Then Exit While
            Pos = Pos - 1
        End While
        NomeFileA(2) = Left(NomeFile, Pos)
        NomeFileA(1) = Mid(NomeFile, Pos + 1)
        Pos = Len(NomeFileA(1))
        While Pos >= 1
            If Mid(NomeFileA(1), Pos, 1) = "." Then Exit While
            Pos = Pos - 1
        End While
        ' The extension is everything after the last dot; the name is everything before it.
        NomeFileA(3) = Mid(NomeFileA(1), Pos + 1)
        If Pos > 0 Then NomeFileA(4) = Left(NomeFileA(1), Pos - 1) Else NomeFileA(4) = NomeFileA(1)

        Dim DT As New DatPercorsoFile
        DT.PercorsoCompleto = NomeFile
        DT.EstensioneFile = NomeFileA(3)
        DT.NomeFile = NomeFileA(4)
        DT.PercorsoFile = NomeFileA(2)
        ' NomeFileCompleto is rebuilt from the parts rather than copied from the path.
        DT.NomeFileCompleto = DT.NomeFile & "." & DT.EstensioneFile
        Return DT
    End Function

    Public Function SistemaNumeroVersione(versioneprogramma As String) As Double
        Dim Parte() As String = Split(versioneprogramma, ".")
        Return Val(Format(Val(Parte(0)), "000") & Format(Val(Parte(1)), "000") & Format(Val(Parte(2)), "000") & Format(Val(Parte(3)), "000"))
    End Function

    ''' <summary>
    ''' Creates a web request for Url with HTTPS limited to TLS 1.2. The ServicePointManager setting
    ''' is process-wide, so it also applies to WebClient downloads made afterwards.
    ''' </summary>
    Public Function CreaConnessioneHTTP(Url As String) As Net.HttpWebRequest

        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Dim HTTPReq As Net.HttpWebRequest = Net.HttpWebRequest.Create(Url)
        ' These limits apply to the service point of the URL's host, so they are shared by all
        ' requests to that host.
        HTTPReq.ServicePoint.ConnectionLimit = 5
        HTTPReq.ServicePoint.MaxIdleTime = 5000
        Return HTTPReq
    End Function
    ''' <summary>
    ''' Runs on the thread Main starts. It clears the update folder, fetches a JSON list of
    ''' available files, and picks the highest-numbered one whose prefix matches SiglaAggiornamento.
    ''' When that number beats the running version, it downloads the archive, extracts it if every
    ''' entry stays inside the folder, deletes the archive, and sets PresenzaAggiornamentiEXE. Any
    ''' failure ends the check silently.
    ''' </summary>
    Public Sub ControllaEScaricaAggiornamento()
        Try
            ' Clearing first means only this run's download can be found by PresenzaFileUpdate
            ' afterwards.
            SvuotaTEMPUPDATE()
            Dim VersioneAttuale = SistemaNumeroVersione(Application.ProductVersion())
            ' The response must be a JSON array of objects with a name field; anything else throws
            ' and ends the check.
            Dim HTTPReq As Net.HttpWebResponse = CreaConnessioneHTTP("https://app.updates.example/_updates/?ext=zip").GetResponse()
            Dim Reader As New IO.StreamReader(HTTPReq.GetResponseStream)
            Dim JList As List(Of Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Object))(Reader.ReadToEnd)
            HTTPReq.Close()
            Reader.Close()
            HTTPReq.Dispose()
            Reader.Dispose()
            HTTPReq = Nothing
            Reader = Nothing
            ' An empty list means there is nothing to compare, so the check stops.
            If JList.Count = 0 Then Exit Sub

            Dim FilePresente As String = ""
            Dim maxvalue As Double = 0
            For Each jpa As Newtonsoft.Json.Linq.JObject In JList
                ' A name is split at underscores and then at dots: for DAEMONN4V2_1002003005.zip
                ' the prefix is DAEMONN4V2 and the number is 1002003005.
                Dim Parte() As String = Split(jpa("name").ToString, "_")
                If UCase(Parte(0)) = UCase(SiglaAggiornamento) Then
                    Dim Parte2() As String = Split(Parte(1), ".")
                    ' Only a strictly larger number replaces the current pick, so among equal
                    ' numbers the first file listed wins.
                    If maxvalue < Val(Parte2(0)) Then
                        maxvalue = Val(Parte2(0))
                        FilePresente = jpa("name").ToString
                    End If
                End If
            Next
            ' maxvalue is compared with the running version in SistemaNumeroVersione form, so the
            ' number in the file name has to use that same form to count as newer.
            If FilePresente <> "" And maxvalue > VersioneAttuale Then
                Dim PercorsoZip As String = PercorsoTempUpdate & FilePresente
                ' The download goes ahead only when the name has no directory part and its full
                ' path resolves inside the update folder.
                If IO.Path.GetFileName(FilePresente) <> FilePresente OrElse Not PercorsoInCartella(PercorsoTempUpdate, PercorsoZip) Then Exit Sub
                Dim WC As New Net.WebClient
                WC.DownloadFile("https://app.updates.example/_updates/" & FilePresente, PercorsoZip)
                ' Each entry's target path is checked before extraction. If any entry would land
                ' outside the update folder, nothing is extracted.
                Using extractzip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(PercorsoZip)
                    Dim VociValide As Boolean = True
                    For Each Voce As Ionic.Zip.ZipEntry In extractzip
                        If Not PercorsoInCartella(PercorsoTempUpdate, IO.Path.Combine(PercorsoTempUpdate, Voce.FileName)) Then
                            VociValide = False
                            Exit For
                        End If
                    Next
                    If VociValide Then extractzip.ExtractAll(PercorsoTempUpdate)
                End Using
                ' The archive is deleted whether or not it was extracted.
                IO.File.Delete(PercorsoZip)
                ' The flag reflects whether the extracted files include an installer that
                ' PresenzaFileUpdate recognizes.
                If PresenzaFileUpdate() <> "" Then
                    PresenzaAggiornamentiEXE = True
                Else
                    PresenzaAggiornamentiEXE = False
                End If

            End If
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Tells whether Percorso resolves to a location inside Cartella. GetFullPath collapses
    ''' segments such as ..; the base always ends with a separator, so a sibling folder whose name
    ''' merely starts with the same text does not match. The comparison ignores letter case.
    ''' </summary>
    Private Function PercorsoInCartella(Cartella As String, Percorso As String) As Boolean
        Dim Base As String = IO.Path.GetFullPath(Cartella)
        If Not Base.EndsWith(IO.Path.DirectorySeparatorChar.ToString) Then Base = Base & IO.Path.DirectorySeparatorChar
        Dim Completo As String = IO.Path.GetFullPath(Percorso)
        Return Completo.StartsWith(Base, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Writes a notification to so_notifications through the given database's setsql. It removes
    ''' duplicate users, creates the row with a new gguid if needed, then either deletes it, when
    ''' ELI is 1, or rewrites every field with one UPDATE. It returns False when a statement fails,
    ''' and sets E242 on an exception.
    ''' </summary>
    Public Function SalvaNotifica(DB As CLUA.Database, Notifica As CNotifica) As Boolean
        ResetErrore()
        Try


            ' The user list is pipe-separated. Keeping only the first occurrence of each name
            ' turns a|b|a into a|b, and the trailing pipe is trimmed afterwards.
            Dim UtentiARR() As String = Split(Notifica.Uta, "|")
            Notifica.Uta = ""
            Dim UA As New List(Of String)
            For Each UT As String In UtentiARR
                If UA.Contains(UT) = False Then
                    Notifica.Uta = Notifica.Uta & UT & "|"
                    UA.Add(UT)
                End If
            Next
            If Notifica.Uta <> "" Then Notifica.Uta = Mid(Notifica.Uta, 1, Len(Notifica.Uta) - 1)

            ' A notification without a gguid gets a new row first, so the following statements
            ' always have a row to target.
            If Notifica.GGUID = "" Then
                Dim NUOVOGUID As String = Guid.NewGuid.ToString
                If DB.setsql("INSERT INTO so_notifications (gguid,utc,tidc) VALUES ('" & NUOVOGUID & "','daemon'," & NTID() & ")") = False Then Return False
                Notifica.GGUID = NUOVOGUID
            End If

            ' ELI 1 means delete: the row is removed and, for cloud databases, queued in the sync
            ' box; no UPDATE follows.
            If Notifica.ELI = 1 Then
                If DB.setsql("DELETE FROM so_notifications WHERE gguid='" & CONVAP(Notifica.GGUID) & "'") = False Then Return False
                If DB.cloud Then DB.addsyncbox("so_notifications", Notifica.GGUID)
                Return True
            End If


            Dim CMD As String = ""

            ' The UPDATE rewrites every column, fixing the author as daemon, the system tag as
            ' DNIOS4 and clearing the dsp, dsc, dsq1 and dsq2 fields.
            CMD = "UPDATE so_notifications SET tid=" & NTID() & ","
            CMD = CMD & "eli=" & Notifica.ELI.ToString & ","
            CMD = CMD & "arc=0,"
            CMD = CMD & "ut='daemon',"
            CMD = CMD & "gguidp='" & CONVAP(Notifica.GGUIDPadre) & "',"
            CMD = CMD & "tap='" & CONVAP(Notifica.TabellaPadre) & "',"
            CMD = CMD & "uta='" & CONVAP(Notifica.Uta) & "',"
            CMD = CMD & "dsp='',"
            CMD = CMD & "dsc='',"
            CMD = CMD & "dsq1=0,"
            CMD = CMD & "dsq2=0,"
            CMD = CMD & "notificationtitle='" & CONVAP(Notifica.Titolo) & "',"
            CMD = CMD & "ttitle='" & CONVAP(Notifica.TemplateTitolo) & "',"
            CMD = CMD & "notificationtype=" & Notifica.Tipo & ","
            CMD = CMD & "notificationsystem='DNIOS4',"
            CMD = CMD & "remindertype=" & Notifica.TempoPromemoria & ","
            CMD = CMD & "notificationdescription='" & CONVAP(Notifica.Descrizione) & "',"
            CMD = CMD & "tdescription='" & CONVAP(Notifica.TemplateDescrizione) & "',"
            ' Parametri is stored as serialized JSON text.
            CMD = CMD & "param='" & CONVAP(Newtonsoft.Json.JsonConvert.SerializeObject(Notifica.Parametri)) & "',"
            CMD = CMD & "[date]=" & NDATASQL(Notifica.Data) & ","
            CMD = CMD & "noticedate=" & NDATASQL(Notifica.DataNotifica) & ","
            CMD = CMD & "[dateb]=" & NDATASQL(Notifica.DataPromemoria) & ","
            CMD = CMD & "fielddate='" & CONVAP(Notifica.CampoData) & "',"
            CMD = CMD & "[read]=" & CONVBO(Notifica.Letto) & ","
            ' A DataFinoA in year 1, the default Date value, stands for no end date and is written
            ' as NULL.
            If Not IsNothing(Notifica.DataFinoA) Then
                If Notifica.DataFinoA.Year = 1 Then
                    CMD = CMD & "datestop=" & "NULL" & ","
                Else
                    CMD = CMD & "datestop=" & NDATASQL(Notifica.DataFinoA) & ","
                End If
            Else
                CMD = CMD & "datestop=" & "NULL" & ","
            End If
            CMD = CMD & "repeat=" & Notifica.Ripetizione & ""
            CMD = CMD & " WHERE gguid='" & CONVAP(Notifica.GGUID) & "'"

            ' The setsql result decides the return value; error details are left as setsql reports
            ' them.
            If DB.setsql(CMD) = False Then Return False

        Catch ex As Exception
            CodiceErrore = "E242"
            MessaggioErrore = ex.Message
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Lists the local users allowed for a table, each as {display name, id, username}. It reads
    ''' the table's syncsel mask from so_tables, with no table name meaning every bit, and keeps
    ''' active users whose categories share a bit with it. The list is returned empty on no
    ''' permission or on failure, when E022 is set.
    ''' </summary>
    Public Function ElencoUTA(NomeTabella As String, DB As CLUA.Database) As List(Of Object())
        Dim RET As New List(Of Object())
        ResetErrore()

        Try
            Dim permesso As Double = 0
            Dim TN As DataTable
            ' With no table name, PermessoTotale is used as the mask, so every user with a nonzero
            ' category value qualifies.
            If NomeTabella <> "" Then
                TN = LeggiSQL("SELECT * FROM so_tables WHERE tablename='" & CONVAP(NomeTabella) & "'", DB.CN)
                If Not IsNothing(TN) Then
                    ' A syncsel of 0 means no user category may see the table. A missing so_tables
                    ' row throws on Rows(0) and ends up as E022.
                    If TN.Rows(0)("syncsel") = 0 Then Return RET
                    permesso = TN.Rows(0)("syncsel")
                Else
                    Return RET
                End If
            Else
                permesso = PermessoTotale
            End If
            Dim DN As String = ""
            Dim Elementi As New List(Of String)
            ' Only users with eli = 0 are considered.
            Dim TN2 As DataTable = LeggiSQL("SELECT categories,username,id,[param] FROM so_localusers WHERE eli=0", DB.CN)
            For Each RTN As DataRow In TN2.Rows
                If RTN.RowState <> DataRowState.Deleted Then


                    ' A bitwise And: categories 6 with syncsel 4 gives 4 and the user is included;
                    ' categories 1 gives 0 and the user is skipped.
                    If RTN("categories") And permesso Then
                        DN = ""
                        Dim paramjson As Newtonsoft.Json.Linq.JObject = Nothing
                        Try
                            paramjson = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JObject)(RTN("param"))
                        Catch ex As Exception

                        End Try
                        If Not IsNothing(paramjson) Then
                            ' The display name is display_name from the param JSON, else initials,
                            ' else the username. Invalid JSON leaves paramjson as Nothing and
                            ' falls through to the username.
                            If paramjson.TryGetValue("display_name", Nothing) Then DN = paramjson("display_name")
                            If DN = "" Then
                                If paramjson.TryGetValue("initials", Nothing) Then DN = paramjson("initials")
                            End If
                        End If
                        If DN = "" Then DN = RTN("username")
                        ' Users are unique by display name: when two share one, only the first row
                        ' read is returned.
                        If Elementi.Contains(DN) = False Then
                            Elementi.Add(DN)
                            ' The id is returned as text while the username stays in its database
                            ' type.
                            RET.Add({DN, RTN("id").ToString, RTN("username")})
                        End If

                    End If
                End If
            Next
            Elementi = Nothing

        Catch ex As Exception
            CodiceErrore = "E022"
            MessaggioErrore = ex.Message

        End Try
        Return RET
    End Function

    ''' <summary>
    ''' Returns the reminder time by subtracting the chosen offset from DataInizio. An Ora1 reminder
    ''' for 10:30 gives 09:30, and any value not listed returns DataInizio unchanged.
    ''' </summary>
    Public Function CalcolaTempoPromemoria(DataInizio As Date, TempoPromemoria As CNotifica.TipiPromemoria) As Date
        Dim DP As Date = DataInizio
        Select Case TempoPromemoria
            Case CNotifica.TipiPromemoria.Minuti5
                DP = DP.Subtract(New TimeSpan(0, 5, 0))
            Case CNotifica.TipiPromemoria.Minuti10
                DP = DP.Subtract(New TimeSpan(0, 10, 0))
            Case CNotifica.TipiPromemoria.Minuti30
                DP = DP.Subtract(New TimeSpan(0, 30, 0))
            Case CNotifica.TipiPromemoria.Ora1
                DP = DP.Subtract(New TimeSpan(1, 0, 0))
            Case CNotifica.TipiPromemoria.Ora2
                DP = DP.Subtract(New TimeSpan(2, 0, 0))
            Case CNotifica.TipiPromemoria.Ore12
                DP = DP.Subtract(New TimeSpan(12, 0, 0))
            Case CNotifica.TipiPromemoria.Giorno1
                ' Day offsets use AddDays, so Giorno1 moves back exactly one calendar day.
                DP = DP.AddDays(-1)
            Case CNotifica.TipiPromemoria.Giorni2
                DP = DP.AddDays(-2)
            Case CNotifica.TipiPromemoria.Settimana1
                DP = DP.AddDays(-7)
        End Select


        Return DP
    End Function
    ''' <summary>
    ''' Loads PercorsoDataBase and SalvaFileInDB from the single settings row, whose data column
    ''' holds CRIPTA-encrypted JSON. A key missing from the JSON leaves the current value in place.
    ''' </summary>
    Public Sub LeggiSettaggi()
        Dim TB As DataTable = LeggiSQL("SELECT * FROM settings")
        ' On first run there is no row. A placeholder row with gguid 1 is inserted, and
        ' SalvaSettaggi immediately overwrites its data with the current values, encrypted.
        If TB.Rows.Count = 0 Then
            ScriviSQL("INSERT INTO settings(gguid,[data]) VALUES('1','{}')")
            SalvaSettaggi()
            Return
        End If
        ' The stored text is decrypted with the default key before parsing, so it must have been
        ' written by SalvaSettaggi or with the same key.
        Dim VJSON As Dictionary(Of String, Object) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(DECRIPTA(TB.Rows(0)("data")))
        If VJSON.ContainsKey("PATHDB") Then PercorsoDataBase = VJSON("PATHDB")
        If VJSON.ContainsKey("SAVEFILEDB") Then SalvaFileInDB = VJSON("SAVEFILEDB")
    End Sub
    ''' <summary>
    ''' Saves the two settings as a JSON object under the keys PATHDB and SAVEFILEDB, encrypted with
    ''' CRIPTA, into the settings row whose gguid is 1.
    ''' </summary>
    Public Sub SalvaSettaggi()
        Dim VJSON As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        VJSON.Add("PATHDB", PercorsoDataBase)
        VJSON.Add("SAVEFILEDB", SalvaFileInDB)
        ' The encrypted text is Base64, so it can go into the single-quoted literal below without
        ' escaping.
        Dim JSON As String = CRIPTA(Newtonsoft.Json.JsonConvert.SerializeObject(VJSON))
        ' The UPDATE targets gguid 1, the row LeggiSettaggi creates; if that row is missing,
        ' nothing is saved and no error is raised.
        ScriviSQL("UPDATE settings SET data='" & JSON & "' WHERE gguid='1'")
    End Sub

End Module
