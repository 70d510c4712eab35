' Handles a group of main-window commands and grid events: publishing a test to the FTP server,
' opening the TCP settings, keeping the question-database and test-question grids in step with
' their selection, rebuilding the camera menu, registration, and removing averages columns,
' categories or questions from the test. Publishing runs in a fixed order: optionally save the
' test data, build the HTML course file, confirm, check the FTP settings, create the remote
' folders, upload the report and wrapper, the index page, the questionnaire files and finally the
' learning path. Calls that return the exact string "OK" succeed, and any other return is error
' text shown to the user. The selection handlers set the main menu items' enabled state, and the
' right-click handlers copy each main menu item's header and enabled state onto its popup twin.
' Test.Questions and T_SelQs are shared by the test-question handlers and are rebuilt together
' with the category grid after each removal.
Imports System.IO
Imports System.IO.Ports
Imports System.Windows.Threading
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure
Imports Emgu.CV.Util
Imports DirectShowLib
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows.Documents

Partial Public Class MainWindow
    Inherits Window


    ''' <summary>
    ''' Create the HTML course file and send files to the FTP server
    ''' </summary>
    Private Sub PublishTest_Click(sender As Object, e As RoutedEventArgs) Handles cmdPublishTest.Click, mnuPublishTest.Click
        'Create the html file of the course, upload it on the ftp server and show the course to students

        Dim QnNumber As Integer, NumberOfAssessments As Integer, IndexOfQn As Integer

        ' Sent counts each file uploaded without error, plus one for the learning path at the end,
        ' and is shown in the closing status message.
        Dim Res As String, Sent As Integer = 0

        ' Every local and remote path below is built from the course path, so nothing can be done
        ' without it.
        If String.IsNullOrEmpty(Options.PathCourse) Then
            SendStatusMessage(D("Please, set the course.", -1), True, True, False)
            Exit Sub
        End If

        ' An enabled save menu item is taken to mean unsaved test data. Cancel stops the whole
        ' publish, Yes saves first, and No goes on with the data in memory.
        If mnuSaveTestData.IsEnabled Then
            Select Case MsgBox(D("Save changes to current test data before creating the HTML file?", -1), vbQuestion + vbDefaultButton3 + vbYesNoCancel, Title)
                Case vbCancel
                    Exit Sub
                Case vbYes
                    SaveTestData(False)
            End Select
        End If

        ' SaveHTMLCourse returns "OK" on success; any other text is its error and is appended to
        ' the message.
        Res = SaveHTMLCourse() 'Create the learning path
        If Res <> "OK" Then
            SendStatusMessage(D("Error creating file ""$$$"": ", -1).Replace("$$$", DirectoryName(Options.PathCourse) & ".html") & Res, True, True, False)
            Exit Sub
        Else
            SendStatusMessage(D("HTML file of the test correctly created.", -1), False, False, False)
        End If

        'Publish the html page of the course
        Select Case MsgBox(D("Publish test ""$$$"" on FTP server?", -1).Replace("$$$", T_Label & ": " & Test.Title), vbQuestion + vbDefaultButton2 + vbOKCancel, Title)
            ' Cancel here stops after the HTML file has been built locally, so nothing is
            ' uploaded.
            Case vbCancel
                Exit Sub
        End Select

        ' The settings dialog is opened once if the FTP settings were never verified. The flag is
        ' checked again because the dialog can be closed without verifying.
        If Not Options.FTPVerified Then
            FTPSettings_Click(Me, Nothing)
            If Not Options.FTPVerified Then
                SendStatusMessage(D("Please, set the FPT settings.", -1), True, True, False)
                Exit Sub
            End If
        End If

        ' From here on, every exit path re-enables the menu item and restores the arrow cursor, so
        ' the command can be run again.
        mnuPublishTest.IsEnabled = False
        Cursor = Cursors.Wait

        'Create the directory of the course
        Try
            ' Errors creating the course folder are ignored, since it may already exist. A failure
            ' creating the test subfolder inside it does stop publishing.
            FTPmkdir(Options.FTPESCVPath & DirectoryName(Options.PathCourse))
        Catch Ex As Exception
        End Try
        Try
            ' The remote folder "ESCVtest " plus T_Label under the course folder mirrors the local
            ' folder of the same name under PathCourse.
            FTPmkdir(Options.FTPESCVPath & DirectoryName(Options.PathCourse) & "/ESCVtest " & T_Label)
        Catch Ex As Exception
            SendStatusMessage(D("It is not possible to create the directory ""$$$"": ", -1).Replace("$$$", Options.FTPESCVPath & DirectoryName(Options.PathCourse) & "/ESCVtest " & T_Label) & Ex.Message, True, True, False)
            mnuPublishTest.IsEnabled = True
            Cursor = Cursors.Arrow
            Exit Sub
        End Try

        'Send the file Report and the file Wrapper
        For Each ff As String In {"Report.pdf", "Wrapper.pdf"}
            ' The report and wrapper PDFs are optional: a missing file is skipped silently, while
            ' a failed upload aborts the whole publish.
            If File.Exists(Options.PathCourse & "ESCVtest " & T_Label & "\" & ff) Then
                SendStatusMessage(D("Sending file ""$$$""...", -1).Replace("$$$", ff), False, False, False)
                Res = FTPput(Options.PathCourse & "ESCVtest " & T_Label & "\" & ff, Options.FTPESCVPath & DirectoryName(Options.PathCourse) & "/ESCVtest " & T_Label & "/" & ff, True)
                If Res <> "OK" Then
                    SendStatusMessage(D("Error sending file ""$$$"": ", -1).Replace("$$$", ff) & Res, True, True, False)
                    mnuPublishTest.IsEnabled = True
                    Cursor = Cursors.Arrow
                    Exit Sub
                Else
                    Sent = Sent + 1
                End If
            End If
        Next

        'Update and publish the html page of the modules (as html file)
        Res = SaveHTMLindexAndPublish()
        ' A failed index upload is only reported. Res is reset to "OK" because the questionnaire
        ' loop below tests Res after each questionnaire and would otherwise stop at once.
        If Res <> "OK" Then
            SendStatusMessage(D("Error sending file ""$$$"": ", -1).Replace("$$$", GetHTMLindexPath() & Options.HTMLindex) & Res, True, True, False)
            Res = "OK"
        End If

        ' With student names there is one questionnaire per student; otherwise the number comes
        ' from the test's questionnaire count.
        If Test.UseNames Then
            NumberOfAssessments = Test.Students.Count
        Else
            NumberOfAssessments = Test.NumberOfQuestionnairesToBeCreated
        End If

        'Find the questionnaires of the test and send them to the FTP when available
        For QnNumber = 1 To NumberOfAssessments
            ' A negative index means no stored content for this questionnaire number, so nothing
            ' is sent for it.
            IndexOfQn = IndexOfQuestionnaireContent(QnNumber, Test)
            ' With PublishAssessedOnly set, a questionnaire is sent only if GivenAnswers has one
            ' character per question or it was marked by hand. For example, with 20 questions, 18
            ' given answers and no manual mark, it is skipped.
            If IndexOfQn >= 0 AndAlso ((Not Options.PublishAssessedOnly) Or Len(Test.Contents(IndexOfQn).GivenAnswers) = Test.NumberOfQuestions Or Test.Contents(IndexOfQn).ManualMark) Then
                For Each Ext As String In {".pdf", ".png", ".jpg", ".jpeg"}
                    ' Files are named "ID" plus a three-digit number, so questionnaire 7 looks for
                    ' "ID007.pdf", "ID007.png" and so on. Every extension that exists is sent, not
                    ' just the first one found.
                    If File.Exists(Options.PathCourse & "ESCVtest " & T_Label & "\ID" & Format(QnNumber, "000") & Ext) Then
                        SendStatusMessage(D("Sending file ""$$$""...", -1).Replace("$$$", "ID" & Format(QnNumber, "000") & Ext), False, False, False)
                        Res = FTPput(Options.PathCourse & "ESCVtest " & T_Label & "\ID" & Format(QnNumber, "000") & Ext, Options.FTPESCVPath & DirectoryName(Options.PathCourse) & "/ESCVtest " & T_Label & "/ID" & Format(QnNumber, "000") & Ext, True)
                        If Res <> "OK" Then
                            SendStatusMessage(D("Error sending file ""$$$"": ", -1).Replace("$$$", "ID" & Format(QnNumber, "000") & Ext) & Res, True, True, False)
                            Exit For
                        Else
                            Sent = Sent + 1
                        End If
                    End If
                Next
            End If
            ' One failed upload ends both the extension loop and the questionnaire loop. The
            ' learning path below is still published.
            If Res <> "OK" Then Exit For
        Next

        'Update the learning path and publish it
        Res = PublishTestContents(False, False)
        ' For example, a report, a wrapper and three questionnaire PDFs give Sent = 5, and the
        ' learning path makes the reported total 6.
        If Res = "OK" Then
            Sent = Sent + 1
            SendStatusMessage(D("Files correctly sent: ", -1) & Format(Sent, "") & ".", False, True, False)
        Else
            SendStatusMessage(D("Error sending file ""$$$"": ", -1).Replace("$$$", DirectoryName(Options.PathCourse) & ".html") & Res, True, True, False)
        End If
        mnuPublishTest.IsEnabled = True
        Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Open the window to set the TCP connection
    ''' </summary>
    Private Sub TCPSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuTCPSettings.Click
        ' The dialog is owned by the main window, so ShowDialog is modal over it.
        Dim DlgBox As New winTCPSettings With {
            .Owner = Me
        }
        ' The TCP server is restarted only when the dialog returns True. The header is refreshed
        ' in every case.
        If DlgBox.ShowDialog Then
            StartTCPServer()
        End If
        RefreshTCPSettingsHeader()
    End Sub

