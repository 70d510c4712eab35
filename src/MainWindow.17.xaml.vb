' Builds test questionnaires and prints or publishes course averages from the main window. One
' click handler serves both preview and bulk creation. It checks the test options and may drop
' unused categories with their questions. For each questionnaire it builds the contents, writes a
' document, compiles it in the temp folder and moves the PDF into the test's folder under the
' course path. It then totals points, works out compensation and saves the test data. Publishing
' chains HTML generation and FTP uploads and stops at the first step that does not return "OK".
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Microsoft.Win32
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure
Imports Emgu.CV.Util

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Sub PreviewCreateQuestionnaire_Click(sender As Object, e As RoutedEventArgs) Handles mnuPreviewQuestionnaire.Click, mnuPreviewCompensatedQuestionnaire.Click, mnuCreateQuestionnaires.Click, cmdPreviewQuestionnaire.Click, cmdCreateQuestionnaires.Click, popPreviewCompensatedQuestionnaire.Click, popPreviewCompensatedQuestionnaireQs.Click
        ' LevelFormat is computed once from the full question list, so category keys rebuilt in
        ' the pruning loop format levels the same way as the CategoryWithLevel strings they are
        ' compared with.
        Dim i As Integer, Confirmed As Boolean = False, LastCategorySerialised As String, LevelFormat As String = GetLevelFormat(Test.Questions), QNumber As Integer = 0
        Dim Total As Integer = Test.NumberOfQuestionnairesToBeCreated
        ' Every path needs CheckTestOptions to return exactly "OK"; any other text is the reason
        ' shown to the user, and nothing is created or previewed.
        Dim Msg As String = CheckTestOptions()
        If Not Msg = "OK" Then
            MsgBox(D("It is not possible to create questionnaires: ", -1) & vbCrLf & vbCrLf & Msg, vbExclamation, Title)
            GoTo Out
        End If
        ' Only the create commands look for unused categories. Preview commands skip this block so
        ' a preview never changes the question list.
        If sender.Equals(mnuCreateQuestionnaires) Or sender.Equals(cmdCreateQuestionnaires) Then
            Msg = ""
            Dim x As Integer = 0, y As Integer = 0, LastCategory As String = ""
            For Each Category As QuestionsInCategory In Test.CategoryList
                If Category.Used = 0 Then
                    x += 1
                    ' The list is capped at T_MaxArchivedStatusMessages names. With a cap of 10
                    ' and 12 unused categories, 10 names are listed plus "[2 more categories...]".
                    ' With exactly one extra, its name is shown instead of "1 more".
                    If x <= T_MaxArchivedStatusMessages Then
                        Msg += Category.CategoryWithLevel & vbCrLf
                    Else
                        y = y + 1
                        LastCategory = Category.CategoryWithLevel
                    End If
                End If
            Next
            If y > 0 Then
                If y = 1 Then
                    Msg = Msg & LastCategory
                Else
                    Msg = Msg & D("[### more categories...]", -1).Replace("###", Format(y))
                End If
            End If
            If Not String.IsNullOrEmpty(Msg) Then
                If MsgBox(D("These categories are unused and will be eliminated:", -1) & vbCrLf & vbCrLf & Msg, MsgBoxStyle.OkCancel + MsgBoxStyle.Information + MsgBoxStyle.DefaultButton2, Title) = MsgBoxResult.Cancel Then GoTo Out
                ' Confirmed records that the user already confirmed, so the later "Create ###
                ' questionnaires?" prompt is skipped.
                Confirmed = True
                ' Both loops run backwards so RemoveAt does not shift the indices still to be
                ' visited.
                For i = Test.CategoryList.Count - 1 To 0 Step -1
                    If Test.CategoryList(i).Used = 0 Then
                        For j = Test.Questions.Count - 1 To 0 Step -1
                            LastCategorySerialised = CategoryListSerialise(Test.Questions(j).Category)
                            ' The key must match how CategoryWithLevel was built: the serialised
                            ' category alone when levels are ignored, otherwise the category, " /
                            ' " and the formatted level.
                            If Not Test.IgnoreLevels Then LastCategorySerialised = LastCategorySerialised & " / " & Format(Test.Questions(j).Level, LevelFormat)
                            If LastCategorySerialised = Test.CategoryList(i).CategoryWithLevel Then
                                Test.Questions.RemoveAt(j)
                            End If
                        Next
                        Test.CategoryList.RemoveAt(i)
                    End If
                Next
            End If
        End If
        ' Preview builds questionnaire 1 only, in the temp folder, and jumps to Out at the end, so
        ' it never reaches the creation steps below.
        If sender.Equals(mnuPreviewQuestionnaire) Or sender.Equals(cmdPreviewQuestionnaire) Or sender.Equals(mnuPreviewCompensatedQuestionnaire) Or sender.Equals(popPreviewCompensatedQuestionnaire) Or sender.Equals(popPreviewCompensatedQuestionnaireQs) Then
            ' The unnamed-compensation count is saved here and restored after CreateQuestionnaire,
            ' because the preview changes it only for this one document.
            Dim t As QuestionnaireContents, UnnamedCompensatedQuestionnaires As Integer = Test.UnnamedCompensatedQuestionnaires
            SendStatusMessage(D("Creating a preview of the questionnaire...", -1), False, False, False)
            t = CreateQuestionnaireContents(1)
            If sender.Equals(mnuPreviewCompensatedQuestionnaire) Or sender.Equals(popPreviewCompensatedQuestionnaire) Or sender.Equals(popPreviewCompensatedQuestionnaireQs) Then
                If IsNothing(t.Student) Then
                    ' Setting the count to the total puts every ID, including 1, in the
                    ' compensated range, using the same test as the points loop below (ID > total
                    ' - compensated, here 1 > 0).
                    Test.UnnamedCompensatedQuestionnaires = Test.NumberOfQuestionnairesToBeCreated
                Else
                    ' A named preview gets a fixed compensation of 30 and the alternative font
                    ' directly on its student record. The plain preview sets both back to zero and
                    ' off.
                    t.Student.Compensation = 30
                    t.Student.UseAlternativeFont = True
                End If
            Else
                If IsNothing(t.Student) Then
                    Test.UnnamedCompensatedQuestionnaires = 0
                Else
                    t.Student.Compensation = 0
                    t.Student.UseAlternativeFont = False
                End If
            End If
            Msg = CreateQuestionnaire(1, t, False)
            Test.UnnamedCompensatedQuestionnaires = UnnamedCompensatedQuestionnaires
            If Msg = "OK" Then
                EnablerDisabler(False)
                Msg = Compile("RALMEVAN-ID001", 9)
                EnablerDisabler(True)
                If Msg = "OK" Then
                    Try
                        ' Any earlier preview PDF is cleared first so File.Move does not fail
                        ' because the destination file already exists. The file is then opened
                        ' with its default application.
                        FileCleaner(System.IO.Path.GetTempPath(), "ESCVquestionnaire.pdf", False)
                        System.IO.File.Move(System.IO.Path.GetTempPath() & "RALMEVAN-ID001.pdf", System.IO.Path.GetTempPath() & "ESCVquestionnaire.pdf")
                        System.Diagnostics.Process.Start(IO.Path.GetTempPath() & "ESCVquestionnaire.pdf")
                    Catch ex As Exception
                        SendStatusMessage(D("It is not possible to preview the questionnaire: ", -1) & ex.Message, True, True, False)
                    End Try
                Else
                    SendStatusMessage(D("It is not possible to preview the questionnaire: ", -1) & Msg, True, True, False)
                End If
            Else
                SendStatusMessage(D("It is not possible to create a preview of the questionnaire: ", -1) & Msg, True, True, False)
            End If
            ' Temp files from the preview job are removed whether or not compiling succeeded.
            FileCleaner(System.IO.Path.GetTempPath(), "RALMEVAN-ID001.*", False)
            GoTo Out
        End If
        ' When the stored user name, address and decrypted password do not agree, creation is
        ' allowed only for the test labelled "1.01".
        If String.IsNullOrEmpty(Options.UserName) OrElse String.IsNullOrEmpty(Options.UserAddress) OrElse Not Decrypt(Options.UserPassword, Options.UserAddress) = Options.UserName Then
            If Not T_Label = "1.01" Then
                MsgBox(D("Sorry, this demo version of RALMEVAN may create only one test [1.01]: please, consider making a donation or actively contributing in the development of RALMEVAN if you are interested in the unrestricted version.", -1) & vbCrLf & D("More details in the ""About RALMEVAN"" window (press <F1> to show it).", -1), vbExclamation, "RALMEVAN by ZaldeRia")
                GoTo Out
            End If
        End If
        ' The count prompt is skipped when the user has already confirmed the removal of unused
        ' categories.
        If Not Confirmed Then If MsgBox(D("Create ### questionnaires?", -1).Replace("###", Format(Test.NumberOfQuestionnairesToBeCreated)), MsgBoxStyle.OkCancel + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, Title) = MsgBoxResult.Cancel Then GoTo Out
        ' Options whose checkboxes are disabled are forced to fixed values before creation, and
        ' the bindings are refreshed so the window shows them.
        If Not chkTestAssessLevel.IsEnabled Then Test.AssessLevel = False
        If Not chkTestKeepCategoriesSeparate.IsEnabled Then Test.KeepCategoriesSeparate = True : chkTestKeepCategoriesSeparate.IsChecked = True : RefreshTestBindings()
        If Not chkTestSameQsForEveryone.IsEnabled Then Test.SameQuestionsForEveryone = True : chkTestSameQsForEveryone.IsChecked = True : RefreshTestBindings()
        SetQuestionnairesCreated(True)
        ' A failure to create the folder is only reported. The loop below still runs, and each
        ' move into the folder then fails on its own.
        If Not Directory.Exists(Options.PathCourse & "ESCVtest " & T_Label) Then
            Try
                Directory.CreateDirectory(Options.PathCourse & "ESCVtest " & T_Label)
            Catch ex As Exception
                SendStatusMessage(D("It is not possible to create the directory ""$$$"": ", -1).Replace("$$$", Options.PathCourse & "ESCVtest " & T_Label) & ex.Message, True, True, False)
            End Try
        End If
        ' Output from any earlier run of this test (ID plus three characters) is deleted, so the
        ' folder holds only the new set.
        FileCleaner(Options.PathCourse & "ESCVtest " & T_Label, "ID???.*", False)
        Test.Contents.Clear()
        If Test.UseNames Then
            Test.Students = LoadStudents(Options.PathCourse & DirectoryName(Options.PathCourse) & ".csv")
            'mantiene l'assunto che il numero di questionari deve coincidere con quello dei partecipanti attivi
            Test.NumberOfQuestionnairesToBeCreated = Math.Max(1, Math.Min(CountActiveStudents(False), 999))
            txtNumberOfQuestionnairesToBeCreated.Text = Format(Test.NumberOfQuestionnairesToBeCreated)
            ' Total counts withdrawn students as well. The loop skips them, so z stays a student
            ' index plus one, IDs can have gaps, and CreatedCount counts only the questionnaires
            ' created.
            Total = Test.Students.Count
        End If
        Dim CreatedCount As Integer = 0
        EnablerDisabler(False)
        For z = 1 To Total
            ' Without names every z from 1 to Total is built. With names, withdrawn students are
            ' skipped, but z still indexes Test.Students, so a skipped student leaves a gap in the
            ' IDs.
            If Not (Test.UseNames) Or (Test.UseNames AndAlso Not Test.Students(z - 1).Withdrawn) Then
                CreatedCount += 1
                SendStatusMessage(D("Creating questionnaire ###...", -1).Replace("###", Format(CreatedCount) & "/" & Format(Test.NumberOfQuestionnairesToBeCreated)), False, False, False)
                ' Contents are added before compiling. On a later failure the list may hold
                ' entries with no PDF, but the points and save step below runs only when Msg ends
                ' as "OK".
                Test.Contents.Add(CreateQuestionnaireContents(z))
                Msg = CreateQuestionnaire(z, Nothing, False)
                If Msg = "OK" Then
                    Msg = Compile("RALMEVAN-ID" & Format(z, "000"), 9)
                    If Msg = "OK" Then
                        Try
                            ' The compiled PDF is renamed from the temp job name to ID###.pdf in
                            ' the test folder. The source file follows only when LaTeXSaveSource
                            ' is set.
                            File.Move(Path.GetTempPath() & "RALMEVAN-ID" & Format(z, "000") & ".pdf", Options.PathCourse & "ESCVtest " & T_Label & "\ID" & Format(z, "000") & ".pdf")
                        Catch ex As Exception
                            Msg = ex.Message
                            SendStatusMessage(D("It is not possible to move the questionnaires into the folder of the course: ", -1) & Msg, True, True, False)
                            GoTo Out0
                        End Try
                        Try
                            If Options.LaTeXSaveSource Then File.Move(Path.GetTempPath() & "RALMEVAN-ID" & Format(z, "000") & Options.LaTeXExtension, Options.PathCourse & "ESCVtest " & T_Label & "\ID" & Format(z, "000") & Options.LaTeXExtension)
                        Catch ex As Exception
                            Msg = ex.Message
                            SendStatusMessage(D("It is not possible to move the questionnaires into the folder of the course: ", -1) & Msg, True, True, False)
                            GoTo Out0
                        End Try
                    Else
                        SendStatusMessage(D("It is not possible to compile the questionnaires: ", -1) & Msg, True, True, False)
                        GoTo Out0
                    End If
                Else
                    SendStatusMessage(D("It is not possible to create questionnaires: ", -1) & Msg, True, True, False)
                    GoTo Out0
                End If
            End If
        Next
