' Handles several commands of the main window: exporting questions from the database tree to XML,
' choosing an HTML editor, importing answers from images, Android data or a camera, switching
' language, filtering by level, loading an averages column from CSV and forcing a manual mark. The
' handlers share state held in Options, Test, T_AvData, ESCVbase, DB_SelQs and the two
' DB_LastSelected fields, which must describe the current tree selection before an export runs.
' Several handlers refresh the window by calling other event handlers directly, such as
' MarksDistributionColumnsSpan_SelectionChanged, CatListDB_SelectedItemChanged and
' TermsAverages_CheckedChanged, passing Me or a synthetic argument. Results from helper routines
' come back as string arrays whose positions carry messages and counts.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports DirectShowLib
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Tree item whose Header names the export file and whose Items.Count decides whether the
    ''' subtree choice is offered; ExportDB_Click reads it without a null check, so it must be set
    ''' first.
    ''' </summary>
    Private DB_LastSelectedCat As TreeViewItem ' Last selected item in the DB tree view.
    ''' <summary>
    ''' Category path of that item, compared position by position with each question's Category list
    ''' in a subtree export; for example {"Maths","Algebra"} selects questions whose first two
    ''' categories are exactly those.
    ''' </summary>
    Private DB_LastSelectedCatList As List(Of String) ' Last selected item's category list.