#Region "CHECKED AND CLICKED"
    'Questions DB
    Private Sub QuestionDB_CheckedChanged(sender As Object, e As RoutedEventArgs)
        ' Saving the database is offered as soon as it holds at least one entry.
        SetAddToTestLabels()
        mnuSaveDB.IsEnabled = ESCVbase.Count > 0
    End Sub
#End Region

#Region "INDEX CHANGED"
    'DB Questions

    Private Sub QuestionsDB_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles dgvQuestionsDB.MouseDown

        ' The selection handler runs first, so the main menu items' enabled state matches the
        ' current selection before it is copied to the popup.
        QuestionsDB_SelectedCellsChanged(Me, Nothing)

        'Set the pop-up menu
        If e.ChangedButton = Input.MouseButton.Right Then
            ' Each popup item takes the header and enabled state of its main menu counterpart, so
            ' the context menu and main menu always agree.
            popSearchQDB.Header = mnuSearchQDB.Header
            popSearchQDB.IsEnabled = mnuSearchQDB.IsEnabled

            popSearchNextQDB.Header = mnuSearchNextQDB.Header
            popSearchNextQDB.IsEnabled = mnuSearchNextQDB.IsEnabled

            popChangeCat.Header = mnuChangeCat.Header
            popChangeCat.IsEnabled = mnuChangeCat.IsEnabled

            popCutQ.Header = mnuCutQ.Header
            popCutQ.IsEnabled = mnuCutQ.IsEnabled

            popCopyQ.Header = mnuCopyQ.Header
            popCopyQ.IsEnabled = mnuCopyQ.IsEnabled

            popPasteQ.Header = mnuPasteQ.Header
            popPasteQ.IsEnabled = mnuPasteQ.IsEnabled

            popDeleteQ.Header = mnuDeleteQ.Header
            popDeleteQ.IsEnabled = mnuDeleteQ.IsEnabled

            popEmptyDBQsClipboard.Header = mnuEmptyDBQsClipboard.Header
            popEmptyDBQsClipboard.IsEnabled = mnuEmptyDBQsClipboard.IsEnabled

            popActivateSelQs.Header = mnuActivateSelQs.Header
            popActivateSelQs.IsEnabled = mnuActivateSelQs.IsEnabled

            popActivateAllQs.Header = mnuActivateAllQs.Header
            popActivateAllQs.IsEnabled = mnuActivateAllQs.IsEnabled

            popInvertSelQs.Header = mnuInvertSelQs.Header
            popInvertSelQs.IsEnabled = mnuInvertSelQs.IsEnabled

            popInvertAllQs.Header = mnuInvertAllQs.Header
            popInvertAllQs.IsEnabled = mnuInvertAllQs.IsEnabled

            popDeactivateSelQs.Header = mnuDeactivateSelQs.Header
            popDeactivateSelQs.IsEnabled = mnuDeactivateSelQs.IsEnabled

            popDeactivateAllQs.Header = mnuDeactivateAllQs.Header
            popDeactivateAllQs.IsEnabled = mnuDeactivateAllQs.IsEnabled
        End If
    End Sub

    Private Sub QuestionsDB_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles dgvQuestionsDB.MouseLeftButtonUp
        'Show questions with problems

        Dim Key As String
        If dgvQuestionsDB.SelectedIndex < 0 Then Exit Sub
        With dgvQuestionsDB
            ' Grid rows are key/value pairs; the key is used to read the stored question from
            ' ESCVbase.
            Key = CType(.SelectedItem, KeyValuePair(Of String, QuestionData)).Key
            ' The error popup opens only for questions already flagged with errors.
            If Not ESCVbase.Item(Key).HasErrors Then Exit Sub
            txtErrors.Text = CheckQuestion(New KeyValuePair(Of String, QuestionData)(Key, ESCVbase.Item(Key)), ESCVbase)
            ' A trailing line break is cut so the popup does not end with an empty line.
            If txtErrors.Text.EndsWith(vbCrLf) Then txtErrors.Text = Strings.Left(txtErrors.Text, Len(txtErrors.Text) - Len(vbCrLf))
            If Not String.IsNullOrEmpty(txtErrors.Text) Then popErrors.IsOpen = True
        End With

    End Sub

    Private Sub QuestionsDB_SelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs) Handles dgvQuestionsDB.SelectedCellsChanged

        Dim Answers As New List(Of ListBoxItem), ind As Integer
        Dim Question As New KeyValuePair(Of String, QuestionData)

        If dgvQuestionsDB.SelectedIndex >= 0 Then
            With dgvQuestionsDB
                Question = CType(.SelectedItem, KeyValuePair(Of String, QuestionData))
            End With

            ' The header may still carry a selection suffix from an earlier click; it is cut
            ' before a new one is added, so suffixes never pile up. With one row selected at index
            ' 4 the suffix shows #5; with several rows selected none is added.
            ind = InStr(CStr(clmQuestionDB.Header), " [" & D("Sel.: #", -1))
            If ind > 0 Then clmQuestionDB.Header = Strings.Left(CStr(clmQuestionDB.Header), ind - 1)
            If dgvQuestionsDB.SelectedItems.Count = 1 Then clmQuestionDB.Header = CStr(clmQuestionDB.Header) & " [" & D("Sel.: #", -1) & Format(dgvQuestionsDB.SelectedIndex + 1, "") & "]"

        End If

        ' With no row selected, Question keeps its default value with Value Nothing, so the answer
        ' list is bound empty.
        If Not IsNothing(Question.Value) AndAlso Not IsNothing(Question.Value.Answers) Then
            For ind = 0 To Question.Value.Answers.Count - 1
                Answers.Add(New ListBoxItem With {.Content = Question.Value.Answers(ind)})
            Next
        End If

        lstAnswersDB.ItemsSource = Answers
        ColourAnswers(lstAnswersDB)

        mnuCopyQ.IsEnabled = dgvQuestionsDB.SelectedItems.Count > 0
        mnuCutQ.IsEnabled = dgvQuestionsDB.SelectedItems.Count > 0
        mnuDeleteQ.IsEnabled = dgvQuestionsDB.SelectedItems.Count > 0
        mnuShowQsDB.IsEnabled = dgvQuestionsDB.SelectedItems.Count > 0
        mnuModifyQ.IsEnabled = dgvQuestionsDB.SelectedItems.Count > 0
        mnuChangeCat.IsEnabled = dgvQuestionsDB.SelectedItems.Count > 0

        ' ind is reused here to count the selected questions that are enabled.
        ind = 0
        Dim KVP As KeyValuePair(Of String, QuestionData)
        For Each KVP In dgvQuestionsDB.SelectedItems
            If KVP.Value.Enabled Then ind = ind + 1
        Next
        ' Activating the selection is allowed when at least one selected question is disabled, and
        ' deactivating it when at least one is enabled. The "All" items scan DB_SelQs instead of
        ' the grid selection.
        mnuActivateSelQs.IsEnabled = ind < dgvQuestionsDB.SelectedItems.Count
        mnuActivateAllQs.IsEnabled = False
        For Each KVP In DB_SelQs
            If Not KVP.Value.Enabled Then
                mnuActivateAllQs.IsEnabled = True
                Exit For
            End If
        Next

        mnuInvertSelQs.IsEnabled = dgvQuestionsDB.SelectedItems.Count > 0
        ' Inverting all needs only a non-empty DB_SelQs, whatever the grid selection is.
        mnuInvertAllQs.IsEnabled = DB_SelQs.Count > 0

        mnuDeactivateSelQs.IsEnabled = ind > 0
        mnuDeactivateAllQs.IsEnabled = False
        For Each KVP In DB_SelQs
            If KVP.Value.Enabled Then
                mnuDeactivateAllQs.IsEnabled = True
                Exit For
            End If
        Next

    End Sub

    'Questions
    Private Sub QuestionsTest_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles dgvQuestionsTest.MouseDown
        'Set the pop-up menu

        If e.ChangedButton = Input.MouseButton.Right Then
            ' This mirrors the database grid: each popup item copies its main menu item's header
            ' and enabled state.
            popSearchQTestQs.Header = mnuSearchQTest.Header
            popSearchQTestQs.IsEnabled = mnuSearchQTest.IsEnabled

            popSearchNextQTestQs.Header = mnuSearchNextQTest.Header
            popSearchNextQTestQs.IsEnabled = mnuSearchNextQTest.IsEnabled

            popPreviewCompensatedQuestionnaireQs.Header = mnuPreviewCompensatedQuestionnaire.Header
            popPreviewCompensatedQuestionnaireQs.IsEnabled = mnuPreviewCompensatedQuestionnaire.IsEnabled

            popShowQsTestQs.Header = mnuShowQsTest.Header
            popShowQsTestQs.IsEnabled = mnuShowQsTest.IsEnabled
        End If
    End Sub

    Private Sub QuestionsTest_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles dgvQuestionsTest.MouseLeftButtonUp
        'Show questions with problems

        Dim id As String

        If dgvQuestionsTest.SelectedIndex < 0 Then Exit Sub
        ' Test grid rows are QuestionData objects. The row's IDForSerialisation is used to find
        ' the question's position in Test.Questions.
        id = DirectCast(dgvQuestionsTest.SelectedItem, QuestionData).IDForSerialisation
        With dgvQuestionsTest
            If Not Test.Questions(IndexOfQInListOfQD(id, Test.Questions)).HasErrors Then Exit Sub
            txtErrors.Text = CheckQuestion(Test.Questions(IndexOfQInListOfQD(id, Test.Questions)), Test.Questions)
            If txtErrors.Text.EndsWith(vbCrLf) Then txtErrors.Text = Strings.Left(txtErrors.Text, Len(txtErrors.Text) - Len(vbCrLf))
            If Not String.IsNullOrEmpty(txtErrors.Text) Then popErrors.IsOpen = True
        End With
    End Sub

    Private Sub QuestionsTest_SelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs) Handles dgvQuestionsTest.SelectedCellsChanged
        Dim Answers As New List(Of ListBoxItem), ind As Integer, Question As New QuestionData

        mnuShowQsTest.IsEnabled = dgvQuestionsTest.SelectedIndex >= 0
        ' Without a valid selection, Question stays a new QuestionData, and the list is filled
        ' only if its Answers is not Nothing.
        If dgvQuestionsTest.SelectedIndex >= 0 And dgvQuestionsTest.SelectedIndex < dgvQuestionsTest.Items.Count Then
            Question = DirectCast(dgvQuestionsTest.SelectedItem, QuestionData)
        End If
        If Not IsNothing(Question.Answers) Then
            For ind = 0 To Question.Answers.Count - 1
                Answers.Add(New ListBoxItem With {.Content = Question.Answers(ind)})
            Next
        End If
        lstAnswersTest.ItemsSource = Answers
        ColourAnswers(lstAnswersTest)
    End Sub
