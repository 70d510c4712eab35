Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Management
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows

''' <summary>
''' Gathers the program's shared state and the helpers used throughout it. Interface text is
''' localised through DictIT, which DictInit fills and D and DKey look up. The module also holds
''' TripleDES string encryption with a password-derived key, a machine ID built from WMI serial
''' numbers, and a TCP command server that serves course files from the parent of the course folder.
''' It adds FTP helpers, a loader that upgrades older test XML, and small formatting and parsing
''' routines. Options, Test and L are shared module state that several of these helpers read
''' directly. DictInit must run before any call to D, because D translates its own missing-key log
''' message through DictIT.
''' </summary>
Public Module modRALMEVAN
    '
    Public ComputerID As String                                          'ID = baseboard + processor
    '
    Public Averages As New ObservableCollection(Of KeyValuePair(Of Integer, AveragesTableRow))
    ''' <summary>
    ''' Maps English interface text, used as the key, to its Italian translation. D looks up every
    ''' key here even when English is selected, so a string is only known if it has an entry.
    ''' </summary>
    Public DictIT As New Dictionary(Of String, String)
    ''' <summary>
    ''' Question archive keyed by a string identifier; NewID produces keys that are unique within a
    ''' dictionary of this type.
    ''' </summary>
    Public ESCVbase As Dictionary(Of String, QuestionData)
    ''' <summary>
    ''' Selected language, compared against the en and it constants; D and DKey use it whenever
    ''' their Language argument falls outside 0 to Languages - 1.
    ''' </summary>
    Public L As Integer                                                  'language selector
    ''' <summary>
    ''' Settings object whose TCPIPAddress, TCPPort, FTPUsername, FTPPassword and PathCourse are
    ''' read directly by ESCVserver, the FTP helpers and GetHTMLindexPath.
    ''' </summary>
    Public Options As New ProgramOptions
    Public SearchCatOpt As New SearchOptions
    Public SearchQDBOpt As New SearchOptions
    Public SearchQInDB As Boolean = True
    Public SearchQInQOpt As New SearchOptions
    ''' <summary>
    ''' Current test; CreateMemento and GAPublicConverter read its counts and compensation settings
    ''' directly rather than taking them as arguments.
    ''' </summary>
    Public Test As New TestData
    Public DB_SearchQ As New Dictionary(Of String, String)               'search results
    '
    Public Enum AndroidDataStatus As Integer
        ''' <summary>
        ''' With no explicit values the members are numbered 0 to 3 in declaration order, so
        ''' reordering them changes any stored integer meaning.
        ''' </summary>
        RECEIVED_FROM_WINDOWS_EMPTY
        RECEIVED_FROM_WINDOWS_WITH_DATA
        NEW_DATA_IMPORTED_BY_ANDROID
        NEW_DATA_SENT_TO_WINDOWS
    End Enum
    '
    Public Enum SearchIn As Integer
        Question
        RightAnswer
        WrongAnswers
        AnyAnswer
        Everywhere
    End Enum
    '
    Public Enum MergingModes As Integer
        ''' <summary>
        ''' Explicit values -1, 0 and 1 put AverageMark at 0, which is the default of an
        ''' uninitialised Integer field of this type.
        ''' </summary>
        LowestMark = -1
        AverageMark = 0
        HighestMark = 1
    End Enum
    '
    Public Enum StudentStatus As Integer
        ''' <summary>
        ''' Normal is 0, matching the &lt;Status&gt;0&lt;/Status&gt; element that
        ''' LoadAndConvertTestData inserts into student records of older files.
        ''' </summary>
        Normal = 0
        Different
        Withdrawn
        Incorrect
    End Enum
    '
    Public Const AddNewRegistration As Boolean = False
    ''' <summary>
    ''' Semicolon-separated header with each field in double quotes; a doubled quote inside a Visual
    ''' Basic literal is one quote character in the resulting text.
    ''' </summary>
    Public Const CSVHeader As String = """Withdrawn [X]"";""Family name"";""Given name"";""Compensation [n%]"";""UseAlternativeFont [X]"""
    Public Const DemoMaxQsESCVbase As Integer = 100
    Public Const DemoMaxQsInQuestionnaire As Integer = 5
    Public Const en As Integer = 0
    ''' <summary>
    ''' The doubled quote in the literal stands for a single quote character, so the set holds nine
    ''' characters.
    ''' </summary>
    Public Const ForbiddenChars As String = "\/:*?""<>|"
    ''' <summary>
    ''' Exclusive upper bound for language indices: D and DKey accept 0 and 1 and replace anything
    ''' else with L.
    ''' </summary>
    Public Const Languages As Integer = 2                                'en + it  languages
    Public Const it As Integer = 1
    Public Const MaxCategoryLength As Integer = 72
    Public Const MaxNamesLength As Integer = 128
    Public Const MaxSubterm As Integer = 99
    Public Const MaxTerm As Integer = 9
    ''' <summary>
    ''' Alphabet of 64 symbols from which NewID draws every character of a question identifier.
    ''' </summary>
    Public Const QIDChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789+/"
    ''' <summary>
    ''' Shared by NewID, which builds identifiers of this length, and GetComputerID, which pads or
    ''' truncates each hardware serial to this many characters before combining them.
    ''' </summary>
    Public Const QIDLength As Integer = 16                               'length of QuestionID and computerID
    '
    Public Function D(ByVal DKey As String, Optional ByVal Language As Integer = -1) As String
        '
        If IsNothing(My.Application) Then Return ""
        ' A null or empty key, or a missing home path (which the log write below needs), yields
        ' the marker "[Null]" instead of a lookup.
        If String.IsNullOrEmpty(DKey) Or String.IsNullOrEmpty(My.Application.HomePath) Then Return "[Null]"
        ' Any out-of-range language, including the default -1, falls back to the global selection
        ' L.
        If Language < 0 Or Language >= Languages Then Language = L
        ' The key check comes before the language switch, so an unknown key is logged and returned
        ' unchanged even when Italian is selected.
        If DictIT.ContainsKey(DKey) = False Then
            ' Translates its own log message through D. This terminates only because that message
            ' key is registered in DictInit; with an empty dictionary the call would recurse
            ' without end.
            SaveText(My.Application.HomePath & "RALMEVAN.log", FormatStatusMessage(D("""$$$"" is not contained in EN dictionary.", -1).Replace("$$$", DKey), True, True), "", True)
            ' Returning the key itself keeps the interface readable in English when a translation
            ' is missing.
            Return DKey
        End If
        ' English needs no second table because the keys are the English text; Italian reads the
        ' stored value.
        Select Case Language
            Case en
                Return DKey      'EN
            Case it
                Return DictIT(key:=DKey)     'IT
            Case Else
                Return "[Null]"
        End Select
    End Function
    '
    Public Sub DictInit()
        'Italian dictionary
        DictIT.Add("[### more categories...]", "[### altre categorie...]")
        ' Dictionary.Add throws on a duplicate key, so every key below must be unique and DictInit
        ' may run only once per session. Placeholders such as ###, $$$, #N#, $F$ and ??? are
        ' replaced by callers with String.Replace, so each translation must keep them unchanged.
        DictIT.Add("[### more questionnaires...]", "[### altri questionari...]")
        DictIT.Add("[### points]", "[### punti]")
        DictIT.Add("### questionnaires merged into the file ""$$$"".", "### questionari uniti nel file ""$$$"".")
        DictIT.Add("### questions", "### domande")
        DictIT.Add("A", "A")
        DictIT.Add("A different question already exists with the same identifier of the selected one: ""$$$"".", "Una domanda differente già esiste con lo stesso identificatore di quella selezionata: ""$$$"".")
        DictIT.Add("A manually corrected test must contain ### questions at most.", "Un test a correzione manuale può contenere al massimo ### domande.")
        DictIT.Add("[A new version of RALMEVAN (???) is available!]", "[È disponibile una nuova versione di RALMEVAN (???)!]")
        DictIT.Add("About RALMEVAN", "Informazioni su RALMEVAN")
        DictIT.Add("Absentees: ", "Assenti: ")
        DictIT.Add("Absentees' list: ", "Elenco degli assenti: ")
        DictIT.Add("Activate all", "Attiva tutto")
        DictIT.Add("Activate all questions", "Attiva tutte le domande")
        DictIT.Add("Activate selected questions", "Attiva domande selezionate")
        DictIT.Add("Add", "Aggiungi")
        ' Multi-line button captions embed vbCrLf in the key itself, so callers must build the key
        ' with exactly the same line breaks for the lookup to match.
        DictIT.Add("Add active" & vbCrLf & "questions", "Aggiungi" + vbCrLf + "domande" & vbCrLf & "attive")
        DictIT.Add("Add active" & vbCrLf & "questions of" & vbCrLf & "whole subtree", "Aggiungi attive" & vbCrLf & "di tutto il" & vbCrLf & "sottoalbero")
        DictIT.Add("Add at least two questions to the questionnaire.", "Inserire almeno due domande nel questionario.")
        DictIT.Add("Address:", "Indirizzo:")
        DictIT.Add("Alt. font", "Font alt.")
        DictIT.Add("All available answers", "Tutte le risposte disponibili")
        ' Used by CreateMemento, which replaces $F$, $G$, #%#, #Q# and #P#; the Italian text keeps
        ' all five tokens so the same replacements work in both languages.
        DictIT.Add("Allow ""$F$, $G$"" #%# of extra time, or alternatively remove about #Q# questions (#P# points) from the questionnaire.", "Concedere a ""$F$, $G$"" il #%# di tempo aggiuntivo, oppure rimuovere circa #Q# domande (#P# punti) dal questionario.")
        DictIT.Add("Allow the recipient of questionnaire #N# #%# of extra time, or alternatively remove about #Q# questions (#P# points) from the questionnaire.", "Concedere al destinatario del questionario #N# il #%# di tempo aggiuntivo, oppure rimuovere circa #Q# domande (#P# punti) dal questionario.")
        ' Keyboard modifier labels are localised too; the Shift and Delete entries below have
        ' different Italian key names.
        DictIT.Add("Alt+", "Alt+")
        DictIT.Add("An automatically corrected test with up to #A# answers may contain #Q# questions at most. Please, either reduce the number of questions or the number of answers.", "Un test a correzione automatica avente fino a #A# risposte può contenere al massimo #Q# domande. Ridurre il numero delle domande o il numero delle risposte.")
        DictIT.Add("Android device", "Dispositivo Android")
        DictIT.Add("Answers", "Risposte")
        DictIT.Add("Answers for each question:", "Risposte per ciascuna domanda:")
        DictIT.Add("Answers imported from camera for $$$.", "Risposte importate dalla videocamera per $$$.")
        DictIT.Add("Answers of the selected questionnaire", "Risposte del questionario selezionato")
        DictIT.Add("Answers' list", "Elenco delle risposte")
        DictIT.Add("Answers' sheets imported: #I#/#F#.", "Fogli delle risposte importati: #I#/#F#.")
        DictIT.Add("Any answer", "Qualunque risposta")
        DictIT.Add("_Archive", "Ar_chivio")
        DictIT.Add("Archive to be imported:", "Archivio da importare:")
        DictIT.Add("Arguments for the compiler:", "Argomenti da passare al compilatore:")
        DictIT.Add("Arithmetic mean", "Media aritmetica")
        DictIT.Add("Arithmetic mean: #A#. Standard deviation: #D#. Median: #M#.", "Media aritmetica: #A#. Deviazione standard: #D#. Mediana: #M#.")
        DictIT.Add("Ask for signature in the automatic grid", "Chiedi la firma nella griglia automatica")
        DictIT.Add("Ass.", "Val.")
        DictIT.Add("Assess levels", "Valuta i livelli")
        DictIT.Add("Assess" & vbCrLf & "questionnaires", "Valutazione" & vbCrLf & "questionari")
        DictIT.Add("Assessed questionnaires:", "Questionari valutati:")
        DictIT.Add("_Assessment", "_Valutazione")
        DictIT.Add("Assessment graph", "Grafico di valutazione")
        ' Some entries are file names rather than captions, so the generated file name also
        ' changes with the selected language.
        DictIT.Add("Assessments.pdf", "Valutazioni.pdf")
        ' The LaTeX accent escape \`{a} is used because this text goes into LaTeX sources rather
        ' than the WPF interface.
        DictIT.Add("Assessment of difficulty levels:", "Valutazione del livello di difficolt\`{a}:")
        DictIT.Add("Assets", "Risorse")
        DictIT.Add("Attachment #.##.pdf", "Allegato #.##.pdf")
        DictIT.Add("Autogamma", "Autogamma")
        DictIT.Add("Automatic assessment", "Correzione automatica")
        DictIT.Add("Average", "Media")
        DictIT.Add("_Averages", "_Medie")
        DictIT.Add("Averages and records", "Medie e atti")
        DictIT.Add("Averages of term ###", "Medie del periodo ###")
        '
        DictIT.Add("Backward", "Indietro")
        DictIT.Add("Bonus/penalty", "Bonus/penalità")
        DictIT.Add("Bonus points: ", "Punti di bonus: ")
        DictIT.Add("Browse...", "Sfoglia...")
        '
        DictIT.Add("Camera filters [$$$]", "Filtri videocamera [$$$]")
        DictIT.Add("_Cancel", "_Annulla")
        DictIT.Add("Cancelled by user.", "Annullato dall'utente.")
        DictIT.Add("Categories", "Categorie")
        DictIT.Add("Categories copied: ", "Categorie copiate: ")
        DictIT.Add("Categories cut: ", "Categorie tagliate: ")
        DictIT.Add("Category", "Categoria")
        DictIT.Add("Category name too long: ### characters (maximum is #M#).", "Nome della categoria troppo lungo: ### caratteri (il massimo è #M#).")
        DictIT.Add("Change category of selected questions", "Modifica categoria delle domande selezionate")
        DictIT.Add("Check on updates", "Ricerca aggiornamenti")
        DictIT.Add("[Checking on updates...]", "[Ricerca aggiornamenti...]")
        DictIT.Add("Clear server log at startup", "Svuota registro del server all'avvio")
        DictIT.Add("Clear warnings' log at startup", "Svuota registro degli avvisi all'avvio")
        DictIT.Add("Click to close...", "Fare click per chiudere...")
        DictIT.Add("_Close", "_Chiudere")
        DictIT.Add("Closing RALMEVAN.", "Chiusura di RALMEVAN.")
        DictIT.Add("Collecting records (###/#T#: $$$)...", "Raccoglimento atti (###/#T#: $$$)...")
        DictIT.Add("Column:", "Colonna:")
        DictIT.Add("Column span must be a positive number not greater than ###.", "L'intervallo delle colonne deve essere un numero positivo non superiore a ###.")
        DictIT.Add("Comp. (%)", "Comp. (%)")
        DictIT.Add("Compilation cycles:", "Cicli di compilazione:")
        DictIT.Add("Compile" & vbCrLf & "selected" & vbCrLf & "questions", "Compila" & vbCrLf & "domande" & vbCrLf & "selezionate")
        DictIT.Add("Contrast adjustment", "Regolazione contrasto")
        DictIT.Add("Copy", "Copia")
        DictIT.Add("Copy selected categories", "Copia categorie selezionate")
        DictIT.Add("Copy selected questions", "Copia domande selezionate")
        DictIT.Add("Count _all", "Conta _tutto")
        DictIT.Add("Course", "Corso")
        DictIT.Add("Course ""$$$"" contains no active students.", "Nel corso ""$$$"" non ci sono studenti in attività.")
        DictIT.Add("Course not set.", "Corso non impostato.")
        DictIT.Add("Create ### questionnaires?", "Creare ### questionari?")
        DictIT.Add("Create a named copy of the questionnaires...", "Crea una copia nominativa dei questionari...")
        DictIT.Add("Create a named copy of the questionnaires in this folder:", "Creare una copia nominativa dei questionari in questa cartella:")
        DictIT.Add("Create a new category", "Crea una nuova categoria")
        DictIT.Add("Create HTML" & vbCrLf & "and publish" & vbCrLf & "on FTP server", "Crea HTML e" & vbCrLf & "pubblica sul" & vbCrLf & "server FTP")
        DictIT.Add("Create at least one questionnaire.", "Creare almeno un questionario.")
        DictIT.Add("Create" & vbCrLf & "questionnaires", "Crea" & vbCrLf & "questionari")
        DictIT.Add("Create" & vbCrLf & "report", "Crea" & vbCrLf & "verbale")
        DictIT.Add("Create" & vbCrLf & "wrapper", "Crea" & vbCrLf & "fascetta")
        DictIT.Add("Creating a preview of the questionnaire...", "Creazione di un'anteprima del questionario...")
        DictIT.Add("Creating questionnaire ###...", "Creazione del questionario ###...")
        DictIT.Add("CSV file to be imported:", "File CSV da importare:")
        DictIT.Add("CSV files (*.csv)|*.csv|All files (*.*)|*.*", "File CSV (*.csv)|*.csv|Tutti i file (*.*)|*.*")
        DictIT.Add("Ctrl+", "Ctrl+")
        DictIT.Add("Cut selected categories", "Taglia categorie selezionate")
        DictIT.Add("Cut selected questions", "Taglia domande selezionate")
        '
        DictIT.Add("Day:", "Giorno:")
        DictIT.Add("Deactivate all questions", "Disattiva tutte le domande")
        DictIT.Add("Deactivate all", "Disattiva tutto")
        DictIT.Add("Deactivate selected questions", "Disattiva domande selezionate")
        DictIT.Add("Default ($F$, $G$)", "Predefinito ($F$, $G$)")
        DictIT.Add("(delay in delivery)", "(ritardo nella consegna)")
        DictIT.Add("Delete", "Canc")
        DictIT.Add("Delete - ", "Elimina - ")
        DictIT.Add("Delete selected questions", "Elimina domande selezionate")
        DictIT.Add("Delete selected subtree", "Elimina sottoalbero selezionato")
        DictIT.Add("Delete" & vbCrLf & "test", "Elimina" & vbCrLf & "test")
        DictIT.Add("Delete test ""$$$""?", "Eliminare il test ""$$$""?")
        DictIT.Add("Delete the file containing the data imported from Android device?", "Eliminare il file contenente i dati importati dal dispositivo Android?")
        DictIT.Add("Delete the selected questions from archive?", "Eliminare le domande selezionate dall'archivio?")
        DictIT.Add("Delete the selected subtree from archive?", "Eliminare il sottoalbero selezionato dall'archivio?")
        DictIT.Add("Deleting trial file...", "Eliminazione del file di prova...")
        DictIT.Add("Destination folder:", "Cartella di destinazione:")
        DictIT.Add("Dispensation", "Dispensazione")
        DictIT.Add("All changes will be lost. Are you sure?", "Tutte le modifiche andranno perse. Procedere comunque?")
        '
        DictIT.Add("Edit HTML averages template", "Modifica modello HTML per le medie")
        DictIT.Add("Edit HTML contents of courses template", "Modifica modello HTML per i contenuti dei corsi")
        DictIT.Add("Edit HTML index of courses template", "Modifica modello HTML per l'indice dei corsi")
        DictIT.Add("Edit mark - ", "Modifica voto - ")
        DictIT.Add("Edit records template", "Modifica modello degli atti")
        DictIT.Add("Edit report template", "Modifica modello del verbale")
        DictIT.Add("Edit" & vbCrLf & "selected" & vbCrLf & "questions", "Modifica" & vbCrLf & "domande" & vbCrLf & "selezionate")
        DictIT.Add("Edit students'" & vbCrLf & "list...", "Modifica elenco" & vbCrLf & "degli studenti...")
        DictIT.Add("Edit questionnaire template", "Modifica modello dei questionari")
        DictIT.Add("Edit selected mark...", "Modifica voto selezionato...")
        DictIT.Add("Edit wrapper template", "Modifica modello della fascetta")
        DictIT.Add("[empty answer]", "[nessuna risposta]")
        DictIT.Add("Empty clipboard", "Svuota appunti")
        DictIT.Add("Enter a forced mark (between #m# and #M#) or leave blank for automatic assessment.", "Immettere un voto forzato (tra #m# e #M#) oppure lasciare vuoto per la valutazione automatica.")
        DictIT.Add("Enter levels to be shown, separated by commas (between #m# and #M#, ""*"" shows every question):", "Immettere i livelli da mostrare, separati da virgole (compresi tra #m# e #M#, ""*"" mostra tutte le domande):")
        DictIT.Add("Enter mark for test #T# of #N# [#m#-#M# or <-> to remove it]:", "Inserire il voto per il test #T# di #N# [#m#-#M# o <-> per eliminarlo]:")
        DictIT.Add("Enter the number of decimal digits [0-9]:", "Immettere il numero di cifre decimali [0-9]:")
        DictIT.Add("Enter value for filter strength (between 0 and 42, 1 is neutral):", "Immettere il valore per l'intensità del filtro (tra 0 e 42, 1 è neutro):")
        DictIT.Add("Enter width ratio between archive and test sections (between 1 and 8, 1 is neutral):", "Immettere il rapporto tra le larghezze delle sezioni dell'archivio e del test (tra 1 e 8, 1 è neutro):")
        DictIT.Add("Error: ", "Errore: ")
        DictIT.Add("Error creating contents of questionnaire ###.", "Errore nella creazione dei contenuti del questionario ###.")
        DictIT.Add("Error creating file ""$$$"": ", "Errore nella creazione del file ""$$$"": ")
        DictIT.Add("Error creating HTML file of the averages: ", "Errore nella creazione del file HTML delle medie: ")
        DictIT.Add("Error deleting file ""$$$"": ", "Errore nell'eliminazione del file ""$$$"": ")
        DictIT.Add("Error importing data from file ""$$$"": ", "Errore nell'importazione dei dati dal file ""$$$"": ")
        DictIT.Add("Error importing edited questions: ", "Errore nell'importazione delle modifiche alle domande: ")
        DictIT.Add("Error merging questionnaires: ", "Errore nell'unione dei questionari: ")
        DictIT.Add("Error printing questionnaires: ", "Errore nella stampa dei questionari: ")
        DictIT.Add("Error sending file ""$$$"": ", "Errore nell'invio del file ""$$$"": ")
        DictIT.Add("Error showing file ""$$$"": ", "Errore nella visualizzazione del file ""$$$"": ")
        DictIT.Add("Error starting TCP server. Please, check the settings.", "Errore nell'avvio del server TCP. Controllare le impostazioni.")
        DictIT.Add("Error: marks' list is too long.", "Errore: l'elenco dei voti \`{e} troppo lungo.")
        ' The ??? placeholder is replaced with a version number by the caller, and the trailing
        ' line break separates the list of file names that follows.
        DictIT.Add("RALMEVAN is not able to find some files it needs. Please, restore them from a distribution of RALMEVAN v???" & vbCrLf & "These are the missing files:", "RALMEVAN non riesce a trovare alcuni dei file di cui ha bisogno. Ripristinarli da una distribuzione di RALMEVAN v???" & vbCrLf & "Questi sono i file mancanti:")
        DictIT.Add("RALMEVAN is now unrestricted!", "RALMEVAN adesso è senza restrizioni d'uso!")
        DictIT.Add("[RALMEVAN is up-to-date!]", "[RALMEVAN è aggiornato!]")
        DictIT.Add("ESCVbase [EN]", "ESCVbase [IT]")
        DictIT.Add("ESCVserver offline.", "ESCVserver disconnesso.")
        DictIT.Add("ESCVserver@$$$:### online.", "ESCVserver@$$$:### on-line.")
        DictIT.Add("Everywhere", "Ovunque")
        DictIT.Add("Executable files (*.exe)|*.exe|All files (*.*)|*.*", "File eseguibili (*.exe)|*.exe|Tutti i file (*.*)|*.*")
        DictIT.Add("Exit RALMEVAN", "Chiudi RALMEVAN")
        DictIT.Add("Exit RALMEVAN?", "Chiudere RALMEVAN?")
        DictIT.Add("Export selected category", "Esporta categoria selezionata")
        DictIT.Add("Export the selected category?", "Esportare la categoria selezionata?")
        DictIT.Add("Export the whole subtree (<Yes>) or the selected category only (<No>)?", "Esportare l'intero sottoalbero (<Sì>) o esclusivamente la categoria selezionata (<No>)?")
        DictIT.Add("Exported ### questions in ""$$$"".", "Esportate ### domande in ""$$$"".")
        DictIT.Add("Exported one question in ""$$$"".", "Esportata una domanda in ""$$$"".")
        DictIT.Add("Extension of LaTeX source files:", "Estensione dei file sorgenti LaTeX:")
        '
        DictIT.Add("Af", "Fa")
        DictIT.Add("Family name", "Cognome")
        DictIT.Add("_File", "_File")
        DictIT.Add("File ""$$$"" correctly sent.", "Il file ""$$$"" è stato correttamente inviato.")
        DictIT.Add("File ""$$$"" not found.", "File ""$$$"" non trovato.")
        DictIT.Add("Files correctly sent: ", "File correttamente spediti: ")
        DictIT.Add("Filter levels", "Filtra livelli")
        DictIT.Add("Find selected" & vbCrLf & "question in" & vbCrLf & "archive", "Trova domanda" & vbCrLf & "selezionata" & vbCrLf & "nell'archivio")
        DictIT.Add("First wrong answer...", "Prima risposta sbagliata...")
        DictIT.Add("Folder containing scans of answers' sheets (*.bmp, *.jpg, *.png):", "Cartella contenente le scansioni dei fogli delle risposte (*.bmp, *.jpg, *.png):")
        DictIT.Add("Folder containing course data:", "Cartella contenente i dati del corso:")
        DictIT.Add("Folder containing RALMEVAN assets:", "Cartella contenente le risorse di RALMEVAN:")
        DictIT.Add("Found $$$." & vbCrLf & "Import answers?", "Trovato $$$." & vbCrLf & "Importare le risposte?")
        DictIT.Add("FTP settings", "Impostazioni FTP")
        '
        DictIT.Add("Given", "Date")
        DictIT.Add("Given and \textbf{family} names:", "Nome e \textbf{cognome}:")
        DictIT.Add("Given answer", "Risposta data")
        DictIT.Add("Given answers", "Risposte date")
        DictIT.Add("Given name", "Nome")
        DictIT.Add("Grid not found.", "Griglia non trovata.")
        '
        DictIT.Add("_Help", "_Aiuto")
        DictIT.Add("HTML editor", "HTML editor")
        DictIT.Add("HTML file of the averages correctly created.", "File HTML delle medie correttamente creato.")
        DictIT.Add("HTML file of the test correctly created.", "File HTML del test correttamente creato.")
        DictIT.Add("https://creativecommons.org/licenses/by-nc-sa/4.0/", "https://creativecommons.org/licenses/by-nc-sa/4.0/deed.it")
        '
        DictIT.Add("ID:", "ID:")
        DictIT.Add("ID must be betwen 1 and ###.", "L'ID deve essere compreso tra 1 e ###.")
        DictIT.Add("ID not recognised.", "ID non riconosciuto.")
        DictIT.Add("If a student has more than one mark in a test, merge them using:", "Se uno studente ha più di un voto in un test, questi verranno fusi usando:")
        DictIT.Add("Ignore levels", "Ignora i livelli")
        DictIT.Add("Image of answers' sheet missing!", "Immagine del foglio delle risposte mancante!")
        DictIT.Add("Import answers" & vbCrLf & "[from Android" & vbCrLf & "device]", "Importa risposte" & vbCrLf & "[da dispositivo" & vbCrLf & "Android]")
        DictIT.Add("Import answers" & vbCrLf & "[from camera]", "Importa risposte" & vbCrLf & "[da videocamera]")
        DictIT.Add("Import answers" & vbCrLf & "[from local" & vbCrLf & "images]", "Importa risposte" & vbCrLf & "[da immagini" & vbCrLf & "locali]")
        DictIT.Add("Import answers from ""$$$"" - ", "Importa risposte da ""$$$"" - ")
        DictIT.Add("Import archive...", "Importa archivio...")
        DictIT.Add("Imported edited questions: ", "Domande modificate importate: ")
        DictIT.Add("In category/level: ", "Nella categoria/livello: ")
        DictIT.Add("In subtree", "Nel sottoalbero")
        DictIT.Add("Include front matter", "Includi frontespizio")
        DictIT.Add("Include last term's average", "Includi media dell'ultimo periodo")
        DictIT.Add("Invert", "Inverti")
        DictIT.Add("Invert all questions", "Inverti tutte le domande")
        DictIT.Add("Invert selected questions", "Inverti domande selezionate")
        DictIT.Add("IP address:", "Indirizzo IP:")
        ' D relies on this exact key when logging an unknown key; removing or changing it makes D
        ' recurse on its own log message.
        DictIT.Add("""$$$"" is not contained in EN dictionary.", """$$$"" non è contenuto nel dizionario IT.")
        DictIT.Add("[It is not possible to check on updates.]", "[Non è possibile controllare gli aggiornamenti.]")
        DictIT.Add("$F$, $G$: it is not possible to collect the records. ", "$F$, $G$: non è possibile raccogliere gli atti. ")
        DictIT.Add("It is not possible to compile the questionnaires: ", "Non è possibile compilare i questionari: ")
        DictIT.Add("It is not possible to create a preview of the questionnaire: ", "Non è possibile creare l'anteprima del questionario: ")
        DictIT.Add("It is not possible to create questionnaires: ", "Non è possibile creare questionari: ")
        DictIT.Add("It is not possible to create the directory ""$$$"": ", "Non è possibile creare la cartella ""$$$"": ")
        DictIT.Add("It is not possible to create the report: ", "Non è possibile creare il verbale: ")
        DictIT.Add("It is not possible to create the wrapper: ", "Non è possibile creare la fascetta: ")
        DictIT.Add("It is not possible to get frames from:" & vbCrLf & "  ""$$$"".", "Non e' possibile acquisire fotogrammi da:" & vbCrLf & "  ""$$$"".")
        DictIT.Add("It is not possible to move the questionnaires into the folder of the course: ", "Non è possibile spostare i questionari nella cartella del corso: ")
        DictIT.Add("It is not possible to preview the questionnaire: ", "Non è possibile visualizzare l'anteprima del questionario: ")
        DictIT.Add("It is not possible to show the selected questions: ", "Non è possibile mostrare le domande selezionate: ")
        DictIT.Add("It is not possible to start:" & vbCrLf & "  ""$$$"".", "Non e' possibile avviare:" & vbCrLf & "  ""$$$"".")
        DictIT.Add("It was not possible to read the ID of:", "Non è stato possibile leggere l'ID di:")
        '
        DictIT.Add("Keep categories separate", "Categorie separate")
        '
        DictIT.Add("Language [$$$]", "Lingua [$$$]")
        DictIT.Add("LaTeX compiler executable:", "Eseguibile del compilatore LaTeX:")
        DictIT.Add("LaTeX compiler time-out.", "Time-out del compilatore LaTeX.")
        DictIT.Add("LaTeX compiler time-out (click to show latest compiled file)", "Time-out del compilatore LaTeX (click per aprire l'ultimo file compilato)")
        DictIT.Add("LaTeX settings", "Impostazioni LaTeX")
        DictIT.Add("Level", "Livello")
        DictIT.Add("Licence", "Licenza d'uso")
        DictIT.Add("Lines with wrong ID number: ", "Righe con numero di ID errato: ")
        DictIT.Add("Lines with wrong number of fields: ", "Righe con un numero errato di campi: ")
        DictIT.Add("Lines with unknown student name: ", "Righe con nome dello studente non riconosciuto: ")
        DictIT.Add("List of questionnaires with compensation:", "Elenco dei questionari con compensazione:")
        DictIT.Add("Load archive: ", "Caricamento archivio: ")
        DictIT.Add("Load marks column from CSV file...", "Carica colonna di voti da file CSV...")
        DictIT.Add("Load students: ", "Caricamento studenti: ")
        DictIT.Add("Load test data: ", "Caricamento dati del test: ")
        DictIT.Add("Local images", "Immagini locali")
        DictIT.Add("Lvl:", "Liv:")
        '
        DictIT.Add("Main window", "Finestra principale")
        DictIT.Add("Manage archive" & vbCrLf & "and tests", "Gestione" & vbCrLf & "archivio e test")
        DictIT.Add("Manual mark", "Valutazione manuale")
        DictIT.Add("Mark", "Voto")
        DictIT.Add("Mark ### is not valid.", "Il voto ### non è valido.")
        DictIT.Add("Marks distribution", "Distribuzione dei voti")
        DictIT.Add("Marks distribution. Column span:", "Distribuzione dei voti. Intervallo delle colonne:")
        DictIT.Add("Marks imported from file ""$$$"": ", "Voti importati dal file ""$$$"": ")
        DictIT.Add("Marks step:", "Passo voti:")
        DictIT.Add("Marks must be not decreasing.", "I voti devono essere non decrescenti.")
        DictIT.Add("Match case", "Maiuscole/minuscole")
        DictIT.Add("Max", "Max")
        DictIT.Add("Median", "Mediana")
        DictIT.Add("Merge ### questionnaires", "Unisci ### questionari")
        DictIT.Add("min", "min")
        DictIT.Add("Month:", "Mese:")
        DictIT.Add("More details in the ""About RALMEVAN"" window (press <F1> to show it).", "Maggiori dettagli nella finestra ""Informazioni su RALMEVAN"" (premere <F1> per visualizzarla).")
        DictIT.Add("Move here selected questions", "Spostare domande selezionate qua")
        DictIT.Add("Multiple marks merger [$$$]...", "Fusione voti multipli [$$$]...")
        '
        DictIT.Add("N/A", "N.D.")
        DictIT.Add("n/a [click to modify]", "n.d. [fare click per modificare]")
        DictIT.Add("Name:", "Nome:")
        DictIT.Add("Named copies created: ###.", "Copie nominative create: ###.")
        DictIT.Add("Named copies created: #C#. Copies not created: #N#. See complete warnings' log for details.", "Copie nominative create: #C#. Copie non create: #N#. Vedere i dettagli nel registro completo degli avvisi.")
        DictIT.Add("New category", "Nuova categoria")
        DictIT.Add("New category (inside ""$$$"", maximum ### characters):", "Nuova categoria (dentro a ""$$$"", massimo ### caratteri):")
        DictIT.Add("New course: ""$$$"".", "Nuovo corso: ""$$$"".")
        DictIT.Add("New name (maximum ### characters):", "Nuovo nome (massimo ### caratteri):")
        DictIT.Add("New question", "Nuova domanda")
        DictIT.Add("No absentees.", "Nessun assente.")
        DictIT.Add("No answers imported from camera.", "Nessuna risposta importata dalla videocamera.")
        DictIT.Add("No categories found in clipboard.", "Nessuna categoria trovata negli appunti.")
        DictIT.Add("No data from Android device found.", "Nessun dato proveniente dal dispositivo Android trovato.")
        DictIT.Add("No items found.", "Nessun elemento trovato.")
        DictIT.Add("No items to be searched.", "Nessun elemento da cercare.")
        DictIT.Add("No parent category is selected.", "Nessuna categoria padre selezionata.")
        DictIT.Add("No questionnaires with compensation.", "Nessun questionario con compensazione.")
        DictIT.Add("No questions selected.", "Nessuna domanda selezionata.")
        DictIT.Add("No questions to edit.", "Nessuna domanda da modificare.")
        DictIT.Add("No questions to export.", "Nessuna domanda da esportare.")
        DictIT.Add("No scan of answers' sheets found in the selected folder.", "Nessuna scansione dei fogli delle risposte trovata nella cartella selezionata.")
        DictIT.Add("No students selected.", "Nessuno studente selezionato.")
        DictIT.Add("No test or term selected.", "Nessun test o periodo selezionato.")
        DictIT.Add("Note", "Nota")
        DictIT.Add("[null answer]", "[risposta non valida]")
        DictIT.Add("Number:", "Numero:")
        '
        DictIT.Add("_OK", "_OK")
        DictIT.Add("Open and right-click on the new category to move there the selected questions.", "Aprire e fare click col tasto destro sulla nuova categoria per spostarci le domande selezionate.")
        DictIT.Add("_Options", "_Opzioni")
        DictIT.Add("Otherwise, if you already have them, enter your registration data and restart RALMEVAN.", "Altrimenti, se già disponibili, inserire i dati di registrazione e riavviare RALMEVAN.")
        '
        DictIT.Add("Pass", "Suff.")
        DictIT.Add("Pass points must be between #m# and #M#.", "I punti per la sufficienza devono essere compresi tra #m# e #M#.")
        DictIT.Add("Pass requirements: [?] right answers.", "Sufficienza: [?] risposte esatte.")
        DictIT.Add("Password:", "Password:")
        DictIT.Add("Paste", "Incolla")
        DictIT.Add("Paste copied categories", "Incolla categorie copiate")
        DictIT.Add("Paste copied questions", "Incolla domande copiate")
        DictIT.Add("""PDFtk"" not found." & vbCrLf & "Please, download ""PDFtk Server"" from www.pdflabs.com and install it, making sure not to rename its destination location and to check the option ""Add application directory to your environmental path"". Then restart RALMEVAN.", """PDFtk"" non trovato." & vbCrLf & "Scaricare da www.pdflabs.com e installare ""PDFtk Server"", assicurandosi di non rinominarne la cartella di installazione e di mettere la spunta all'opzione ""Add application directory to your environmental path"". Poi riavviare RALMEVAN.")
        DictIT.Add("Penalty points: ", "Punti di penalit\`{a}: ")
        DictIT.Add("Please, populate file ""$$$"" with student's data.", "Inserire nel file ""$$$"" i dati degli studenti")
        DictIT.Add("Please, select a category.", "Selezionare una categoria")
        DictIT.Add("Please, select a LaTeX compiler.", "Selezionare un compilatore LaTeX.")
        DictIT.Add("Please, select a question.", "Selezionare una domanda")
        DictIT.Add("Please, select an HTML editor.", "Selezionare un editor HTML.")
        DictIT.Add("Please, select the number of answers that each question must contain.", "Selezionare il numero di risposte che ciascuna domanda deve avere.")
        DictIT.Add("Please, select the questionnaire to be assessed.", "Selezionare il questionario da valutare.")
        DictIT.Add("Please, set the course.", "Impostare il corso.")
        DictIT.Add("Please, set the FPT settings.", "Impostare i parametri FTP.")
        DictIT.Add("Please, set the subject.", "Impostare la materia.")
        DictIT.Add("Please, set the title.", "Impostare il titolo.")
        DictIT.Add("Please, set the year.", "Impostare l'anno.")
        DictIT.Add("PLP", "PDP")
        DictIT.Add("Points", "Punti")
        DictIT.Add("Port (49152-65535):", "Porta (49152-65535):")
        DictIT.Add("Preexisting questions overwritten: ", "Domande preesistenti sovrascritte: ")
        DictIT.Add("Print ### questionnaires", "Stampa ### questionari")
        DictIT.Add("Print averages...", "Stampa medie...")
        DictIT.Add("Print one questionnaire", "Stampa un questionario")
        DictIT.Add("Print" & vbCrLf & "questionnaires...", "Stampa" & vbCrLf & "questionari...")
        DictIT.Add("Publish averages of course ""$$$"" on FTP server?", "Pubblicare le medie del corso ""$$$"" sul server FTP?")
        DictIT.Add("Publish only assessed questionnaires", "Pubblicare solo i questionari valutati")
        DictIT.Add("Publish test ""$$$"" on FTP server?", "Pubblicare il test ""$$$"" sul server FTP?")
        '
        DictIT.Add("#Q", "#D")
        DictIT.Add("Question ""$$$"" appears more than once:", "La domanda ""$$$"" compare più di una volta:")
        DictIT.Add("Question ""$$$"" has duplicate answers.", "La domanda ""$$$"" ha delle risposte duplicate.")
        DictIT.Add("Question ""$$$"" has less than 2 answers.", "La domanda ""$$$"" ha meno di 2 risposte.")
        DictIT.Add("Question ""$$$"" has more than ### answers.", "La domanda ""$$$"" ha più di ### risposte.")
        DictIT.Add("Question assessed in ### questionnaires.", "Domanda valutata in ### questionari.")
        DictIT.Add("Question number:", "Numero domanda:")
        DictIT.Add("Question:", "Domanda:")
        ' Text written as a LaTeX comment line (between % signs) into question sources; the $$$
        ' token receives the question identifier.
        DictIT.Add("% QuestionID (do not modify!): $$$ %", "% QuestionID (non modificare!): $$$ %")
        DictIT.Add("Questionnaire", "Questionario")
        DictIT.Add("Questionnaire ID:### (originally for $F$, $G$) was used by:", "Il questionario ID:### (originariamente per $F$, $G$) è stato usato da:")
        DictIT.Add("questionnaire of ""$$$""", "il test di ""$$$""")
        DictIT.Add("Questionnaires", "Questionari")
        DictIT.Add("Questionnaires correctly created: ###.", "Questionari correttamente creati: ###.")
        DictIT.Add("Questionnaires printed: ###.", "Questionari stampati: ###.")
        DictIT.Add("Questionnaires to be created:", "Questionari da creare:")
        DictIT.Add("Questions", "Domande")
        DictIT.Add("Questions added: ###.", "Domande aggiunte: ###.")
        DictIT.Add("Questions copied: ", "Domande copiate: ")
        DictIT.Add("Questions cut: ", "Domande tagliate: ")
        DictIT.Add("Questions for each questionnaire: ", "Domande per ciascun questionario: ")
        DictIT.Add("Questions in ""$$$"": ", "Domande in ""$$$"": ")
        DictIT.Add("Questions pasted: ###.", "Domande incollate: ###.")
        '
        DictIT.Add("_Records", "A_tti")
        DictIT.Add("Records of $$$", "Atti di $$$")
        DictIT.Add("Refresh cameras' list", "Aggiorna elenco delle videocamere")
        DictIT.Add("Registration", "Registrazione")
        DictIT.Add("Registered to ""$$$""...", "Registrato a ""$$$""...")
        DictIT.Add("Registered to:", "Registrato a:")
        DictIT.Add("Remote (existing) destination path:", "Percorso remoto di destinazione (deve esistere):")
        DictIT.Add("Remove", "Rimuovi")
        DictIT.Add("Remove column ""$$$""", "Rimuovi la colonna ""$$$""")
        DictIT.Add("Remove selected" & vbCrLf & "categories", "Rimuovi" & vbCrLf & "categorie" & vbCrLf & "selezionate")
        DictIT.Add("Remove selected column", "Rimuovi la colonna selezionata")
        DictIT.Add("Remove selected" & vbCrLf & "questions", "Rimuovi" & vbCrLf & "domande" & vbCrLf & "selezionate")
        DictIT.Add("Remove the column ""$$$"" from the averages' data?" & vbCrLf & "It will be possible to restore it by loading a CSV file or by saving a new assessment of the test, if available.", "Rimuovere la colonna ""$$$"" dai dati delle medie?" & vbCrLf & "Sarà possibile ripristinarla o caricando un file CSV o salvando una nuova valutazione del test, se disponibile.")
        DictIT.Add("Remove the selected categories from the test?", "Rimuovere le categorie selezionate dal test?")
        DictIT.Add("Remove the selected questions from the test?", "Rimuovere le domande selezionate dal test?")
        DictIT.Add("Rename selected category", "Rinomina categoria selezionata")
        DictIT.Add("Report", "Verbale")
        DictIT.Add("Restore it from a distribution of RALMEVAN v###!", "Ripristinarlo da una distribuzione di RALMEVAN v###!")
        DictIT.Add("Retrieving trial file...", "Recupero file di prova...")
        DictIT.Add("Right", "Giuste")
        DictIT.Add("Right answer", "Risposta giusta")
        '
        DictIT.Add("same quantity.", "stessa quantità.")
        DictIT.Add("Same questions for everyone", "Stesse domande per tutti")
        DictIT.Add("same.", "identica.")
        DictIT.Add("Save archive", "Salva archivio")
        DictIT.Add("Save the records of the selected students in this folder:", "Salvare gli atti degli studenti selezionati in questa cartella:")
        DictIT.Add("Save changes to archive and current test data before exiting RALMEVAN?", "Salvare le modifiche all'archivio e ai dati del test corrente prima di uscire da RALMEVAN?")
        DictIT.Add("Save changes to archive before exiting RALMEVAN?", "Salvare le modifiche all'archivio prima di uscire da RALMEVAN?")
        DictIT.Add("Save changes to archive before loading a new one?", "Salvare le modifiche all'archivio prima di caricarne uno nuovo?")
        DictIT.Add("Save changes to current test data?", "Salvare le modifiche ai dati del test corrente?")
        DictIT.Add("Save changes to current test data before changing course?", "Salvare le modifiche ai dati del test corrente prima di cambiare corso?")
        DictIT.Add("Save changes to current test data before exiting RALMEVAN?", "Salvare le modifiche ai dati del test corrente prima di uscire da RALMEVAN?")
        DictIT.Add("Save changes to current test data before loading a new one?", "Salvare le modifiche ai dati del test corrente prima di caricarne uno nuovo?")
        DictIT.Add("Save changes to current test data before creating the HTML file?", "Salvare le modifiche ai dati del test corrente prima di creare il file HTML?")
        DictIT.Add("Save records" & vbCrLf & "of selected" & vbCrLf & "students", "Salva atti" & vbCrLf & "degli studenti" & vbCrLf & "selezionati")
        DictIT.Add("Save source files", "Salva file sorgenti")
        DictIT.Add("Save" & vbCrLf & "test data", "Salva dati" & vbCrLf & "del test")
        DictIT.Add("_Search", "C_erca")
        DictIT.Add("Search category", "Cerca categoria")
        DictIT.Add("Search (items found: ###)", "Cerca (elementi trovati: ###)")
        DictIT.Add("Search next category", "Cerca categoria successiva")
        DictIT.Add("Search next question", "Cerca domanda successiva")
        DictIT.Add("Search question", "Cerca domanda")
        DictIT.Add("Search question in archive", "Cerca domanda nell'archivio")
        DictIT.Add("Search question in test contents", "Cerca domanda nei contenuti del test")
        DictIT.Add("Search" & vbCrLf & "question in" & vbCrLf & "questionnaires...", "Cerca" & vbCrLf & "domanda nei" & vbCrLf & "questionari...")
        DictIT.Add("Sel.: #", "Sel.: #")
        DictIT.Add("Selected questionnaire", "Questionario selezionato")
        DictIT.Add("Send donation", "Invia donazione")
        DictIT.Add("Send feedback, suggestions, bug-reports", "Invia commenti, suggerimenti, bug-report")
        DictIT.Add("Sending file ""$$$""...", "Invio del file ""$$$""...")
        DictIT.Add("Sending trial file...", "Invio file di prova...")
        DictIT.Add("Server $$$ online on port: ###.", "Server $$$ on-line sulla porta: ###.")
        DictIT.Add("Server disabled", "Server disattivo")
        DictIT.Add("Set beginning of school/academic year", "Imposta inizio anno scolastico/accademico")
        DictIT.Add("Set archive and test width ratio [###]...", "Imposta rapporto larghezza tra archivio e test [###]...")
        DictIT.Add("Set data source [$$$]", "Imposta origine dei dati [$$$]")
        DictIT.Add("Set new" & vbCrLf & "weight", "Imposta" & vbCrLf & "nuovo peso")
        DictIT.Add("Set numerical format of averages", "Imposta formato numerico delle medie")
        DictIT.Add("Set weight ### for ""$$$""", "Imposta il peso ### per ""$$$""")
        DictIT.Add("Shared questions:", "Domande condivise:")
        DictIT.Add("Shift+", "Maiusc+")
        DictIT.Add("Show", "Mostra")
        DictIT.Add("Show answers' sheets [$$$]", "Mostra fogli delle risposte [$$$]")
        DictIT.Add("Show averages" & vbCrLf & "as CSV file", "Mostra" & vbCrLf & "medie come" & vbCrLf & "file CSV")
        DictIT.Add("Show complete warnings' log", "Mostra il registro completo degli avvisi")
        DictIT.Add("Show duplicated questions [###]", "Mostra domande duplicate [###]")
        DictIT.Add("Show LaTeX compiler's output", "Mostra output del compilatore LaTeX")
        DictIT.Add("Show modified questions [###]", "Mostra domande modificate [###]")
        DictIT.Add("Show new questions [###]", "Mostra domande nuove [###]")
        DictIT.Add("Show preview of" & vbCrLf & "questionnaire", "Mostra" & vbCrLf & "anteprima del" & vbCrLf & "questionario")
        DictIT.Add("Show preview of questionnaire with compensation", "Mostra anteprima del questionario con compensazione")
        DictIT.Add("Show questionnaire", "Mostra questionario")
        DictIT.Add("Show" & vbCrLf & "questions", "Mostra" & vbCrLf & "domande")
        DictIT.Add("Show" & vbCrLf & "report", "Mostra" & vbCrLf & "verbale")
        DictIT.Add("Show statistical indexes", "Mostra indici statistici")
        DictIT.Add("Show user's manual", "Mostra il manuale dell'utente")
        DictIT.Add("Show whole" & vbCrLf & "subtree", "Mostra intero" & vbCrLf & "sottoalbero")
        DictIT.Add("Show" & vbCrLf & "wrapper", "Mostra" & vbCrLf & "fascetta")
        DictIT.Add("Signature:", "Firma:")
        DictIT.Add("Sorry, registration data are not valid.", "I dati di registrazione non sono validi.")
        DictIT.Add("Sorry, the archive of this demo version of RALMEVAN may contain a maximum of ### questions: please, consider making a donation or actively contributing in the development of RALMEVAN if you are interested in the unrestricted version.", "L'archivio di questa versione dimostrativa di RALMEVAN può contenere al massimo ### domande: si invita a fare una donazione o a contribuire attivamente allo sviluppo di RALMEVAN per ottenere la versione priva di restrizioni.")
        DictIT.Add("Sorry, the questionnaires of this demo version of RALMEVAN may contain a maximum of ### different questions: please, consider making a donation or actively contributing in the development of RALMEVAN if you are interested in the unrestricted version.", "I questionari di questa versione dimostrativa di RALMEVAN possono contenere al massimo ### domande distinte: si invita a fare una donazione o a contribuire attivamente allo sviluppo di RALMEVAN per ottenere la versione priva di restrizioni.")
        DictIT.Add("Sorry, this demo version of RALMEVAN may create only one test [1.01]: please, consider making a donation or actively contributing in the development of RALMEVAN if you are interested in the unrestricted version.", "Questa versione dimostrativa di RALMEVAN può creare solo un test [1.01]: si invita a fare una donazione o a contribuire attivamente allo sviluppo di RALMEVAN per ottenere la versione priva di restrizioni.")
        DictIT.Add("Special thanks to:", "Ringraziamenti speciali a:")
        DictIT.Add("Standard deviation", "Deviazione standard")
        DictIT.Add("Start _server", "Avvia il _server")
        DictIT.Add("Start TCP server automatically", "Avvia il server TCP automaticamente")
        DictIT.Add("Starting ""$$$"".", "Avvio di ""$$$"".")
        DictIT.Add("Stop" & vbCrLf & "camera", "Ferma" & vbCrLf & "videocamera")
        DictIT.Add("Stretch histogram", "Stiramento istogramma")
        DictIT.Add("Subject:", "Materia:")
        ' Suffix added to exported file names, so exported subtree files are named in the current
        ' language.
        DictIT.Add(" [Subtree].xml", " [Sottoalbero].xml")
        DictIT.Add("Suggest equivalent dispensation", "Suggerisci dispensazione equivalente")
        DictIT.Add("""Sumatra PDF"" not found." & vbCrLf & "Please, download the Portable version from www.sumatrapdfreader.org and unzip its contents into the Assets folder of RALMEVAN ($$$). Then reopen this window.", """Sumatra PDF"" non trovato." & vbCrLf & "Scaricare la versione Portable da www.sumatrapdfreader.org e scompattare il suo contenuto nella cartella delle Risorse di RALMEVAN ($$$). Poi riaprire questa finestra.")
        DictIT.Add("Swap names", "Inverti nomi")
        '
        DictIT.Add("TCP server settings", "Impostazioni server TCP")
        DictIT.Add("Term:", "Periodo:")
        DictIT.Add("_Test", "_Test")
        DictIT.Add("Test ""$$$"" will be definitively deleted." & vbCrLf & "Are you really really sure?", "Il test ""$$$"" verrà eliminato definitivamente." & vbCrLf & "Procedere comunque?")
        DictIT.Add("(test cancelled)", "(test annullato)")
        DictIT.Add("Test #.## converted to new format: check compensations in students' list.", "Test #.## convertito al nuovo formato: controllare le compensazioni nell'elenco degli studenti.")
        DictIT.Add("Test term and number", "Periodo e numero del test")
        DictIT.Add("The subtree ""$$$"" will be definitively deleted." & vbCrLf & "Are you really really sure?", "Il sottoalbero ""$$$"" verrà eliminato definitivamente." & vbCrLf & "Procedere comunque?")
        DictIT.Add("[questionnaire not assessed]", "[questionario non valutato]")
        DictIT.Add("Test #.## already exists. Overwrite it?", "Il test #.## esiste già. Sovrascriverlo?")
        DictIT.Add("Thanks!", "Grazie!")
        DictIT.Add("the average of the marks", "la media dei voti")
        DictIT.Add("The file ""$$$"" contains an instance of the metacommand ""BeginTestDetails"" not followed by ""EndTestDetails"".", "Il file ""$$$"" contiene un'istanza del metacomando ""BeginTestDetails"" non seguita da ""EndTestDetails"".")
        DictIT.Add("The file ""$$$"" contains an instance of the metacommand ""EndTestDetails"" not preceded by ""BeginTestDetails"".", "Il file ""$$$"" contiene un'istanza del metacomando ""EndTestDetails"" non preceduta da ""BeginTestDetails"".")
        DictIT.Add("The file ""$$$"" contains nested instances of the metacommand ""BeginTestDetails"".", "Il file ""$$$"" contiene istanze annidate del metacomando ""BeginTestDetails"".")
        DictIT.Add("the maximum mark", "il voto massimo")
        DictIT.Add("The maximum number of questionnaires that may be created is ###.", "Il numero massimo di questionari che può essere creato è ###.")
        DictIT.Add("the minimum mark", "il voto minimo")
        DictIT.Add("The number of decimal digits for the averages must be between 0 and 9.", "Il numero di cifre decimali per le medie deve essere compreso tra 0 e 9.")
        DictIT.Add("The questions in the archive have no level set.", "Nelle domande in archivio non è stato impostato il livello.")
        DictIT.Add("The report has already been created. Do you want to overwrite it?", "Il verbale è già stato creato. Si desidera sovrascriverlo?")
        DictIT.Add("% The right answer must be the first one of the list. %", "% La risposta giusta deve essere la prima dell'elenco. %")
        DictIT.Add("The same question already exists with the same identifier of the selected one.", "La stessa domanda già esiste con lo stesso identificatore di quella selezionata.")
        DictIT.Add("The selected question does not exist in current archive.", "La domanda selezionata non esiste nell'archivio corrente.")
        DictIT.Add("The TCP server is already running: restart RALMEVAN to restart it.", "Il server TCP è già in funzione: riavviare RALMEVAN per riavviarlo.")
        DictIT.Add("The trial file was sent to ""$$$"" and later" & vbCrLf & "    it was retrieved, obtaining a different file.", "Il file di prova è stato inviato a ""$$$"" e" & vbCrLf & "    successivamente recuperato, ottenendo un file differente dall'originale.")
        DictIT.Add("The wrapper has already been created. Do you want to overwrite it?", "La fascetta è già stata creata. Si desidera sovrascriverla?")
        DictIT.Add("There are no averages to show.", "Non ci sono medie da mostrare.")
        DictIT.Add("These categories are unused and will be eliminated:", "Queste categorie sono inutilizzate e saranno eliminate:")
        DictIT.Add("This action will empty the list of categories of the current test. Do you want to continue?", "Questa azione svuoterà l'elenco delle categorie del test corrente. Si desidera continuare?")
        DictIT.Add("time-out.", "time-out.")
        DictIT.Add("Title:", "Titolo:")
        DictIT.Add("Too many columns: please, increase column span.", "Troppe colonne: incrementarne l'intervallo.")
        DictIT.Add("Total", "Totale")
        DictIT.Add("Total number of questions for each questionnaire:", "Numero totale delle domande per ciascun questionario:")
        DictIT.Add("Trash local raw scans of answers' sheets", "Cestina scansioni locali grezze dei fogli delle risposte")
        '
        DictIT.Add("Unacceptable weight value.", "Valore del peso non accettabile.")
        DictIT.Add("Up to ###", "Fino a ###")
        DictIT.Add("Use colours", "Usa colori")
        DictIT.Add("Use students' names", "Usa nomi degli studenti")
        DictIT.Add("Use terms'" & vbCrLf & "averages", "Usa medie" & vbCrLf & "dei periodi")
        DictIT.Add("Use terms' averages only", "Usa solo medie dei periodi")
        DictIT.Add("Used", "Usate")
        DictIT.Add("Used by", "Usato da")
        DictIT.Add("_User manual", "_Manuale utente")
        DictIT.Add("Username:", "Nome utente:")
        '
        DictIT.Add("_Verify connection", "_Verifica connessione")
        DictIT.Add("Verifying FTP connection." & vbCrLf & "Creating trial file...", "Verifica della connessione FTP." & vbCrLf & "Creazione file di prova...")
        DictIT.Add("Version ??? for Windows operating systems", "Versione ??? per sistemi operativi Windows")
        '
        DictIT.Add("W.", "R.")
        DictIT.Add("Warning: the connection is not encrypted, use only in trusted local networks.", "Attenzione: la connessione non è cifrata, usare solo in reti locali affidabili.")
        DictIT.Add("Warning: data from Android device contains answers for questionnaires that have been already assessed. Do you want to overwrite preexisting answers with the new ones?", "Attenzione: i dati provenienti dal dispositivo Android contengono risposte per questionari che sono già stati valutati. Sovrascrivere le risposte preesistenti con quelle nuove?")
        DictIT.Add("Warning: each question must contain one right answer and at least one wrong answer.", "Attenzione: ogni domanda deve contenere una risposta esatta e almeno una risposta sbagliata.")
        DictIT.Add("Warning: column ""$$$"" already exists: its marks will be" & vbCrLf & "overwritten. To restore current marks reload a CSV file" & vbCrLf & "or save a new assessment of the test, if available.", "Attenzione: la colonna ""$$$"" esiste già: i suoi voti" & vbCrLf & "verranno sovrascritti. Per ripristinare i voti attuali" & vbCrLf & "ricaricare un file CSV o salvare una nuova valutazione" & vbCrLf & "del test, se disponibile.")
        DictIT.Add("Weight:", "Peso:")
        DictIT.Add("Where to search:", "Dove cercare:")
        DictIT.Add("with compensation:", "con compensazione:")
        DictIT.Add("Whole text", "Testo intero")
        DictIT.Add("Working folders and files", "Cartelle e files di lavoro")
        DictIT.Add("Wrapper", "Fascetta")
        DictIT.Add("Wrong answers", "Risposte errate")
        DictIT.Add("WWW homepage", "WWW homepage")
        '
        DictIT.Add("XML files (*.xml)|*.xml|All files (*.*)|*.*", "File XML (*.xml)|*.xml|Tutti i file (*.*)|*.*")
        '
        DictIT.Add("Year:", "Anno:")
        '
    End Sub
    '
    Public Function DKey(ByVal DValue As String, ByVal Language As Integer) As String
        '
        If Language < 0 Or Language >= Languages Then Language = L
        ' A null or empty value always yields an empty string, as does a value with no match.
        If String.IsNullOrEmpty(DValue) = False Then
            Select Case Language
                Case en      'EN
                    ' For English the value is already a key, so it is accepted only if DictIT
                    ' contains it.
                    If DictIT.ContainsKey(key:=DValue) Then Return DValue
                Case it      'IT
                    ' Reverse lookup by linear scan of every entry. When several keys share the
                    ' same Italian text, the first one in enumeration order is returned.
                    For Each Z As KeyValuePair(Of String, String) In DictIT
                        If Z.Value = DValue Then Return Z.Key       'IT --> EN
                    Next
            End Select
        End If
        ' An empty result tells the caller that no English key corresponds to the value.
        Return ""
        '
    End Function
    '
    Public Function Decrypt(ByVal EncryptedString As String, Optional ByVal Password As String = "") As String
        '
        Dim key(23) As Byte
        Dim iv(7) As Byte
        ' The same password always produces the same key and IV, which is what lets Decrypt
        ' reverse Encrypt.
        InitialiseTDES(Password, key, iv)
        ' Invalid Base64 throws here, before the Try block, so that error reaches the caller; only
        ' failures during decryption return an empty string.
        Dim EncryptedBytes() As Byte = Convert.FromBase64String(EncryptedString)
        Dim TDES As New TripleDESCryptoServiceProvider
        Dim Decryptor As ICryptoTransform = TDES.CreateDecryptor(key, iv)
        Dim ms As New MemoryStream
        TDES.Dispose()
        Try
            ' A write-mode CryptoStream pushes the decrypted bytes into the memory stream as the
            ' ciphertext is written.
            Using cs As New CryptoStream(ms, Decryptor, CryptoStreamMode.Write)
                cs.Write(EncryptedBytes, 0, EncryptedBytes.Length)
                ' FlushFinalBlock strips the padding. A wrong password usually makes the padding
                ' invalid, which throws CryptographicException and ends in the empty-string
                ' return.
                cs.FlushFinalBlock()
                ms.Position = 0
                ' The length is read and the bytes copied before cs.Close, because closing the
                ' CryptoStream also closes the underlying MemoryStream.
                Dim PlainBytes(CInt(ms.Length) - 1) As Byte
                ms.Read(PlainBytes, 0, CInt(ms.Length))
                cs.Close()
                Return New UTF8Encoding().GetString(PlainBytes)
            End Using
        Catch ex As Exception
            ' Callers cannot tell a decryption failure apart from an encrypted empty string, since
            ' both give "".
            Return ""
        End Try
        '
    End Function
    '
    Public Function Encrypt(ByVal PlainText As String, Optional ByVal Password As String = "") As String
        '
        Dim key(23) As Byte
        Dim iv(7) As Byte
        ' Derives the same key and IV that Decrypt derives from an equal password.
        InitialiseTDES(Password, key, iv)
        ' UTF-8 bytes match the UTF8Encoding that Decrypt uses to rebuild the string.
        Dim PlainBytes() As Byte = New UTF8Encoding().GetBytes(PlainText)
        Dim TDES As New TripleDESCryptoServiceProvider
        Dim Encryptor As ICryptoTransform = TDES.CreateEncryptor(key, iv)
        Dim ms As New MemoryStream
        Dim cs As New CryptoStream(ms, Encryptor, CryptoStreamMode.Write)
        TDES.Dispose()
        cs.Write(PlainBytes, 0, PlainBytes.Length)
        ' FlushFinalBlock adds the padding, so the ciphertext length is the next multiple of 8
        ' bytes. For example, 5 plaintext bytes give 8 ciphertext bytes and 12 Base64 characters.
        cs.FlushFinalBlock()
        ms.Position = 0
        ' The buffer is sized from ms.Length after padding; the copy happens before Close, which
        ' would also close ms.
        Dim EncryptedBytes(CInt(ms.Length) - 1) As Byte
        ms.Read(EncryptedBytes, 0, CInt(ms.Length))
        cs.Close()
        cs.Dispose()
        ' Base64 lets the binary ciphertext be stored in text settings and passed back to Decrypt
        ' unchanged.
        Return Convert.ToBase64String(EncryptedBytes)
        '
    End Function
    '
    Public Function GetComputerID() As String
        '
        If VersionStringToInteger(My.Application.Version) < 3000000 Then Return D("N/A", -1)
        ' WMI query for motherboard instances; their SerialNumber values are combined with the
        ' processor IDs collected next.
        Dim BaseBoards As ManagementObjectCollection = New ManagementClass("Win32_BaseBoard").GetInstances()
        Dim ID As String = ""
        Dim i As Integer
        Dim IDBytes(7) As Byte
        Dim Serials As New List(Of String)
        Dim Processors As ManagementObjectCollection = New ManagementClass("Win32_Processor").GetInstances()
        For Each Processor As ManagementObject In Processors
            ' Each serial is trimmed, left-padded with zeros and cut to its last 16 characters,
            ' then upper-cased. For example, "abc" becomes "0000000000000ABC" and a 20-character
            ' serial keeps only its final 16 characters.
            If String.IsNullOrEmpty(Trim(Processor("ProcessorID").ToString)) = False Then
                Serials.Add(Right(StrDup(QIDLength, "0") & Trim(Processor("ProcessorID").ToString), QIDLength).ToUpperInvariant)
            End If
        Next
        ' Blank motherboard serials are skipped just like blank processor IDs, so a machine
        ' reporting none of either ends with an "N/A" ID.
        For Each BaseBoard As ManagementObject In BaseBoards
            If String.IsNullOrEmpty(Trim(BaseBoard("SerialNumber").ToString)) = False Then
                Serials.Add(Right(StrDup(QIDLength, "0") & Trim(BaseBoard("SerialNumber").ToString), QIDLength).ToUpperInvariant)
            End If
        Next
        ' Builds 8 bytes, one for each pair of characters, by XOR-ing that pair across every
        ' collected serial; the order of the serials does not change the result.
        If Serials.Count > 0 Then
            For i = 0 To 7
                IDBytes(i) = 0
                For Each S As String In Serials
                    ' When both characters of the pair are hexadecimal digits the pair is parsed
                    ' as one byte; otherwise the two character codes are XOR-ed in separately.
                    If InStr("0123456789ABCDEF", Mid(S, 2 * i + 1, 1)) > 0 And InStr("0123456789ABCDEF", Mid(S, 2 * i + 2, 1)) > 0 Then
                        ' For example, the pairs "AB" and "12" from two serials combine to &HAB
                        ' Xor &H12 = &HB9.
                        IDBytes(i) = IDBytes(i) Xor Convert.ToByte(Mid(S, 2 * i + 1, 2), 16)
                    Else
                        ' Non-hex characters such as "G" still contribute their character codes,
                        ' so alphanumeric serials still vary the ID.
                        IDBytes(i) = IDBytes(i) Xor CByte(AscW(Mid(S, 2 * i + 1, 1))) Xor CByte(AscW(Mid(S, 2 * i + 2, 1)))
                    End If
                Next
                ' Each byte becomes two upper-case hexadecimal digits, so a non-empty ID is always
                ' 16 characters long.
                ID += Right("00" & Hex(IDBytes(i)), 2)
            Next
        End If
        ' The ID stays empty only when no serial was collected.
        If String.IsNullOrEmpty(ID) Then
            Return D("N/A", -1)
        Else
            Return ID
        End If
        '
    End Function
    '
    Public Sub InitialiseTDES(ByVal Password As String, ByRef key() As Byte, ByRef iv() As Byte)
        '
        key = New Byte() {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24}        'placeholder key
        iv = New Byte() {1, 2, 3, 4, 5, 6, 7, 8}                                                                       'placeholder IV
        ' An empty password leaves the fixed starting key and IV unchanged.
        If String.IsNullOrEmpty(Password) = False Then
            Dim i As Integer
            ' Doubling five times multiplies the length by 32. Any non-empty password therefore
            ' reaches at least 32 characters; for example, "abc" grows to 96 characters.
            If Len(Password) < 31 Then
                For i = 1 To 5
                    Password += Password
                Next
            End If
            ' The password is then cut to exactly 31 characters, all of which are consumed by the
            ' loops below.
            If Len(Password) > 31 Then Password = Left(Password, 31)
            For i = 1 To 31
                ' key(0) becomes the sum of the 31 character codes modulo 256, so it depends on
                ' the whole password.
                key(0) = CByte((key(0) + AscW(Mid(Password, i, 1))) And 255)
            Next
            ' Characters 1 to 23 are XOR-ed into key(1) to key(23). key(0) is not touched here, so
            ' character n affects key byte n.
            For i = 1 To 23
                key(i) = key(i) Xor CByte(AscW(Mid(Password, i, 1)) And 255)
            Next
            ' Characters 24 to 31 are XOR-ed into the 8 IV bytes.
            For i = 24 To 31
                iv(i - 24) = iv(i - 24) Xor CByte(AscW(Mid(Password, i, 1)) And 255)
            Next
        End If
        '
    End Sub
    '
    Public Sub ESCVserver()
        '
        Dim Response As String
        Dim i As Integer
        Dim Command As String
        Dim Argument As String
        Dim TCPListener As TcpListener = Nothing
        ' After each connection the server listens again, in a loop.
        Do
            ' Runs forever: each pass creates a listener, serves exactly one client, stops the
            ' listener and starts again. The method never returns and blocks the thread that calls
            ' it.
            Try
                ' The address and port are read from Options on every pass, so changed settings
                ' take effect on the next connection.
                TCPListener = New TcpListener(IPAddress.Parse(Options.TCPIPAddress), Options.TCPPort)
                TCPListener.Start()
                ' The buffer holds 1025 bytes, and each Read is treated as a complete command; a
                ' longer command would be split across reads and handled as separate fragments.
                Dim Bytes(1024) As Byte
                Dim Data As String = Nothing
                ' Blocks until a client connects; only one client is served at a time.
                Dim TCPClient As TcpClient = TCPListener.AcceptTcpClient()
                Dim NetworkStream As NetworkStream = TCPClient.GetStream()
                Dim HomePath As String
                ' Connected reflects the socket state after the last operation. The Disconnect
                ' calls below make it false so this loop ends after a reply.
                While TCPClient.Connected
                    Data = Nothing
                    ' Read blocks until data arrives; a return value of 0 means the client closed
                    ' the connection, which ends the inner loop.
                    i = NetworkStream.Read(Bytes, 0, Bytes.Length)
                    While i <> 0
                        ' Each read is decoded as UTF-8 on its own, with no framing or line
                        ' buffering.
                        Data = Encoding.UTF8.GetString(Bytes, 0, i)
                        ' The served root is recomputed from Options for every command, so a
                        ' course folder change applies immediately.
                        HomePath = GetHTMLindexPath()
                        ' A bare line break is ignored, and no command is handled at all unless
                        ' the root folder exists.
                        If Data <> vbCrLf And HomePath <> "" AndAlso Directory.Exists(HomePath) = True Then
                            SaveText(My.Application.HomePath & "ESCVserver.log", FormatStatusMessage("Command received: """ & Data & """.", False, True), "", True)
                            Argument = ""
                            Command = ""
                            ' Splits on the first space: with no space the whole text is the
                            ' lower-cased command and the argument stays empty.
                            Dim SpacePos As Integer = InStr(Data, " ")
                            If SpacePos = 0 Then Command = Data.ToLowerInvariant
                            ' A leading space (position 1) leaves the command empty, so nothing is
                            ' answered and the server waits for the next read.
                            If SpacePos > 1 Then
                                Command = Left(Data, SpacePos - 1).ToLowerInvariant
                                Argument = Mid(Data, SpacePos + 1)
                            End If
                            If Command <> "" Then
                                Response = ""
                                Select Case Command
                                    Case "getaverages"
                                        ' The path is checked with IsInsideFolder before it is
                                        ' read, which keeps the argument from naming a file
                                        ' outside the served root.
                                        If Argument <> "" AndAlso IsInsideFolder(HomePath, HomePath & "\" & Argument & "\Averages.html") AndAlso File.Exists(HomePath & "\" & Argument & "\Averages.html") Then Response = File.OpenText(HomePath & "\" & Argument & "\Averages.html").ReadToEnd
                                        If Response = "" Then Response = "Error: no Averages.html in """ & Argument & """."
                                    Case "getimage"
                                        ' The extension test is case-sensitive, so ".PNG" or
                                        ' ".JPG" is rejected with the error below.
                                        If Argument.EndsWith(".png") Or Argument.EndsWith(".jpg") Or Argument.EndsWith(".jpeg") Then
                                            If IsInsideFolder(HomePath, HomePath & "\" & Argument) AndAlso File.Exists(HomePath & "\" & Argument) Then
                                                Dim ImageBytes() As Byte = File.ReadAllBytes(HomePath & "\" & Argument)
                                                ' Image bytes are sent raw with no line terminator;
                                                ' the disconnect that follows tells the client where
                                                ' the data ends.
                                                NetworkStream.Write(ImageBytes, 0, ImageBytes.Length)
                                                SaveText(My.Application.HomePath & "ESCVserver.log", FormatStatusMessage("Bytes sent: " & ImageBytes.Length.ToString & ".", False, True), "", True)
                                                ' Closing the connection after the data ends the
                                                ' exchange: one command per connection.
                                                TCPClient.Client.Disconnect(False)
                                                Exit While
                                            Else
                                                Response = "Error: file """ & Argument & """ not found."
                                            End If
                                        Else
                                            Response = "Error: """ & Argument & """ is not an image managed by RALMEVAN."
                                        End If
                                    Case "gettestdata"
                                        ' Returns the JSON text unchanged; an unreadable or
                                        ' missing file leaves Response empty, so the error line
                                        ' below is sent.
                                        If Argument <> "" AndAlso IsInsideFolder(HomePath, HomePath & "\" & Argument & "\TestData.json") AndAlso File.Exists(HomePath & "\" & Argument & "\TestData.json") Then Response = File.OpenText(HomePath & "\" & Argument & "\TestData.json").ReadToEnd
                                        If Response = "" Then Response = "Error: no TestData.json in """ & Argument & """."
                                    Case "gettesttitle"
                                        If Argument <> "" AndAlso IsInsideFolder(HomePath, HomePath & "\" & Argument & "\TestData.xml") AndAlso File.Exists(HomePath & "\" & Argument & "\TestData.xml") Then
                                            Dim TestFileName As String = HomePath & "\" & Argument & "\TestData.xml"
                                            Dim LoadResult As String = "OK"
                                            ' LoadAndConvertTestData upgrades an older format in
                                            ' memory only; the file on disk is not rewritten, and
                                            ' its Result message is ignored here.
                                            Dim TD As TestData = LoadAndConvertTestData(TestFileName, LoadResult)
                                            If Not IsNothing(TD) Then Response = TD.Title
                                        End If
                                        If Response = "" Then Response = "Error: no TestData.xml in """ & Argument & """."
                                    Case "info"
                                        ' Reports the configured address and port instead of the
                                        ' actual endpoint.
                                        Response = "ESCVserver@" & Options.TCPIPAddress & ":" & Options.TCPPort.ToString
                                    Case "ls"
                                        If Argument = "" Then
                                            ' A course is any direct subfolder containing a CSV
                                            ' file with the folder's own name. For example, "Math"
                                            ' qualifies if "Math\Math.csv" exists. Names are
                                            ' joined with "|".
                                            For Each C As String In Directory.EnumerateDirectories(HomePath)
                                                Dim j As Integer = InStrRev(C, "\")
                                                If j > 0 Then
                                                    ' j is the position of the last backslash, so Mid(C,
                                                    ' j + 1) is the bare folder name.
                                                    If File.Exists(C & "\" & Mid(C, j + 1) & ".csv") Then
                                                        If Response <> "" Then Response += "|"
                                                        Response += Mid(C, j + 1)
                                                    End If
                                                End If
                                            Next C
                                            If Response = "" Then Response = "Error: no courses available."
                                        Else
                                            Dim P As String = HomePath & "\" & Argument
                                            ' With no backslash the argument names a course and
                                            ' its test folders are listed; with a backslash it
                                            ' names a test folder and its answer-sheet images are
                                            ' listed.
                                            If InStr(Argument, "\") = 0 Then
                                                If IsInsideFolder(HomePath, P) AndAlso Directory.Exists(P) Then
                                                    ' Each ? wildcard matches one character, so the
                                                    ' pattern matches folders like "ESCVtest 1.01".
                                                    For Each T As String In Directory.EnumerateDirectories(P, "ESCVtest ?.??")
                                                        If Response <> "" Then Response += "|"
                                                        ' Keeps the last 13 characters: the 9-character
                                                        ' "ESCVtest " prefix plus a 4-character test number
                                                        ' such as "1.01".
                                                        Response += Microsoft.VisualBasic.Right(T, 13)
                                                    Next T
                                                End If
                                            Else
                                                If IsInsideFolder(HomePath, P) AndAlso Directory.Exists(P) Then
                                                    ' Lists per-questionnaire scans named like
                                                    ' "ID001.png"; taking the last 9 characters leaves
                                                    ' just the file name.
                                                    For Each G As String In Directory.EnumerateFiles(P, "ID???.png")
                                                        If Response <> "" Then Response += "|"
                                                        Response += Microsoft.VisualBasic.Right(G, 9)
                                                    Next G
                                                    For Each G As String In Directory.EnumerateFiles(P, "ID???.jpg")
                                                        If Response <> "" Then Response += "|"
                                                        Response += Microsoft.VisualBasic.Right(G, 9)
                                                    Next G
                                                    For Each G As String In Directory.EnumerateFiles(P, "ID???.jpeg")
                                                        If Response <> "" Then Response += "|"
                                                        ' ".jpeg" is one character longer, so 10 characters
                                                        ' are kept to return the whole file name.
                                                        Response += Microsoft.VisualBasic.Right(G, 10)
                                                    Next G
                                                End If
                                            End If
                                            If Response = "" Then Response = "Error: no data in """ & Argument & """."
                                        End If
                                    Case Else
                                        Response = "Error: unknown command."
                                End Select
                                ' Any non-empty response gets a trailing CRLF, is sent once, and
                                ' then the connection is closed.
                                If Response <> "" Then
                                    Dim ResponseToBeSent As Byte() = System.Text.Encoding.UTF8.GetBytes(Response & vbCrLf)
                                    NetworkStream.Write(ResponseToBeSent, 0, ResponseToBeSent.Length)
                                    SaveText(My.Application.HomePath & "ESCVserver.log", FormatStatusMessage("Bytes sent: " & ResponseToBeSent.Length.ToString & ".", False, True), "", True)
                                    ' Disconnect(False) means this socket cannot be reused; the
                                    ' outer loop builds a new listener for the next client.
                                    TCPClient.Client.Disconnect(False)
                                    Exit While
                                End If
                            End If
                        End If
                        ' Reached only when a command produced no response (bare line break,
                        ' missing root or empty command), so the server reads again from the same
                        ' client.
                        i = NetworkStream.Read(Bytes, 0, Bytes.Length)
                    End While
                End While
                ' Closes the client after the client loop ends, whether the server or the client
                ' closed the connection.
                TCPClient.Close()
            Catch ex As SocketException
                ' Socket and I/O errors are logged and the loop continues with a fresh listener;
                ' other exception types are not caught here.
                SaveText(My.Application.HomePath & "ESCVserver.log", FormatStatusMessage("SocketException: " & ex.ToString, True, True), "", True)
            Catch ex As IOException
                SaveText(My.Application.HomePath & "ESCVserver.log", FormatStatusMessage("IOException: " & ex.ToString, True, True), "", True)
            Finally
                ' Stopping the listener on every pass frees the port before the next pass binds it
                ' again.
                TCPListener.Stop()
            End Try
        Loop
    End Sub
    '
    Private Function IsInsideFolder(ByVal BasePath As String, ByVal FullPath As String) As Boolean
        '
        Try
            ' GetFullPath resolves "." and ".." segments. Adding a trailing separator keeps
            ' "C:\ab" from being treated as inside "C:\a".
            Dim B As String = Path.GetFullPath(BasePath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            ' The same separator is added to the candidate path, so the base folder itself counts
            ' as inside.
            Dim F As String = Path.GetFullPath(FullPath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            ' The comparison ignores case, which matches Windows path semantics. For example, base
            ' "C:\Courses" and path "C:\Courses\..\x" resolve to "C:\x\" and return False.
            Return F.StartsWith(B, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Paths that cannot be resolved, such as those with invalid characters, count as
            ' outside.
            Return False
        End Try
        '
    End Function
    '
    Public Function FTPdel(ByVal FileName As String, Optional ByVal Login As NetworkCredential = Nothing) As String
        '
        Try
            Dim FTPreq As System.Net.FtpWebRequest = System.Net.WebRequest.Create(FileName)
            ' An explicit credential wins; otherwise the username and password stored in Options
            ' are used.
            FTPreq.Credentials = If(Login, New System.Net.NetworkCredential(Options.FTPUsername, Options.FTPPassword))
            FTPreq.Method = System.Net.WebRequestMethods.Ftp.DeleteFile
            FTPreq.Timeout = NetTimeout
            ' GetResponse runs the command and throws a WebException when the server reports an
            ' error, so reaching the next line means the delete succeeded.
            Dim FTPresp As FtpWebResponse = FTPreq.GetResponse
            ' Callers compare the result with "OK"; any other value is an exception message.
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        End Try
        '
    End Function
    '
    Public Function FTPget(ByVal FileName As String, ByVal Binary As Boolean, Optional ByVal Login As NetworkCredential = Nothing) As String()
        '
        Dim content As String = ""
        ' Returns a two-element array: the status ("OK" or an exception message) and the
        ' downloaded text.
        Try
            Dim FTPreq As System.Net.FtpWebRequest = System.Net.WebRequest.Create(FileName)
            FTPreq.Credentials = If(Login, New System.Net.NetworkCredential(Options.FTPUsername, Options.FTPPassword))
            ' UseBinary only chooses the FTP transfer type; the content is still read below as
            ' text.
            FTPreq.UseBinary = Binary
            FTPreq.Method = System.Net.WebRequestMethods.Ftp.DownloadFile
            FTPreq.Timeout = NetTimeout
            Using r As FtpWebResponse = FTPreq.GetResponse
                Using s As IO.Stream = r.GetResponseStream
                    Using reader As New IO.StreamReader(s)
                        ' StreamReader decodes the stream as text (UTF-8 unless a byte-order mark
                        ' says otherwise), so binary files do not come back byte for byte.
                        content = reader.ReadToEnd
                    End Using
                End Using
            End Using
            Return {"OK", content}
        Catch ex As Exception
            ' On failure the second element holds whatever was read before the exception, which is
            ' usually "".
            Return {ex.Message, content}
        End Try
        '
    End Function
    '
    Public Function FTPmkdir(ByVal DirName As String) As String
        '
        Dim t As String = DirName
        ' A trailing slash is removed so the URI names the directory to create rather than a path
        ' ending in a separator.
        If t.EndsWith("/") Then t = Left(t, Len(t) - 1)
        Try
            Dim FTPreq As System.Net.FtpWebRequest = System.Net.WebRequest.Create(t)
            ' Unlike the other FTP helpers, this one always uses the credentials stored in
            ' Options.
            FTPreq.Credentials = New System.Net.NetworkCredential(Options.FTPUsername, Options.FTPPassword)
            FTPreq.Method = System.Net.WebRequestMethods.Ftp.MakeDirectory
            FTPreq.Timeout = NetTimeout
            Dim FTPresp As FtpWebResponse = FTPreq.GetResponse
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        End Try
        '
    End Function
    '
    Public Function FTPput(ByVal FileName As String, ByVal Destination As String, ByVal Binary As Boolean, Optional ByVal Login As NetworkCredential = Nothing) As String
        '
        Try
            Dim FTPreq As System.Net.FtpWebRequest = System.Net.WebRequest.Create(Destination)
            FTPreq.Credentials = If(Login, New System.Net.NetworkCredential(Options.FTPUsername, Options.FTPPassword))
            FTPreq.Method = System.Net.WebRequestMethods.Ftp.UploadFile
            FTPreq.Timeout = NetTimeout
            FTPreq.UseBinary = Binary
            ' The whole local file is loaded into memory before the upload starts; a missing file
            ' ends in the Catch and returns its message.
            Dim fileBytes As Byte() = File.ReadAllBytes(FileName)
            ' Writing to the request stream performs the upload; disposing the stream completes
            ' the transfer.
            Using rs As IO.Stream = FTPreq.GetRequestStream
                rs.Write(fileBytes, 0, fileBytes.Length)
            End Using
            ' "OK" is returned without reading a server response.
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        End Try
        '
    End Function
    '
    Public Function GetHTMLindexPath() As String
        '
        Dim p As Integer
        Dim t As String
        t = Options.PathCourse
        ' Trimming a trailing backslash makes InStrRev find the separator before the course folder
        ' name instead of the last character.
        If t.EndsWith("\") Then t = Left(t, Len(t) - 1)
        ' Keeps the parent of the course folder with its trailing backslash. For example,
        ' "C:\Data\Course1\" becomes "C:\Data\".
        p = InStrRev(t, "\")
        If p > 0 Then
            t = Left(t, p)
        Else
            ' A path with no backslash falls back to the application's home path.
            t = My.Application.HomePath
        End If
        Return t
        '
    End Function
    '
    Public Function ActualFamilyName(ByVal qID As Integer, ByRef T As TestData, ByVal RightArrow As String) As String
        '
        'cognome del destinatario
        Dim i As Integer
        Dim a As String
        a = ""
        ' Finds the entry for qID inside T.Contents; the index is used without checking for -1.
        i = IndexOfQuestionnaireContent(qID, T)
        ' A positive UseAsID redirects the lookup to another questionnaire; the result then starts
        ' with the RightArrow marker so the redirection is visible.
        If T.Contents(i).UseAsID > 0 Then            'scopiazzamento
            a = RightArrow      'freccia verso destra
            i = IndexOfQuestionnaireContent(T.Contents(i).UseAsID, T)
        End If
        ' Names appear only when the test uses names and the resolved entry has a student with a
        ' non-empty family name.
        If T.UseNames = True And i >= 0 AndAlso IsNothing(T.Contents(i).Student) = False AndAlso T.Contents(i).Student.FamilyName <> "" Then
            Return a & T.Contents(i).Student.FamilyName
        Else
            ' The fallback shows the requested qID, not the redirected one. For example, qID 7
            ' with a redirection gives the arrow followed by "ID:7".
            Return a & D("ID:", -1) & qID.ToString
        End If
        '
    End Function
    '
    Public Function ActualGivenName(ByVal qID As Integer, ByRef T As TestData, ByVal IfEmpty As String) As String
        '
        'nome del destinatario
        Dim i As Integer
        ' Same lookup as ActualFamilyName, so both functions resolve a questionnaire to the same
        ' recipient.
        i = IndexOfQuestionnaireContent(qID, T)
        ' Follows the UseAsID redirection but adds no arrow marker, since the family name already
        ' carries it.
        If T.Contents(i).UseAsID > 0 Then            'scopiazzamento
            i = IndexOfQuestionnaireContent(T.Contents(i).UseAsID, T)
        End If
        ' Falls back to the caller's IfEmpty text whenever names are disabled or no given name is
        ' available.
        If T.UseNames = True And i >= 0 AndAlso IsNothing(T.Contents(i).Student) = False AndAlso T.Contents(i).Student.GivenName <> "" Then
            Return T.Contents(i).Student.GivenName
        Else
            Return IfEmpty
        End If
        '
    End Function
    '
    Public Sub BrowserAndClipboard(ByVal Addr As String)
        '
        Try
            ' Any text containing "@" is treated as an email address and turned into a mailto link
            ' with a subject.
            If Addr.Contains("@") Then
                ' The subject carries the application version so incoming messages show which
                ' release sent them.
                Addr = "mailto://" & Addr & "?subject=RALMEVAN-v" & My.Application.Version
                ' The computer ID is added to the body only when GetComputerID produced one; %0A
                ' is the URL-encoded line feed, giving two blank lines after it.
                If ComputerID <> D("N/A", -1) Then Addr = Addr & "&body=ID:" & ComputerID & "%0A%0A"
            End If
            ' Process.Start hands the address to the shell, which opens it with the system's
            ' default handler for that scheme.
            Process.Start(Addr)
        Catch ex As Exception
            Beep()
        End Try
        Try
            ' The clipboard gets the final address whether or not launching succeeded, so the user
            ' can paste it by hand.
            Clipboard.SetText(Addr)
        Catch ex As Exception
            Beep()
        End Try
        '
    End Sub
    '
    Public Sub CreateMemento(ByRef Memento As String, ByRef SingleQuestionnaire As QuestionnaireContents)
        '
        If IsNothing(SingleQuestionnaire.Student) Then
            ' Unnamed compensated questionnaires are the last UnnamedCompensatedQuestionnaires
            ' IDs. For example, with 30 questionnaires and 3 compensated, IDs 28 to 30 get a note.
            If Test.UnnamedCompensation > 0 And SingleQuestionnaire.ID > (Test.NumberOfQuestionnairesToBeCreated - Test.UnnamedCompensatedQuestionnaires) Then
                ' Counts the blank-line separators already in Memento (each is 4 characters).
                ' Seven separators means eight notes, so the list is capped there.
                If ((Len(Memento) - Len(Memento.Replace(vbCrLf & vbCrLf, ""))) / Len(vbCrLf & vbCrLf)) >= 7 Then
                    ' The "[...]" marker is added once; later calls see it at the end and leave
                    ' Memento unchanged.
                    If Memento.EndsWith("[...]") = False Then Memento = Memento & vbCrLf & vbCrLf & "[...]"
                Else
                    ' Notes are separated by a blank line; the first note gets no leading
                    ' separator.
                    If String.IsNullOrEmpty(Memento) = False Then Memento = Memento & vbCrLf & vbCrLf
                    ' #Q# converts the compensation points into questions at the test's average
                    ' points per question. For example, 6 points with 20 questions and 40 maximum
                    ' points gives "3.0". #N# is the three-digit questionnaire ID.
                    Memento = Memento & D("Allow the recipient of questionnaire #N# #%# of extra time, or alternatively remove about #Q# questions (#P# points) from the questionnaire.").Replace("#N#", Format(SingleQuestionnaire.ID, "000")).Replace("#%#", Format(Test.UnnamedCompensation, "0") & "%").Replace("#Q#", Format(SingleQuestionnaire.ActualCompensation * Test.NumberOfQuestions / SingleQuestionnaire.PointsMax, "0.0")).Replace("#P#", Format(SingleQuestionnaire.ActualCompensation, ""))
                End If
            End If
        Else
            ' Named students get a note only when their own compensation is positive; the
            ' test-wide unnamed setting is ignored for them.
            If SingleQuestionnaire.Student.Compensation > 0 Then
                ' Named students allow ten separators, which means up to eleven notes before the
                ' "[...]" marker.
                If ((Len(Memento) - Len(Memento.Replace(vbCrLf & vbCrLf, ""))) / Len(vbCrLf & vbCrLf)) >= 10 Then
                    If Memento.EndsWith("[...]") = False Then Memento = Memento & vbCrLf & vbCrLf & "[...]"
                Else
                    If String.IsNullOrEmpty(Memento) = False Then Memento = Memento & vbCrLf & vbCrLf
                    ' The student's family and given names replace $F$ and $G$; the other tokens
                    ' are computed the same way as in the unnamed branch.
                    Memento = Memento & D("Allow ""$F$, $G$"" #%# of extra time, or alternatively remove about #Q# questions (#P# points) from the questionnaire.").Replace("$F$", SingleQuestionnaire.Student.FamilyName).Replace("$G$", SingleQuestionnaire.Student.GivenName).Replace("#%#", Format(SingleQuestionnaire.Student.Compensation, "0") & "%").Replace("#Q#", Format(SingleQuestionnaire.ActualCompensation * Test.NumberOfQuestions / SingleQuestionnaire.PointsMax, "0.0")).Replace("#P#", Format(SingleQuestionnaire.ActualCompensation, ""))
                End If
            End If
        End If
        '
    End Sub
    '
    Public Function ExtractField(ByVal FieldName As String, ByRef XML As String) As String
        '
        Dim p As Integer
        Dim q As Integer
        ' Uses the first opening tag and the first closing tag with this exact name; attributes,
        ' nesting and repeated elements are not handled.
        p = InStr(XML, "<" & FieldName & ">")
        q = InStr(XML, "</" & FieldName & ">")
        ' The closing tag must start after the content position. An empty element such as
        ' "<A></A>" or a missing tag returns "".
        If p > 0 And q > p + Len(FieldName) + 2 Then
            ' For example, "<A>xy</A>" gives p = 1 and q = 6, so the text starts at position 4
            ' with length 2 and "xy" is returned.
            Return Mid(XML, p + Len(FieldName) + 2, q - p - Len(FieldName) - 2)
        Else
            Return ""
        End If
        '
    End Function
    '
    Public Function FormatStatusMessage(ByVal Message As String, Optional ByVal IsRedAlert As Boolean = False, Optional ByVal AddTimeStamp As Boolean = False) As String
        '
        If IsRedAlert Then
            Message = "RALMEVAN warning! " & Message
        Else
            Message = "RALMEVAN information. " & Message
        End If
        If AddTimeStamp Then
            Dim t As String
            ' The pattern gives 19 characters of local date and time followed by a 6-character UTC
            ' offset such as "+01:00".
            t = Format(Now, "yyyy-MM-ddTHH:mm:sszzz")
            ' A whole-hour offset is cut to 22 characters, dropping ":00" and leaving "+01"; an
            ' offset like "+05:30" is kept in full.
            If t.EndsWith("00") Then t = Left(t, 22)
            Return "[" & t & "] " & Message
        Else
            Return Message
        End If
        '
    End Function
    '
    Public Function GAPublicConverter(ByVal value As String, Optional ByVal answers As List(Of String) = Nothing) As String
        '
        'Converte la rappresentazione interna delle risposte date nella griglia automatica in una stringa leggibile.
        Dim t As String
        Dim c As Char
        Dim i, q As Integer
        Dim FirstLetter As Integer
        Dim MaxLetter As Integer
        Dim LetterLimit As Integer
        t = ""
        ' Only the letters A to Z can be answer choices in the output.
        MaxLetter = AscW("Z"c)         'codice della lettera finale
        FirstLetter = AscW("A"c)          'codice della prima lettera
        ' Looks at one character per question plus one per "|" separator already in the input, but
        ' never past the end of value; extra trailing characters are ignored.
        For i = 1 To Math.Min(Len(value), Test.NumberOfQuestions + Len(value) - Len(value.Replace("|", "")))
            c = Mid(value, i, 1).ToUpperInvariant
            ' q counts the non-separator characters read so far, giving the 1-based number of the
            ' question this character answers.
            If c <> "|"c Then q += 1
            ' When answers are supplied, the q-th string's length limits the valid letters. For
            ' example, a 4-character string accepts A to D and turns E or above into "×".
            If c <> "|"c AndAlso Not IsNothing(answers) AndAlso answers.Count >= q Then
                LetterLimit = Len(answers(q - 1)) + FirstLetter
            Else
                ' With no answers list, or past its end, every letter from A to Z is accepted.
                LetterLimit = Int32.MaxValue
            End If
            ' A space, backslash or underscore means a blank answer and is shown as "_".
            If c = " " Or c = "\" Or c = "_" Then t = t & "_"
            ' "0" and "×" both mean a rejected answer and are shown as "×".
            If c = "0" Or c = "×" Then t = t & "×"
            ' Adding 16 to the character code maps "1" (49) to "A" (65), so digit-coded grids
            ' become letters A to I.
            If c >= "1" And c <= "9" Then c = ChrW(AscW(c) + 16)         'da "1".."9" ad "A".."I"
            ' Characters matching none of the rules above, including input "|", add nothing to the
            ' output but have still advanced q.
            If AscW(c) >= FirstLetter And AscW(c) <= MaxLetter Then
                If AscW(c) >= LetterLimit Then t = t & "×" Else t = t & c    'accettando solo lettere tra la prima e la finale dell'alfabeto
            End If
            ' A "|" is inserted after every five symbols. With the separator counted, the length
            ' modulo 6 is 5 exactly when a group of five is full, giving "ABCD×|_BA..." style
            ' groups.
            If (Len(t) Mod 6) = 5 Then t = t & "|"
        Next i
        ' Drops the separator left behind when the answer count is a multiple of five.
        If t.EndsWith("|") Then t = Left(t, Len(t) - 1)
        Return t
        '
    End Function
    '
    Public Function GetLevelFormat(ByRef LQD As List(Of QuestionData)) As String
        'profondità del formato numerico
        Dim MaxLevel As Integer
        ' Starting from 1 means an empty list, or levels of zero or below, still produce a
        ' one-digit format.
        MaxLevel = 1
        For Each q As QuestionData In LQD
            If q.Level > MaxLevel Then MaxLevel = q.Level
        Next
        ' Returns as many zeros as the largest level has digits. For example, a maximum level of
        ' 12 gives "00", so levels are zero-padded to the same width.
        Return StrDup(Len(Format(MaxLevel, "")), "0")
        '
    End Function
    '
    Public Function IndexOfQInListOfQD(ByVal QID As String, ByRef ListOfQD As List(Of QuestionData)) As Integer
        '
        Dim i As Integer
        ' Linear search on IDForSerialisation; the first match wins, and -1 means no match.
        For i = 0 To ListOfQD.Count - 1
            If ListOfQD(i).IDForSerialisation = QID Then Return i
        Next i
        Return -1
        '
    End Function
    '
    Public Function LoadAndConvertTestData(ByVal FileName As String, Optional ByRef Result As String = "OK") As TestData
        '
        Dim CheckCompensationIsNeeded As String = D("Test #.## converted to new format: check compensations in students' list.", -1)
        Dim T As TestData
        Dim FileContents As String
        Dim OriginalFileContents As String
        Try
            ' Reads the whole file as text so that older formats can be patched with string
            ' replacements before deserialization.
            Using trFile As System.IO.StreamReader = New System.IO.StreamReader(FileName)
                'Convert file contents to the current format:
                OriginalFileContents = trFile.ReadToEnd
                'Add default status and alternative font fields:
                FileContents = OriginalFileContents.Replace("</GivenName>" & vbCrLf & "        <Withdrawn>", "</GivenName>" & vbCrLf & "        <Status>0</Status>" & vbCrLf & "        <UseAlternativeFont>false</UseAlternativeFont>" & vbCrLf & "        <Withdrawn>")
                ' Both replacements insert default Status and UseAlternativeFont elements between
                ' GivenName and Withdrawn, for student records indented by 8 or 6 spaces. They
                ' depend on CRLF line breaks and that exact indentation, and files already
                ' containing these elements are left unchanged.
                FileContents = FileContents.Replace("</GivenName>" & vbCrLf & "      <Withdrawn>", "</GivenName>" & vbCrLf & "      <Status>0</Status>" & vbCrLf & "      <UseAlternativeFont>false</UseAlternativeFont>" & vbCrLf & "      <Withdrawn>")
                'Convert any compensation from 0 or negative to nonnegative integer format:
                FileContents = FileContents.Replace("<Compensation>-", "<Compensation>").Replace("<Compensation>0.", "<Compensation>").Replace("<UnnamedCompensation>0.", "<UnnamedCompensation>")
                ' The stripping step above drops a leading "-" and a leading "0." from
                ' compensation values, so "-0.5" becomes "5". The serializer then reads this
                ' edited text, not the file.
                Dim ms As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(FileContents))
                Dim xs As New System.Xml.Serialization.XmlSerializer(GetType(TestData))
                ' Any malformed XML throws here and ends in the Catch, which returns Nothing.
                T = CType(xs.Deserialize(ms), TestData)
                ms.Dispose()
            End Using
            'Compare original and new file contents:
            If OriginalFileContents <> FileContents Then
                ' Any difference from the original text marks the file as an older format that
                ' needs the conversions below.
                If InStr(FileName, "ESCVtest ") > 0 Then
                    ' Takes the four characters after "ESCVtest " in the path. For example, a
                    ' folder "ESCVtest 1.01" fills in "1.01".
                    CheckCompensationIsNeeded = CheckCompensationIsNeeded.Replace("#.##", Mid(FileName, InStr(FileName, "ESCVtest ") + 9, 4))
                Else
                    ' Without a test folder in the path, the placeholder and its trailing space
                    ' are removed from the message.
                    CheckCompensationIsNeeded = CheckCompensationIsNeeded.Replace("#.## ", "")
                End If
                ' Result carries this warning even though loading succeeded, so callers comparing
                ' Result with "OK" will notice the conversion.
                Result = D("Load test data: ") & CheckCompensationIsNeeded
                'Convert student's records as needed:
                If Not IsNothing(T.Students) Then
                    ' For each student, UseAlternativeFont is set to whether Compensation is
                    ' non-zero, a value of 1 becomes 0, and values below 10 are multiplied by 10.
                    ' For example, 3 becomes 30 while 15 stays 15.
                    For Each SD As StudentData In T.Students
                        'insert default value for UseAlternativeFont attribute
                        SD.UseAlternativeFont = (SD.Compensation <> 0)
                        'erase the redundant representation of null compensation
                        If SD.Compensation = 1 Then SD.Compensation = 0
                        'pass from integer to "tenth of integer" format
                        If SD.Compensation < 10 Then SD.Compensation *= 10
                    Next SD
                End If
                'Convert questionnaire's XML fields as needed:
                If Not IsNothing(T.Contents) Then
                    ' Applies the same conversion to the student copies stored inside each
                    ' questionnaire, so they stay consistent with T.Students.
                    For Each QC As QuestionnaireContents In T.Contents
                        ' Questionnaires without a student are skipped.
                        If Not IsNothing(QC.Student) Then
                            'insert default value for UseAlternativeFont attribute
                            QC.Student.UseAlternativeFont = QC.Student.Compensation <> 0
                            'erase the redundant representation of null compensation
                            If QC.Student.Compensation = 1 Then QC.Student.Compensation = 0
                            'pass from integer to "tenth of integer" format
                            If QC.Student.Compensation < 10 Then QC.Student.Compensation *= 10
                        End If
                    Next QC
                End If
            End If
            'pass from integer to "tenth of integer" format:
            If T.UnnamedCompensation < 10 Then T.UnnamedCompensation *= 10
            ' UnnamedCompensation below 10 has been multiplied by 10 on every load, converted file
            ' or not. For example, 5 becomes 50 while 15 stays 15.
            Return T
        Catch ex As Exception
            ' Any failure, whether a missing file or a deserialization error, returns Nothing
            ' together with the exception message in Result.
            Result = D("Load test data: ") & ex.Message
            Return Nothing
        End Try
        '
    End Function
    '
    Public Function NewID(ByRef DB As Dictionary(Of String, QuestionData)) As String      'DB è un dictionary
        'crea un QID (QuestionID) non ancora usato
        Dim i As Integer
        Dim t As String
        t = ""
        ' Builds a 16-character identifier from the 64-symbol alphabet.
        For i = 1 To QIDLength
            ' Rnd() is in [0, 1), so the floor is 0 to 63 and the Mid position is 1 to 64, always
            ' a valid index into QIDChars.
            t += Mid(QIDChars, Math.Floor(Rnd() * Len(QIDChars)) + 1, 1)
        Next
        ' A collision with an existing key is resolved by changing one random character and
        ' checking again until the identifier is unused.
        Do While DB.ContainsKey(t) = True
            ' The Mid statement overwrites one character in place; the identifier keeps its
            ' 16-character length.
            Mid(t, Math.Floor(Rnd() * Len(t)) + 1, 1) = Mid(QIDChars, Math.Floor(Rnd() * Len(QIDChars)) + 1, 1)
        Loop
        Return t
        '
    End Function
    '
    Public Sub SaveText(ByVal FileName As String, ByVal T As String, Optional ByVal Header As String = "", Optional Append As Boolean = True)
        '
        Try
            ' The writer is opened only inside the Try, so every I/O failure ends in the beep
            ' below.
            Dim ts As TextWriter
            ' Appends when the file exists and Append is True; otherwise creates or overwrites the
            ' file.
            If File.Exists(FileName) And Append = True Then
                ts = File.AppendText(FileName)
            Else
                ts = File.CreateText(FileName)
                ' The header is written only when the file is created, so it appears once at the
                ' top of an appended log.
                If Header <> "" Then ts.WriteLine(Header)
            End If
            ' A Nothing text writes no line at all, so a new file may hold only its header.
            If IsNothing(T) = False Then ts.WriteLine(T)
            ts.Flush()         'clear buffer
            ts.Close()
        Catch ex As Exception
            ' Failures are not reported to the caller; a beep is the only sign that the write
            ' failed.
            Beep()
        End Try
        '
    End Sub
    '
    Public Function ShortenString(ByVal LongString As String, ByVal MaxLen As Integer) As String
        '
        If MaxLen < 3 Then MaxLen = 3
        ' Only strings longer than MaxLen are cut, and the three dots count toward the limit.
        If Len(LongString) > MaxLen Then
            ' For example, "Hello world" with MaxLen 8 becomes "Hello...". A MaxLen below 3 is
            ' first raised to 3, so the result is then just "...".
            Return Left(LongString, MaxLen - 3) & "..."
        Else
            Return LongString
        End If
        '
    End Function
    '
    Public Function UpdatesCheck() As String
        '
        Dim VersionPrefix As String = "RALMEVAN v"
        Dim PrefixPos As Integer = 0
        Dim foundValue As Integer = -1
        Try
            ' Downloads a plain-text list of released versions; any network error ends in the "not
            ' possible" message.
            Dim sinfo As String = New System.Net.WebClient().DownloadString("https://www.software-updates.example/SoftwareUpdates.txt")
            ' Finds only the first occurrence of the version prefix in the text.
            PrefixPos = InStr(sinfo, VersionPrefix)
            If PrefixPos > 0 Then
                ' The text after the prefix is passed to VersionStringToInteger, which reads the
                ' number up to the first line break.
                sinfo = Mid(sinfo, PrefixPos + Len(VersionPrefix))
                foundValue = VersionStringToInteger(sinfo)
                ' Both versions are compared in the same integer encoding, so "3.10.0" counts as
                ' newer than "3.9.5".
                If foundValue > VersionStringToInteger(My.Application.Version) Then
                    Return D("[A new version of RALMEVAN (???) is available!]").Replace("???", VersionIntegerToString(foundValue))
                Else
                    Return D("[RALMEVAN is up-to-date!]")
                End If
            End If
            ' Reached when the prefix is missing from the downloaded text.
            Return D("[It is not possible to check on updates.]")
        Catch ex As Exception
            Return D("[It is not possible to check on updates.]")
        End Try
        '
    End Function
    '
    Public Function VersionIntegerToString(ByVal v As Integer) As String
        '
        Dim a As Integer
        Dim b As Integer
        Dim c As Integer
        ' Splits the integer into major, minor and patch parts. For example, 3012005 gives 3, 12
        ' and 5, and the result is "3.12.5".
        a = v \ 1000000
        b = (v - a * 1000000) \ 1000
        c = v - a * 1000000 - b * 1000
        ' The range check runs after the split; a negative or ten-digit value returns "" instead
        ' of a version string.
        If v >= 0 And v <= 999999999 Then
            Return Format(a, "0") & "." & Format(b, "0") & "." & Format(c, "0")
        Else
            Return ""
        End If
        '
    End Function
    '
    Public Function VersionStringToInteger(ByVal v As String) As Integer
        '
        Dim x As Integer
        Dim y As Integer
        ' The string is cut at the first CR or LF, whichever comes first, so only the first line
        ' is parsed.
        x = InStr(v, Chr(13))
        y = InStr(v, Chr(10))
        If x > 0 Then v = Left(v, x - 1)
        ' Cuts at LF when it comes before CR or when there is no CR.
        If y > 0 And (y < x Or x = 0) Then v = Left(v, y - 1)
        ' The number of dots chooses how the parts are read.
        Select Case Len(v) - Len(v.Replace(".", ""))
            Case 0
                ' A string with no dot gives -1, which is lower than any real version.
                Return -1
            Case 1
                x = InStr(v, ".")
                ' With a single dot, the two characters after it are read as single digits. For
                ' example, "3.12" gives 3*1000000 + 1*1000 + 2 = 3001002.
                Return 1000000 * CInt(Val(Left(v, x - 1))) + 1000 * CInt(Val(Mid(v, x + 1, 1))) + CInt(Val(Mid(v, x + 2, 1)))
            Case Else
                x = InStr(v, ".")
                y = InStr(x + 1, v, ".")
                ' With two or more dots, the middle part is the minor number and everything after
                ' the second dot is read by Val as the patch. For example, "3.12.5" gives 3012005.
                Return 1000000 * CInt(Val(Left(v, x - 1))) + 1000 * CInt(Val(Mid(v, x + 1, y - x - 1))) + CInt(Val(Mid(v, y + 1)))
        End Select
        '
    End Function
    '
End Module