' Out0 is reached after the last questionnaire and after any failure. Msg tells the two apart,
' since each success leaves it at "OK".
Out0:   EnablerDisabler(True)
        Dim m As String = ""
        If Msg = "OK" Then
            For Each t As QuestionnaireContents In Test.Contents
                If Not Test.IgnoreLevels And Test.AssessLevel Then
                    For j As Integer = 0 To t.QuestionsID.Count - 1
                        ' With level assessment, each question is weighted by its level. A level-2
                        ' question whose answer order string has 4 characters adds 2 to
                        ' PointsEmpty and 8 to PointsMax.
                        QNumber = IndexOfQInListOfQD(t.QuestionsID(j), Test.Questions)
                        t.PointsEmpty += Test.Questions(QNumber).Level
                        t.PointsMax += Test.Questions(QNumber).Level * t.AnswersOrder(j).Count
                    Next
                Else
                    ' Without levels, each question adds 1 to PointsEmpty and its number of answer
                    ' characters to PointsMax.
                    For Each a As String In t.AnswersOrder
                        t.PointsEmpty += 1
                        t.PointsMax += a.Count
                    Next
                End If
                ' The pass mark is the integer midpoint of empty and maximum points. With
                ' PointsMax 12 and PointsEmpty 3, it is 15 \ 2 = 7.
                t.PointsPass = (t.PointsMax + t.PointsEmpty) \ 2
                If IsNothing(t.Student) Then
                    ' Unnamed compensation applies to the highest IDs. With 25 questionnaires and
                    ' 3 compensated, IDs 23 to 25 qualify (ID > 22).
                    If Test.UnnamedCompensation > 0 And t.ID > Test.NumberOfQuestionnairesToBeCreated - Test.UnnamedCompensatedQuestionnaires Then
                        If Options.SuggestEquivalentDispensation Then
                            ' An equivalent dispensation divides by 100 plus the percentage. With
                            ' PointsMax 20 and 30%, that is 20 * 30 / 130, about 4.6, which CInt
                            ' rounds to 5. The plain rule gives 20 * 30 / 100 = 6. Either result
                            ' is clamped to 0..PointsMax.
                            t.ActualCompensation = Math.Max(0, Math.Min(CInt(t.PointsMax * Test.UnnamedCompensation / (100 + Test.UnnamedCompensation)), t.PointsMax))
                        Else
                            t.ActualCompensation = Math.Max(0, Math.Min(CInt(t.PointsMax * Test.UnnamedCompensation / 100), t.PointsMax))
                        End If
                    End If
                ElseIf t.Student.Compensation > 0 Then
                    If Options.SuggestEquivalentDispensation Then
                        t.ActualCompensation = Math.Max(0, Math.Min(CInt(t.PointsMax * t.Student.Compensation / (100 + t.Student.Compensation)), t.PointsMax))
                    Else
                        t.ActualCompensation = Math.Max(0, Math.Min(CInt(t.PointsMax * t.Student.Compensation / 100), t.PointsMax))
                    End If
                End If
                ' m is shown after the loop if CreateMemento has left text in it.
                CreateMemento(m, t)
            Next
            SaveTestData(False)
            SendStatusMessage(D("Questionnaires correctly created: ###.", -1).Replace("###", Format(CreatedCount)), False, True, False)
            ' Once at least one questionnaire exists, pasting test categories is disabled.
            If CreatedCount > 0 Then mnuPasteTestCats.IsEnabled = False
            If Not String.IsNullOrEmpty(m) Then MsgBox(m, vbInformation, Title)
        Else
            'azzero lo stato in cui sono stati creati i questionari
            SetQuestionnairesCreated(False)
            ' On failure the created state is undone and the partial ID files are removed from the
            ' test folder.
            FileCleaner(Options.PathCourse & "ESCVtest " & T_Label, "ID???.*", True)
        End If
        ' Temp files from every creation job are cleared on both outcomes.
        FileCleaner(System.IO.Path.GetTempPath(), "RALMEVAN-ID???.*", False)