#End Region

#Region "CLICKED"

    Private Sub RefreshCamerasList_Click(sender As Object, e As RoutedEventArgs) Handles mnuRefreshCamerasList.Click
        ' Video input devices are listed again through DirectShow on every refresh.
        Dim devices As DsDevice() = DsDevice.GetDevicesOfCat(FilterCategory.VideoInputDevice)
        Dim shortcut As String

        mnuRefreshCamerasList.IsEnabled = False

        ' Items from index T_FirstCamera onward are the camera entries. They are removed from the
        ' end so the indices of the items still to be removed do not shift.
        For i As Integer = mnuSetImagesSource.Items.Count - 1 To T_FirstCamera Step -1
            mnuSetImagesSource.Items.RemoveAt(i)
        Next

        Dim t = 0
        For Each Dev As DsDevice In devices
            ' Only the first 11 cameras get shortcuts: t = 0 gives F3 and t = 10 gives F13, each
            ' with the Ctrl and Shift prefixes. Later cameras get none.
            If t < 11 Then
                shortcut = D("Ctrl+", -1) & D("Shift+", -1) & "F" & Format(t + 3, "")
            Else
                shortcut = ""
            End If
            ' The Tag is "Camera" plus a two-digit index in device order (Camera00, Camera01, …),
            ' and every new item starts unchecked.
            mnuSetImagesSource.Items.Add(New MenuItem With {
                    .Header = ShortenString(Dev.Name, 66),
                     .Icon = New System.Windows.Controls.Image() With {
                        .Source = DirectCast(mnuImportFromCamera.Icon, System.Windows.Controls.Image).Source,
                        .Height = 16, .Width = 16},
                    .InputGestureText = shortcut,
                    .IsCheckable = True,
                    .IsChecked = False,
                    .IsEnabled = True,
                        .Tag = "Camera" & Format(t, "00")})
            t = t + 1
        Next
        ' SetImagesSource runs after the rebuild, so it works on the new camera items.
        SetImagesSource()
        mnuRefreshCamerasList.IsEnabled = True

    End Sub

    Private Sub Register_Click(sender As Object, e As RoutedEventArgs) Handles mnuRegister.Click
        Dim DlgBox As New winRegister With {.Owner = Me}
        DlgBox.ShowDialog()
        ' Registration counts as complete only when both the name and the address are set.
        ' Otherwise "demo" is appended to the version string once, and it is removed once both are
        ' set.
        If String.IsNullOrEmpty(Options.UserName) Or String.IsNullOrEmpty(Options.UserAddress) Then
            mnuRegister.Header = D("Registration", -1) & "..."
            If Not My.Application.Version.EndsWith("demo") Then My.Application.Version = My.Application.Version & "demo"
        Else
            mnuRegister.Header = D("Registered to ""$$$""...", -1).Replace("$$$", ShortenString(Options.UserName, 66))
            If My.Application.Version.EndsWith("demo") Then My.Application.Version = My.Application.Version.Replace("demo", "")
        End If
    End Sub

    Private Sub RemoveAveragesColumn_Click(sender As Object, e As RoutedEventArgs) Handles mnuRemoveAveragesColumn.Click

        If cboViewTestWeight.SelectedIndex < 0 Then Exit Sub

        If MsgBox(D("Remove the column ""$$$"" from the averages' data?" & vbCrLf & "It will be possible to restore it by loading a CSV file or by saving a new assessment of the test, if available.", -1).Replace("$$$", cboViewTestWeight.Items(cboViewTestWeight.SelectedIndex).ToString), vbQuestion + vbDefaultButton2 + vbOKCancel, D("Remove selected column", -1) & " - " & Title) = vbCancel Then Exit Sub

        ' The selected item text is parsed by position: its first character gives the first
        ' argument and characters 3 and 4 give the second. For example, text starting "2 05" gives
        ' 2 and 5. The view is then refreshed through the averages handler.
        RemoveTestAndTermFromAvData(CInt(Val(Strings.Left(cboViewTestWeight.Items(cboViewTestWeight.SelectedIndex).ToString, 1))), CInt(Val(Mid(cboViewTestWeight.Items(cboViewTestWeight.SelectedIndex).ToString, 3, 2))))
        TermsAverages_CheckedChanged(Me, Nothing)
    End Sub

    Private Sub RemoveCatsFromTest_Click(sender As Object, e As RoutedEventArgs) Handles mnuRemoveCatsFromTest.Click, cmdRemoveCatsFromTest.Click
        Dim q As QuestionData

        ' Once questionnaires have been created, the test's questions are not changed here.
        If Test.QuestionnairesCreated Then Exit Sub

        ' No confirmation is asked when the sender is chkTestIgnoreLevels or mnuCutTestCats.
        If Not (sender.Equals(chkTestIgnoreLevels) Or sender.Equals(mnuCutTestCats)) Then
            If MsgBox(D("Remove the selected categories from the test?", -1), vbQuestion + vbDefaultButton2 + vbOKCancel, D("Remove selected" & vbCrLf & "categories", -1).Replace(vbCrLf, " ") & " - " & Title) = vbCancel Then Exit Sub
        End If

        ' With chkTestIgnoreLevels as sender, every test question is cleared; otherwise only the
        ' questions in T_SelQs are removed.
        If sender.Equals(chkTestIgnoreLevels) Then
            Test.Questions.Clear()
        Else
            For Each q In T_SelQs
                Test.Questions.Remove(q)
            Next
        End If
        ' After removal, the selection is emptied, the search position is reset to -1, the header
        ' shows a count of 0, and the category list is rebuilt from the remaining questions.
        T_SelQs.Clear()
        mnuSearchQTest.Tag = -1
        clmQuestionTest.Header = D("Questions", -1) & " [" & Format(T_SelQs.Count, "") & "]"
        Test.CategoryList = CreateCategoryListTest()
        dgvCatTest.ItemsSource = Test.CategoryList
        NumberOfTestQuestionsChanged()
    End Sub

    Private Sub RemoveQsFromTest_Click(sender As Object, e As RoutedEventArgs) Handles mnuRemoveQsFromTest.Click, cmdRemoveQsFromTest.Click
        Dim i As Integer, CatsToSelect As New List(Of String)
        If dgvQuestionsTest.SelectedItems.Count = 0 Then Exit Sub
        If MsgBox(D("Remove the selected questions from the test?", -1), vbQuestion + vbDefaultButton2 + vbOKCancel, D("Remove selected" & vbCrLf & "questions", -1).Replace(vbCrLf, " ") & " - " & Title) = vbCancel Then Exit Sub
        ' Selected categories are remembered by CategoryWithLevel before the grid is rebound, then
        ' reselected below by matching that key against the rebuilt list.
        For Each SelCatWithLevel As QuestionsInCategory In dgvCatTest.SelectedItems
            CatsToSelect.Add(SelCatWithLevel.CategoryWithLevel)
        Next
        ' The selection is walked backwards, and each question is removed from both Test.Questions
        ' and T_SelQs.
        For i = dgvQuestionsTest.SelectedItems.Count - 1 To 0 Step -1
            Test.Questions.Remove(DirectCast(dgvQuestionsTest.SelectedItems.Item(i), QuestionData))
            T_SelQs.Remove(DirectCast(dgvQuestionsTest.SelectedItems.Item(i), QuestionData))
        Next
        mnuSearchQTest.Tag = -1
        clmQuestionTest.Header = D("Questions", -1) & " [" & Format(T_SelQs.Count, "") & "]"
        Test.CategoryList = CreateCategoryListTest()
        dgvCatTest.ItemsSource = Test.CategoryList
        For i = 0 To dgvCatTest.Items.Count - 1
            If CatsToSelect.Contains(DirectCast(dgvCatTest.Items.Item(i), QuestionsInCategory).CategoryWithLevel) Then dgvCatTest.SelectedItems.Add(DirectCast(dgvCatTest.Items.Item(i), QuestionsInCategory))
        Next
        ' NumberOfTestQuestionsChanged runs last, after the question list, the header and the
        ' category grid are up to date.
        NumberOfTestQuestionsChanged()
    End Sub

#End Region

End Class
