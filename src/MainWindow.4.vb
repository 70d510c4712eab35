' Handles the main window's startup, shutdown, keyboard shortcuts and resizing, plus importing an
' archive file. On first render it wires the timers, applies language and course, cleans leftover
' temporary files, binds menus and grids to the shared collections and Options, and fills the
' camera list, and only then reveals the main menus and sets T_Ready. On closing it treats the two
' save menu items as dirty flags, offers to save, and unless cancelled shuts down the camera and
' cleans temporary files again. Shortcuts reuse the menu click handlers. Archive import passes the
' file to the WinAddDB dialog, then rebuilds the category tree from ESCVbase.
Imports System.ComponentModel
Imports System.Management
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits Window

#Region "Window or Application event handlers"

    ''' <summary>
    ''' The enabled state of mnuSaveDB and mnuSaveTestData stands for unsaved changes. Yes saves
    ''' whatever is pending and closes, No closes without saving, and Cancel sets e.Cancel. With
    ''' nothing pending, a plain exit confirmation follows, but only while Me.Tag is Nothing.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        'Are we changing something?
        If mnuSaveDB.IsEnabled Or mnuSaveTestData.IsEnabled Then
            Dim Supplement As String
            ' Picks one of three prompts: both kinds pending gives the combined question, only
            ' test data gives the test-data one, and the remaining case is archive only.
            If mnuSaveDB.IsEnabled And mnuSaveTestData.IsEnabled Then Supplement = D("Save changes to archive and current test data before exiting RALMEVAN?", -1) Else If mnuSaveTestData.IsEnabled Then Supplement = D("Save changes to current test data before exiting RALMEVAN?", -1) Else Supplement = D("Save changes to archive before exiting RALMEVAN?", -1)
            ' vbDefaultButton3 makes Cancel the default button, so pressing Enter neither saves
            ' nor discards.
            Dim Ans = MsgBox(Supplement, vbYesNoCancel + vbQuestion + vbDefaultButton3, Title)
            If Ans <> MsgBoxResult.Cancel Then
                If Ans = MsgBoxResult.Yes Then
                    'Save everything:
                    If mnuSaveDB.IsEnabled Then SaveDB_Click(Me, Nothing)
                    ' The False argument goes to SaveTestData unchanged; SaveDB_Click is reused
                    ' with no event args.
                    If mnuSaveTestData.IsEnabled Then SaveTestData(False)
                End If
            Else
                ' Cancelling here also skips the camera shutdown and cleanup below, which test
                ' e.Cancel.
                e.Cancel = True
            End If
        Else
            ' A non-Nothing Tag suppresses the exit confirmation, so the window closes without
            ' asking.
            If IsNothing(Me.Tag) Then
                'Do we really want to exit?
                Dim ans As MsgBoxResult = MsgBox(D("Exit RALMEVAN?", -1), MsgBoxStyle.Question + vbYesNo + vbDefaultButton2, Me.Title)
                ' No is the default button here, so Enter keeps the program open.
                If ans = MsgBoxResult.No Then e.Cancel = True
            End If
        End If

        'Clean temporary files accumulatedd in the tempdir (if any):
        If Not e.Cancel Then
            'Close the camera:
            If T_CameraStatus <> CameraStatus.SwitchedOff Then T_CameraStatus = CameraStatus.ShuttingDown 'Stop capture and release
            ' Removes temporary files matching the program's prefix, the same pattern used again
            ' at startup.
            FileCleaner(System.IO.Path.GetTempPath, "RALMEVAN*", False)
            SendStatusMessage(D("Closing RALMEVAN.", -1), False, False, True)
            ' The server log gets its closing line only when the TCP server was started in this
            ' session.
            If Options.TCPServerStarted Then SaveText(My.Application.HomePath & "ESCVserver.log", FormatStatusMessage(D("ESCVserver offline.", -1), False, True), "", True)
        End If

    End Sub

    ''' <summary>
    ''' Runs after the window has first been rendered. Timers are hooked up first so their Tick
    ''' handlers exist before anything can start them, and T_Ready is set only after menus, bindings
    ''' and the camera list are prepared.
    ''' </summary>
    Private Sub MainWindow_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered

        'I just use this procedure, triggered after the Form is loaded and visible, as AutoExec:
        Randomize()
        ' Each Tick event is wired here once; the handlers stay attached for the window's
        ' lifetime.
        AddHandler DB_Timer.Tick, AddressOf DBTimerTick
        AddHandler StatusTimer.Tick, AddressOf StatusTimerTick
        AddHandler T_MDCSTimer.Tick, AddressOf MarksDistributionColumnsSpanTimerTick
        AddHandler T_ResizeTimer.Tick, AddressOf ResizeTimerTick
        ' Stored once for the session.
        ComputerID = GetComputerID()

        'Initial document language:
        If Options.Language = "IT" Then Language_Click(mnuIT, Nothing) Else Language_Click(mnuEN, Nothing)

        'Course overrides the language:
        LoadCourse(True)

        'Clean temporary files accumulatedd in the tempdir (if any) while closing the previos session:
        FileCleaner(System.IO.Path.GetTempPath, "RALMEVAN*", False)

        'Clear log on startup?
        If Options.ClearLogOnStartup Then FileCleaner(My.Application.HomePath, "RALMEVAN.log", False) Else mnuStatus.Visibility = Visibility.Visible
        ' The two log options are tested separately; if either log is kept, mnuStatus becomes
        ' visible so its contents can be viewed.
        If Options.TCPClearLogOnStartup Then FileCleaner(My.Application.HomePath, "ESCVserver.log", False) Else mnuStatus.Visibility = Visibility.Visible

        'Loading pre-defined tests:
        PopulateTestList()

        'Questions with checkboxes:
        dgvQuestionsDB.ItemsSource = DB_SelQs
        ' Both grids bind to the shared collections, so later code changes DB_SelQs and T_SelQs
        ' rather than resetting ItemsSource.
        dgvQuestionsTest.ItemsSource = T_SelQs
        mnuAskForSignature.DataContext = Options
        ' Binding these menu items to Options lets their checked state follow the option values
        ' directly.
        mnuSuggestEquivalentDispensation.DataContext = Options

        'Edit questionnaire template:
        mnuEditQuestionnaireTemplate.IsEnabled = Not String.IsNullOrEmpty(Options.PathAssets)

        'Preset mnu tags:
        mnuSearchQDB.Tag = -1
        ' Both search items start at -1 before any search has run.
        mnuSearchQTest.Tag = -1

        'Edit report and wrapper templates:
        mnuEditReportTemplate.IsEnabled = Not String.IsNullOrEmpty(Options.PathAssets)
        ' Templates can only be edited when an assets folder is configured; an empty or missing
        ' path disables both items.
        mnuEditWrapperTemplate.IsEnabled = Not String.IsNullOrEmpty(Options.PathAssets)

        'Start camera capture:
        RefreshCamerasList_Click(Me, Nothing)

        'Load source images from resources following the user's preferences:
        SetImagesSource()

        ' Enabled only when Averages already holds entries at startup.
        mnuShowAveragesCSV.IsEnabled = Averages.Count > 0

        'Bind options with menu items
        mnuTermsAverages.DataContext = Options
        ' Same binding to Options as the other averages menu items.
        mnuTermsAveragesOnly.DataContext = Options
        mnuTermsAveragesIncludeLast.DataContext = Options
        mnuShowAveragesIndexes.DataContext = Options
        ' Follows the same assets-path rule as the other template editors.
        mnuEditRecordsTemplate.IsEnabled = Not String.IsNullOrEmpty(Options.PathAssets)

        ' The "$$$" placeholder in the message is replaced with the window title.
        SendStatusMessage(D("Starting ""$$$"".", -1).Replace("$$$", Me.Title), False, False, True)
        ' The added item copies mnuMain's colours so it matches the main menu.
        mnuStatus.Items.Add(New MenuItem() With {.Background = mnuMain.Background, .Foreground = mnuMain.Foreground, .Header = D("Show complete warnings' log", -1), .IsEnabled = True})

        'Correct distribution?
        Dim Check = CheckDistribution()
        ' CheckDistribution returns "OK" or the list of missing files. The "???" placeholder is
        ' replaced with the application version, and the list follows after a blank line.
        If Check <> "OK" Then MsgBox(D("RALMEVAN is not able to find some files it needs. Please, restore them from a distribution of RALMEVAN v???" & vbCrLf & "These are the missing files:", -1).Replace("???", My.Application.Version) & vbNewLine & vbNewLine & Check, vbExclamation, "RALMEVAN by Jane Smith")

        'Show everything and turn on some widgets:
        cmdOpenManager.Visibility = Visibility.Visible
        ' The three open buttons are shown together once setup has finished.
        cmdOpenAssessment.Visibility = Visibility.Visible
        cmdOpenAverages.Visibility = Visibility.Visible
        ' Tag holds the enabled state decided earlier; it is assigned here with an implicit
        ' conversion to Boolean.
        mnuOpenAverages.IsEnabled = mnuOpenAverages.Tag
        mnuMain.Visibility = Visibility.Visible
        ' Hides the splash image now that the main menu is visible.
        imgRALMEVAN.Visibility = Visibility.Collapsed
        ' Set only after all the setup above has completed.
        T_Ready = True
        ' Invoked directly with no event args so the current camera filter checks are applied once
        ' at startup.
        CameraFilters_CheckedChange(Me, Nothing)

        'TCP Server?
        If Options.TCPStartServerOnStartup Then StartTCPServer()

    End Sub

    ''' <summary>
    ''' Shortcuts go through the same handlers as the menus. Most of them require that the target
    ''' menu item is enabled and that the matching view (manager, assessment or averages) is
    ''' checked, so one key can do different things in different views.
    ''' </summary>
    Private Sub MainWindow_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown

        ' Modifier state is read from the keyboard directly, for left and right keys alike, and
        ' checked before each group of keys.
        Dim AltPressed = Input.Keyboard.IsKeyDown(Key.LeftAlt) Or Input.Keyboard.IsKeyDown(Key.RightAlt)
        Dim CtrlPressed = Input.Keyboard.IsKeyDown(Key.LeftCtrl) Or Input.Keyboard.IsKeyDown(Key.RightCtrl)
        Dim ShiftPressed = Input.Keyboard.IsKeyDown(Key.LeftShift) Or Input.Keyboard.IsKeyDown(Key.RightShift)

        'Without modifiers:
        If Not AltPressed And Not CtrlPressed And Not ShiftPressed Then
            ' F1 with no modifiers shows the about information.
            If e.Key = Key.F1 Then If mnuShowInfoAbout.IsEnabled Then ShowInfoAbout_Click(mnuShowInfoAbout, Nothing)
            ' In a single-line If the Else binds to the innermost If. F3 therefore repeats the
            ' category search while "search next" is enabled, and otherwise opens a new category
            ' search if that item is enabled.
            If e.Key = Key.F3 Then If mnuOpenManager.IsChecked Then If mnuSearchNextCatDB.IsEnabled Then SearchCat() Else If mnuSearchCatDB.IsEnabled Then Search_Click(mnuSearchCatDB, Nothing)
            ' In the assessment view, F3 instead searches the selected question in the
            ' questionnaires.
            If e.Key = Key.F3 Then If mnuOpenAssessment.IsChecked Then If mnuSearchQuestionInQuestionnaires.IsEnabled Then SearchQuestionInQuestionnaires_Click(mnuSearchQuestionInQuestionnaires, Nothing)
            ' F7 and F8 add the selected questions to, or remove them from, the test; Shift+F7 and
            ' Shift+F8 below work on all questions and on categories.
            If e.Key = Key.F7 Then If mnuOpenManager.IsChecked Then If mnuAddSelToTest.IsEnabled Then AddToTest_Click(mnuAddSelToTest, Nothing)
            ' Applies only when the manager view is checked.
            If e.Key = Key.F8 Then If mnuOpenManager.IsChecked Then If mnuRemoveQsFromTest.IsEnabled Then RemoveQsFromTest_Click(mnuRemoveQsFromTest, Nothing)
        End If

        'Without Alt and Ctrl:
        If Not AltPressed And Not CtrlPressed Then
            ' Shift alone, without Alt or Ctrl.
            If ShiftPressed Then
                ' Shift+F1 opens the readme.
                If e.Key = Key.F1 Then If mnuShowReadMe.IsEnabled Then ShowReadMe_Click(mnuShowReadMe, Nothing)
                ' The fallback Search_Click is not gated by IsEnabled, unlike most shortcuts.
                If e.Key = Key.F3 Then If mnuOpenManager.IsChecked Then If mnuSearchNextQTest.IsEnabled Then SearchQTest(False) Else Search_Click(mnuSearchQTest, Nothing)
                ' Same gating as F7, but adds every question.
                If e.Key = Key.F7 Then If mnuOpenManager.IsChecked Then If mnuAddAllToTest.IsEnabled Then AddToTest_Click(mnuAddAllToTest, Nothing)
                ' Removes whole categories instead of single questions.
                If e.Key = Key.F8 Then If mnuOpenManager.IsChecked Then If mnuRemoveCatsFromTest.IsEnabled Then RemoveCatsFromTest_Click(mnuRemoveCatsFromTest, Nothing)
            End If
        End If

        'With Ctrl only:
        If Not AltPressed Then
            ' Ctrl alone, without Alt or Shift.
            If CtrlPressed Then
                ' Only when Shift is not also held.
                If Not ShiftPressed Then
                    'Numeric top keys:
                    Dim ndx As Integer
                    ' Maps digit keys to a zero-based index, with 0 as the last: Ctrl+1 gives
                    ' (1+9) Mod 10 = 0, Ctrl+2 gives 1, and Ctrl+0 gives 9 Mod 10 = 9. Other keys
                    ' give -1.
                    If e.Key >= Key.D0 And e.Key <= Key.D9 Then ndx = CInt(e.Key - Key.D0 + 9) Mod 10 Else ndx = -1
                    ' Selects the entry and calls Open_Click with a synthetic MouseDoubleClick
                    ' event whose source is the list, so the handler treats the key like a
                    ' double-click on that entry.
                    If ndx >= 0 AndAlso ndx < lstOpenAssessment.Items.Count Then If CType(mnuOpenAssessment.Items(ndx), MenuItem).IsEnabled Then lstOpenAssessment.SelectedIndex = ndx : Open_Click(lstOpenAssessment, New RoutedEventArgs With {.RoutedEvent = Control.MouseDoubleClickEvent, .Source = lstOpenAssessment})

                    'Alphabet keys:
                    If e.Key = Key.A Then If mnuOpenAverages.IsEnabled Then Open_Click(mnuOpenAverages, Nothing)
                    ' Ctrl+D saves the archive in the manager view; in the assessment view it
                    ' toggles mnuTrashRawScans instead.
                    If e.Key = Key.D Then If mnuOpenManager.IsChecked Then If mnuSaveDB.IsEnabled Then SaveDB_Click(mnuSaveDB, Nothing)
                    ' Toggling IsChecked flips the option without calling any click handler.
                    If e.Key = Key.D Then If mnuOpenAssessment.IsChecked Then If mnuTrashRawScans.IsEnabled Then mnuTrashRawScans.IsChecked = Not mnuTrashRawScans.IsChecked
                    If e.Key = Key.E Then If mnuOpenManager.IsChecked Then If mnuModifyQ.IsEnabled Then ModifyQ_Click(mnuModifyQ, Nothing)
                    ' Ctrl+E, Ctrl+J and Ctrl+P in the assessment view all call EditAnswers_Click;
                    ' the menu item passed as sender tells it which format to show.
                    If e.Key = Key.E Then If mnuOpenAssessment.IsChecked Then If mnuShowJPEG.IsEnabled Then EditAnswers_Click(mnuShowJPEG, Nothing)
                    If e.Key = Key.F Then If mnuOpenManager.IsChecked Then If mnuLevelsFilter.IsEnabled Then LevelsFilter_Click(mnuLevelsFilter, Nothing)
                    If e.Key = Key.F Then If mnuOpenAssessment.IsChecked Then If mnuPublishTest.IsEnabled Then PublishTest_Click(mnuPublishTest, Nothing)
                    ' Ctrl+F publishes averages when the averages view is checked.
                    If e.Key = Key.F Then If mnuOpenAverages.IsChecked Then If mnuPublishAverages.IsEnabled Then PublishAverages_Click(mnuPublishAverages, Nothing)
                    ' Ctrl+G opens the manager and needs only the item to be enabled, not a
                    ' checked view.
                    If e.Key = Key.G Then If mnuOpenManager.IsEnabled Then Open_Click(mnuOpenManager, Nothing)
                    ' Ctrl+H toggles question display in the manager view.
                    If e.Key = Key.H Then If mnuOpenManager.IsChecked Then If mnuShowQuestions.IsEnabled Then mnuShowQuestions.IsChecked = Not mnuShowQuestions.IsChecked
                    If e.Key = Key.I Then If mnuOpenAssessment.IsChecked Then If mnuImportAnswers.IsEnabled Then ImportAnswers_Click(mnuImportAnswers, Nothing)
                    If e.Key = Key.I Then If mnuOpenAverages.IsChecked Then If mnuTermsAveragesIncludeLast.IsEnabled Then mnuTermsAveragesIncludeLast.IsChecked = Not mnuTermsAveragesIncludeLast.IsChecked
                    ' Same handler as Ctrl+E, with a different sender.
                    If e.Key = Key.J Then If mnuOpenAssessment.IsChecked Then If mnuShowJPG.IsEnabled Then EditAnswers_Click(mnuShowJPG, Nothing)
                    ' Ctrl+L shows the students in the manager view.
                    If e.Key = Key.L Then If mnuOpenManager.IsChecked Then If mnuShowStudents.IsEnabled Then ShowStudents_Click(mnuShowStudents, Nothing)
                    ' Ctrl+M returns to the main view from any view.
                    If e.Key = Key.M Then If mnuOpenMain.IsEnabled Then Open_Click(mnuOpenMain, Nothing)
                    If e.Key = Key.N Then If mnuOpenManager.IsChecked Then If mnuNewCatDB.IsEnabled Then NewCatDB_Click(mnuNewCatDB, Nothing)
                    ' Preview and create share one handler, which is told apart by sender: Ctrl+O
                    ' previews here, Ctrl+Shift+O previews compensated questionnaires, and
                    ' Ctrl+Shift+T creates them.
                    If e.Key = Key.O Then If mnuOpenManager.IsChecked Then If mnuPreviewQuestionnaire.IsEnabled Then PreviewCreateQuestionnaire_Click(mnuPreviewQuestionnaire, Nothing)
                    If e.Key = Key.O Then If mnuOpenAssessment.IsChecked Then If mnuPublishAssessedOnly.IsEnabled Then mnuPublishAssessedOnly.IsChecked = Not mnuPublishAssessedOnly.IsChecked
                    ' Ctrl+O in the averages view toggles averages-only.
                    If e.Key = Key.O Then If mnuOpenAverages.IsChecked Then If mnuTermsAveragesOnly.IsEnabled Then mnuTermsAveragesOnly.IsChecked = Not mnuTermsAveragesOnly.IsChecked
                    If e.Key = Key.P Then If mnuOpenManager.IsChecked Then If mnuPrintQuestionnaires.IsEnabled Then PrintQuestionnaires_Click(mnuPrintQuestionnaires, Nothing)
                    If e.Key = Key.P Then If mnuOpenAssessment.IsChecked Then If mnuShowPNG.IsEnabled Then EditAnswers_Click(mnuShowPNG, Nothing)
                    ' Ctrl+P prints averages in the averages view.
                    If e.Key = Key.P Then If mnuOpenAverages.IsChecked Then If mnuPrintAverages.IsEnabled Then PrintAverages_Click(mnuPrintAverages, Nothing)
                    ' New and paste share a handler; mnuNewQ here, mnuPasteQ for Ctrl+Shift+V.
                    If e.Key = Key.Q Then If mnuOpenManager.IsChecked Then If mnuNewQ.IsEnabled Then NewAndPasteQ_Click(mnuNewQ, Nothing)
                    ' Ctrl+Q shows the selected questionnaire in the assessment view.
                    If e.Key = Key.Q Then If mnuOpenAssessment.IsChecked Then If mnuShowPDF.IsEnabled Then ShowSelectedQuestionnaire_Click(mnuShowPDF, Nothing)
                    If e.Key = Key.R Then If mnuOpenManager.IsChecked Then If mnuRenameCatDB.IsEnabled Then RenameCatDB_Click(mnuRenameCatDB, Nothing)
                    If e.Key = Key.R Then If mnuOpenAssessment.IsChecked Then If mnuShowReport.IsEnabled Then ShowReport_Click(mnuShowReport, Nothing)
                    ' Ctrl+R saves records in the averages view.
                    If e.Key = Key.R Then If mnuOpenAverages.IsChecked Then If mnuSaveRecords.IsEnabled Then SaveRecords_Click(mnuSaveRecords, Nothing)
                    If e.Key = Key.S Then If mnuOpenManager.IsChecked Then If mnuShowQsDB.IsEnabled Then ShowQs_Click(mnuShowQsDB, Nothing)
                    ' Ctrl+S shows the averages CSV in the averages view.
                    If e.Key = Key.S Then If mnuOpenAverages.IsChecked Then If mnuShowAveragesCSV.IsEnabled Then ShowAveragesCSV_Click(mnuShowAveragesCSV, Nothing)
                    ' Ctrl+T saves test data from either the manager or the assessment view,
                    ' checking the save item of that view. It always passes mnuSaveTestData as the
                    ' sender.
                    If e.Key = Key.T Then If (mnuOpenManager.IsChecked And mnuSaveTestData.IsEnabled) Or (mnuOpenAssessment.IsChecked And mnuSaveTestDataAss.IsEnabled) Then SaveTestData_Click(mnuSaveTestData, Nothing)
                    ' Ctrl+T in the averages view toggles index display.
                    If e.Key = Key.T Then If mnuOpenAverages.IsChecked Then If mnuShowAveragesIndexes.IsEnabled Then mnuShowAveragesIndexes.IsChecked = Not mnuShowAveragesIndexes.IsChecked
                    If e.Key = Key.U Then If mnuOpenManager.IsChecked Then If mnuTestLabel.IsEnabled Then TestLabel_Click(mnuTestLabel, Nothing)
                    If e.Key = Key.U Then If mnuOpenAssessment.IsChecked Then If mnuUseAsID.IsEnabled Then UseAsID_Click(mnuUseAsID, Nothing)
                    ' Ctrl+U toggles averages by term in the averages view.
                    If e.Key = Key.U Then If mnuOpenAverages.IsChecked Then If mnuTermsAverages.IsEnabled Then mnuTermsAverages.IsChecked = Not mnuTermsAverages.IsChecked
                    If e.Key = Key.W Then If mnuOpenManager.IsChecked Then If mnuShowQInSubtree.IsEnabled Then mnuShowQInSubtree.IsChecked = Not mnuShowQInSubtree.IsChecked
                    If e.Key = Key.W Then If mnuOpenAssessment.IsChecked Then If mnuShowWrapper.IsEnabled Then ShowWrapper_Click(mnuShowWrapper, Nothing)
                    ' Ctrl+W sets a weight in the averages view.
                    If e.Key = Key.W Then If mnuOpenAverages.IsChecked Then If mnuSetWeight.IsEnabled Then SetWeight_Click(mnuSetWeight, Nothing)
                    ' Ctrl+F1 works in any view when the item is enabled.
                    If e.Key = Key.F1 Then If mnuSendDonation.IsEnabled Then SendDonation_Click(mnuSendDonation, Nothing)
                    ' Ctrl+F3 repeats the archive question search, or starts one when "search
                    ' next" is disabled.
                    If e.Key = Key.F3 Then If mnuOpenManager.IsChecked Then If mnuSearchNextQDB.IsEnabled Then SearchQDB(False) Else Search_Click(mnuSearchQDB, Nothing)
                End If
            End If
        End If

        'With Ctrl and Shift (not Alt):
        If Not AltPressed Then
            ' Ctrl and Shift together, without Alt.
            If CtrlPressed Then
                If ShiftPressed Then
                    ' Ctrl+Shift+Delete deletes the question in the manager view.
                    If e.Key = Key.Delete Then If mnuOpenManager.IsChecked Then If mnuDeleteQ.IsEnabled Then DeleteQ_Click(mnuDeleteQ, Nothing)
                    ' One handler covers activate, deactivate and invert for selected or all
                    ' questions; the sender item decides which is done.
                    If e.Key = Key.A Then If mnuOpenManager.IsChecked Then If mnuActivateSelQs.IsEnabled Then DeActivateQs_Click(mnuActivateSelQs, Nothing)
                    ' Ctrl+Shift+A toggles the autogamma camera filter in the assessment view.
                    If e.Key = Key.A Then If mnuOpenAssessment.IsChecked Then If mnuCameraFilterAutogamma.IsEnabled Then mnuCameraFilterAutogamma.IsChecked = Not mnuCameraFilterAutogamma.IsChecked
                    If e.Key = Key.B Then If mnuOpenManager.IsChecked Then If mnuCopyTestCats.IsEnabled Then CopyTestCats_Click(mnuCopyTestCats, Nothing)
                    ' Ctrl+Shift+C copies the question in the manager view and runs the
                    ' power-histogram filter in the assessment view.
                    If e.Key = Key.C Then If mnuOpenManager.IsChecked Then If mnuCopyQ.IsEnabled Then CopyQ_Click(mnuCopyQ, Nothing)
                    If e.Key = Key.C Then If mnuOpenAssessment.IsChecked Then If mnuCameraFilterPowerHistogram.IsEnabled Then CameraFilterPowerHistogram_Click(mnuCameraFilterPowerHistogram, Nothing)
                    If e.Key = Key.D Then If mnuOpenManager.IsChecked Then If mnuDeactivateSelQs.IsEnabled Then DeActivateQs_Click(mnuDeactivateSelQs, Nothing)
                    If e.Key = Key.E Then If mnuOpenManager.IsChecked Then If mnuEmptyDBQsClipboard.IsEnabled Then EmptyDBQsClipboard_Click(mnuEmptyDBQsClipboard, Nothing)
                    If e.Key = Key.F Then If mnuFTPSettings.IsEnabled Then FTPSettings_Click(mnuFTPSettings, Nothing)
                    If e.Key = Key.G Then If mnuOpenManager.IsChecked Then If mnuEmptyTestCatsClipboard.IsEnabled Then EmptyTestCatsClipboard_Click(mnuEmptyTestCatsClipboard, Nothing)
                    ' Ctrl+Shift+H inverts the selected questions' state.
                    If e.Key = Key.H Then If mnuOpenManager.IsChecked Then If mnuInvertSelQs.IsEnabled Then DeActivateQs_Click(mnuInvertSelQs, Nothing)
                    If e.Key = Key.I Then If mnuTCPSettings.IsEnabled Then TCPSettings_Click(mnuTCPSettings, Nothing)
                    If e.Key = Key.K Then If mnuOpenManager.IsChecked Then If mnuInvertAllQs.IsEnabled Then DeActivateQs_Click(mnuInvertAllQs, Nothing)
                    If e.Key = Key.L Then If mnuLaTeXSettings.IsEnabled Then LaTeXSettings_Click(mnuLaTeXSettings, Nothing)
                    ' Ctrl+Shift+M opens manual marking in the assessment view.
                    If e.Key = Key.M Then If mnuOpenAssessment.IsChecked Then If mnuManualMark.IsEnabled Then ManualMark_Click(mnuManualMark, Nothing)
                    If e.Key = Key.N Then If mnuOpenManager.IsChecked Then If mnuPasteTestCats.IsEnabled Then PasteTestCats_Click(mnuPasteTestCats, Nothing)
                    ' Same handler as Ctrl+O, with the compensated preview item as sender.
                    If e.Key = Key.O Then If mnuOpenManager.IsChecked Then If mnuPreviewCompensatedQuestionnaire.IsEnabled Then PreviewCreateQuestionnaire_Click(mnuPreviewCompensatedQuestionnaire, Nothing)
                    If e.Key = Key.P Then If mnuOpenManager.IsChecked Then If mnuCopyQsWithNames.IsEnabled Then CopyQsWithNames_Click(mnuCopyQsWithNames, Nothing)
                    If e.Key = Key.R Then If mnuOpenManager.IsChecked Then If mnuDeactivateAllQs.IsEnabled Then DeActivateQs_Click(mnuDeactivateAllQs, Nothing)
                    ' Ctrl+Shift+R creates the report in the assessment view.
                    If e.Key = Key.R Then If mnuOpenAssessment.IsChecked Then If mnuCreateReport.IsEnabled Then CreateReport_Click(mnuCreateReport, Nothing)
                    If e.Key = Key.S Then If mnuOpenManager.IsChecked Then If mnuShowQsTest.IsEnabled Then ShowQs_Click(mnuShowQsTest, Nothing)
                    ' Ctrl+Shift+S toggles histogram stretching in the assessment view.
                    If e.Key = Key.S Then If mnuOpenAssessment.IsChecked Then If mnuCameraFilterStretchHistogram.IsEnabled Then mnuCameraFilterStretchHistogram.IsChecked = Not mnuCameraFilterStretchHistogram.IsChecked
                    If e.Key = Key.T Then If mnuOpenManager.IsChecked Then If mnuCreateQuestionnaires.IsEnabled Then PreviewCreateQuestionnaire_Click(mnuCreateQuestionnaires, Nothing)
                    ' Ctrl+Shift+U toggles colours in the assessment view.
                    If e.Key = Key.U Then If mnuOpenAssessment.IsChecked Then If mnuColours.IsEnabled Then mnuColours.IsChecked = Not mnuColours.IsChecked
                    If e.Key = Key.V Then If mnuOpenManager.IsChecked Then If mnuPasteQ.IsEnabled Then NewAndPasteQ_Click(mnuPasteQ, Nothing)
                    If e.Key = Key.W Then If mnuOpenManager.IsChecked Then If mnuActivateAllQs.IsEnabled Then DeActivateQs_Click(mnuActivateAllQs, Nothing)
                    ' Ctrl+Shift+W creates the wrapper in the assessment view.
                    If e.Key = Key.W Then If mnuOpenAssessment.IsChecked Then If mnuCreateWrapper.IsEnabled Then CreateWrapper_Click(mnuCreateWrapper, Nothing)
                    If e.Key = Key.X Then If mnuOpenManager.IsChecked Then If mnuCutQ.IsEnabled Then CutQ_Click(mnuCutQ, Nothing)
                    ' Ctrl+Shift+X and Ctrl+Shift+Y cut a question and cut test categories.
                    If e.Key = Key.Y Then If mnuOpenManager.IsChecked Then If mnuCutTestCats.IsEnabled Then CutTestCats_Click(mnuCutTestCats, Nothing)
                    ' Ctrl+Shift+F3 jumps to the selected question in the archive.
                    If e.Key = Key.F3 Then If mnuOpenManager.IsChecked Then If mnuGoToQuestionInDB.IsEnabled Then GoToQuestionInDB_Click(mnuGoToQuestionInDB, Nothing)

                    'Function keys:
                    Dim ndx As Integer
                    ' F1 to F12 give ndx 0 to 11, because the function key values in the Key enum
                    ' are consecutive; any other key gives -1 and is skipped.
                    If e.Key >= Key.F1 AndAlso e.Key <= Key.F12 Then ndx = CInt(e.Key - Key.F1) Else ndx = -1
                    ' The image-source entries start at item 3, since ndx - 2 + T_FirstCamera = ndx + 3. F1
                    ' selects item 3 and F3 selects item 5. The bound ndx <= Count - 4 keeps ndx +
                    ' 3 within the items. The chosen MenuItem is passed as Source so the handler
                    ' knows which entry was picked.
                    If ndx >= 0 AndAlso ndx <= mnuSetImagesSource.Items.Count + 1 - T_FirstCamera AndAlso mnuOpenAssessment.IsChecked AndAlso CType(mnuSetImagesSource.Items(ndx - 2 + T_FirstCamera), MenuItem).IsEnabled Then SetImagesSource_Click(mnuSetImagesSource, New RoutedEventArgs With {.RoutedEvent = UIElement.MouseLeftButtonDownEvent, .Source = CType(mnuSetImagesSource.Items(ndx - 2 + T_FirstCamera), MenuItem)})

                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Restarting the timer on every size change delays ResizeTimerTick until resizing has paused
    ''' for a full timer interval, so layout work runs once per drag instead of once per event.
    ''' </summary>
    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        T_ResizeTimer.Stop()
        T_ResizeTimer.Start()
    End Sub