Out:
    End Sub

    Private Sub PrintAverages_Click(sender As Object, e As RoutedEventArgs) Handles mnuPrintAverages.Click
        Dim P As New PrintDialog With {.UserPageRangeEnabled = True}
        If P.ShowDialog() = True Then
            ' The wide margin is only for the printed page. The grid's normal margin of 1 is
            ' restored straight after PrintVisual.
            dgvAverages.Margin = New Thickness(50)
            ' The print job description is the averages label with its underscore removed, plus
            ' the course folder name and the subject in brackets, with forbidden characters
            ' replaced by "-".
            P.PrintVisual(dgvAverages, ReplaceForbiddenChars(D("_Averages", -1).Replace("_", "") & " " & DirectoryName(Options.PathCourse) & " [" & Options.Subject & "]", "-"c))
            dgvAverages.Margin = New Thickness(1)
        End If
    End Sub

    Private Sub PrintQuestionnaires_Click(sender As Object, e As RoutedEventArgs) Handles mnuPrintQuestionnaires.Click, cmdPrintQuestionnaires.Click
        ' Tag passes the current test label to the dialog.
        Dim WinChoices As New WinPrintQuestionnaires With {.Owner = Me, .Tag = T_Label}
        If WinChoices.ShowDialog = True Then
            ' The error flag depends on ResultString starting with this exact prefix, so it has to
            ' stay in step with the text WinPrintQuestionnaires produces.
            SendStatusMessage(WinChoices.ResultString, WinChoices.ResultString.StartsWith(D("Error printing questionnaires: ", -1)), True, False)
        End If
    End Sub

    Private Sub PublishAverages_Click(sender As Object, e As RoutedEventArgs) Handles mnuPublishAverages.Click, cmdPublishAverages.Click
        If String.IsNullOrEmpty(Options.PathCourse) Then
            SendStatusMessage(D("Please, set the course.", -1), True, True, False)
            Exit Sub
        End If
        Dim Msg As String = SaveHTMLAverages()
        If Not Msg = "OK" Then Exit Sub
        If MsgBox(D("Publish averages of course ""$$$"" on FTP server?", -1).Replace("$$$", DirectoryName(Options.PathCourse)), MsgBoxStyle.OkCancel + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, Title) = MsgBoxResult.Cancel Then Exit Sub
        ' If FTP is not verified, the settings window is opened once. If it is still unverified
        ' afterwards, publishing stops.
        If Not Options.FTPVerified Then FTPSettings_Click(Me, Nothing)
        If Not Options.FTPVerified Then SendStatusMessage(D("Please, set the FPT settings.", -1), True, True, False) : Exit Sub
        ' The menu item is disabled and the wait cursor shown from here on. Every outcome of the
        ' chain below reaches the last line, which restores both.
        mnuPublishAverages.IsEnabled = False : Me.Cursor = Cursors.Wait
        Try
            ' Any error creating the course folder on the server is ignored, and publishing goes
            ' on.
            FTPmkdir(Options.FTPESCVPath & DirectoryName(Options.PathCourse))
        Catch ex As Exception
        End Try
        ' The steps run in order: test contents, course HTML upload, index generation and upload,
        ' then the averages page. Each runs only if the one before returned "OK", and the error
        ' message names the file of the step that failed.
        Msg = PublishTestContents(True, True)
        If Msg = "OK" Then
            Msg = FTPput(Options.PathCourse & DirectoryName(Options.PathCourse) & ".html", Options.FTPESCVPath & DirectoryName(Options.PathCourse) & "/" & DirectoryName(Options.PathCourse) & ".html", True)
            If Msg = "OK" Then
                Msg = SaveHTMLindexAndPublish()
                If Msg = "OK" Then
                    Msg = FTPput(Options.PathCourse & "Averages.html", Options.FTPESCVPath & DirectoryName(Options.PathCourse) & "/Averages.html", True)
                    If Msg = "OK" Then
                        SendStatusMessage(D("File ""$$$"" correctly sent.", -1).Replace("$$$", "Averages.html"), False, False, False)
                    Else
                        SendStatusMessage(D("Error sending file ""$$$"": ", -1).Replace("$$$", "Averages.html") & Msg, True, True, False)
                    End If
                Else
                    SendStatusMessage(D("Error sending file ""$$$"": ", -1).Replace("$$$", GetHTMLindexPath() & Options.HTMLindex) & Msg, True, True, False)
                End If
            Else
                SendStatusMessage(D("Error sending file ""$$$"": ", -1).Replace("$$$", Options.PathCourse & DirectoryName(Options.PathCourse) & ".html") & Msg, True, True, False)
            End If
        Else
            SendStatusMessage(D("Error creating file ""$$$"": ", -1).Replace("$$$", Options.PathCourse & DirectoryName(Options.PathCourse) & ".html") & Msg, True, True, False)
        End If
        Me.Cursor = Cursors.Arrow : mnuPublishAverages.IsEnabled = True
    End Sub

End Class
