' Sets the display text of the main window's menus, menu shortcut hints, toolbar labels, check
' boxes and grid column headers, passing each source phrase through D with -1. Many headers also
' show live state in brackets or through placeholders: working paths, the image source, the
' merging mode, the start of the school year and the selected averages column. Several phrases
' serve both as a one-line menu header, with line breaks turned into spaces, and as a toolbar
' label that keeps its breaks. A few headers are left to separate Refresh helpers and to the
' camera filter handler. The method reads Options, T_CameraStatus, T_FirstCamera and T_Label.
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports DirectShowLib
Imports Emgu.CV
Imports Emgu.CV.Structure

Partial Public Class MainWindow
    Inherits Window

    ' subroutine used to translate all labels of this window
    Private Sub Translate()
        ' A leading underscore in a WPF menu header marks the access key, so "_File" can be opened
        ' with Alt+F. These prefixes are kept in the phrases passed to D.
        mnuFile.Header = D("_File", -1)
        mnuOpenMain.Header = D("Main window", -1)
        ' InputGestureText only displays a hint next to the item and binds no key. The shortcut
        ' itself has to be handled elsewhere, so changing this text does not change the key. The
        ' modifier word goes through D while the key letter is appended as it stands.
        mnuOpenMain.InputGestureText = D("Ctrl+", -1) & "M"
        ' The phrase keeps its vbCrLf, so it is the same phrase used for txtOpenManager further
        ' down. The Replace turns every break into a space, so the menu header fits on one line
        ' while the toolbar text stays stacked.
        mnuOpenManager.Header = D("Manage archive" & vbCrLf & "and tests", -1).Replace(vbCrLf, " ")
        mnuOpenManager.InputGestureText = D("Ctrl+", -1) & "G"
        mnuOpenAssessment.Header = D("Assess" & vbCrLf & "questionnaires", -1).Replace(vbCrLf, " ")
        ' Numbers at most the first ten assessment sub-items. The digit is ChrW(48 + (I + 1) Mod
        ' 10): I = 0 gives "1", I = 8 gives "9", and I = 9 gives (10 Mod 10) = 0, so "0". An empty
        ' submenu makes the upper bound -1, and the loop does not run.
        For I = 0 To Math.Min(mnuOpenAssessment.Items.Count - 1, 9)
            If I < 10 Then _
                CType(mnuOpenAssessment.Items(I), MenuItem).InputGestureText = D("Ctrl+", -1) & ChrW(48 + (I + 1) Mod 10)
        Next
        mnuOpenAverages.Header = D("Averages and records", -1)
        mnuOpenAverages.InputGestureText = D("Ctrl+", -1) & "A"
        mnuExit.Header = D("Exit RALMEVAN", -1)
        mnuExit.InputGestureText = D("Alt+", -1) & "F4"
        mnuESCVbase.Header = D("_Archive", -1)
        mnuShowQInSubtree.Header = D("Show whole" & vbCrLf & "subtree", -1).Replace(vbCrLf, " ")
        mnuShowQInSubtree.InputGestureText = D("Ctrl+", -1) & "W"
        mnuSearchCatDB.Header = D("Search category", -1) & "..."
        mnuSearchNextCatDB.Header = D("Search next category", -1)
        mnuSearchNextCatDB.InputGestureText = "F3"
        mnuSearchQDB.Header = D("Search question", -1) & "..."
        mnuSearchNextQDB.Header = D("Search next question", -1)
        mnuSearchNextQDB.InputGestureText = D("Ctrl+", -1) & "F3"
        ' The current level filter, as returned by OptionsLevelsFilter_ToString(False), is shown
        ' in brackets. The toolbar label later uses the same text but puts a line break before the
        ' bracket.
        mnuLevelsFilter.Header = D("Filter levels", -1) & " [" & OptionsLevelsFilter_ToString(False) & "]..."
        mnuLevelsFilter.InputGestureText = D("Ctrl+", -1) & "F"
        mnuDBCategories.Header = D("Categories", -1)
        mnuNewCatDB.Header = D("New category", -1) & "..."
        mnuNewCatDB.InputGestureText = D("Ctrl+", -1) & "N"
        mnuRenameCatDB.Header = D("Rename selected category", -1) & "..."
        mnuRenameCatDB.InputGestureText = D("Ctrl+", -1) & "R"
        mnuDeleteSubtreeDB.Header = D("Delete selected subtree", -1)
        mnuChangeCat.Header = D("Change category of selected questions", -1)
        mnuDBQuestions.Header = D("Questions", -1)
        mnuNewQ.Header = D("New question", -1)
        mnuNewQ.InputGestureText = D("Ctrl+", -1) & "Q"
        mnuAddDB.Header = D("Import archive...", -1)
        mnuExportDB.Header = D("Export selected category", -1) & "..."
        mnuCutQ.Header = D("Cut selected questions", -1)
        mnuCutQ.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "X"
        mnuCopyQ.Header = D("Copy selected questions", -1)
        mnuCopyQ.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "C"
        mnuPasteQ.Header = D("Paste copied questions", -1)
        mnuPasteQ.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "V"
        mnuDeleteQ.Header = D("Delete selected questions", -1)
        mnuDeleteQ.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & D("Delete", -1)
        mnuEmptyDBQsClipboard.Header = D("Empty clipboard", -1)
        mnuEmptyDBQsClipboard.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "E"
        mnuActivateSelQs.Header = D("Activate selected questions", -1)
        mnuActivateSelQs.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "A"
        mnuActivateAllQs.Header = D("Activate all questions", -1)
        mnuActivateAllQs.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "W"
        mnuInvertSelQs.Header = D("Invert selected questions", -1)
        mnuInvertSelQs.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "H"
        mnuInvertAllQs.Header = D("Invert all questions", -1)
        mnuInvertAllQs.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "K"
        mnuDeactivateSelQs.Header = D("Deactivate selected questions", -1)
        mnuDeactivateSelQs.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "D"
        mnuDeactivateAllQs.Header = D("Deactivate all questions", -1)
        mnuDeactivateAllQs.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "R"
        mnuShowQsDB.Header = D("Compile" & vbCrLf & "selected" & vbCrLf & "questions", -1).Replace(vbCrLf, " ")
        mnuShowQsDB.InputGestureText = D("Ctrl+", -1) & "S"
        mnuModifyQ.Header = D("Edit" & vbCrLf & "selected" & vbCrLf & "questions", -1).Replace(vbCrLf, " ")
        mnuModifyQ.InputGestureText = D("Ctrl+", -1) & "E"
        mnuSaveDB.Header = D("Save archive", -1)
        mnuSaveDB.InputGestureText = D("Ctrl+", -1) & "D"
        mnuTest.Header = D("_Test", -1)
        ' T_Label is added outside the D call, so the term and number appear exactly as stored.
        mnuTestLabel.Header = D("Test term and number", -1) & " [" & T_Label & "]..."
        mnuTestLabel.InputGestureText = D("Ctrl+", -1) & "U"
        mnuShowQuestions.Header = D("Show" & vbCrLf & "questions", -1).Replace(vbCrLf, " ")
        mnuShowQuestions.InputGestureText = D("Ctrl+", -1) & "H"
        mnuShowStudents.Header = D("Edit students'" & vbCrLf & "list...", -1).Replace(vbCrLf, " ")
        mnuShowStudents.InputGestureText = D("Ctrl+", -1) & "L"
        mnuTestCategories.Header = D("Categories", -1)
        mnuRemoveCatsFromTest.Header = D("Remove selected" & vbCrLf & "categories", -1).Replace(vbCrLf, " ")
        mnuRemoveCatsFromTest.InputGestureText = D("Shift+", -1) & "F8"
        mnuCutTestCats.Header = D("Cut selected categories", -1)
        mnuCutTestCats.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "Y"
        mnuCopyTestCats.Header = D("Copy selected categories", -1)
        mnuCopyTestCats.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "B"
        mnuPasteTestCats.Header = D("Paste copied categories", -1)
        mnuPasteTestCats.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "N"
        mnuEmptyTestCatsClipboard.Header = D("Empty clipboard", -1)
        mnuEmptyTestCatsClipboard.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "G"
        mnuTestQuestions.Header = D("Questions", -1)
        mnuAddSelToTest.Header = D("Add active" & vbCrLf & "questions", -1).Replace(vbCrLf, " ")
        mnuAddSelToTest.InputGestureText = "F7"
        mnuAddAllToTest.Header = D("Add active" & vbCrLf & "questions of" & vbCrLf & "whole subtree", -1).Replace(vbCrLf, " ")
        mnuAddAllToTest.InputGestureText = D("Shift+", -1) & "F7"
        mnuRemoveQsFromTest.Header = D("Remove selected" & vbCrLf & "questions", -1).Replace(vbCrLf, " ")
        mnuRemoveQsFromTest.InputGestureText = "F8"
        mnuSearchQTest.Header = D("Search question", -1) & "..."
        mnuSearchNextQTest.Header = D("Search next question", -1)
        mnuSearchNextQTest.InputGestureText = D("Shift+", -1) & "F3"
        mnuGoToQuestionInDB.Header = D("Find selected" & vbCrLf & "question in" & vbCrLf & "archive", -1).Replace(vbCrLf, " ")
        mnuGoToQuestionInDB.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "F3"
        mnuShowQsTest.Header = D("Compile" & vbCrLf & "selected" & vbCrLf & "questions", -1).Replace(vbCrLf, " ")
        mnuShowQsTest.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "S"
        mnuTestQuestionnaires.Header = D("Questionnaires", -1)
        mnuDeleteTest.Header = D("Delete" & vbCrLf & "test", -1).Replace(vbCrLf, " ")
        mnuPreviewQuestionnaire.Header = D("Show preview of" & vbCrLf & "questionnaire", -1).Replace(vbCrLf, " ")
        mnuPreviewQuestionnaire.InputGestureText = D("Ctrl+", -1) & "O"
        mnuPreviewCompensatedQuestionnaire.Header = D("Show preview of questionnaire with compensation", -1)
        mnuPreviewCompensatedQuestionnaire.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "O"
        mnuCreateQuestionnaires.Header = D("Create" & vbCrLf & "questionnaires", -1).Replace(vbCrLf, " ")
        mnuCreateQuestionnaires.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "T"
        mnuCopyQsWithNames.Header = D("Create a named copy of the questionnaires...", -1)
        mnuCopyQsWithNames.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "P"
        mnuAskForSignature.Header = D("Ask for signature in the automatic grid", -1)
        mnuSuggestEquivalentDispensation.Header = D("Suggest equivalent dispensation", -1)
        mnuEditQuestionnaireTemplate.Header = D("Edit questionnaire template", -1)
        mnuPrintQuestionnaires.Header = D("Print" & vbCrLf & "questionnaires...", -1).Replace(vbCrLf, " ")
        mnuPrintQuestionnaires.InputGestureText = D("Ctrl+", -1) & "P"
        mnuSaveTestData.Header = D("Save" & vbCrLf & "test data", -1).Replace(vbCrLf, " ")
        mnuSaveTestData.InputGestureText = D("Ctrl+", -1) & "T"
        mnuAssessment.Header = D("_Assessment", -1)
        ' The import command's text depends on the configured source. "LocalImages" and
        ' "AndroidData" get fixed wordings. Every other value is treated as a camera, and its text
        ' switches to "Stop camera" whenever T_CameraStatus is not SwitchedOff, so the same item
        ' toggles the camera.
        Select Case Options.ImagesSource
            Case "LocalImages"
                mnuImportAnswers.Header = D("Import answers" & vbCrLf & "[from local" & vbCrLf & "images]", -1).Replace(vbCrLf, " ")
            Case "AndroidData"
                mnuImportAnswers.Header = D("Import answers" & vbCrLf & "[from Android" & vbCrLf & "device]", -1).Replace(vbCrLf, " ")
            Case Else
                If T_CameraStatus = CameraStatus.SwitchedOff Then _
                    mnuImportAnswers.Header = D("Import answers" & vbCrLf & "[from camera]", -1).Replace(vbCrLf, " ") _
                Else mnuImportAnswers.Header = D("Stop" & vbCrLf & "camera", -1).Replace(vbCrLf, " ")
        End Select
        mnuImportAnswers.InputGestureText = D("Ctrl+", -1) & "I"
        ' The D result must still contain "$$$" for the substitution to work. The internal keys
        ' "LocalImages" and "AndroidData" are swapped for readable, translated names before they
        ' fill the placeholder. Any other source value is shown as it stands.
        mnuSetImagesSource.Header = D("Set data source [$$$]", -1).Replace("$$$", Options.ImagesSource.Replace("LocalImages", D("Local images", -1)).Replace("AndroidData", D("Android device", -1)))
        ' Starts at item 3, so items 0 to 2 get no hint. The function key number is I + 3 -
        ' T_FirstCamera. With T_FirstCamera = 5, item 5 shows F3 and item 14 shows F12. Item 15
        ' fails I - T_FirstCamera < 10 and gets nothing. An item between 3 and T_FirstCamera also
        ' passes the test and gets a smaller number, for example item 4 gets F2.
        For I = 3 To mnuSetImagesSource.Items.Count - 1
            ' Format with an empty format string gives the plain number text, so the result reads
            ' "F3" and not "F03".
            If I - T_FirstCamera < 10 Then CType(mnuSetImagesSource.Items(I), MenuItem).InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "F" & Format(I + 3 - T_FirstCamera, "")
        Next
        mnuRefreshCamerasList.Header = D("Refresh cameras' list", -1)
        mnuImportFromLocalImages.Header = D("Local images", -1)
        mnuImportFromAndroid.Header = D("Android device", -1)
        ' The filter handler is called directly, with Me as sender and Nothing as its event
        ' arguments. Any change to that handler has to cope with a null argument object while it
        ' runs from here.
        CameraFilters_CheckedChange(Me, Nothing)
        mnuCameraFilterAutogamma.Header = D("Autogamma", -1)
        mnuCameraFilterAutogamma.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "A"
        mnuCameraFilterStretchHistogram.Header = D("Stretch histogram", -1)
        mnuCameraFilterStretchHistogram.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "S"
        ' Only the hint is set for the power histogram filter. Its header text is not assigned in
        ' this method.
        mnuCameraFilterPowerHistogram.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "C"
        mnuTrashRawScans.Header = D("Trash local raw scans of answers' sheets", -1)
        mnuTrashRawScans.InputGestureText = D("Ctrl+", -1) & "D"
        mnuSelectedQuestionnaire.Header = D("Selected questionnaire", -1)
        mnuShowPDF.Header = D("Show questionnaire", -1)
        mnuShowPDF.InputGestureText = D("Ctrl+", -1) & "Q"
        mnuManualMark.Header = D("Manual mark", -1) & "..."
        mnuManualMark.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "M"
        ' The generic "Used by..." header is set first. RefreshUseAsIDHeader then gets the grid's
        ' SelectedIndex, which is -1 when no row is selected.
        mnuUseAsID.Header = D("Used by", -1) & "..."
        RefreshUseAsIDHeader(dgvAssess.SelectedIndex)
        mnuUseAsID.InputGestureText = D("Ctrl+", -1) & "U"
        ' One phrase with a "$$$" slot serves all three answer-sheet items. Only the file type,
        ' PNG, JPG or JPEG, is put in untranslated.
        mnuShowPNG.Header = D("Show answers' sheets [$$$]", -1).Replace("$$$", "PNG") & "..."
        mnuShowPNG.InputGestureText = D("Ctrl+", -1) & "P"
        mnuShowJPG.Header = D("Show answers' sheets [$$$]", -1).Replace("$$$", "JPG") & "..."
        mnuShowJPG.InputGestureText = D("Ctrl+", -1) & "J"
        mnuShowJPEG.Header = D("Show answers' sheets [$$$]", -1).Replace("$$$", "JPEG") & "..."
        mnuShowJPEG.InputGestureText = D("Ctrl+", -1) & "E"
        ' The placeholder takes the text that MultipleMarksMergingMode gives for the current
        ' Options.MergingMode, so the header shows the active merge rule.
        mnuMergingMode.Header = D("Multiple marks merger [$$$]...", -1).Replace("$$$", MultipleMarksMergingMode(Options.MergingMode))
        mnuSearchQuestionInQuestionnaires.Header = D("Search" & vbCrLf & "question in" & vbCrLf & "questionnaires...", -1).Replace(vbCrLf, " ")
        mnuSearchQuestionInQuestionnaires.InputGestureText = "F3"
        mnuReport.Header = D("Report", -1)
        mnuCreateReport.Header = D("Create" & vbCrLf & "report", -1).Replace(vbCrLf, " ")
        mnuCreateReport.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "R"
        mnuShowReport.Header = D("Show" & vbCrLf & "report", -1).Replace(vbCrLf, " ")
        mnuShowReport.InputGestureText = D("Ctrl+", -1) & "R"
        mnuEditReportTemplate.Header = D("Edit report template", -1)
        mnuColours.Header = D("Use colours", -1)
        mnuColours.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "U"
        mnuWrapper.Header = D("Wrapper", -1)
        mnuCreateWrapper.Header = D("Create" & vbCrLf & "wrapper", -1).Replace(vbCrLf, " ")
        mnuCreateWrapper.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "W"
        mnuShowWrapper.Header = D("Show" & vbCrLf & "wrapper", -1).Replace(vbCrLf, " ")
        mnuShowWrapper.InputGestureText = D("Ctrl+", -1) & "W"
        mnuEditWrapperTemplate.Header = D("Edit wrapper template", -1)
        mnuPublishTest.Header = D("Create HTML" & vbCrLf & "and publish" & vbCrLf & "on FTP server", -1).Replace(vbCrLf, " ")
        mnuPublishTest.InputGestureText = D("Ctrl+", -1) & "F"
        mnuPublishAssessedOnly.Header = D("Publish only assessed questionnaires", -1)
        mnuPublishAssessedOnly.InputGestureText = D("Ctrl+", -1) & "O"
        mnuSaveTestDataAss.Header = D("Save" & vbCrLf & "test data", -1).Replace(vbCrLf, " ")
        mnuSaveTestDataAss.InputGestureText = D("Ctrl+", -1) & "T"
        mnuAverages.Header = D("_Averages", -1)
        mnuTermsAverages.Header = D("Use terms'" & vbCrLf & "averages", -1).Replace(vbCrLf, " ")
        mnuTermsAverages.InputGestureText = D("Ctrl+", -1) & "U"
        mnuTermsAveragesOnly.Header = D("Use terms' averages only", -1)
        mnuTermsAveragesOnly.InputGestureText = D("Ctrl+", -1) & "O"
        mnuTermsAveragesIncludeLast.Header = D("Include last term's average", -1)
        mnuTermsAveragesIncludeLast.InputGestureText = D("Ctrl+", -1) & "I"
        ' With no averages column selected (SelectedIndex -1), the header is generic. Otherwise
        ' the weight typed in txtSetWeight is parsed with Val, which only accepts a dot as the
        ' decimal separator, so commas are replaced first. "1,5" becomes 1.5, "2x" becomes 2, and
        ' empty text becomes 0. Format(..., "") then prints the number in the current culture.
        If cboViewTestWeight.SelectedIndex < 0 Then _
            mnuSetWeight.Header = D("Set new" & vbCrLf & "weight", -1).Replace(vbCrLf, " ") _
        Else mnuSetWeight.Header = D("Set weight ### for ""$$$""", -1).Replace("###", Format(Val(txtSetWeight.Text.Replace(",", ".")), "")).Replace("$$$", cboViewTestWeight.Items(cboViewTestWeight.SelectedIndex).ToString)
        mnuSetWeight.InputGestureText = D("Ctrl+", -1) & "W"
        mnuShowAveragesIndexes.Header = D("Show statistical indexes", -1)
        mnuShowAveragesIndexes.InputGestureText = D("Ctrl+", -1) & "T"
        ' Options.AveragesFormat is shown raw in brackets, so the user sees the exact format
        ' string in use.
        mnuSetAveragesFormat.Header = D("Set numerical format of averages", -1) & " [" & Options.AveragesFormat & "]..."
        mnuLoadAveragesColumnFromCSV.Header = D("Load marks column from CSV file...", -1)
        mnuEditSelectedMark.Header = D("Edit selected mark...", -1)
        ' The generic header is used when nothing is selected or when the selected column starts
        ' with the D text for "Term:" with its colon turned into a space. If that text were "Term
        ' ", then a column "Term 2" would keep the generic header, while any other column is named
        ' inside quotes.
        If cboViewTestWeight.SelectedIndex < 0 OrElse cboViewTestWeight.Items(cboViewTestWeight.SelectedIndex).ToString.StartsWith(D("Term:", -1).Replace(":", " ")) Then _
            mnuRemoveAveragesColumn.Header = D("Remove selected column", -1) _
        Else mnuRemoveAveragesColumn.Header = D("Remove column ""$$$""", -1).Replace("$$$", cboViewTestWeight.Items(cboViewTestWeight.SelectedIndex).ToString)
        mnuShowAveragesCSV.Header = D("Show averages" & vbCrLf & "as CSV file", -1).Replace(vbCrLf, " ")
        mnuShowAveragesCSV.InputGestureText = D("Ctrl+", -1) & "S"
        mnuPrintAverages.Header = D("Print averages...", -1)
        mnuPrintAverages.InputGestureText = D("Ctrl+", -1) & "P"
        mnuPublishAverages.Header = D("Create HTML" & vbCrLf & "and publish" & vbCrLf & "on FTP server", -1).Replace(vbCrLf, " ")
        mnuPublishAverages.InputGestureText = D("Ctrl+", -1) & "F"
        mnuRecords.Header = D("_Records", -1)
        mnuEditRecordsTemplate.Header = D("Edit records template", -1)
        mnuSaveRecords.Header = D("Save records" & vbCrLf & "of selected" & vbCrLf & "students", -1).Replace(vbCrLf, " ") & "..."
        mnuSaveRecords.InputGestureText = D("Ctrl+", -1) & "R"
        mnuOptions.Header = D("_Options", -1)
        ' The language option is shown as stored, without going through D.
        mnuLanguage.Header = D("Language [$$$]", -1).Replace("$$$", Options.Language)
        mnuPaths.Header = D("Working folders and files", -1)
        ' An empty or missing course path gives the bare header. Otherwise the path is passed
        ' through ShortenString with 66 before it goes in brackets. The assets and HTML editor
        ' entries below follow the same rule.
        If String.IsNullOrEmpty(Options.PathCourse) Then _
            mnuCourse.Header = D("Course", -1) & "..." _
        Else mnuCourse.Header = D("Course", -1) & " [" & ShortenString(Options.PathCourse, 66) & "]..."
        If String.IsNullOrEmpty(Options.PathAssets) Then _
            mnuAssets.Header = D("Assets", -1) & "..." _
        Else mnuAssets.Header = D("Assets", -1) & " [" & ShortenString(Options.PathAssets, 66) & "]..."
        If String.IsNullOrEmpty(Options.PathHTMLEditor) Then _
            mnuHTMLEditor.Header = D("HTML editor", -1) & "..." _
        Else mnuHTMLEditor.Header = D("HTML editor", -1) & " [" & ShortenString(Options.PathHTMLEditor, 66) & "]..."
        mnuClearLogOnStartup.Header = D("Clear warnings' log at startup", -1)
        ' The stored start of the year is shown only when X is a month from 1 to 12 and Y is a day
        ' from 1 to 31. This check also keeps New Date from getting an invalid month. The date
        ' built from 1970 and day 11 is used only for its "MMM" month abbreviation, and day 11
        ' exists in every month. X = 9 and Y = 1 show as "Sep-01" in an English culture.
        If Options.BeginningOfYear.X > 0 And Options.BeginningOfYear.X <= 12 And Options.BeginningOfYear.Y > 0 And Options.BeginningOfYear.Y <= 31 Then _
            mnuSetBeginningOfYear.Header = D("Set beginning of school/academic year", -1) & " [" & Format(New Date(1970, Options.BeginningOfYear.X, 11), "MMM") & "-" & Format(Options.BeginningOfYear.Y, "00") & "]..." _
        Else mnuSetBeginningOfYear.Header = D("Set beginning of school/academic year", -1) & "..."
        ' The "0.#" format keeps at most one decimal. A ratio of 2 shows as "2", 1.5 as "1.5", and
        ' 1.25 rounds to one decimal, using the culture's separator.
        mnuSetManagerColumnsWidthRatio.Header = D("Set archive and test width ratio [###]...", -1).Replace("###", Format(Options.ManagerColumnsWidthRatio, "0.#"))
        ' The LaTeX, FTP and TCP headers come from their own Refresh methods, and only their
        ' shortcut hints are set here.
        RefreshLaTeXSettingsHeader()
        mnuLaTeXSettings.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "L"
        RefreshFTPSettingsHeader()
        mnuFTPSettings.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "F"
        RefreshTCPSettingsHeader()
        mnuTCPSettings.InputGestureText = D("Ctrl+", -1) & D("Shift+", -1) & "I"
        mnuEditHTMLindexTemplate.Header = D("Edit HTML index of courses template", -1)
        mnuEditHTMLCourseTemplate.Header = D("Edit HTML contents of courses template", -1)
        mnuEditHTMLAveragesTemplate.Header = D("Edit HTML averages template", -1)
        mnuHelp.Header = D("_Help", -1)
        mnuShowReadMe.Header = D("Show user's manual", -1)
        mnuShowReadMe.InputGestureText = D("Shift+", -1) & "F1"
        mnuSendDonation.Header = D("Send donation", -1)
        mnuSendDonation.InputGestureText = D("Ctrl+", -1) & "F1"
        ' The header reads "Registered to" only when both the user name and the user address are
        ' non-empty. Either one missing falls back to "Registration...". Or evaluates both tests,
        ' which is harmless here.
        If String.IsNullOrEmpty(Options.UserName) Or String.IsNullOrEmpty(Options.UserAddress) Then _
            mnuRegister.Header = D("Registration", -1) & "..." _
        Else mnuRegister.Header = D("Registered to ""$$$""...", -1).Replace("$$$", ShortenString(Options.UserName, 66))
        mnuSendEmail.Header = D("Send feedback, suggestions, bug-reports", -1)
        mnuCheckUpdates.Header = D("Check on updates", -1)
        mnuShowSoftware.Header = D("WWW homepage", -1)
        mnuShowLicence.Header = D("Licence", -1)
        mnuShowInfoAbout.Header = D("About RALMEVAN", -1)
        mnuShowInfoAbout.InputGestureText = "F1"
        ' Only the last item of the status menu is renamed. The Count check avoids indexing an
        ' empty menu, and in that case nothing is set.
        If mnuStatus.Items.Count > 0 Then CType(mnuStatus.Items(mnuStatus.Items.Count - 1), MenuItem).Header = D("Show complete warnings' log", -1)
        mnuMoveHere.Header = D("Move here selected questions", -1)
        ' Every underscore is removed from the "_Cancel" text, so this context item shows no
        ' access key.
        mnuCancelMove.Header = D("_Cancel", -1).Replace("_", "")
        ' The toolbar texts and labels keep the vbCrLf breaks from the same phrases used for the
        ' menus, so they wrap onto several lines.
        txtOpenManager.Text = D("Manage archive" & vbCrLf & "and tests", -1)
        txtOpenAssessment.Text = D("Assess" & vbCrLf & "questionnaires", -1)
        lblOpenAverages.Content = D("Averages and records", -1)
        lblShowQInSubtree.Content = D("Show whole" & vbCrLf & "subtree", -1)
        lblLevelsFilter.Content = D("Filter levels", -1) & vbCrLf & "[" & OptionsLevelsFilter_ToString(False) & "]..."
        lblShowQsDB.Content = D("Compile" & vbCrLf & "selected" & vbCrLf & "questions", -1)
        lblNewQ.Content = D("New question", -1)
        lblModifyQ.Content = D("Edit" & vbCrLf & "selected" & vbCrLf & "questions", -1)
        lblSaveDB.Content = D("Save archive", -1)
        lblAddSelToTest.Content = D("Add active" & vbCrLf & "questions", -1)
        lblAddAllToTest.Content = D("Add active" & vbCrLf & "questions of" & vbCrLf & "whole subtree", -1)
        lblGoToQuestionInDB.Content = D("Find selected" & vbCrLf & "question in" & vbCrLf & "archive", -1)
        lblDeleteTest.Content = D("Delete" & vbCrLf & "test", -1)
        lblRemoveQsFromTest.Content = D("Remove selected" & vbCrLf & "questions", -1)
        lblRemoveCatsFromTest.Content = D("Remove selected" & vbCrLf & "categories", -1)
        lblShowQuestions.Content = D("Show" & vbCrLf & "questions", -1)
        lblShowStudents.Content = D("Edit students'" & vbCrLf & "list...", -1)
        lblPreviewQuestionnaire.Content = D("Show preview of" & vbCrLf & "questionnaire", -1)
        lblCreateQuestionnaires.Content = D("Create" & vbCrLf & "questionnaires", -1)
        lblPrintQuestionnaires.Content = D("Print" & vbCrLf & "questionnaires...", -1)
        lblSaveTestData.Content = D("Save" & vbCrLf & "test data", -1)
        ' Mirrors the menu logic above, so the toolbar button and the menu item always show the
        ' same import or "Stop camera" wording.
        Select Case Options.ImagesSource
            Case "LocalImages"
                lblImportAnswers.Content = D("Import answers" & vbCrLf & "[from local" & vbCrLf & "images]", -1)
            Case "AndroidData"
                lblImportAnswers.Content = D("Import answers" & vbCrLf & "[from Android" & vbCrLf & "device]", -1)
            Case Else
                If T_CameraStatus = CameraStatus.SwitchedOff Then _
                    lblImportAnswers.Content = D("Import answers" & vbCrLf & "[from camera]", -1) _
                Else lblImportAnswers.Content = D("Stop" & vbCrLf & "camera", -1)
        End Select
        lblSearchQuestionInQuestionnaires.Content = D("Search" & vbCrLf & "question in" & vbCrLf & "questionnaires...", -1)
        lblCreateReport.Content = D("Create" & vbCrLf & "report", -1)
        lblCreateWrapper.Content = D("Create" & vbCrLf & "wrapper", -1)
        lblPublishTest.Content = D("Create HTML" & vbCrLf & "and publish" & vbCrLf & "on FTP server", -1)
        lblSaveTestDataAss.Content = D("Save" & vbCrLf & "test data", -1)
        lblTermsAverages.Content = D("Use terms'" & vbCrLf & "averages", -1)
        lblViewTestWeight.Content = D("Column:", -1)
        lblTextSetWeight.Content = D("Weight:", -1)
        lblSetWeight.Content = D("Set new" & vbCrLf & "weight", -1)
        lblShowAveragesCSV.Content = D("Show averages" & vbCrLf & "as CSV file", -1)
        lblPublishAverages.Content = D("Create HTML" & vbCrLf & "and publish" & vbCrLf & "on FTP server", -1)
        lblSaveRecords.Content = D("Save records" & vbCrLf & "of selected" & vbCrLf & "students", -1) & "..."
        lblTestCommonQs.Content = D("Shared questions:", -1)
        lblTestTotalQs.Content = D("Questions", -1) & ":"
        lblTestAnswers.Content = D("Answers", -1) & ":"
        lblTestTitle.Content = D("Title:", -1)
        lblTestYear.Content = D("Year:", -1)
        lblTestTermAndSubterm.Content = D("Test term and number", -1) & ":"
        ' The test label button shows T_Label itself, followed by an ellipsis.
        lblTestLabel.Content = T_Label & "..."
        lblSubject.Content = D("Subject:", -1)
        lblTestNumberOfQuestionnairesToBeCreated.Content = D("Questionnaires to be created:", -1)
        chkTestNames.Content = D("Use students' names", -1)
        lblUnnamedCompensation.Content = D("with compensation:", -1)
        chkTestIgnoreLevels.Content = D("Ignore levels", -1)
        chkTestFrontMatter.Content = D("Include front matter", -1)
        chkTestAutomaticGrid.Content = D("Automatic assessment", -1)
        chkTestAssessLevel.Content = D("Assess levels", -1)
        chkTestKeepCategoriesSeparate.Content = D("Keep categories separate", -1)
        chkTestSameQsForEveryone.Content = D("Same questions for everyone", -1)
        clmEnabledDB.Header = ""
        clmLevelDB.Header = D("Level", -1)
        clmQuestionDB.Header = D("Questions", -1)
        clmUsed.Header = D("Used", -1)
        clmTotal.Header = D("Total", -1)
        clmCategoryWithLevel.Header = D("Category", -1)
        clmLevelTest.Header = D("Level", -1)
        clmQuestionTest.Header = D("Questions", -1)
        ' The "ID:" phrase is reused and its colon stripped, so the column header is the plain
        ' word and no separate phrase is needed.
        clmID.Header = D("ID:", -1).Replace(":", "")
        clmFamilyName.Header = D("Family name", -1)
        clmGivenName.Header = D("Given name", -1)
        clmMark.Header = D("Mark", -1)
        clmGivenAnswers.Header = D("Given answers", -1)
        clmActualCompensation.Header = D("Dispensation", -1)
        clmPenalty.Header = D("Bonus/penalty", -1)
        clmPenaltyCause.Header = D("Note", -1)
        ' These three headers are fixed symbols that do not go through D, so they look the same in
        ' every language.
        clmOK.Header = ChrW(10003)
        clmEmpty.Header = "Ø"
        clmNO.Header = ChrW(10005)
        clmPoints.Header = D("Points", -1)
        clmPointsPass.Header = D("Pass", -1)
        clmPointsMax.Header = D("Max", -1)
        clmStudentID.Header = D("ID:", -1).Replace(":", "")
        clmStudentFN.Header = D("Family name", -1)
        clmStudentGN.Header = D("Given name", -1)
        clmAverages.Header = D("Average", -1)
        lblSelectedRow.Content = D("Answers of the selected questionnaire", -1) & ":"
        ' Both answer boxes are reset to the "N/A" text, so any answers shown before this call are
        ' replaced until the selection is handled again.
        txtGivenAnswers.Text = D("N/A", -1)
        txtRightAnswers.Text = D("N/A", -1)
        ' The count is reset to 0 here, so calling this method after questionnaires have been
        ' assessed shows 0 until the statistics are computed again.
        lblAssessedQuestionnaires.Content = D("Assessed questionnaires:", -1) & " 0."
        lblPassQuestions.Content = D("Pass requirements: [?] right answers.", -1)
        ' All three statistics placeholders are filled with "[?]". The D result must keep "#A#",
        ' "#D#" and "#M#" for these replacements to take effect.
        lblStatistics.Content = D("Arithmetic mean: #A#. Standard deviation: #D#. Median: #M#.", -1).Replace("#A#", "[?]").Replace("#D#", "[?]").Replace("#M#", "[?]")
        lblPoints.Content = D("Points", -1) & ":"
        lblMarks.Content = D("Mark", -1) & ":"
        lblMarksStep.Content = D("Marks step:", -1)
        lblMarksDistributionColumnsSpan.Content = D("Marks distribution. Column span:", -1)
    End Sub

End Class