#Region "Other events and routines"

    ''' <summary>
    ''' Collects questions into a List(Of QuestionData) according to the user's choice and
    ''' serialises the whole list with XmlSerializer into a single file in Options.PathAssets, named
    ''' after the selected category.
    ''' </summary>
    Private Sub ExportDB_Click(sender As Object, e As RoutedEventArgs) Handles mnuExportDB.Click, popExportDB.Click

        ' Variables.                                                                                        '
        Dim IsInCat As Boolean                                                  ' Used to check inclusion of each question.
        ' Base path is the assets folder plus the category header with forbidden characters
        ' replaced by "-"; the suffix is appended later, depending on which export the user picks.
        Dim XMLDestinationPath As String = Options.PathAssets &
            ReplaceForbiddenChars(CStr(DB_LastSelectedCat.Header), "-"c)        ' Resulting XML file path and name.
        Dim J As Integer                                                        ' Counter.
        Dim Answer As MsgBoxResult                                              ' Message box result.
        Dim Questions As New List(Of QuestionData)                              ' Questions to be exported.

        ' Ask for export option.                                                                            '
        If DB_LastSelectedCat.Items.Count > 0 Then
            ' Yes, No and Cancel, with Cancel as the default third button; the Select below
            ' relies on those three results.
            Answer =
                MsgBox(D("Export the whole subtree (<Yes>) or the selected category only (<No>)?", -1), MsgBoxStyle.Question +
                    MsgBoxStyle.DefaultButton3 + MsgBoxStyle.YesNoCancel,
                    D("Export selected category", -1) & " - RALMEVAN by Welvetia Welnoria")
        Else ' No subcategories.                                                                                            '
            ' With no subcategories only OK and Cancel are offered, with Cancel as the default
            ' button; OK is then handled in the same branch as No.
            Answer =
                MsgBox(D("Export the selected category?", -1), MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2 +
                    MsgBoxStyle.OkCancel, D("Export selected category", -1) & " - RALMEVAN by Welvetia Welnoria")
        End If

        ' Build question list for serialisation.                                                            '
        Select Case Answer
            ' Yes scans the whole ESCVbase instead of DB_SelQs, so questions in every descendant
            ' category are included.
            Case MsgBoxResult.Yes

                ' Exporting the whole subtree.                                                              '
                XMLDestinationPath += D(" [Subtree].xml", -1)
                For Each RALMEVANBase_Record In ESCVbase
                    ' A question with fewer category levels than the selected path cannot lie
                    ' under it; skipping it here also keeps Category(J) within range in the loop
                    ' below.
                    If RALMEVANBase_Record.Value.Category.Count < DB_LastSelectedCatList.Count Then Continue For
                    IsInCat = True
                    ' Prefix match. With selected path {"A","B"}, a question in {"A","B","C"} is
                    ' kept, while one in {"A","C"} fails at J = 1 and is dropped.
                    For J = 0 To DB_LastSelectedCatList.Count - 1
                        If RALMEVANBase_Record.Value.Category(J) <> DB_LastSelectedCatList(J) Then
                            IsInCat = False
                            Exit For
                        End If
                    Next
                    If IsInCat Then
                        ' The dictionary key is copied into IDForSerialisation so that the
                        ' exported record carries its ID; GoToQuestionInDB_Click reads the same
                        ' field.
                        RALMEVANBase_Record.Value.IDForSerialisation = RALMEVANBase_Record.Key
                        Questions.Add(RALMEVANBase_Record.Value)
                    End If
                Next

            ' OK and No export only DB_SelQs, the questions already loaded for the selected
            ' category, with no filtering against ESCVbase.
            Case MsgBoxResult.Ok, MsgBoxResult.No

                ' Exporting the selected category only.                                                     '
                XMLDestinationPath += ".xml"
                ' Each key is stamped into IDForSerialisation here too, so both export paths write
                ' the ID in the same field.
                For Each SelQs_Record In DB_SelQs
                    SelQs_Record.Value.IDForSerialisation = SelQs_Record.Key
                    Questions.Add(SelQs_Record.Value)
                Next

            ' Cancel, or closing the box, leaves without writing any file.
            Case Else : Exit Sub
        End Select

        ' Export questions.                                                                                 '
        If Questions.Count > 0 Then
            ' Any I/O or serialisation error is caught and reported in the status bar together
            ' with the exception message.
            Try
                ' StreamWriter(path) overwrites an existing file of the same name, and Using
                ' closes the file even when Serialize throws.
                Using XMLStream As New StreamWriter(XMLDestinationPath)
                    ' The serialiser is built for the list type, so the whole list is written as
                    ' one root element containing every question.
                    Dim XMLSerialiser As New XmlSerializer(GetType(List(Of QuestionData)))
                    XMLSerialiser.Serialize(XMLStream, Questions)
                End Using

                ' Status message.
                If Questions.Count = 1 Then
                    ' A separate singular message is used for one question; "$$$" is then replaced
                    ' by the destination path.
                    SendStatusMessage(D("Exported one question in ""$$$"".", -1).Replace("$$$", XMLDestinationPath),
                        False, True, False)
                Else
                    ' "###" is replaced by the question count and "$$$" by the path.
                    SendStatusMessage(D("Exported ### questions in ""$$$"".", -1).Replace(
                        "###", Format(Questions.Count, "")).Replace("$$$", XMLDestinationPath), False, True, False)
                End If

            Catch ex As Exception

                ' Error handling.
                SendStatusMessage(D("Export selected category", -1) & ": " & ex.Message, True, True, False)

            End Try

        Else ' No questions to export.                                                                              '
            ' Reached, for example, when a subtree export finds no question whose category path
            ' starts with the selection.
            SendStatusMessage(D("No questions to export.", -1), False, True, False)
        End If

    End Sub


    ''' <summary>
    ''' Shows the FTP settings dialog modally with the main window as owner; this handler reads
    ''' nothing back from it.
    ''' </summary>
    Private Sub FTPSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuFTPSettings.Click
        Dim FTPSettings As New winFTPSettings
        FTPSettings.Owner = Me
        FTPSettings.ShowDialog()
    End Sub

    ''' <summary>
    ''' Jumps from the test question list to the database by passing the selected question's
    ''' IDForSerialisation to ShowQ.
    ''' </summary>
    Private Sub GoToQuestionInDB_Click(sender As Object, e As RoutedEventArgs) _
        Handles mnuGoToQuestionInDB.Click, cmdGoToQuestionInDB.Click
        ' Without a selection, a status message is shown instead, so ShowQ never receives an ID
        ' from Nothing.
        If IsNothing(dgvQuestionsTest.SelectedItem) Then
            SendStatusMessage(D("Please, select a question.", -1), True, True, False)
        Else
            ' The cast assumes every row of dgvQuestionsTest is a QuestionData.
            ShowQ(CType(dgvQuestionsTest.SelectedItem, QuestionData).IDForSerialisation)
        End If
    End Sub


    ''' <summary>
    ''' Lets the user pick an editor executable; Options.PathHTMLEditor and the menu header change
    ''' only when a file that exists is chosen.
    ''' </summary>
    Private Sub HTMLEditor_Click(sender As Object, e As RoutedEventArgs) Handles mnuHTMLEditor.Click
        ' Variables.                                                                                        '
        Dim OFDLG As New OpenFileDialog                                         ' Used to show open file dialog.
        Dim UserPath As String                                                  ' User entered HTML editor path.

        ' Translate window interface and open file dialog.                                                  '
        OFDLG.CheckFileExists = True
        OFDLG.DereferenceLinks = True
        ' Preselects the current editor path so that reopening the dialog starts from the stored
        ' choice.
        OFDLG.FileName = Options.PathHTMLEditor
        OFDLG.Filter = D("Executable files (*.exe)|*.exe|All files (*.*)|*.*", -1)
        OFDLG.Multiselect = False
        OFDLG.Title = D("HTML editor", -1) & ":"
        OFDLG.ValidateNames = True

        ' Get the selected path.                                                                            '
        If OFDLG.ShowDialog Then
            UserPath = OFDLG.FileName

            ' Check if the path exists and update options.                                                   '
            If Not String.IsNullOrEmpty(UserPath) AndAlso File.Exists(UserPath) Then
                Options.PathHTMLEditor = UserPath
                ' The header shows the path passed through ShortenString with 66 as the limit,
                ' keeping the menu width bounded.
                mnuHTMLEditor.Header = D("HTML editor", -1) & " [" &
                    ShortenString(Options.PathHTMLEditor, 66) & "]..."
            End If
        End If
    End Sub


    ''' <summary>
    ''' Imports answers from the source chosen in Options.ImagesSource: "LocalImages",
    ''' "AndroidData", or the camera for any other value, where the same command toggles capture on
    ''' and off.
    ''' </summary>
    Private Sub ImportAnswers_Click(sender As Object, e As RoutedEventArgs) _
        Handles mnuImportAnswers.Click, cmdImportAnswers.Click
        ' Variables.                                                                                        '
        Dim J As Integer
        Dim Results() As String

        Select Case Options.ImagesSource

            Case "LocalImages"

                ' Import answers from directory images.
                EnablerDisabler(False)
                Results = LoadAnswersFromLocalImages(T_Label)
                EnablerDisabler(True)

                ' A one-element result means nothing was imported: element 0 holds a message, and
                ' an empty one is not shown. Longer results carry the success text in element 0
                ' and an optional second message in element 1.
                If Results.Count = 1 Then
                    If Not String.IsNullOrEmpty(Results(0)) Then _
                        SendStatusMessage(Results(0), True, True, False)
                    Exit Sub
                Else
                    ' Saving is enabled and the marks distribution is refreshed only after a
                    ' successful import.
                    mnuSaveTestData.IsEnabled = True
                    MarksDistributionColumnsSpan_SelectionChanged(Me, Nothing)
                    SendStatusMessage(Results(0), False, True, False)
                    If Not String.IsNullOrEmpty(Results(1)) Then _
                        SendStatusMessage(Results(1), True, True, False)
                End If

            Case "AndroidData"

                ' Import answers from Android app XML database file.
                EnablerDisabler(False)
                ' Results(1) holds a count as text, parsed with Val; for example "0" leaves saving
                ' disabled, and the status is shown with the True flag exactly when the count is
                ' zero.
                Results = ImportAnswersFromAndroid(T_Label)
                EnablerDisabler(True)
                If CInt(Val(Results(1))) > 0 Then
                    mnuSaveTestData.IsEnabled = True
                    MarksDistributionColumnsSpan_SelectionChanged(Me, Nothing)
                End If
                SendStatusMessage(Results(0), CInt(Val(Results(1))) = 0, True, False)

            Case Else

                ' Import answers from camera.
                If CStr(mnuImportAnswers.Header) = D("Stop" & vbCrLf & "camera", -1).Replace(vbCrLf, " ") Then
                    T_CameraStatus = CameraStatus.ShuttingDown
                Else
                    ' Change status and interface.
                    mnuImportAnswers.Header = D("Stop" & vbCrLf & "camera", -1).Replace(vbCrLf, " ")
                    lblImportAnswers.Content = D("Stop" & vbCrLf & "camera", -1)
                    ' The status must be Running before LoadAnswersFromCamera is called, since
                    ' that call receives no other start signal from this handler.
                    T_CameraStatus = CameraStatus.Running

                    ' Import answers.
                    Results = LoadAnswersFromCamera(T_Label, Title)
                    If Results.Count = 1 Then
                        If Not String.IsNullOrEmpty(Results(0)) Then _
                            SendStatusMessage(Results(0), True, True, False)

                    Else

                        ' Select current questionnaire.
                        MarksDistributionColumnsSpan_SelectionChanged(Me, Nothing)
                        ' Linear search with Equals for the row matching that questionnaire
                        ' content, so the grid shows the questionnaire just read.
                        For J = 0 To dgvAssess.Items.Count - 1
                            If CType(dgvAssess.Items(J), QuestionnaireContents) _
                                .Equals(Test.Contents(
                                IndexOfQuestionnaireContent(CInt(Val(Results(1))), Test))) Then
                                dgvAssess.SelectedItem = dgvAssess.Items(J)
                                Exit For
                            End If
                        Next

                        ' Status message.
                        mnuSaveTestData.IsEnabled = True
                        SendStatusMessage(Results(0), False, True, False)

                    End If
                End If

                ' Change status and interface.
                mnuImportAnswers.Header = D("Import answers" & vbCrLf & "[from camera]", -1).Replace(vbCrLf, " ")
                lblImportAnswers.Content = D("Import answers" & vbCrLf & "[from camera]", -1)

        End Select
    End Sub


    ''' <summary>
    ''' Switches the interface language after LoadDB(True, True) has had the chance to ask about
    ''' unsaved database changes.
    ''' </summary>
    Private Sub Language_Click(sender As Object, e As RoutedEventArgs) Handles mnuEN.Click, mnuIT.Click
        ' Check if database was saved after updates.                                                        '
        If LoadDB(True, True) = D("Cancelled by user.", -1) Then
            ' If not, restore language menu selection.
            Select Case Options.Language
                ' When the user cancels, the menus are reset from Options.Language, so the
                ' language actually in use stays selected.
                Case "EN"
                    mnuEN.IsEnabled = False
                    mnuIT.IsEnabled = True
                Case "IT"
                    mnuEN.IsEnabled = True
                    mnuIT.IsEnabled = False
            End Select
            ' Menu invariant: the checked language item is the disabled one, so the active
            ' language cannot be clicked again.
            mnuEN.IsChecked = Not mnuEN.IsEnabled
            mnuIT.IsChecked = Not mnuIT.IsEnabled
            Exit Sub
        End If

        ' Set language variable.                                                                            '
        Select Case CType(sender, MenuItem).Name
            Case "mnuEN"
                L = en
                Options.Language = "EN"
                imgLanguage.Source = imgEN.Source
            Case "mnuIT"
                L = it
                Options.Language = "IT"
                imgLanguage.Source = imgIT.Source
        End Select

        ' Translate form interface and reload questions tree-view.                                          '
        mnuEN.IsEnabled = CType(sender, MenuItem).Name <> "mnuEN"
        mnuEN.IsChecked = Not mnuEN.IsEnabled
        mnuIT.IsEnabled = CType(sender, MenuItem).Name <> "mnuIT"
        mnuIT.IsChecked = Not mnuIT.IsEnabled
        ' Translate runs before LoadDB(False, False), so the reloaded question tree is built after
        ' the language change.
        Translate()
        LoadDB(False, False)
    End Sub


    ''' <summary>
    ''' Shows the LaTeX settings dialog modally and then refreshes the menu header, whatever way the
    ''' dialog was closed.
    ''' </summary>
    Private Sub LaTeXSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuLaTeXSettings.Click
        ' Show the LaTeX settings dialog.                                                                   '
        Dim LaTeXSettings As New winLaTeXSettings
        LaTeXSettings.Owner = Me
        LaTeXSettings.ShowDialog()
        RefreshLaTeXSettingsHeader()
    End Sub


    ''' <summary>
    ''' Asks for a comma-separated list of levels and stores it, sorted and without duplicates, in
    ''' Options.LevelsFilter; then it reloads the category view.
    ''' </summary>
    Private Sub LevelsFilter_Click(sender As Object, e As RoutedEventArgs) _
        Handles mnuLevelsFilter.Click, cmdLevelsFilter.Click
        ' Variables.                                                                                        '
        Dim FilterLevels As String                                              ' Input from user.
        ' TranslatePoint with Nothing gives the button's position relative to the window; the
        ' window's Left and Top are added below only in the Normal state.
        Dim P As Point = cmdLevelsFilter.TranslatePoint(New Point(0, 0), Nothing) ' Filter button location.
        ' Sentinels: with an empty ESCVbase both keep their start values and the handler stops
        ' with a status message.
        Dim MaxLevel As Integer = Integer.MinValue
        Dim MinLevel As Integer = Integer.MaxValue

        ' Check maximum and minimum levels present in the archive.                                          '
        For Each RALMEVANBase_Record In ESCVbase
            If RALMEVANBase_Record.Value.Level < MinLevel Then MinLevel = RALMEVANBase_Record.Value.Level
            If RALMEVANBase_Record.Value.Level > MaxLevel Then MaxLevel = RALMEVANBase_Record.Value.Level
        Next
        If MaxLevel = Integer.MinValue Or MinLevel = Integer.MaxValue Then
            SendStatusMessage(D("The questions in the archive have no level set.", -1), False, True, False)
            Exit Sub
        End If

        ' Calculate dialog position.                                                                        '
        If Me.WindowState = WindowState.Normal Then
            ' Makes the point a screen position, for example a button at (40, 60) in a window at
            ' (100, 50) becomes (140, 110).
            P.X += Me.Left
            P.Y += Me.Top
        End If

        ' Ask for what levels to show.                                                                      '
        FilterLevels =
            InputBox(D("Enter levels to be shown, separated by commas (between #m# and #M#, " &
                """*"" shows every question):", -1).Replace("#m#", Format(MinLevel, "")).Replace(
                "#M#", Format(MaxLevel, "")), D("Filter levels", -1) & " - RALMEVAN by Welvetia Welnoria",
                OptionsLevelsFilter_ToString(True), CInt(P.X), CInt(P.Y))

        ' InputBox returns an empty string on Cancel, which leaves the filter untouched; the
        ' headers and category list are still refreshed below.
        If Not String.IsNullOrEmpty(FilterLevels) Then
            ' A "*" anywhere in the input leaves the new list empty. Otherwise "3, 1,3" becomes
            ' {1, 3}, and a non-numeric entry parses with Val to 0.
            Options.LevelsFilter = New List(Of Integer)

            ' Fetch values to rebuild LevelsFilter.                                                         '
            If FilterLevels.Contains("*") = False Then     ' Do nothing if filter is "*".
                For Each Entry In Split(FilterLevels, ",")
                    If Options.LevelsFilter.Contains(CInt(Val(Entry))) = False Then
                        Options.LevelsFilter.Add(CInt(Val(Entry)))
                    End If
                Next
                Options.LevelsFilter.Sort()
            End If

        End If

        ' Update interface.                                                                                 '
        mnuLevelsFilter.Header = D("Filter levels", -1) & " [" & OptionsLevelsFilter_ToString(False) & "]..."
        ' After both labels are updated, the tree selection handler is called directly with the
        ' current item as the new value, so the list is rebuilt under the new filter.
        lblLevelsFilter.Content = D("Filter levels", -1) & vbCrLf & "[" & OptionsLevelsFilter_ToString(False) & "]..."

        ' Reload category list without destroying current selection.                                        '
        CatListDB_SelectedItemChanged(trvCatListDB, New RoutedPropertyChangedEventArgs(Of Object)(Nothing,
            trvCatListDB.SelectedItem))

    End Sub


    ''' <summary>
    ''' Reads a CSV of marks into a dictionary keyed by student number, lets winLoadAveragesColumn
    ''' choose the target test or term column, then writes each mark into T_AvData.
    ''' </summary>
    Private Sub LoadAveragesColumnFromCSV_Click(sender As Object, e As RoutedEventArgs) _
        Handles mnuLoadAveragesColumnFromCSV.Click
        ' Import average marks or votes (the semicolon being the field separator) from CSV text file.      '
        ' The value may be preceded by name and surname or ID number of the matching student.               '

        ' Variables.                                                                                        '
        Dim Allocated As Boolean
        Dim OFDLG As New OpenFileDialog
        Dim TermsData As New Dictionary(Of String, String)
        Dim Fields() As String
        Dim FilePath As String
        Dim J As Integer
        Dim sTemp As String
        Dim TotalLines As Integer = 0

        ' Averages column data by student number.                                                           '
        Dim AveragesColumnsDictionary As New Dictionary(Of Integer, AveragesColumn)
        Dim DataKey As String

        Dim Students As List(Of StudentData)
        Dim WrongIDLines, WrongFieldCountLines, UnknownStudentLines As Integer

        ' Initialise variables.                                                                             '
        Students = LoadStudents(Options.PathCourse & DirectoryName(Options.PathCourse) & ".csv")
        WrongIDLines = 0
        WrongFieldCountLines = 0
        UnknownStudentLines = 0

        ' Translate and show open file dialog.                                                              '
        OFDLG.Title = D("CSV file to be imported:", -1)
        OFDLG.FileName = ""
        OFDLG.Filter = D("CSV files (*.csv)|*.csv|All files (*.*)|*.*", -1)
        OFDLG.Multiselect = False
        OFDLG.CheckFileExists = True
        OFDLG.DereferenceLinks = True
        OFDLG.ValidateNames = True

        ' Get the selected path.                                                                            '
        If OFDLG.ShowDialog Then

            ' Get file name.                                                                                '
            FilePath = OFDLG.FileName

            ' Check if the path exists and read the file.                                                   '
            If Not String.IsNullOrEmpty(FilePath) AndAlso File.Exists(FilePath) Then
                Try
                    ' Read the selected file.
                    Using SR As New StreamReader(FilePath)
                        Do While Not SR.EndOfStream
                            ' Quotes are removed and every comma becomes a dot, so "7,5" is read
                            ' by Val as 7.5; a comma therefore can never act as a field separator.
                            sTemp = SR.ReadLine.Replace(ControlChars.Quote, "").Replace(",", ".")

                            ' Blank and space-only lines are skipped and not counted, so
                            ' TotalLines is the position among non-blank lines.
                            If Not String.IsNullOrEmpty(sTemp.Replace(" ", "")) Then

                                TotalLines = TotalLines + 1
                                Fields = Split(sTemp, ";")

                                ' Trim each line field.
                                For J = 0 To Fields.Count - 1
                                    ' Lower-casing the fields lets the name comparison in the
                                    ' three-field case ignore case.
                                    Fields(J) = Trim(Fields(J)).ToLowerInvariant
                                Next

                                ' Create data key.
                                Select Case Fields.Count
                                    ' One field: the line's position is the student number, so the
                                    ' third non-blank line goes to Students(2); lines beyond the
                                    ' roster count as wrong IDs.
                                    Case 1

                                        ' Line is made of one field (data only).
                                        ' Check if the line number is not out of bounds.
                                        If TotalLines < 1 Or TotalLines > Students.Count Then
                                            WrongIDLines = WrongIDLines + 1
                                        Else
                                            ' Add this record to the common dictionary.
                                            AveragesColumnsDictionary.Add(TotalLines, New AveragesColumn(
                                                Students(TotalLines - 1).FamilyName,
                                                Students(TotalLines - 1).GivenName,
                                                FormatMark(Val(Fields(0)), Test.MarksStep, "0")))
                                        End If

                                    ' Two fields: for example "4;8,5" becomes "4;8.5", so student
                                    ' 4, Students(3), gets 8.5 passed through FormatMark with
                                    ' Test.MarksStep. A repeated ID keeps the first value.
                                    Case 2 ' Line has two fields: ID number and data.

                                        ' Check ID number.
                                        If CInt(Val(Fields(0))) < 1 Or CInt(Val(Fields(0))) > Students.Count Then
                                            WrongIDLines = WrongIDLines + 1
                                        Else
                                            ' Check that the line number is not already present.
                                            If AveragesColumnsDictionary.ContainsKey(CInt(Val(Fields(0)))) Then
                                                WrongIDLines = WrongIDLines + 1
                                            Else
                                                ' Add this record to the common dictionary.
                                                AveragesColumnsDictionary.Add(CInt(Val(Fields(0))), New AveragesColumn(
                                                    Students(CInt(Val(Fields(0))) - 1).FamilyName,
                                                    Students(CInt(Val(Fields(0))) - 1).GivenName,
                                                    FormatMark(Val(Fields(1)), Test.MarksStep, "0")))
                                            End If
                                        End If

                                    ' Three fields: the first roster entry matching both names and
                                    ' not withdrawn receives the mark; withdrawn students are
                                    ' never matched.
                                    Case 3 ' Line has three fields: family name, given name and data.

                                        ' Check name.
                                        Allocated = False
                                        For J = 0 To Students.Count - 1
                                            If Students(J).FamilyName.ToLowerInvariant = Fields(0) And
                                                Students(J).GivenName.ToLowerInvariant = Fields(1) And
                                                Not Students(J).Withdrawn Then

                                                ' Check if this line is already present.
                                                If AveragesColumnsDictionary.ContainsKey(J + 1) Then
                                                    WrongIDLines = WrongIDLines + 1
                                                    Exit For
                                                End If

                                                ' Add this record to the common dictionary.
                                                AveragesColumnsDictionary.Add(J + 1,
                                                    New AveragesColumn(Students(J).FamilyName,
                                                    Students(J).GivenName,
                                                    FormatMark(Val(Fields(2)), Test.MarksStep, "0")))
                                                Allocated = True
                                                Exit For

                                            End If
                                        Next

                                        ' Family name and given name not found?
                                        If Not Allocated Then
                                            UnknownStudentLines = UnknownStudentLines + 1
                                        End If

                                    ' Four or more fields are counted and ignored.
                                    Case Else

                                        ' Wrong number of fields.
                                        WrongFieldCountLines = WrongFieldCountLines + 1

                                End Select
                            End If
                        Loop
                    End Using

                Catch ex As Exception

                    ' Error handling.
                    SendStatusMessage(D("Error importing data from file ""$$$"": ", -1).Replace(
                        "$$$", OFDLG.FileName) & ex.Message, True, True, False)
                End Try

                ' Open the Load averages column window.
                Dim LACW As New winLoadAveragesColumn() With {.Owner = Me,
                    .Tag = AveragesColumnsDictionary}

                ' Populate the column selector.
                LACW.lblWrongID.Content = D("Lines with wrong ID number: ", -1) & WrongIDLines.ToString
                ' The dialog receives the mark dictionary through Tag and the three error counts
                ' in its labels; a read error above still opens the dialog with whatever lines
                ' were collected.
                LACW.lblWrongStudent.Content = D("Lines with unknown student name: ", -1) & UnknownStudentLines.ToString
                LACW.lblWrongLines.Content = D("Lines with wrong number of fields: ", -1) & WrongFieldCountLines.ToString

                ' Non-term entries of cboViewTestWeight become key/description pairs taken from
                ' the first four characters and from character six on; for example "1.02 Quiz"
                ' gives "1.02" and "Quiz".
                For J = 0 To cboViewTestWeight.Items.Count - 1
                    If cboViewTestWeight.Items(J).ToString.StartsWith(D("Term:", -1).Replace(":", "")) = False Then _
                        TermsData.Add(Strings.Left(cboViewTestWeight.Items(J).ToString, 4),
                        Trim(Mid(cboViewTestWeight.Items(J).ToString, 6)))
                Next
                ' The chosen column must come back as a ResultString such as "2.05 text": a digit
                ' from 1 to 9, a dot, a number from 1 to 99, then a description from character
                ' six; any other result discards the import.
                LACW.lblWarning.Tag = TermsData

                ' Show the dialog and check the selected column.                                            '
                If LACW.ShowDialog AndAlso String.IsNullOrEmpty(LACW.ResultString) = False AndAlso
                    Len(LACW.ResultString) >= 4 AndAlso
                    Mid(LACW.ResultString, 2, 1) = "." AndAlso
                    Val(Strings.Left(LACW.ResultString, 1)) >= 1 AndAlso
                    Val(Strings.Left(LACW.ResultString, 1)) <= 9 AndAlso
                    Val(Mid(LACW.ResultString, 3, 2)) >= 1 AndAlso
                    Val(Mid(LACW.ResultString, 3, 2)) <= 99 Then

                    ' Remove the test - term entry.
                    RemoveTestAndTermFromAvData(CInt(Val(Strings.Left(LACW.ResultString, 1))),
                        CInt(Val(Mid(LACW.ResultString, 3, 2))))

                    ' Update the whole test or term value.
                    If T_AvData.ContainsKey(Strings.Left(LACW.ResultString, 4)) Then
                        ' Update existing value.
                        T_AvData(Strings.Left(LACW.ResultString, 4)).AvString _
                            = Trim(Mid(LACW.ResultString, 6))
                    Else
                        ' Add new pair.
                        T_AvData.Add(Strings.Left(LACW.ResultString, 4),
                            New AveragesDataRow(1, Trim(Mid(LACW.ResultString, 6)),
                            Strings.Left(LACW.ResultString, 4)))
                    End If

                    ' Add the new total-term entry if missing.
                    If T_AvData.ContainsKey(Strings.Left(LACW.ResultString, 2)) = False Then _
                        T_AvData.Add(Strings.Left(LACW.ResultString, 2),
                            New AveragesDataRow(1, "", Strings.Left(LACW.ResultString, 2)))

                    ' Add each student's marks or votes data.
                    J = 0
                    ' Each mark is stored under the key column plus family and given name, for
                    ' example "2.05.rossi|anna"; J counts the marks written, for the status
                    ' message.
                    For Each DictionaryRecord In AveragesColumnsDictionary

                        ' Skip empty values.
                        If String.IsNullOrEmpty(DictionaryRecord.Value.Mark) Then Continue For

                        ' Update each students' average value (mark or vote).
                        DataKey = Strings.Left(LACW.ResultString, 4) & "." &
                            DictionaryRecord.Value.FamilyName & "|" &
                            DictionaryRecord.Value.GivenName
                        ' An existing entry only has its AvString replaced; a new one is created
                        ' with NaN as its first value.
                        If T_AvData.ContainsKey(DataKey) Then
                            T_AvData(DataKey).AvString = DictionaryRecord.Value.Mark
                        Else
                            T_AvData.Add(DataKey, New AveragesDataRow(Double.NaN,
                                DictionaryRecord.Value.Mark, DataKey))
                        End If
                        J = J + 1

                    Next
                    ' The averages view is refreshed by calling its handler directly with Me and
                    ' Nothing.
                    TermsAverages_CheckedChanged(Me, Nothing)
                    SendStatusMessage(D("Marks imported from file ""$$$"": ", -1).Replace("$$$",
                        OFDLG.FileName) & J.ToString, False, True, False)

                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Forces or clears a manual mark for the questionnaire shown in dgvAssess, then sets its
    ''' assessment from the mark's position relative to Test.MarkPass.
    ''' </summary>
    Private Sub ManualMark_Click(sender As Object, e As RoutedEventArgs) _
        Handles mnuManualMark.Click, popManualMark.Click
        ' Variables.                                                                                        '
        Dim ColumnsSpan As Double = Math.Round(Val(cboMarksDistributionColumnsSpan.Text.Replace(",", ".")), 3,
            MidpointRounding.AwayFromZero)
        Dim ManualMark As String = ""
        Dim SelectedIndex As Integer = dgvAssess.SelectedIndex
        Dim InputDialogLocation As Point = mnuAssessment.TranslatePoint(New Point(0, 0), Nothing)
        Dim MMarkResult As String
        Dim QIndex As Integer = -1
        Dim Prompt As String = D("ID:", -1)

        ' Exit if no question is shown.
        If Not IsNothing(dgvAssess.Tag) Then QIndex = IndexOfQuestionnaireContent(CInt(dgvAssess.Tag), Test)
        ' dgvAssess.Tag holds the shown questionnaire's number; with no questionnaire shown or no
        ' row selected, the handler beeps and stops.
        If QIndex < 0 Or SelectedIndex < 0 Then
            Beep()
            Exit Sub
        End If

        ' Compose the prompt.                                                                               '
        If ColumnsSpan <= 0 Or ColumnsSpan > Test.MarkPass - Test.MarkEmpty Then ColumnsSpan = 0
        ' Any span outside the range from zero to MarkPass minus MarkEmpty has just been set to 0,
        ' which removes the near-pass band. The ID is padded to three digits, so 7 appears as
        ' "007".
        Prompt += Format(Test.Contents(QIndex).ID, "000")
        ' The input box is prefilled only when a forced mark already exists, so blank means
        ' automatic.
        If Test.Contents(QIndex).ManualMark Then ManualMark = Test.Contents(QIndex).Mark
        If Not IsNothing(Test.Contents(QIndex).Student) Then
            ' The student's names are added to the prompt only when a student is linked to the
            ' questionnaire.
            Prompt += " (" & ActualFamilyName(Test.Contents(QIndex).ID, Test, "→") & ", " &
                ActualGivenName(Test.Contents(QIndex).ID, Test, D("N/A", -1)) & ")"
        End If

        Prompt += "." & vbCrLf & D("Enter a forced mark (between #m# and #M#) or leave blank for automatic assessment.", -1).Replace(
            "#m#", FormatMark(Test.MarkMin, Test.MarksStep, "#")).Replace("#M#",
            FormatMark(Test.MarkMax, Test.MarksStep, "#"))

        ' Show input dialog and update mark (if valid).                                                     '
        If WindowState = WindowState.Normal Then
            ' As in the levels filter, the window position is added only when the window is not
            ' maximised.
            InputDialogLocation.X += Left
            InputDialogLocation.Y += Top
        End If
        ' InputBox returns an empty string on Cancel as well as on blank input, so both clear the
        ' forced mark; a decimal comma is turned into a dot.
        MMarkResult = InputBox(Prompt, D("Manual mark", -1) & " - " & Title, ManualMark, CInt(InputDialogLocation.X),
            CInt(InputDialogLocation.Y)).Replace(",", ".")

        ' Update the manual mark flag.
        mnuManualMark.IsChecked = Not String.IsNullOrEmpty(MMarkResult)
        ' The menu check state and the questionnaire flag both follow whether a value was entered.
        Test.Contents(QIndex).ManualMark = Not String.IsNullOrEmpty(MMarkResult)

        ' Update assessment and mark.
        If String.IsNullOrEmpty(MMarkResult) Then
            ' Reset to automatic: just remove the user value.
            If String.IsNullOrEmpty(Test.Contents(QIndex).GivenAnswers) Then
                ' On reset, mark and assessment are cleared only for a questionnaire with no given
                ' answers; otherwise they are left as they are.
                Test.Contents(QIndex).Mark = ""
                Test.Contents(QIndex).Assessment = 0
            End If
        Else
            ' The stored mark is clamped; for example, with MarkMin 1 and MarkMax 10, an input of
            ' 12 is stored as 10.
            Test.Contents(QIndex).Mark = FormatMark(Math.Max(Test.MarkMin,
                Math.Min(Val(MMarkResult), Test.MarkMax)), Test.MarksStep, "0")
            ' With MarkPass 6 and span 0.5: 5.2 gives -2, 5.7 gives -1, and 6 or more gives 1;
            ' with span 0 the value -1 cannot occur.
            If Val(MMarkResult) < Test.MarkPass - ColumnsSpan Then
                Test.Contents(QIndex).Assessment = -2
            ElseIf Val(MMarkResult) < Test.MarkPass Then
                Test.Contents(QIndex).Assessment = -1
            Else
                Test.Contents(QIndex).Assessment = 1
            End If
        End If

        ' Instead of refreshing at once, the marks distribution timer is tagged True and started,
        ' and the grid selection is then put back to the row that was selected.
        T_MDCSTimer.Tag = True
        T_MDCSTimer.Start()
        dgvAssess.SelectedIndex = SelectedIndex

    End Sub


#End Region


End Class
