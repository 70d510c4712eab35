' Event handlers in the main window's partial class that open generated PDFs, CSV files, logs and
' web pages, and keep the current test's settings in the shared Test object in step with the
' controls that edit them. Several handlers act only while T_Ready is true, and TestLabel_Click
' clears that flag while it loads a test so these handlers skip changes raised during the load.
' Text boxes clamp their input into Test on TextChanged and write the clamped value back on
' LostFocus. Weight, answer-count and ignore-levels handlers keep related menu headers, buttons
' and check boxes consistent with each other.
Imports System.DateTime
Imports System.IO
Imports System.Media
Imports System.Net.Mail
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Xml

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Sub SetWeight_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSetWeight.TextChanged

        Try
            ' txtSetWeight.Tag holds the weight last loaded for the selected column, and the
            ' button is enabled only when the typed value differs from it. Commas become dots
            ' because Val reads only a dot as the decimal separator, so with Tag 1.5 the text
            ' "1,5" gives 1.5 and the button stays disabled. A missing or non-numeric Tag throws,
            ' and the empty Catch leaves the controls as they were.
            cmdSetWeight.IsEnabled = Not IsNothing(txtSetWeight.Tag) And (CDbl(txtSetWeight.Tag) <> Val(txtSetWeight.Text.Replace(",", ".")))
            If cboViewTestWeight.SelectedIndex < 0 Then
                ' With no column selected the header is generic, and its line break is turned into
                ' a space so it shows on one line.
                mnuSetWeight.Header = D("Set new" + vbNewLine + "weight", -1).Replace(vbNewLine, " ")
            Else
                mnuSetWeight.Header = D("Set weight ### for ""$$$""", -1).Replace("###", Format(Val(txtSetWeight.Text.Replace(",", ".")))).Replace("$$$", cboViewTestWeight.Items(cboViewTestWeight.SelectedIndex).ToString)
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub ShowAveragesCSV_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowAveragesCSV.Click, cmdShowAveragesCSV.Click

        ' The result of SaveCSVAverages is kept but is used only when no Averages.csv exists
        ' afterwards: "OK" then shows the no-averages message, and any other result shows nothing
        ' here.
        Dim lsSaveCSVAverages As String = SaveCSVAverages()
        If File.Exists(Options.PathCourse + "Averages.csv") Then
            Process.Start(Options.PathCourse + "Averages.csv")
        Else
            If lsSaveCSVAverages = "OK" Then
                SendStatusMessage(D("There are no averages to show."), False, True)
            End If
        End If

    End Sub
    Private Sub ShowInfoAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowInfoAbout.Click

        Dim lWinAbout As New winAbout With {.Owner = Me}
        lWinAbout.ShowDialog()
        ' The registration header is rebuilt from Options after the About dialog closes, and it
        ' shows the registered form only when both user name and address are non-empty.
        If String.IsNullOrEmpty(Options.UserName) Or String.IsNullOrEmpty(Options.UserAddress) Then
            mnuRegister.Header = D("Registration") + "..."
        Else
            mnuRegister.Header = D("Registered to ""$$$""...").Replace("$$$", ShortenString(Options.UserName, 66))
        End If

    End Sub
    Private Sub ShowLicence_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowLicence.Click

        BrowserAndClipboard(D("https://creativecommons.org/licenses/by-nc-sa/4.0/"))

    End Sub
    Private Sub ShowQs_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowQsTest.Click, mnuShowQsDB.Click, popShowQsTestQs.Click, cmdShowQsDB.Click

        Dim lOneQ As QuestionData
        Dim lOneKVPQ As KeyValuePair(Of String, QuestionData)
        Dim lQuestionnaireContents As New QuestionnaireContents With {.ID = 0}
        Dim lText As String

        ' Questions selected in the test grid are collected by IDForSerialisation, and those
        ' selected in the database grid by their dictionary key. The same sender test sets the
        ' third argument of CreateQuestionnaire, which is True only for database selections.
        If (sender.Equals(mnuShowQsTest) Or sender.Equals(popShowQsTestQs)) Then
            For Each lOneQ In dgvQuestionsTest.SelectedItems
                lQuestionnaireContents.QuestionsID.Add(lOneQ.IDForSerialisation)
            Next
        Else
            For Each lOneKVPQ In dgvQuestionsDB.SelectedItems
                lQuestionnaireContents.QuestionsID.Add(lOneKVPQ.Key)
            Next
        End If
        If lQuestionnaireContents.QuestionsID.Count = 0 Then
            SendStatusMessage(D("No questions selected."), False, True)
        Else
            ' Questionnaire ID 0 is written under the base name RALMEVAN-ID000 in the temp folder
            ' (the error text below shows that path with Options.LaTeXExtension), and the same
            ' base name is passed to Compile.
            lText = CreateQuestionnaire(0, lQuestionnaireContents, Not (sender.Equals(mnuShowQsTest) Or sender.Equals(popShowQsTestQs)))
            If lText = "OK" Then
                EnablerDisabler(False)
                lText = Compile("RALMEVAN-ID000", 9)
                EnablerDisabler(True)
                If lText = "OK" Then
                    Try
                        ' Any earlier ESCVquestions.pdf is removed first because File.Move throws
                        ' when the destination already exists.
                        FileCleaner(Path.GetTempPath, "ESCVquestions.pdf")
                        File.Move(Path.GetTempPath + "RALMEVAN-ID000.pdf", Path.GetTempPath + "ESCVquestions.pdf")
                        Process.Start(Path.GetTempPath + "ESCVquestions.pdf")
                    Catch lError As Exception
                        SendStatusMessage(D("It is not possible to show the selected questions: ") + lError.Message, True, True)
                    End Try
                    ' The intermediate RALMEVAN-ID000 files are removed whether the move worked or
                    ' not, but only after a successful compile.
                    FileCleaner(Path.GetTempPath, "RALMEVAN-ID000.*")
                Else
                    SendStatusMessage(D("It is not possible to show the selected questions: ") + lText, True, True)
                End If
            Else
                SendStatusMessage(D("Error creating file ""$$$"": ").Replace("$$$", Path.GetTempPath + "RALMEVAN-ID000" + Options.LaTeXExtension) + lText, True, True)
            End If
        End If

    End Sub
    Private Sub ShowQuestions_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles mnuShowQuestions.Checked, mnuShowQuestions.Click, mnuShowQuestions.Unchecked, chkShowQuestions.Checked, chkShowQuestions.Unchecked

        ' The choice reads only mnuShowQuestions.IsChecked, whichever menu item or check box
        ' raised the event. The question grid, splitter and answer list are swapped with the test
        ' options panel.
        If mnuShowQuestions.IsChecked Then
            dgvQuestionsTest.Visibility = Visibility.Visible
            gspTest2.Visibility = Visibility.Visible
            lstAnswersTest.Visibility = Visibility.Visible
            dpnTestOptions.Visibility = Visibility.Hidden
        Else
            dgvQuestionsTest.Visibility = Visibility.Hidden
            gspTest2.Visibility = Visibility.Hidden
            lstAnswersTest.Visibility = Visibility.Hidden
            dpnTestOptions.Visibility = Visibility.Visible
        End If

    End Sub
    Private Sub ShowSelectedQuestionnaire_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowPDF.Click, popShowPDF.Click

        ' dgvAssess.Tag carries the questionnaire ID. With no Tag, or a value of 0 or less,
        ' nothing is opened, and ID 7 opens "ID007.pdf" in the test's "ESCVtest <label>" folder.
        Dim lID As Integer = -1

        If Not IsNothing(dgvAssess.Tag) Then
            lID = Val(dgvAssess.Tag)
        End If
        If lID > 0 Then
            Try
                Using lProcess = New Process()
                    lProcess.StartInfo.FileName = Options.PathCourse + "ESCVtest " + T_Label + "\ID" + Format(lID, "000") + ".pdf"
                    lProcess.Start()
                End Using
            Catch ex As Exception
                SendStatusMessage(D("Error showing file ""$$$"": ").Replace("$$$", Options.PathCourse + "ESCVtest " + T_Label + "\ID" + Format(lID, "000") + ".pdf") + ex.Message, True, True)
            End Try
        End If

    End Sub
    Private Sub ShowStudents_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowStudents.Click, cmdShowStudents.Click

        Dim lWinStudents As New winStudents With {.Owner = Me}

        ' The student list is the CSV named after the course folder inside that folder. If it is
        ' missing, it is created holding only CSVHeader, but only when a course path is set; with
        ' no course path the existence check below fails and "not found" is reported.
        If Not File.Exists(Options.PathCourse + DirectoryName(Options.PathCourse) + ".csv") Then
            If Not String.IsNullOrEmpty(Options.PathCourse) Then
                SaveText(Options.PathCourse + DirectoryName(Options.PathCourse) + ".csv", Nothing, CSVHeader, False)
            End If
        End If
        If File.Exists(Options.PathCourse + DirectoryName(Options.PathCourse) + ".csv") Then
            If lWinStudents.ShowDialog Then
                ' After the students dialog returns True, the names handler is rerun so the number
                ' of questionnaires follows the possibly changed count of active students.
                TestNames_CheckedChanged(Me, Nothing)
            End If
        Else
            SendStatusMessage(D("File ""$$$"" not found.").Replace("$$$", Options.PathCourse + DirectoryName(Options.PathCourse) + ".csv"), True, True)
        End If

    End Sub
    Private Sub ShowQInSubtree_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles mnuShowQInSubtree.Checked, mnuShowQInSubtree.Click, mnuShowQInSubtree.Unchecked, chkShowQInSubtree.Checked, chkShowQInSubtree.Unchecked

        ' The tree's selection handler is rerun with the current node as the new value, so the
        ' question list is rebuilt under the new subtree setting.
        CatListDB_SelectedItemChanged(trvCatListDB, New RoutedPropertyChangedEventArgs(Of Object)(Nothing, trvCatListDB.SelectedItem))
        If IsNothing(trvCatListDB.SelectedItem) Then
            mnuAddAllToTest.IsEnabled = False
        Else
            ' Adding all questions is allowed only when the selected node's Tag is a positive
            ' number and subtree display is off.
            mnuAddAllToTest.IsEnabled = CInt(Val(CType(trvCatListDB.SelectedItem, TreeViewItem).Tag)) > 0 And Not mnuShowQInSubtree.IsChecked
        End If

    End Sub
    Private Sub ShowReadMe_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowReadMe.Click

        ' The read-me is chosen by the current language, e.g. "ReadMe.<language>.pdf" in the
        ' application's home path.
        If File.Exists(My.Application.HomePath + "ReadMe." + Options.Language + ".pdf") Then
            Process.Start(My.Application.HomePath + "ReadMe." + Options.Language + ".pdf")
        Else
            SendStatusMessage(D("File ""$$$"" not found.").Replace("$$$", My.Application.HomePath + "ReadMe." + Options.Language + ".pdf"), True, True)
        End If

    End Sub
    Private Sub ShowReport_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowReport.Click, popShowReport.Click

        If File.Exists(Options.PathCourse + "ESCVtest " + T_Label + "\Report.pdf") Then
            Process.Start(Options.PathCourse + "ESCVtest " + T_Label + "\Report.pdf")
        Else
            SendStatusMessage(D("File ""$$$"" not found.").Replace("$$$", Options.PathCourse + "ESCVtest " + T_Label + "\Report.pdf"), True, True)
        End If

    End Sub
    Private Sub ShowSoftware_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowSoftware.Click

        BrowserAndClipboard("https://www.ralmevan-software.example/RALMEVAN.html")

    End Sub
    Private Sub ShowWrapper_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowWrapper.Click, popShowWrapper.Click

        If File.Exists(Options.PathCourse + "ESCVtest " + T_Label + "\Wrapper.pdf") Then
            Process.Start(Options.PathCourse + "ESCVtest " + T_Label + "\Wrapper.pdf")
        Else
            SendStatusMessage(D("File ""$$$"" not found.").Replace("$$$", Options.PathCourse + "ESCVtest " + T_Label + "\Wrapper.pdf"), True, True)
        End If

    End Sub
    Private Sub Status_Click(sender As Object, e As RoutedEventArgs) Handles mnuStatus.Click, mnuStatus.SubmenuOpened

        ' The clicked item's header text decides the action, whether the event came from a click
        ' or from the submenu opening.
        Dim lHeader As String = CType(e.OriginalSource, MenuItem).Header.ToString

        Select Case lHeader
            Case "  [  ] "
            Case D("Show complete warnings' log")
                If File.Exists(My.Application.HomePath + "RALMEVAN.log") Then
                    Process.Start("notepad.exe", My.Application.HomePath + "RALMEVAN.log")
                Else
                    SendStatusMessage(D("File ""$$$"" not found.").Replace("$$$", My.Application.HomePath + "RALMEVAN.log"), False, False)
                End If
            Case Else
                Try
                    ' Headers containing "-> " open the last LaTeX error file from the temp
                    ' folder.
                    If lHeader.Contains("-> ") Then
                        If File.Exists(Path.GetTempPath + "RALMEVAN-LastError" + Options.LaTeXExtension) Then
                            Process.Start(Path.GetTempPath + "RALMEVAN-LastError" + Options.LaTeXExtension)
                        Else
                            SendStatusMessage(D("File ""$$$"" not found.").Replace("$$$", Path.GetTempPath + "RALMEVAN-LastError" + Options.LaTeXExtension), False, False)
                        End If
                    ElseIf lHeader.StartsWith("[ ") AndAlso lHeader.EndsWith(" ]") AndAlso Len(lHeader) > 4 Then
                        ' A header such as "[ abc ]" (length 7) yields Mid(header, 3, 3) = "abc",
                        ' which strips the brackets and their spaces. The length check needs at
                        ' least one character inside, and a red item background marks the message
                        ' as an error for FormatStatusMessage. Clipboard or formatting failures
                        ' are swallowed by the empty Catch.
                        Clipboard.SetText(FormatStatusMessage(Mid(lHeader, 3, Len(lHeader) - 4), CType(e.OriginalSource, MenuItem).Background.Equals(Brushes.Red)))
                    End If
                Catch ex As Exception

                End Try
        End Select

    End Sub
    Private Sub Subject_TextChanged(sender As Object, e As RoutedEventArgs)

        ' The subject combo box is limited to 42 characters before Options.Subject is copied into
        ' the test and the window title is refreshed.
        ComboBoxMaxLength(cboSubject, 42) : Test.Subject = Options.Subject
        SetMainWindowTitle()

    End Sub
    Private Sub TermsAverages_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles mnuTermsAverages.Unchecked, mnuTermsAverages.Checked, mnuTermsAveragesOnly.Checked, mnuTermsAveragesOnly.Unchecked, mnuTermsAveragesIncludeLast.Checked, mnuTermsAveragesIncludeLast.Unchecked, mnuShowAveragesIndexes.Checked, mnuShowAveragesIndexes.Unchecked, chkTermsAverages.Checked, chkTermsAverages.Unchecked

        ' While T_Ready is false (for instance during a test load), averages are neither redrawn
        ' nor saved.
        If T_Ready Then : ShowAverages(True) : SaveAvData() : End If

    End Sub
    Private Sub TestAnswers_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTestAnswers.SelectionChanged

        Dim lNumber As String = ""

        If cboTestAnswers.SelectedIndex < 0 Then
            ' NumberOfAnswers encodes the choice: Int32.MinValue means none or unreadable, 0 means
            ' all available answers, a positive N means exactly N, and a negative -N means a
            ' variant capped at N. MaxNumberOfAnswers is -1 whenever no bound is known.
            Test.NumberOfAnswers = Int32.MinValue : Test.MaxNumberOfAnswers = -1
        Else
            If CStr(cboTestAnswers.SelectedValue) = D("All available answers") Then
                Test.NumberOfAnswers = 0
                If IsNothing(cboTestAnswers.Tag) Then
                    Test.MaxNumberOfAnswers = -1
                Else
                    ' For "all available answers", the combo box Tag supplies the maximum when
                    ' present.
                    Test.MaxNumberOfAnswers = CInt(cboTestAnswers.Tag)
                End If
            Else
                ' A value counts as a plain number when its length equals that of its integer form
                ' and the integer is above 1, so "4" gives exactly 4. "4 answers" fails the length
                ' test and falls through to the digit scan.
                If (Len(CStr(cboTestAnswers.SelectedValue)) = Len(Format(CInt(Val(CStr(cboTestAnswers.SelectedValue))), ""))) And (CInt(Val(CStr(cboTestAnswers.SelectedValue))) > 1) Then
                    Test.NumberOfAnswers = Val(CStr(cboTestAnswers.SelectedValue)) : Test.MaxNumberOfAnswers = Test.NumberOfAnswers
                Else
                    ' All decimal digits in the text are joined, so "4 answers" gives "4",
                    ' NumberOfAnswers -4 and maximum 4. If the joined number is 1 or less, the
                    ' unreadable encoding is used.
                    For lIndex As Integer = 1 To Len(CStr(cboTestAnswers.SelectedValue))
                        If (AscW(Mid(CStr(cboTestAnswers.SelectedValue), lIndex, 1)) >= 48 And AscW(Mid(CStr(cboTestAnswers.SelectedValue), lIndex, 1)) <= 57) Then lNumber += Mid(CStr(cboTestAnswers.SelectedValue), lIndex, 1)
                    Next : If CInt(Val(lNumber)) > 1 Then : Test.NumberOfAnswers = -CInt(Val(lNumber)) : Test.MaxNumberOfAnswers = Val(lNumber) : Else : Test.NumberOfAnswers = Int32.MinValue : Test.MaxNumberOfAnswers = -1 : End If
                End If
            End If
        End If

    End Sub
    Private Sub TestCategories_SubmenuOpened(sender As Object, e As RoutedEventArgs) Handles mnuTestCategories.SubmenuOpened

        ' Categories can be pasted only when the clipboard holds questions and no questionnaires
        ' have been created for this test.
        mnuPasteTestCats.IsEnabled = ClipboardContainsQs() And Not Test.QuestionnairesCreated

    End Sub
    Private Sub TestData_Changed(sender As Object, e As Object) Handles chkTestIgnoreLevels.Checked, chkTestIgnoreLevels.Unchecked, chkTestNames.Checked, chkTestNames.Unchecked, chkTestFrontMatter.Checked, chkTestFrontMatter.Unchecked, chkTestAutomaticGrid.Checked, chkTestAutomaticGrid.Unchecked, chkTestKeepCategoriesSeparate.Checked, chkTestKeepCategoriesSeparate.Unchecked, chkTestAssessLevel.Checked, chkTestAssessLevel.Unchecked, chkTestSameQsForEveryone.Checked, chkTestSameQsForEveryone.Unchecked, txtTestTitle.TextChanged, cboTestAnswers.SelectionChanged, dgvCatTest.CellEditEnding, txtNumberOfQuestionnairesToBeCreated.TextChanged, txtUnnamedCompensatedQuestionnaires.TextChanged, txtUnnamedCompensation.TextChanged

        ' Any edit marks the test data as unsaved and updates the average data's test title.
        ' Automatic grid stays checked only while front matter is also checked.
        If T_Ready Then : SetAvDataCurrentTestTitle() : mnuSaveTestData.IsEnabled = True : chkTestAutomaticGrid.IsChecked = chkTestAutomaticGrid.IsChecked And chkTestFrontMatter.IsChecked : End If

    End Sub
    Private Sub TestIgnoreLevels_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles chkTestIgnoreLevels.Checked, chkTestIgnoreLevels.Unchecked

        ' Assess-level stays enabled and checked only while levels are ignored. Each toggle
        ' selects every category of the test and removes them all, so the category list is
        ' emptied.
        If T_Ready Then : Test.IgnoreLevels = chkTestIgnoreLevels.IsChecked : chkTestAssessLevel.IsEnabled = chkTestAssessLevel.IsEnabled And Test.IgnoreLevels : chkTestAssessLevel.IsChecked = If(Test.IgnoreLevels, chkTestAssessLevel.IsChecked, False) : dgvCatTest.SelectAll() : RemoveCatsFromTest_Click(chkTestIgnoreLevels, Nothing) : End If

    End Sub
    Private Sub TestIgnoreLevels_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles chkTestIgnoreLevels.PreviewKeyDown

        ' Marking the key handled stops the check box from toggling on its own, and every other
        ' key is also marked handled. Space toggles it only after confirmation when categories
        ' exist, and the dialog defaults to Cancel. Setting IsChecked raises Checked or Unchecked,
        ' which runs TestIgnoreLevels_CheckedChanged before the clipboard is emptied.
        e.Handled = True
        If e.Key = Key.Space Then
            If dgvCatTest.Items.Count > 0 Then
                If MsgBox(D("This action will empty the list of categories of the current test. Do you want to continue?"), MsgBoxStyle.OkCancel Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, Title) = MsgBoxResult.Cancel Then Exit Sub
            End If
            chkTestIgnoreLevels.IsChecked = Not Test.IgnoreLevels
            EmptyTestCatsClipboard_Click(Me, Nothing)
        End If

    End Sub
    Private Sub TestIgnoreLevels_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles chkTestIgnoreLevels.PreviewMouseDown

        ' Same flow as the key handler, for the left mouse button only; other buttons are
        ' swallowed without effect.
        e.Handled = True
        If e.ChangedButton = MouseButton.Left Then
            If dgvCatTest.Items.Count > 0 Then
                If MsgBox(D("This action will empty the list of categories of the current test. Do you want to continue?"), MsgBoxStyle.OkCancel Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, Title) = MsgBoxResult.Cancel Then Exit Sub
            End If
            chkTestIgnoreLevels.IsChecked = Not Test.IgnoreLevels
            EmptyTestCatsClipboard_Click(Me, Nothing)
        End If

    End Sub
    Private Sub TestLabel_Click(sender As Object, e As RoutedEventArgs) Handles cmdTestLabel.Click, mnuTestLabel.Click

        Dim lT_Ready As Boolean = T_Ready
        Dim lWinTestLabel As New winTestLabel With {.Owner = Me, .Tag = T_Label}

        ' The dialog appears only while T_Ready is true. If no course is set, the course dialog is
        ' offered first, and the method stops if a course is still missing.
        If T_Ready Then
            If String.IsNullOrEmpty(Options.PathCourse) Then
                Course_Click(mnuAddSelToTest, Nothing)
                If String.IsNullOrEmpty(Options.PathCourse) Then
                    MsgBox(D("Please, set the course."), MsgBoxStyle.Exclamation, "RALMEVAN by Example Author") : Exit Sub
                End If
            End If
            ' T_Ready is cleared during loading so the guarded change handlers ignore events
            ' raised while controls are filled, then restored to its earlier value whether the
            ' load succeeded or not.
            T_Ready = False
            ' The new label is adopted only if the dialog returns True and its TestData.xml loads
            ' with "OK"; otherwise T_Label and the menus keep their previous state.
            If lWinTestLabel.ShowDialog() AndAlso LoadTestData(Options.PathCourse + "ESCVtest " & lWinTestLabel.ResultString & "\TestData.xml") = "OK" Then
                T_Label = lWinTestLabel.ResultString
                SetQuestionnairesCreated(Test.QuestionnairesCreated)
                SetMainWindowTitle()
                mnuPasteTestCats.IsEnabled = ClipboardContainsQs() And Not Test.QuestionnairesCreated
                mnuDeleteTest.IsEnabled = Directory.Exists(Options.PathCourse + "ESCVtest " & lWinTestLabel.ResultString)
            End If
            T_Ready = lT_Ready
        End If

    End Sub
    Private Sub TestNames_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles chkTestNames.Checked, chkTestNames.Unchecked

        Dim lActiveStudents As Integer
        If chkTestNames.IsChecked Then
            lActiveStudents = CountActiveStudents(True)
            If Not Test.QuestionnairesCreated Then
                If lActiveStudents = 0 Then
                    SendStatusMessage(D("Course ""$$$"" contains no active students.").Replace("$$$", DirectoryName(Options.PathCourse)), True, True)
                End If

                ' With names on and no questionnaires created yet, the count follows the active
                ' students clamped to 1..999. For example, 0 students gives 1 plus a warning, and
                ' 1200 gives 999.
                Test.NumberOfQuestionnairesToBeCreated = Math.Max(1, Math.Min(lActiveStudents, 999))
            End If
        Else
            ' Without names, the count the user already has is only clamped into 1..999.
            Test.NumberOfQuestionnairesToBeCreated = Math.Max(1, Math.Min(Test.NumberOfQuestionnairesToBeCreated, 999))
        End If
        txtNumberOfQuestionnairesToBeCreated.Text = Format(Test.NumberOfQuestionnairesToBeCreated)
        ' The count can be typed only when names are off and questionnaires have not yet been
        ' created.
        txtNumberOfQuestionnairesToBeCreated.IsEnabled = Not (chkTestNames.IsChecked.Value Or Test.QuestionnairesCreated)

    End Sub
    Private Sub UnnamedCompensatedQuestionnaires_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtUnnamedCompensatedQuestionnaires.LostFocus

        ' Focus loss writes back the clamped value held by Test. Typing "50" while 20
        ' questionnaires are to be created leaves "20" in the box.
        txtUnnamedCompensatedQuestionnaires.Text = Format(Test.UnnamedCompensatedQuestionnaires)

    End Sub
    Private Sub UnnamedCompensatedQuestionnaires_TextChanged(sender As Object, e As RoutedEventArgs) Handles txtUnnamedCompensatedQuestionnaires.TextChanged

        ' Non-numeric text gives Val 0, and the result is kept within 0 and the number of
        ' questionnaires to be created.
        Test.UnnamedCompensatedQuestionnaires = Math.Max(0, Math.Min(CInt(Val(txtUnnamedCompensatedQuestionnaires.Text)), Test.NumberOfQuestionnairesToBeCreated))

    End Sub
    Private Sub UnnamedCompensation_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtUnnamedCompensation.LostFocus

        ' The stored percentage is shown back with a "%" suffix, e.g. "100%".
        txtUnnamedCompensation.Text = Format(Test.UnnamedCompensation, "0") + "%"

    End Sub
    Private Sub UnnamedCompensation_TextChanged(sender As Object, e As RoutedEventArgs) Handles txtUnnamedCompensation.TextChanged

        ' The "%" is removed before parsing and the value is clamped into 0..100, so "150%" stores
        ' 100.
        Test.UnnamedCompensation = Math.Max(0, Math.Min(CInt(Val(txtUnnamedCompensation.Text.Replace("%", ""))), 100))

    End Sub
    Private Sub UseAsID_Click(sender As Object, e As RoutedEventArgs) Handles popUseAsID.Click, mnuUseAsID.Click

        Dim lIndex As Integer = -1

        ' dgvAssess.Tag holds a questionnaire ID, which is mapped to its index in Test.Contents. A
        ' negative index means no match.
        If Not IsNothing(dgvAssess.Tag) Then lIndex = IndexOfQuestionnaireContent(CInt(dgvAssess.Tag), Test)
        ' The dialog opens only for a questionnaire with a student who has both family and given
        ' names; anything else just beeps.
        If lIndex >= 0 AndAlso Not IsNothing(Test.Contents(lIndex).Student) AndAlso Test.Contents(lIndex).Student.FamilyName <> "" AndAlso Test.Contents(lIndex).Student.GivenName <> "" Then
            Dim lUseAsID As New winUseAsID With {.Owner = Me, .Tag = lIndex}
            ' In this single-line If, both enabling Save and refreshing the header run only when
            ' the dialog returns True.
            If lUseAsID.ShowDialog Then mnuSaveTestData.IsEnabled = True : RefreshUseAsIDHeader(lIndex)
        Else
            Beep()
        End If

    End Sub
    Private Sub ViewTestWeight_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboViewTestWeight.SelectionChanged

        If cboViewTestWeight.SelectedIndex < 0 Then
            mnuSetWeight.Header = D("Set new" + vbNewLine + "weight").Replace(vbNewLine, " ") : mnuRemoveAveragesColumn.Header = D("Remove selected column")
        Else
            ' Columns whose caption starts with the translated "Term:" (colon turned into a space)
            ' cannot be removed and keep the generic removal header.
            mnuRemoveAveragesColumn.IsEnabled = Not cboViewTestWeight.Items(cboViewTestWeight.SelectedIndex).ToString.StartsWith(D("Term:").Replace(":", " "))
            If cboViewTestWeight.Items(cboViewTestWeight.SelectedIndex).ToString.StartsWith(D("Term:").Replace(":", " ")) Then
                mnuRemoveAveragesColumn.Header = D("Remove selected column")
            Else
                mnuRemoveAveragesColumn.Header = D("Remove column ""$$$""").Replace("$$$", cboViewTestWeight.Items(cboViewTestWeight.SelectedIndex).ToString)
            End If
            Dim lItem As String = GetWeightItemID(cboViewTestWeight.Items(cboViewTestWeight.SelectedIndex).ToString)
            If Not String.IsNullOrEmpty(lItem) Then
                ' Tag is set before Text because setting Text raises SetWeight_TextChanged, which
                ' compares the text with Tag. With both equal, the set-weight button ends up
                ' disabled. An unresolved or unknown column leaves the previous Tag and text in
                ' place.
                If T_AvData.ContainsKey(lItem) Then txtSetWeight.Tag = T_AvData.Item(lItem).AvDouble : txtSetWeight.Text = Format(T_AvData.Item(lItem).AvDouble)
            End If
            ' The header puts the typed weight (dots for commas, then reformatted) and the column
            ' caption into the translated template.
            mnuSetWeight.Header = D("Set weight ### for ""$$$""").Replace("###", Format(Val(txtSetWeight.Text.Replace(",", ".")))).Replace("$$$", cboViewTestWeight.Items(cboViewTestWeight.SelectedIndex).ToString)
        End If

    End Sub

End Class
