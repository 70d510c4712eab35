' Handlers of the main window recompute pass points and marks for every questionnaire of the test
' and draw a histogram of marks whenever a grading field changes. Other handlers round-trip
' selected archive questions through a temporary LaTeX file edited in an external process, and
' move, create or paste questions and categories in the archive tree. Per-category question counts
' live in each TreeViewItem.Tag. Handlers that change those counts adjust the node and all its
' ancestors first, then refresh the views by calling CatListDB_SelectedItemChanged. Test, ESCVbase
' and the DB_* collections are the shared state these handlers read and modify.
Imports System.ComponentModel
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Work happens only when T_Ready is set and all ten grading inputs are non-empty. Checks run
    ''' in order: pass points strictly between empty and maximum points, marks not decreasing,
    ''' column span in (0, MarkPass - MarkEmpty], and at most 110 columns. The first failing check
    ''' posts a status message and stops, so neither the marks nor the histogram change.
    ''' </summary>
    Private Sub MarksDistributionColumnsSpan_SelectionChanged(sender As Object, e As Object) Handles txtPointsPass.TextChanged, txtMarkMin.TextChanged, txtMarkEmpty.TextChanged, txtMarkPass.TextChanged, txtMarkMax.TextChanged

        Dim T_DistributionColSpanNumeric As Double
        Dim T_DistributionColumnsNumber As Integer
        Dim T_MarksDistribution(0) As Integer

        If T_Ready Then

            If Not (String.IsNullOrEmpty(txtPointsEmpty.Text) Or String.IsNullOrEmpty(txtPointsMin.Text) Or String.IsNullOrEmpty(txtPointsPass.Text) Or String.IsNullOrEmpty(txtPointsMax.Text) Or String.IsNullOrEmpty(txtMarkEmpty.Text) Or String.IsNullOrEmpty(txtMarkMin.Text) Or String.IsNullOrEmpty(txtMarkPass.Text) Or String.IsNullOrEmpty(txtMarkMax.Text) Or String.IsNullOrEmpty(cboMarksStep.Text) Or String.IsNullOrEmpty(cboMarksDistributionColumnsSpan.Text)) Then

                ' This runs before any validation, so it happens even when a later check rejects
                ' the input.
                RefreshAssessedQuestionnaires()
                ComboBoxMaxLength(cboMarksStep, 9)
                ComboBoxMaxLength(cboMarksDistributionColumnsSpan, 9)

                ' For example, with empty points 0 and maximum 30, pass points must lie in 1..29,
                ' and the message shows exactly those bounds.
                If CInt(Val(txtPointsPass.Text)) <= CInt(Val(txtPointsEmpty.Text)) Or
                   CInt(Val(txtPointsPass.Text)) >= CInt(Val(txtPointsMax.Text)) Then

                    SendStatusMessage(D("Pass points must be between #m# and #M#.", -1).Replace(
                                        "#m#", Format$(Val(txtPointsEmpty.Text) + 1, "")).Replace(
                                        "#M#", Format$(Val(txtPointsMax.Text) - 1, "")), True, True, False)

                ElseIf Val(txtMarkMin.Text) > Val(txtMarkEmpty.Text) Or
                       Val(txtMarkEmpty.Text) > Val(txtMarkPass.Text) Or
                       Val(txtMarkPass.Text) > Val(txtMarkMax.Text) Then

                    SendStatusMessage(D("Marks must be not decreasing.", -1), True, True, False)

                Else
                    ' Val parses only a point as decimal separator, so a typed comma is turned
                    ' into a point first. The value is then rounded to three decimals away from
                    ' zero, so "0,2505" becomes 0.251.
                    T_DistributionColSpanNumeric = Val(cboMarksDistributionColumnsSpan.Text.Replace(",", "."))
                    T_DistributionColSpanNumeric = Math.Round(T_DistributionColSpanNumeric, 3, MidpointRounding.AwayFromZero)

                    If T_DistributionColSpanNumeric <= 0 Or
                       T_DistributionColSpanNumeric > Test.MarkPass - Test.MarkEmpty Then

                        SendStatusMessage(D("Column span must be a positive number not greater than ###.", -1).Replace(
                                          "###", Format$(Test.MarkPass - Test.MarkEmpty, "")), True, True, False)
                    Else
                        ' For example, MarkMin 1, MarkMax 10 and span 0.5 give Ceiling(9 / 0.5) =
                        ' 18 columns.
                        T_DistributionColumnsNumber = CInt(Math.Ceiling((Test.MarkMax - Test.MarkMin) / T_DistributionColSpanNumeric))

                        If T_DistributionColumnsNumber > 110 Then

                            SendStatusMessage(D("Too many columns: please, increase column span.", -1), True, True, False)
                        Else
                            lblPassQuestions.Content = D("Pass requirements: [?] right answers.", -1)
                            Dim T_QIndex As Integer

                            If IsNothing(dgvAssess.Tag) Then
                                ' Without a tag the first questionnaire is the reference. With an
                                ' empty Contents list this gives -1, which skips the recalculation
                                ' below.
                                T_QIndex = Math.Min(0, Test.Contents.Count - 1)

                            Else
                                T_QIndex = IndexOfQuestionnaireContent(CInt(dgvAssess.Tag), Test)
                            End If

                            ' A positive PointsMax on the reference is required because both the
                            ' scaling below and the label formula divide by it.
                            If T_QIndex >= 0 AndAlso Test.Contents(T_QIndex).PointsMax > 0 Then
                                '
                                ' Recalculates and assesses marks
                                '
                                For Each qC In Test.Contents
                                    ' Pass points are scaled to each questionnaire's maximum. For
                                    ' example, pass 18 on a reference maximum of 30 gives 15 for a
                                    ' questionnaire whose maximum is 25. CInt rounds halves to
                                    ' even.
                                    qC.PointsPass = CInt(Val(txtPointsPass.Text) * qC.PointsMax / Test.Contents(T_QIndex).PointsMax)

                                    AssessPointsAndMark(qC)
                                Next

                                RefreshTestBindings()
                                ' The label shows a range: the lower bound is
                                ' Ceiling(N*(pass-empty)/(max-empty)) and the upper bound is
                                ' Ceiling(N*pass/max). For example, N=20, empty 6, pass 18, max 30
                                ' gives "10-12".
                                lblPassQuestions.Content = D("Pass requirements: [?] right answers.", -1).Replace("[?]", CStr(CInt(Math.Ceiling((Test.NumberOfQuestions * (Test.Contents(T_QIndex).PointsPass - Test.Contents(T_QIndex).PointsEmpty)) / (Test.Contents(T_QIndex).PointsMax - Test.Contents(T_QIndex).PointsEmpty)))) & "-" & CInt(Math.Ceiling(Test.NumberOfQuestions * Test.Contents(T_QIndex).PointsPass / Test.Contents(T_QIndex).PointsMax)))

                                If T_Ready Then

                                    mnuSaveTestData.IsEnabled = True

                                End If
                            End If
                            '
                            ' Calculates the marks distribution
                            '
                            ReDim T_MarksDistribution(T_DistributionColumnsNumber - 1)

                            For Each qC In Test.Contents
                                ' Only questionnaires with an answer string as long as the number
                                ' of questions, or with a manual mark, are counted.
                                If Len(qC.GivenAnswers) = Test.NumberOfQuestions Or qC.ManualMark Then

                                    For cI = 1 To T_DistributionColumnsNumber

                                        If Not String.IsNullOrEmpty(qC.Mark) Then

                                            ' Column cI covers [MarkMin+(cI-1)*span,
                                            ' MarkMin+cI*span). And binds tighter than Or, so any
                                            ' mark at or above the end of the last column is added
                                            ' to the last column, while a mark below MarkMin is
                                            ' counted in no column. For example, MarkMin 1, span
                                            ' 0.5 and mark 6.2 fall in column 11, which covers [6,
                                            ' 6.5).
                                            If Val(qC.Mark.Replace(",", ".")) >= Test.MarkMin + (cI - 1) * T_DistributionColSpanNumeric And
                                               Val(qC.Mark.Replace(",", ".")) < Test.MarkMin + cI * T_DistributionColSpanNumeric Or
                                               (cI = T_DistributionColumnsNumber And Val(qC.Mark.Replace(",", ".")) >= Test.MarkMin + T_DistributionColumnsNumber * T_DistributionColSpanNumeric) Then

                                                T_MarksDistribution(cI - 1) += 1
                                                Exit For

                                            End If
                                        End If
                                    Next

                                End If

                            Next

                            ' The image is 346 pixels narrower than the window. GetHbitmap
                            ' allocates a GDI bitmap that the garbage collector does not free, so
                            ' the Finally block releases it even if the conversion throws.
                            Using T_Bitmap As System.Drawing.Bitmap = CreateMarksDistribution(T_DistributionColSpanNumeric, CInt(ActualWidth - 346), T_MarksDistribution)
                                Dim T_HBitmap As IntPtr = T_Bitmap.GetHbitmap()
                                Try
                                    imgMarksDistribution.Source = Imaging.CreateBitmapSourceFromHBitmap(T_HBitmap, IntPtr.Zero, Int32Rect.Empty, Windows.Media.Imaging.BitmapSizeOptions.FromWidthAndHeight(T_Bitmap.Width, T_Bitmap.Height))
                                Finally
                                    DeleteObject(T_HBitmap)
                                End Try
                            End Using

                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' This is the GDI call used above to release the HBITMAP returned by GetHbitmap.
    ''' </summary>
    Private Declare Function DeleteObject Lib "gdi32" (hObject As IntPtr) As Boolean

    Private Sub MergingMode_Click(sender As Object, e As RoutedEventArgs) Handles mnuMergingMode.Click

        Dim T_Win As New winMergingMode() With {
            .Owner = Me
        }


        ' Settings are saved and the menu header updated only when the modal dialog returns True.
        ' The header then shows the name of the selected merging mode.
        If T_Win.ShowDialog Then

            SaveAvData()
            mnuMergingMode.Header = D("Multiple marks merger [$$$]...", -1).Replace(
                                      "$$$", MultipleMarksMergingMode(Options.MergingMode))
        End If

    End Sub

    ''' <summary>
    ''' The selected archive questions are written to a temporary LaTeX file as questionnaire ID 0
    ''' and the file is started as a process. The method waits for that process to exit, then reads
    ''' the file back. Each block whose ID already exists in ESCVbase replaces the archived question
    ''' if it changed.
    ''' </summary>
    Private Sub ModifyQ_Click(sender As Object, e As RoutedEventArgs) Handles mnuModifyQ.Click, cmdModifyQ.Click


        Dim ImportedQ As Integer = 0
        Dim LaTeXQuestions() As String
        Dim BlockNo As Integer

        Dim QDa As QuestionData
        Dim Result As String
        Dim T_PrevSel As Integer = dgvQuestionsDB.SelectedIndex
        Dim T_QMod As New QuestionnaireContents() With {.ID = 0}

        For Each qDb In dgvQuestionsDB.SelectedItems
            T_QMod.QuestionsID.Add(CType(qDb, KeyValuePair(Of String, QuestionData)).Key)
        Next

        ' Any result other than "OK" aborts with the file path in the message, before any process
        ' is started.
        Result = CreateQuestionnaire(0, T_QMod, True)

        If Not Result = "OK" Then
            SendStatusMessage(D("Error creating file ""$$$"": ", -1).Replace("$$$",
                            IO.Path.GetTempPath & "RALMEVAN-ID000" & Options.LaTeXExtension) & Result, True, True, False)
            Exit Sub
        End If

        Try
            If IO.File.Exists(IO.Path.GetTempPath & "RALMEVAN-ID000" & Options.LaTeXExtension) Then

                Using LaTeXProcess As New Process()
                    ' The window's controls are disabled while the external process runs and
                    ' re-enabled once it exits, or in the Catch block if anything throws.
                    EnablerDisabler(False)

                    With LaTeXProcess
                        .StartInfo.FileName = IO.Path.GetTempPath & "RALMEVAN-ID000" & Options.LaTeXExtension
                        .Start()

                        ' The loop polls every 149 ms and pumps pending messages with DoEvents so
                        ' the window keeps redrawing. Exceptions from DoEvents are swallowed so
                        ' the wait continues.
                        Do Until .HasExited
                            Try
                                System.Windows.Forms.Application.DoEvents()

                            Catch ex As Exception

                            End Try

                            System.Threading.Thread.Sleep(149)

                        Loop
                    End With

                    EnablerDisabler(True)

                    Using reader As New IO.StreamReader(IO.Path.GetTempPath & "RALMEVAN-ID000" & Options.LaTeXExtension)

                        ' The file is split on the marker text up to its "$$$" placeholder, so
                        ' each piece starts with a question ID.
                        LaTeXQuestions = reader.ReadToEnd.Split({Strings.Left(D("% QuestionID (do not modify!): $$$ %", -1), InStr(D("% QuestionID (do not modify!): $$$ %", -1), "$$$") - 1)}, StringSplitOptions.RemoveEmptyEntries)

                        If LaTeXQuestions.Count > 1 Then
                            ' The piece before the first marker holds no question and is blanked.
                            LaTeXQuestions(0) = ""

                            For BlockNo = LaTeXQuestions.Count - 1 To 1 Step -1
                                If LaTeXQuestions(BlockNo).Contains("\RALMEVANEndQuestion") Then
                                    ' Only the text before \RALMEVANEndQuestion is kept. Blocks
                                    ' without it are blanked and skipped.
                                    LaTeXQuestions(BlockNo) = Trim(Strings.Left(LaTeXQuestions(BlockNo), InStr(LaTeXQuestions(BlockNo), "\RALMEVANEndQuestion") - 1))

                                    ' The first QIDLength characters of a block
                                    ' are its key. Blocks whose key is not already in ESCVbase are
                                    ' ignored, so edited files cannot add questions.
                                    If ESCVbase.ContainsKey(Strings.Left(LaTeXQuestions(BlockNo), QIDLength)) Then
                                        ' Enabled state and categories come from the existing
                                        ' archive entry. Categories are copied into a new list, so
                                        ' the replacement does not share the old entry's list.
                                        QDa = QuestionDataFromLaTeX(LaTeXQuestions(BlockNo))
                                        QDa.Enabled = ESCVbase(Strings.Left(LaTeXQuestions(BlockNo), QIDLength)).Enabled
                                        QDa.Category = New List(Of String)

                                        For Each Cat In ESCVbase(QDa.IDForSerialisation).Category
                                            QDa.Category.Add(Cat)
                                        Next

                                        CheckQuestion(New KeyValuePair(Of String, QuestionData)(QDa.IDForSerialisation, QDa), ESCVbase)

                                        ' The entry is replaced, and counted as imported, only if
                                        ' the <> operator reports a difference or the level
                                        ' changed. Unchanged blocks leave the archive untouched.
                                        If ESCVbase(QDa.IDForSerialisation) <> QDa Or Not ESCVbase(QDa.IDForSerialisation).Level = QDa.Level Then
                                            ESCVbase(QDa.IDForSerialisation) = QDa
                                            ImportedQ += 1

                                        End If

                                    End If
                                Else
                                    LaTeXQuestions(BlockNo) = ""
                                End If

                            Next

                        End If

                    End Using

                End Using
            Else
                SendStatusMessage(D("File ""$$$"" not found.", -1).Replace("$$$",
                                  IO.Path.GetTempPath & "RALMEVAN-ID000" & Options.LaTeXExtension), True, True, False)

            End If

        Catch ex As Exception
            ' If the external process or the import throws, the normal re-enable after the wait
            ' may have been skipped, so the controls are re-enabled here. The count of questions
            ' imported before the error is still reported below.
            SendStatusMessage(D("Error importing edited questions: ", -1) & ex.Message, True, True, False)
            EnablerDisabler(True)

        End Try

        SendStatusMessage(D("Imported edited questions: ", -1) & Format(ImportedQ, "") & ".", False, True, False)

        If ImportedQ > 0 Then

            mnuSaveDB.IsEnabled = ESCVbase.Count > 0
            ' The question list is rebuilt by replaying a selection change on the current
            ' category, and then the previous row selection is restored.
            CatListDB_SelectedItemChanged(trvCatListDB, New RoutedPropertyChangedEventArgs(Of Object)(Nothing, trvCatListDB.SelectedItem))
            dgvQuestionsDB.SelectedIndex = T_PrevSel

        End If

    End Sub

    Private Sub MouseOverArchive(sender As Object, e As RoutedEventArgs) Handles trvCatListDB.MouseMove, gspDB1.MouseMove, dgvQuestionsDB.MouseMove, gspDB2.MouseMove, lstAnswersDB.MouseMove

        ' -1 marks the archive section and 1 marks the test section. Column widths are recomputed
        ' only when the mouse crosses into the other section, not on every move.
        If LastSectionWithMouse <> -1 Then

            LastSectionWithMouse = -1
            SetManagerColumnsWidth()
        End If

    End Sub

    Private Sub MouseOverTest(sender As Object, e As RoutedEventArgs) Handles dgvCatTest.MouseMove, gspTest1.MouseMove, dgvQuestionsTest.MouseMove, gspTest2.MouseMove, lstAnswersTest.MouseMove, dpnTestOptions.MouseMove

        If LastSectionWithMouse <> 1 Then

            LastSectionWithMouse = 1
            SetManagerColumnsWidth()
        End If

    End Sub

    ''' <summary>
    ''' The questions listed in DB_QChangingCat are moved into the selected category. The source
    ''' node held in mnuMoveHere.Tag and its ancestors lose that many in their counts, then the
    ''' target and its ancestors gain them. Moving 3 questions from A/B to A/C gives B -3 and C +3,
    ''' while A nets 0. Each question's category list is replaced by the target's path.
    ''' </summary>
    Private Sub MoveHere_Click(sender As Object, e As RoutedEventArgs) Handles mnuMoveHere.Click

        Dim ACL As List(Of String)

        If IsNothing(trvCatListDB.SelectedItem) Then

            SendStatusMessage(D("Please, select a category.", -1), False, True, False)
            Exit Sub

        End If

        If Not IsNothing(mnuMoveHere.Tag) AndAlso Not IsNothing(TryCast(mnuMoveHere.Tag, TreeViewItem)) Then

            Dim UnMovedTVI As TreeViewItem = CType(mnuMoveHere.Tag, TreeViewItem)

            UnMovedTVI.Tag = CInt(Val(UnMovedTVI.Tag)) - DB_QChangingCat.Count
            While Not IsNothing(UnMovedTVI.Parent)

                UnMovedTVI = CType(UnMovedTVI.Parent, TreeViewItem)
                UnMovedTVI.Tag = CInt(Val(UnMovedTVI.Tag)) - DB_QChangingCat.Count
            End While

        End If

        Dim ParentTVI As TreeViewItem = CType(trvCatListDB.SelectedItem, TreeViewItem)
        ParentTVI.Tag = CInt(Val(ParentTVI.Tag)) + DB_QChangingCat.Count

        While Not IsNothing(ParentTVI.Parent)

            ParentTVI = CType(ParentTVI.Parent, TreeViewItem)
            ParentTVI.Tag = CInt(Val(ParentTVI.Tag)) + DB_QChangingCat.Count

        End While

        ACL = CreateCategoryListDB(CType(trvCatListDB.SelectedItem, TreeViewItem))

        For Each qI In DB_QChangingCat

            ESCVbase(qI).Category.Clear()

            For Each qC In ACL
                ESCVbase(qI).Category.Add(qC)

            Next

        Next

        ' The pending list and the source node are cleared, so repeating the command cannot adjust
        ' the counts a second time.
        DB_QChangingCat.Clear()
        mnuMoveHere.Tag = Nothing
        CatListDB_SelectedItemChanged(trvCatListDB, New RoutedPropertyChangedEventArgs(Of Object)(Nothing, trvCatListDB.SelectedItem))

        mnuSaveDB.IsEnabled = ESCVbase.Count > 0
        DB_WasEnabled = ESCVbase.Count > 0

    End Sub

    ''' <summary>
    ''' New mode creates one disabled placeholder question with a right and a wrong answer. Paste
    ''' mode copies every entry of DB_QCopied under a new ID with HasErrors set. Both modes take
    ''' their categories from DB_LastSelectedCatList.
    ''' </summary>
    Private Sub NewAndPasteQ_Click(sender As Object, e As RoutedEventArgs) Handles mnuNewQ.Click, mnuPasteQ.Click, cmdNewQ.Click, popPasteQ.Click

        Dim AllQuestions As New Dictionary(Of String, QuestionData)

        Dim AddedQuestions As Integer = 0
        Dim iqd As QuestionData

        If IsNothing(trvCatListDB.SelectedItem) Then

            SendStatusMessage(D("Please, select a category.", -1), True, True, False)
            Exit Sub
        End If

        If sender.Equals(mnuNewQ) Or sender.Equals(cmdNewQ) Then

            iqd = New QuestionData With {
                .Answers = New List(Of String)(New String() {D("Right answer", -1) & ".", D("First wrong answer...", -1)}),
                .Category = New List(Of String),
                .Enabled = False,
                .HasErrors = False,
                .IDForSerialisation = NewID(ESCVbase),
                .Level = 1,
                .Question = D("New question", -1) & "."
            }

            For Each qS In DB_LastSelectedCatList
                iqd.Category.Add(qS)

            Next

            AllQuestions.Add(iqd.IDForSerialisation, iqd)

        Else

            For Each qC In DB_QCopied

                ' Answers and categories are copied into new lists, so pasted questions never
                ' share lists with their sources.
                iqd = New QuestionData With {
                    .Answers = New List(Of String),
                    .Category = New List(Of String),
                    .Enabled = qC.Value.Enabled,
                    .HasErrors = True,
                    .IDForSerialisation = NewID(ESCVbase),
                    .Level = qC.Value.Level,
                    .Question = qC.Value.Question
                }

                For Each qA In qC.Value.Answers
                    iqd.Answers.Add(qA)

                Next

                For Each qS In DB_LastSelectedCatList
                    iqd.Category.Add(qS)

                Next

                AllQuestions.Add(iqd.IDForSerialisation, iqd)

            Next

        End If

        ' If the user name or address is empty, or the decrypted password does not equal the user
        ' name, the archive may hold at most 100 questions after the addition. Otherwise none of
        ' the new questions is added.
        If (String.IsNullOrEmpty(Options.UserName) OrElse String.IsNullOrEmpty(Options.UserAddress) OrElse Not Decrypt(Options.UserPassword, Options.UserAddress) = Options.UserName) AndAlso ESCVbase.Count + AllQuestions.Count > 100 Then
            MsgBox(D("Sorry, the archive of this demo version of RALMEVAN may contain a maximum of ### questions: please, consider making a donation or actively contributing in the development of RALMEVAN if you are interested in the unrestricted version.", -1).Replace("###", Format(100, "")) & vbNewLine & D("More details in the ""About RALMEVAN"" window (press <F1> to show it).", -1), vbExclamation, "RALMEVAN by Welvetia Welnoria")
            Exit Sub

        Else

            ' Each added question is registered in the archive and in both selection collections.
            ' It also raises the count of the selected node and all its ancestors by one.
            For Each qI In AllQuestions
                ESCVbase.Add(qI.Key, qI.Value)
                DB_SelQs.Add(New KeyValuePair(Of String, QuestionData)(qI.Key, qI.Value))
                DB_SelCatsSubtree.Add(qI.Key)

                Dim ParentTVI As TreeViewItem = CType(trvCatListDB.SelectedItem, TreeViewItem)
                ParentTVI.Tag = CInt(Val(ParentTVI.Tag)) + 1

                While Not IsNothing(ParentTVI.Parent)

                    ParentTVI = CType(ParentTVI.Parent, TreeViewItem)
                    ParentTVI.Tag = CInt(Val(ParentTVI.Tag)) + 1

                End While

                AddedQuestions += 1

            Next

        End If

        SendStatusMessage(D("Questions added: ###.", -1).Replace("###", Format(AddedQuestions, "")), False, sender.Equals(mnuPasteQ) Or sender.Equals(popPasteQ), False)
        RefreshDBBindingsAndInfo()
        SetAddToTestLabels()

    End Sub

    Private Sub NewCatDB_Click(sender As Object, e As RoutedEventArgs) Handles mnuNewCatDB.Click, popNewCatDB.Click


        Dim DlgPos As Point
        Dim NewCatName As String
        Dim ParentTVI As TreeViewItem = CType(trvCatListDB.SelectedItem, TreeViewItem)

        ' The dialog is placed at the answers list. That list's window-relative position is
        ' shifted by the window origin only in the normal window state.
        DlgPos = lstAnswersDB.TranslatePoint(New Point(0, 0), Nothing)

        Dim ParentCatList As List(Of String) = CreateCategoryListDB(ParentTVI)

        If IsNothing(trvCatListDB.SelectedItem) Then

            SendStatusMessage(D("New category", -1) & ": " & D("No parent category is selected.", -1), False, True, False)
            Exit Sub

        ElseIf Me.WindowState = WindowState.Normal Then
            DlgPos.X += Me.Left
            DlgPos.Y += Me.Top

        End If

        ' InputBox returns an empty string on Cancel, so cancelling and empty input both create
        ' nothing.
        NewCatName = InputBox(D("New category (inside ""$$$"", maximum ### characters):", -1).Replace("$$$", CategoryListSerialise(ParentCatList)).Replace("###", Format(MaxCategoryLength, "")), D("Create a new category", -1) & " - RALMEVAN by Welvetia Welnoria", "", CInt(DlgPos.X), CInt(DlgPos.Y)).Replace("/", "|")

        If Not String.IsNullOrEmpty(NewCatName) Then

            ' Names longer than MaxCategoryLength characters are refused, not truncated.
            If Len(NewCatName) <= MaxCategoryLength Then

                CType(trvCatListDB.SelectedItem, TreeViewItem).Items.Add(New TreeViewItem() With {.Header = NewCatName})

                CType(trvCatListDB.SelectedItem, TreeViewItem).IsExpanded = True
                mnuSaveDB.IsEnabled = ESCVbase.Count > 0

            Else

                SendStatusMessage(D("Category name too long: ### characters (maximum is #M#).", -1).Replace("###", Format(Len(NewCatName), "")).Replace("#M#", Format(MaxCategoryLength, "")), True, True, False)
            End If
        End If

    End Sub

    Private Sub NumberOfQuestionnairesToBeCreated_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtNumberOfQuestionnairesToBeCreated.LostFocus

        ' The box is rewritten from the stored clamped value, so text left empty or out of range
        ' is replaced on leaving.
        txtNumberOfQuestionnairesToBeCreated.Text = Format(Test.NumberOfQuestionnairesToBeCreated, "")

    End Sub

    Private Sub NumberOfQuestionnairesToBeCreated_TextChanged(sender As Object, e As RoutedEventArgs) Handles txtNumberOfQuestionnairesToBeCreated.TextChanged

        ' The value is clamped to 0..999, so "1500" becomes 999 and non-numeric text becomes 0.
        ' The text is rewritten only when non-empty, which lets the user clear the box while
        ' typing.
        Test.NumberOfQuestionnairesToBeCreated = Math.Max(0, Math.Min(CInt(Val(txtNumberOfQuestionnairesToBeCreated.Text)), 999))
        If Not String.IsNullOrEmpty(txtNumberOfQuestionnairesToBeCreated.Text) Then
            txtNumberOfQuestionnairesToBeCreated.Text = Format(Test.NumberOfQuestionnairesToBeCreated, "")
        End If
        ' The number of compensated unnamed questionnaires is kept between 0 and the number to be
        ' created. Its handler is then called directly to update that field.
        Test.UnnamedCompensatedQuestionnaires = Math.Max(0, Math.Min(Test.UnnamedCompensatedQuestionnaires, Test.NumberOfQuestionnairesToBeCreated))

        UnnamedCompensatedQuestionnaires_LostFocus(Me, Nothing)

    End Sub

End Class
