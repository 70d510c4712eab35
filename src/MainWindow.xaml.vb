Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports Emgu.CV
Imports Emgu.CV.CvEnum

Partial Public Class MainWindow
Inherits System.Windows.Window

#Region "Declarations"
    'Database

    'Manager
    ''' <summary>
    ''' A Const is substituted at compile time wherever it is used, so changing it needs a rebuild
    ''' of every place that reads it.
    ''' </summary>
    Private Const T_FirstCamera As Integer = 5
    ''' <summary>
    ''' Compile-time constant, substituted wherever it is used.
    ''' </summary>
    Private Const T_MaxManualQuestions As Integer = 400

#End Region

    ''' <summary>
    ''' This field has the window's own type. Handlers that name it in a Handles clause run only
    ''' while it refers to an instance, and receive nothing while it is Nothing.
    ''' </summary>
    Friend WithEvents winRALMEVAN As MainWindow
    ''' <summary>
    ''' Handlers bound through Handles clauses to these WithEvents fields are attached when a field
    ''' is assigned. They are detached when the field is reassigned or set to Nothing. Friend makes
    ''' each field visible to the whole assembly, not only this class.
    ''' </summary>
    Friend WithEvents mnuMain As Menu
    Friend WithEvents mnuFile As MenuItem
    Friend WithEvents mnuOpenMain As MenuItem
    Friend WithEvents mnuOpenManager As MenuItem
    Friend WithEvents mnuOpenAssessment As MenuItem
    Friend WithEvents mnuOpenAverages As MenuItem
    Friend WithEvents mnuExit As MenuItem
    Friend WithEvents mnuESCVbase As MenuItem
    Friend WithEvents mnuShowQInSubtree As MenuItem
    Friend WithEvents mnuLevelsFilter As MenuItem
    Friend WithEvents mnuDBCategories As MenuItem
    Friend WithEvents mnuNewCatDB As MenuItem
    Friend WithEvents mnuRenameCatDB As MenuItem
    Friend WithEvents mnuDeleteSubtreeDB As MenuItem
    Friend WithEvents mnuSearchCatDB As MenuItem
    Friend WithEvents mnuSearchNextCatDB As MenuItem
    Friend WithEvents mnuExportDB As MenuItem
    Friend WithEvents mnuDBQuestions As MenuItem
    Friend WithEvents mnuSearchQDB As MenuItem
    Friend WithEvents mnuSearchNextQDB As MenuItem
    Friend WithEvents mnuCutQ As MenuItem
    Friend WithEvents mnuCopyQ As MenuItem
    Friend WithEvents mnuDeleteQ As MenuItem
    Friend WithEvents mnuEmptyDBQsClipboard As MenuItem
    Friend WithEvents mnuActivateSelQs As MenuItem
    Friend WithEvents mnuActivateAllQs As MenuItem
    Friend WithEvents mnuInvertSelQs As MenuItem
    Friend WithEvents mnuInvertAllQs As MenuItem
    Friend WithEvents mnuDeactivateSelQs As MenuItem
    Friend WithEvents mnuDeactivateAllQs As MenuItem
    Friend WithEvents mnuShowQsDB As MenuItem
    Friend WithEvents mnuModifyQ As MenuItem
    Friend WithEvents mnuChangeCat As MenuItem
    Friend WithEvents mnuAddDB As MenuItem
    Friend WithEvents mnuTest As MenuItem
    Friend WithEvents mnuTestLabel As MenuItem
    Friend WithEvents mnuShowQuestions As MenuItem
    Friend WithEvents mnuShowStudents As MenuItem
    Friend WithEvents mnuTestCategories As MenuItem
    Friend WithEvents mnuCutTestCats As MenuItem
    Friend WithEvents mnuCopyTestCats As MenuItem
    Friend WithEvents mnuPasteTestCats As MenuItem
    Friend WithEvents mnuEmptyTestCatsClipboard As MenuItem
    Friend WithEvents mnuTestQuestions As MenuItem
    Friend WithEvents mnuSearchQTest As MenuItem
    Friend WithEvents mnuSearchNextQTest As MenuItem
    Friend WithEvents mnuGoToQuestionInDB As MenuItem
    Friend WithEvents mnuShowQsTest As MenuItem
    Friend WithEvents mnuTestQuestionnaires As MenuItem
    Friend WithEvents mnuPreviewQuestionnaire As MenuItem
    Friend WithEvents mnuPreviewCompensatedQuestionnaire As MenuItem
    Friend WithEvents mnuAskForSignature As MenuItem
    Friend WithEvents mnuSuggestEquivalentDispensation As MenuItem
    Friend WithEvents mnuEditQuestionnaireTemplate As MenuItem
    Friend WithEvents mnuAssessment As MenuItem
    Friend WithEvents mnuImportAnswers As MenuItem
    Friend WithEvents mnuSetImagesSource As MenuItem
    Friend WithEvents mnuRefreshCamerasList As MenuItem
    Friend WithEvents mnuImportFromCamera As MenuItem
    Friend WithEvents mnuImportFromLocalImages As MenuItem
    Friend WithEvents mnuImportFromAndroid As MenuItem
    Friend WithEvents mnuCameraFilters As MenuItem
    Friend WithEvents mnuCameraFilterAutogamma As MenuItem
    Friend WithEvents mnuCameraFilterStretchHistogram As MenuItem
    Friend WithEvents mnuCameraFilterPowerHistogram As MenuItem
    Friend WithEvents mnuTrashRawScans As MenuItem
    Friend WithEvents mnuSelectedQuestionnaire As MenuItem
    Friend WithEvents mnuShowPDF As MenuItem
    Friend WithEvents mnuManualMark As MenuItem
    Friend WithEvents mnuUseAsID As MenuItem
    Friend WithEvents mnuShowPNG As MenuItem
    Friend WithEvents mnuShowJPG As MenuItem
    Friend WithEvents mnuShowJPEG As MenuItem
    Friend WithEvents mnuSearchQuestionInQuestionnaires As MenuItem
    Friend WithEvents mnuReport As MenuItem
    Friend WithEvents mnuCreateReport As MenuItem
    Friend WithEvents mnuShowReport As MenuItem
    Friend WithEvents mnuColours As MenuItem
    Friend WithEvents mnuEditReportTemplate As MenuItem
    Friend WithEvents mnuWrapper As MenuItem
    Friend WithEvents mnuCreateWrapper As MenuItem
    Friend WithEvents mnuShowWrapper As MenuItem
    Friend WithEvents mnuEditWrapperTemplate As MenuItem
    Friend WithEvents mnuPublishTest As MenuItem
    Friend WithEvents mnuPublishAssessedOnly As MenuItem
    Friend WithEvents mnuSaveTestDataAss As MenuItem
    Friend WithEvents mnuAverages As MenuItem
    Friend WithEvents mnuTermsAverages As MenuItem
    Friend WithEvents mnuTermsAveragesOnly As MenuItem
    Friend WithEvents mnuTermsAveragesIncludeLast As MenuItem
    Friend WithEvents mnuSetWeight As MenuItem
    Friend WithEvents mnuShowAveragesIndexes As MenuItem
    Friend WithEvents mnuSetAveragesFormat As MenuItem
    Friend WithEvents mnuLoadAveragesColumnFromCSV As MenuItem
    Friend WithEvents mnuEditSelectedMark As MenuItem
    Friend WithEvents mnuRemoveAveragesColumn As MenuItem
    Friend WithEvents mnuShowAveragesCSV As MenuItem
    Friend WithEvents mnuPrintAverages As MenuItem
    Friend WithEvents mnuPublishAverages As MenuItem
    Friend WithEvents mnuRecords As MenuItem
    Friend WithEvents mnuEditRecordsTemplate As MenuItem
    Friend WithEvents mnuSaveRecords As MenuItem
    Friend WithEvents mnuOptions As MenuItem
    Friend WithEvents mnuLanguage As MenuItem
    Friend WithEvents imgLanguage As Image
    Friend WithEvents mnuEN As MenuItem
    Friend WithEvents imgEN As Image
    Friend WithEvents mnuIT As MenuItem
    Friend WithEvents imgIT As Image
    Friend WithEvents mnuPaths As MenuItem
    Friend WithEvents mnuAssets As MenuItem
    Friend WithEvents mnuCourse As MenuItem
    Friend WithEvents mnuHTMLEditor As MenuItem
    Friend WithEvents mnuClearLogOnStartup As MenuItem
    Friend WithEvents mnuSetBeginningOfYear As MenuItem
    Friend WithEvents mnuSetManagerColumnsWidthRatio As MenuItem
    Friend WithEvents mnuEditHTMLindexTemplate As MenuItem
    Friend WithEvents mnuEditHTMLCourseTemplate As MenuItem
    Friend WithEvents mnuEditHTMLAveragesTemplate As MenuItem
    Friend WithEvents mnuFTPSettings As MenuItem
    Friend WithEvents mnuTCPSettings As MenuItem
    Friend WithEvents mnuLaTeXSettings As MenuItem
    Friend WithEvents lblLaTeXSettingsStart As Label
    Friend WithEvents imgLaTeX1 As Image
    Friend WithEvents imgLaTeX2 As Image
    Friend WithEvents imgLaTeX3 As Image
    Friend WithEvents imgLaTeXSaveSource As Image
    Friend WithEvents imgLaTeXNoSaveSource As Image
    Friend WithEvents imgLaTeXShowCompilation As Image
    Friend WithEvents imgLaTeXNoShowCompilation As Image
    Friend WithEvents lblLaTeXSettingsEnd As Label
    Friend WithEvents mnuHelp As MenuItem
    Friend WithEvents mnuShowReadMe As MenuItem
    Friend WithEvents mnuSendDonation As MenuItem
    Friend WithEvents mnuRegister As MenuItem
    Friend WithEvents mnuSendEmail As MenuItem
    Friend WithEvents mnuCheckUpdates As MenuItem
    Friend WithEvents mnuShowSoftware As MenuItem
    Friend WithEvents mnuShowLicence As MenuItem
    Friend WithEvents mnuShowInfoAbout As MenuItem
    Friend WithEvents mnuStatus As MenuItem
    Friend WithEvents grdMain As Grid
    Friend WithEvents imgRALMEVAN As Image
    ''' <summary>
    ''' A Popup stays open by default until IsOpen is set back to False, because StaysOpen defaults
    ''' to True. Clicking elsewhere does not close it.
    ''' </summary>
    Friend WithEvents popCategories As Popup
    Friend WithEvents txtCategories As TextBox
    Friend WithEvents cmdOpenManager As Button
    Friend WithEvents txtOpenManager As TextBlock
    Friend WithEvents cmdOpenAssessment As Button
    Friend WithEvents txtOpenAssessment As TextBlock
    Friend WithEvents lstOpenAssessment As ListBox
    Friend WithEvents cmdOpenAverages As Button
    Friend WithEvents lblOpenAverages As Label
    Friend WithEvents grdManager As Grid
    Friend WithEvents clmSX As ColumnDefinition
    Friend WithEvents clmDX As ColumnDefinition
    ''' <summary>
    ''' Like the categories popup, this one stays open until IsOpen is cleared, unless StaysOpen is
    ''' changed.
    ''' </summary>
    Friend WithEvents popErrors As Popup
    Friend WithEvents txtErrors As TextBox
    ''' <summary>
    ''' IsChecked is a Nullable(Of Boolean). Test it with "= True" or GetValueOrDefault rather than
    ''' using it directly as a Boolean.
    ''' </summary>
    Friend WithEvents chkShowQInSubtree As ToggleButton
    Friend WithEvents lblShowQInSubtree As Label
    Friend WithEvents cmdLevelsFilter As Button
    Friend WithEvents lblLevelsFilter As Label
    Friend WithEvents lblNewQ As Label
    Friend WithEvents cmdShowQsDB As Button
    Friend WithEvents lblShowQsDB As Label
    Friend WithEvents cmdModifyQ As Button
    Friend WithEvents lblModifyQ As Label
    Friend WithEvents cmdSaveDB As Button
    Friend WithEvents lblSaveDB As Label
    Friend WithEvents rowAnswersDB As RowDefinition
    Friend WithEvents popCatListDB As ContextMenu
    Friend WithEvents mnuCancelMove As MenuItem
    Friend WithEvents popNewCatDB As MenuItem
    Friend WithEvents popRenameCatDB As MenuItem
    Friend WithEvents popSearchCatDB As MenuItem
    Friend WithEvents popSearchNextCatDB As MenuItem
    Friend WithEvents popExportDB As MenuItem
    Friend WithEvents gspDB1 As GridSplitter
    ''' <summary>
    ''' A check made in this column reaches the bound item only when the cell edit is committed, not
    ''' at the moment of the click.
    ''' </summary>
    Friend WithEvents clmEnabledDB As DataGridCheckBoxColumn
    Friend WithEvents clmLevelDB As DataGridTextColumn
    Friend WithEvents clmQuestionDB As DataGridTextColumn
    Friend WithEvents popSearchQDB As MenuItem
    Friend WithEvents popSearchNextQDB As MenuItem
    Friend WithEvents popChangeCat As MenuItem
    Friend WithEvents popCutQ As MenuItem
    Friend WithEvents popCopyQ As MenuItem
    Friend WithEvents popDeleteQ As MenuItem
    Friend WithEvents popEmptyDBQsClipboard As MenuItem
    Friend WithEvents popActivateSelQs As MenuItem
    Friend WithEvents popActivateAllQs As MenuItem
    Friend WithEvents popInvertSelQs As MenuItem
    Friend WithEvents popInvertAllQs As MenuItem
    Friend WithEvents popDeactivateSelQs As MenuItem
    Friend WithEvents popDeactivateAllQs As MenuItem
    Friend WithEvents gspDB2 As GridSplitter
    Friend WithEvents cmdAddSelToTest As Button
    Friend WithEvents lblAddSelToTest As Label
    Friend WithEvents cmdAddAllToTest As Button
    Friend WithEvents lblAddAllToTest As Label
    Friend WithEvents cmdGoToQuestionInDB As Button
    Friend WithEvents lblGoToQuestionInDB As Label
    Friend WithEvents lblDeleteTest As Label
    Friend WithEvents cmdRemoveQsFromTest As Button
    Friend WithEvents lblRemoveQsFromTest As Label
    Friend WithEvents cmdRemoveCatsFromTest As Button
    Friend WithEvents lblRemoveCatsFromTest As Label
    Friend WithEvents dgvCatTest As DataGrid
    Friend WithEvents clmTotal As DataGridTextColumn
    Friend WithEvents clmCategoryWithLevel As DataGridTextColumn
    Friend WithEvents popCutTestCats As MenuItem
    Friend WithEvents popCopyTestCats As MenuItem
    Friend WithEvents popPasteTestCats As MenuItem
    Friend WithEvents popEmptyTestCatsClipboard As MenuItem
    Friend WithEvents popSearchQTest As MenuItem
    Friend WithEvents popSearchNextQTest As MenuItem
    Friend WithEvents popPreviewCompensatedQuestionnaire As MenuItem
    Friend WithEvents gspTest1 As GridSplitter
    Friend WithEvents dgvQuestionsTest As DataGrid
    Friend WithEvents clmLevelTest As DataGridTextColumn
    Friend WithEvents clmQuestionTest As DataGridTextColumn
    Friend WithEvents popSearchQTestQs As MenuItem
    Friend WithEvents popSearchNextQTestQs As MenuItem
    Friend WithEvents popPreviewCompensatedQuestionnaireQs As MenuItem
    Friend WithEvents popShowQsTestQs As MenuItem
    Friend WithEvents gspTest2 As GridSplitter
    Friend WithEvents lstAnswersTest As ListBox
    Friend WithEvents dpnTestOptions As DockPanel
    Friend WithEvents lblTestCommonQs As Label
    ''' <summary>
    ''' Text is free text, and any count read from it has to be parsed. Integer.TryParse returns
    ''' False for an empty or non-numeric box, which the reader must handle.
    ''' </summary>
    Friend WithEvents txtTestCommonQs As TextBox
    Friend WithEvents lblTestTotalQs As Label
    ''' <summary>
    ''' Same as the common-questions box: the count has to be parsed, and an empty box gives no
    ''' number.
    ''' </summary>
    Friend WithEvents txtTestTotalQs As TextBox
    Friend WithEvents lblTestAnswers As Label
    Friend WithEvents lblTestTitle As Label
    Friend WithEvents txtTestTitle As TextBox
    Friend WithEvents lblTestYear As Label
    Friend WithEvents txtTestYear As TextBox
    Friend WithEvents lblTestTermAndSubterm As Label
    Friend WithEvents cmdTestLabel As Button
    Friend WithEvents lblTestLabel As Label
    Friend WithEvents lblSubject As Label
    Friend WithEvents cboSubject As ComboBox
    Friend WithEvents lblTestNumberOfQuestionnairesToBeCreated As Label
    Friend WithEvents lblUnnamedCompensation As Label
    Friend WithEvents chkTestFrontMatter As CheckBox
    Friend WithEvents chkTestAutomaticGrid As CheckBox
    Friend WithEvents chkTestAssessLevel As CheckBox
    Friend WithEvents chkTestKeepCategoriesSeparate As CheckBox
    Friend WithEvents chkTestSameQsForEveryone As CheckBox
    ''' <summary>
    ''' IsChecked is a Nullable(Of Boolean), and Checked and Unchecked are raised separately when it
    ''' changes.
    ''' </summary>
    Friend WithEvents chkShowQuestions As ToggleButton
    Friend WithEvents lblShowQuestions As Label
    Friend WithEvents cmdShowStudents As Button
    Friend WithEvents lblShowStudents As Label
    Friend WithEvents cmdPreviewQuestionnaire As Button
    Friend WithEvents lblPreviewQuestionnaire As Label
    Friend WithEvents cmdCreateQuestionnaires As Button
    Friend WithEvents lblCreateQuestionnaires As Label
    Friend WithEvents cmdPrintQuestionnaires As Button
    Friend WithEvents lblPrintQuestionnaires As Label
    Friend WithEvents cmdSaveTestData As Button
    Friend WithEvents lblSaveTestData As Label
    Friend WithEvents grdAssessment As Grid
    Friend WithEvents clmID As DataGridTextColumn
    Friend WithEvents clmFamilyName As DataGridTextColumn
    Friend WithEvents clmGivenName As DataGridTextColumn
    Friend WithEvents clmMark As DataGridTextColumn
    Friend WithEvents clmGivenAnswers As DataGridTextColumn
    Friend WithEvents clmActualCompensation As DataGridTextColumn
    Friend WithEvents clmPenalty As DataGridTextColumn
    Friend WithEvents clmPenaltyCause As DataGridTextColumn
    Friend WithEvents clmOK As DataGridTextColumn
    Friend WithEvents clmEmpty As DataGridTextColumn
    Friend WithEvents clmNO As DataGridTextColumn
    Friend WithEvents clmPoints As DataGridTextColumn
    Friend WithEvents clmPointsPass As DataGridTextColumn
    Friend WithEvents clmPointsMax As DataGridTextColumn
    Friend WithEvents popShowReport As MenuItem
    Friend WithEvents popShowWrapper As MenuItem
    Friend WithEvents popShowPNG As MenuItem
    Friend WithEvents popShowJPG As MenuItem
    Friend WithEvents popShowJPEG As MenuItem
    Friend WithEvents popSelectedQuestionnaire As MenuItem
    Friend WithEvents popShowPDF As MenuItem
    Friend WithEvents popManualMark As MenuItem
    Friend WithEvents popUseAsID As MenuItem
    Friend WithEvents lblSelectedRow As Label
    Friend WithEvents txtGivenAnswers As TextBlock
    Friend WithEvents txtRightAnswers As TextBlock
    Friend WithEvents lblAssessedQuestionnaires As Label
    Friend WithEvents cmdImportAnswers As Button
    Friend WithEvents lblImportAnswers As Label
    Friend WithEvents cmdSearchQuestionInQuestionnaires As Button
    Friend WithEvents lblSearchQuestionInQuestionnaires As Label
    Friend WithEvents cmdCreateReport As Button
    Friend WithEvents lblCreateReport As Label
    Friend WithEvents cmdCreateWrapper As Button
    Friend WithEvents lblCreateWrapper As Label
    Friend WithEvents cmdPublishTest As Button
    Friend WithEvents lblPublishTest As Label
    Friend WithEvents cmdSaveTestDataAss As Button
    Friend WithEvents lblSaveTestDataAss As Label
    Friend WithEvents grdMarks As Grid
    Friend WithEvents clmDistribution As ColumnDefinition
    Friend WithEvents lblPoints As Label
    Friend WithEvents lblMarks As Label
    Friend WithEvents lblMarksStep As Label
    Friend WithEvents lblMarksDistributionColumnsSpan As Label
    Friend WithEvents grdAverages As Grid
    Friend WithEvents clmStudentID As DataGridTextColumn
    Friend WithEvents clmStudentFN As DataGridTextColumn
    Friend WithEvents clmStudentGN As DataGridTextColumn
    Friend WithEvents clmAverages As DataGridTextColumn
    Friend WithEvents popSetAveragesFormat As MenuItem
    Friend WithEvents popEditSelectedMark As MenuItem
    ''' <summary>
    ''' IsChecked is a Nullable(Of Boolean); compare it with True explicitly.
    ''' </summary>
    Friend WithEvents chkTermsAverages As ToggleButton
    Friend WithEvents lblTermsAverages As Label
    Friend WithEvents cmdSetWeight As Button
    Friend WithEvents lblViewTestWeight As Label
    Friend WithEvents cboViewTestWeight As ComboBox
    Friend WithEvents lblTextSetWeight As Label
    ''' <summary>
    ''' The weight is typed as text and needs parsing; an empty box yields no number.
    ''' </summary>
    Friend WithEvents txtSetWeight As TextBox
    Friend WithEvents lblSetWeight As Label
    Friend WithEvents cmdShowAveragesCSV As Button
    Friend WithEvents lblShowAveragesCSV As Label
    Friend WithEvents cmdPublishAverages As Button
    Friend WithEvents lblPublishAverages As Label
    Friend WithEvents cmdSaveRecords As Button
    Friend WithEvents lblSaveRecords As Label

End Class