#End Region

#Region "Archive Import"

    ''' <summary>
    ''' Picks an XML archive, lets the WinAddDB dialog import it, and then rebuilds the category
    ''' tree and marks the archive modified.
    ''' </summary>
    Private Sub AddDB_Click(sender As Object, e As RoutedEventArgs) Handles mnuAddDB.Click

        'Ask filename, open dialog to find and select an XML file
        ' Finally, show the Tree of loaded Categories of Questions.

        Dim FileDialog As OpenFileDialog = New OpenFileDialog() With {.CheckFileExists = True, .DereferenceLinks = True, .FileName = "", .Filter = D("XML files (*.xml)|*.xml|All files (*.*)|*.*", -1), .Multiselect = False, .Title = D("Archive to be imported:", -1), .ValidateNames = True}

        ' ShowDialog returns a nullable Boolean; only True continues, while cancel or no result
        ' does nothing.
        If FileDialog.ShowDialog Then
            'Load file!
            Dim fileName = FileDialog.FileName 'This will be the source of Categories AND Questions to be imported.
            ' Checks the path again before handing it on, even though the dialog already requires
            ' an existing file.
            If Not String.IsNullOrEmpty(fileName) AndAlso IO.File.Exists(fileName) Then
                ' The file path reaches the WinAddDB dialog through Tag, and its outcome comes
                ' back in ResultString.
                Dim CheckDB As New WinAddDB With {.Owner = Me, .Tag = fileName}

                ' A True result means the dialog finished; its message in ResultString is reported
                ' either way.
                If CheckDB.ShowDialog Then
                    ' The limit case is found by exact comparison with the same text built the
                    ' same way, with "###" replaced by 100. If the text differs in any way it will
                    ' not match, and the code will go on to rebuild the tree.
                    If CheckDB.ResultString = D("Sorry, the archive of this demo version of RALMEVAN may contain a maximum of ### questions: please, consider making a donation or actively contributing in the development of RALMEVAN if you are interested in the unrestricted version.", -1).Replace("###", Format(100, "")) Then
                        SendStatusMessage(CheckDB.ResultString, True, True, False)
                        ' Leaves the tree, selections and save state as they were before the
                        ' import.
                        Exit Sub
                    End If
                    ' A normal result is reported with different flags from the limit message
                    ' above.
                    SendStatusMessage(CheckDB.ResultString, False, True, False)

                    'Re-create the CatTree:
                    DB_SelQs.Clear()
                    ' Rebuilds the tree from ESCVbase after clearing the selection list, so no
                    ' rows remain for questions from the old tree.
                    DB_CatTree = CreateCategoryTree(ESCVbase, D("ESCVbase [EN]", -1))
                    ' These search and filter items are enabled only when ESCVbase holds at least
                    ' one entry.
                    mnuShowQInSubtree.IsEnabled = ESCVbase.Count > 0
                    mnuSearchCatDB.IsEnabled = ESCVbase.Count > 0
                    mnuLevelsFilter.IsEnabled = ESCVbase.Count > 0
                    ' Reassigning ItemsSource shows the new tree object in the view.
                    trvCatListDB.ItemsSource = DB_CatTree

                    'Show and Open Tree, select the first category
                    SelectAndOpenAndSubject()

                    'DB Modified
                    mnuSaveDB.IsEnabled = True
                End If
            End If
        End If

    End Sub

#End Region

End Class
