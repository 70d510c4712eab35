' Event handlers of the main window for the question database tree, the test category grid and
' several menu commands. Choosing a category in the database tree filters ESCVbase into DB_SelQs
' by category prefix and level filter, updates the column header and menu states, then re-sorts
' the grid. Editing the test grid clamps each category's used count and recomputes how many
' questions two questionnaires are expected to share, while selecting rows there rebuilds T_SelQs
' from Test.Questions. The copy commands fill DB_QCopied or T_QsInCatsCopied and also write text
' or JSON to the system clipboard, which ClipboardContainsQs later inspects to enable pasting. The
' handlers share state through window-level fields such as Test, Options, DB_SelQs and T_SelQs.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits Window

    '################
    'CATEGORIES TABS
    Private Sub CatListDB_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles trvCatListDB.SelectedItemChanged
        ' The node's Tag is read with Val as the total number of questions under it, so a
        ' non-numeric Tag and an empty selection both give 0.
        Dim NumQsTot As Integer
        ' Snapshot of the save menu state, taken before anything in this handler runs.
        DB_WasEnabled = mnuSaveDB.IsEnabled
        If IsNothing(e.NewValue) Then
            NumQsTot = 0
        Else
            NumQsTot = CInt(Val(CType(e.NewValue, TreeViewItem).Tag))
        End If
        ' The selected node's category path becomes the prefix that every question's Category list
        ' is compared with below.
        DB_LastSelectedCatList = CreateCategoryListDB(CType(e.NewValue, TreeViewItem))
        DB_LastSelectedCat = CType(e.NewValue, TreeViewItem)
        DB_SelQs.Clear()
        ' The subtree list starts with the serialised path of the category itself; keys of enabled
        ' matching questions are appended after it.
        DB_SelCatsSubtree.Clear()
        DB_SelCatsSubtree.Add(CategoryListSerialise(DB_LastSelectedCatList))
        For Each qD As KeyValuePair(Of String, QuestionData) In ESCVbase
            Dim i As Integer
            ' The For loop leaves i equal to the prefix length only if no element differed. For
            ' example, with prefix [Math, Alg], a question in [Math, Alg, Lin] ends with i = 2 and
            ' matches, [Math, Geo] exits at i = 1, and a shorter path is forced to -1.
            If qD.Value.Category.Count >= DB_LastSelectedCatList.Count Then
                For i = 0 To DB_LastSelectedCatList.Count - 1
                    If qD.Value.Category(i) <> DB_LastSelectedCatList(i) Then Exit For
                Next
            Else
                i = -1
            End If
            ' An empty LevelsFilter accepts every level.
            If i = DB_LastSelectedCatList.Count AndAlso (Options.LevelsFilter.Count = 0 Or Options.LevelsFilter.Contains(qD.Value.Level)) Then
                ' Questions at exactly the selected depth are always listed; deeper ones only when
                ' subtree display is on. Enabled deeper questions still join DB_SelCatsSubtree
                ' either way.
                If qD.Value.Category.Count = DB_LastSelectedCatList.Count Or mnuShowQInSubtree.IsChecked Then
                    DB_SelQs.Add(New KeyValuePair(Of String, QuestionData)(qD.Key, qD.Value))
                    CheckQuestion(qD, ESCVbase)
                End If
                If qD.Value.Enabled Then DB_SelCatsSubtree.Add(qD.Key)
            End If
        Next
        ' The header shows "[N]" when every question is listed, or "[shown/total]" otherwise, e.g.
        ' "[3/10]" when the level filter or hidden subtrees leave 3 of 10.
        If DB_SelQs.Count = NumQsTot Then
            clmQuestionDB.Header = D("Questions", -1) & " [" & Format(NumQsTot) & "]"
        Else
            clmQuestionDB.Header = D("Questions", -1) & " [" & Format(DB_SelQs.Count) & "/" & Format(NumQsTot) & "]"
        End If
        'Enabling or disabling the context menu of the DB:
        mnuNewCatDB.IsEnabled = Not IsNothing(e.NewValue)
        ' The root node, whose header is the localised "ESCVbase [EN]" text, cannot be renamed or
        ' deleted.
        mnuRenameCatDB.IsEnabled = Not IsNothing(e.NewValue) AndAlso DB_LastSelectedCat.Header.ToString <> D("ESCVbase [EN]", -1)
        mnuDeleteSubtreeDB.IsEnabled = Not IsNothing(e.NewValue) AndAlso DB_LastSelectedCat.Header.ToString <> D("ESCVbase [EN]", -1)
        ' Adding a whole category to the test needs child nodes and is refused while subtree
        ' questions are shown.
        mnuAddAllToTest.IsEnabled = Not IsNothing(DB_LastSelectedCat) AndAlso DB_LastSelectedCat.Items.Count > 0 AndAlso
                                    Not mnuShowQInSubtree.IsChecked
        mnuNewQ.IsEnabled = Not IsNothing(e.NewValue)
        mnuExportDB.IsEnabled = Not IsNothing(e.NewValue) And NumQsTot > 0
        mnuPasteQ.IsEnabled = Not IsNothing(e.NewValue) And DB_QCopied.Count > 0
        ' A counts the enabled questions in the list: activate-all needs at least one disabled,
        ' deactivate-all at least one enabled. The selection-based commands start disabled because
        ' the list has just been rebuilt.
        Dim A As Integer = 0
        For Each kvp As KeyValuePair(Of String, QuestionData) In DB_SelQs
            If kvp.Value.Enabled Then A += 1
        Next
        mnuActivateSelQs.IsEnabled = False
        mnuActivateAllQs.IsEnabled = A < DB_SelQs.Count
        mnuInvertSelQs.IsEnabled = False
        mnuInvertAllQs.IsEnabled = DB_SelQs.Count > 0
        mnuDeactivateSelQs.IsEnabled = False
        mnuDeactivateAllQs.IsEnabled = A > 0
        'Sorting questions
        Dim Column As DataGridColumn = dgvQuestionsDB.Columns(1)
        ' Clearing every column's arrow before setting it on column 1 keeps the header indicator
        ' consistent with the single sort description.
        dgvQuestionsDB.Items.SortDescriptions.Clear()
        dgvQuestionsDB.Items.SortDescriptions.Add(New SortDescription(Column.SortMemberPath,
                                                                      ListSortDirection.Ascending))
        For Each col As DataGridColumn In dgvQuestionsDB.Columns
            col.SortDirection = Nothing
        Next
        Column.SortDirection = ListSortDirection.Ascending
        ' Refresh makes the view re-read DB_SelQs, which was changed in place.
        dgvQuestionsDB.Items.Refresh()
        SetAddToTestLabels()
        DB_Timer.Start()
    End Sub
    '################
    'TEST TAB
    Private Sub CatTest_CellEditEnding(sender As Object, e As Object) Handles dgvCatTest.CellEditEnding, chkTestSameQsForEveryone.Checked, chkTestSameQsForEveryone.Unchecked
        ' Also runs when the same-questions checkbox is toggled, which is why e is typed as
        ' Object.
        Dim ColsWithNumQs As Boolean = False
        Dim ExpectedCommonQs As Double = 0
        Dim TotalQs, SeparatorPos As Integer
        Dim CatList As String = ""
        Dim NumCats As Integer = 0
        For Each qC As QuestionsInCategory In Test.CategoryList
            ' Used is clamped to 0..Total before anything is summed.
            If qC.Used < 0 Then qC.Used = 0
            If qC.Used > qC.Total Then qC.Used = qC.Total
            ' Each category adds Used²/Total, the expected overlap when two questionnaires draw
            ' Used of Total questions at random. For example, 5 of 20 gives 1.25, while Used =
            ' Total gives Used, meaning full overlap.
            ExpectedCommonQs += (qC.Used * qC.Used) / qC.Total
            TotalQs += qC.Used
            ' And binds tighter than Or here, so a category with one question is counted only
            ' after an earlier one was. Used values [1, 3] give 1 category, [3, 1] give 2.
            If qC.Used > 1 Or qC.Used = 1 And NumCats > 0 Then NumCats += 1
            If qC.Used > 0 Then
                ' The text after the last " / " is collected into a pipe-separated list of
                ' distinct values; the pipes on both sides make "1" not match inside "11|". A
                ' second distinct value sets ColsWithNumQs.
                SeparatorPos = InStrRev(qC.CategoryWithLevel, " / ")
                If SeparatorPos > 0 Then
                    Dim Category As String = Mid(qC.CategoryWithLevel, SeparatorPos + 3)
                    If Not ("|" & CatList).Contains("|" & Category & "|") Then
                        If Not String.IsNullOrEmpty(CatList) Then
                            ColsWithNumQs = True
                        End If
                        CatList &= Category & "|"
                    End If
                End If
            End If
        Next
        If TotalQs > 0 Then
            ' Overlap is exact when all questionnaires share questions or when every used category
            ' uses all of its questions.
            If Test.SameQuestionsForEveryone Or ExpectedCommonQs = TotalQs Then
                txtTestCommonQs.Text = "= " & Format(TotalQs) & " [100%]"
            Else
                ' For example, TotalQs 10 and ExpectedCommonQs 2.5 show "≈ 2.5 [25.0%]".
                txtTestCommonQs.Text = "≈ " & Format(ExpectedCommonQs, "0.0") & " [" & Format(100 * ExpectedCommonQs / TotalQs, "0.0") & "%]"
            End If
        Else
            txtTestCommonQs.Text = ""
        End If
        Test.NumberOfQuestions = TotalQs
        ' Setting DataContext to Nothing and back forces the bindings to re-read
        ' Test.NumberOfQuestions.
        txtTestTotalQs.DataContext = Nothing
        txtTestTotalQs.DataContext = Test
        ' Level assessment needs at least two distinct trailing values and levels not ignored,
        ' keeping categories separate needs at least two counted categories, and sharing questions
        ' only matters while the expected overlap is below the total.
        chkTestAssessLevel.IsEnabled = ColsWithNumQs And Not chkTestIgnoreLevels.IsChecked.Value
        chkTestKeepCategoriesSeparate.IsEnabled = NumCats > 1
        chkTestSameQsForEveryone.IsEnabled = ExpectedCommonQs < TotalQs
    End Sub
    Private Sub CatTest_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles dgvCatTest.MouseDown
        ' On a right click the popup items copy the headers and enabled states of the main menu
        ' items, so the context menu mirrors them. Paste is recomputed from the clipboard at that
        ' moment.
        If e.ChangedButton = Input.MouseButton.Right Then
            popCutTestCats.Header = mnuCutTestCats.Header
            popCutTestCats.IsEnabled = mnuCutTestCats.IsEnabled
            popCopyTestCats.Header = mnuCopyTestCats.Header
            popCopyTestCats.IsEnabled = mnuCopyTestCats.IsEnabled
            popPasteTestCats.Header = mnuPasteTestCats.Header
            mnuPasteTestCats.IsEnabled = ClipboardContainsQs() And Not Test.QuestionnairesCreated
            popPasteTestCats.IsEnabled = mnuPasteTestCats.IsEnabled
            popEmptyTestCatsClipboard.Header = mnuEmptyTestCatsClipboard.Header
            popEmptyTestCatsClipboard.IsEnabled = mnuEmptyTestCatsClipboard.IsEnabled
            popSearchQTest.Header = mnuSearchQTest.Header
            popSearchQTest.IsEnabled = mnuSearchQTest.IsEnabled
            popSearchNextQTest.Header = mnuSearchNextQTest.Header
            popSearchNextQTest.IsEnabled = mnuSearchNextQTest.IsEnabled
            popPreviewCompensatedQuestionnaire.Header = mnuPreviewCompensatedQuestionnaire.Header
            popPreviewCompensatedQuestionnaire.IsEnabled = mnuPreviewCompensatedQuestionnaire.IsEnabled
        End If
    End Sub
    Private Sub CatTest_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgvCatTest.SelectionChanged
        Dim Category() As String
        Dim i As Integer
        T_SelQs.Clear()
        mnuSearchQTest.Tag = -1
        For Each qC As QuestionsInCategory In dgvCatTest.SelectedItems
            ' When levels are ignored, every segment is a category name and the question's path
            ' must match it in full. Otherwise the last segment is the level, e.g. "Math / Alg /
            ' 2" means path [Math, Alg] at level 2.
            Category = Split(qC.CategoryWithLevel, " / ")
            If Category.Count > 0 Then
                For Each QD As QuestionData In Test.Questions
                    If Test.IgnoreLevels Then
                        If QD.Category.Count = Category.Count Then
                            For i = 0 To Category.Count - 1
                                If QD.Category(i) <> Category(i) Then Exit For
                            Next
                        Else
                            i = -1
                        End If
                        If i = Category.Count Then T_SelQs.Add(QD)
                    Else
                        ' The range checks on Val run before CInt, so a trailing segment outside
                        ' the Integer range simply fails to match instead of overflowing.
                        If QD.Category.Count = Category.Count - 1 AndAlso
                            Val(Category(Category.Count - 1)) <= Integer.MaxValue AndAlso
                            Val(Category(Category.Count - 1)) >= Integer.MinValue AndAlso
                            QD.Level = CInt(Val(Category(Category.Count - 1))) Then
                            For i = 0 To Category.Count - 2
                                If QD.Category(i) <> Category(i) Then Exit For
                            Next
                        Else
                            i = -1
                        End If
                        ' Matching again relies on the loop finishing with i one past the last
                        ' compared index.
                        If i = Category.Count - 1 Then T_SelQs.Add(QD)
                    End If
                Next
            End If
        Next
        clmQuestionTest.Header = D("Questions", -1) & " [" & Format(T_SelQs.Count) & "]"
        If mnuShowQuestions.IsChecked Then
            ' ItemsSource is detached and reattached so the grid shows the rebuilt T_SelQs. This
            ' happens only while questions are displayed.
            dgvQuestionsTest.ItemsSource = Nothing
            dgvQuestionsTest.ItemsSource = T_SelQs
        End If
        ' Cutting is blocked once questionnaires exist, but copying stays available.
        mnuCutTestCats.IsEnabled = dgvCatTest.SelectedItems.Count > 0 And Not Test.QuestionnairesCreated
        mnuCopyTestCats.IsEnabled = dgvCatTest.SelectedItems.Count > 0
        'Sorting questions
        Dim Column As DataGridColumn = dgvQuestionsTest.Columns(0)
        dgvQuestionsTest.Items.SortDescriptions.Clear()
        dgvQuestionsTest.Items.SortDescriptions.Add(New SortDescription(Column.SortMemberPath,
                                                                        ListSortDirection.Ascending))
        For Each col As DataGridColumn In dgvQuestionsTest.Columns
            col.SortDirection = Nothing
        Next
        Column.SortDirection = ListSortDirection.Ascending
        dgvQuestionsTest.Items.Refresh()
    End Sub
    '################
    Private Sub ChangeCat_Click(sender As Object, e As RoutedEventArgs) Handles mnuChangeCat.Click, popChangeCat.Click
        ' Only the keys and the source node are stored here; the move itself is done later by a
        ' separate command on the target category.
        If Not IsNothing(dgvQuestionsDB.SelectedItems) Then
            DB_QChangingCat.Clear()
            For Each item As KeyValuePair(Of String, QuestionData) In dgvQuestionsDB.SelectedItems
                DB_QChangingCat.Add(item.Key)
            Next
            ' The source category node rides along in mnuMoveHere.Tag.
            mnuMoveHere.Tag = trvCatListDB.SelectedItem
            SendStatusMessage(D("Open and right-click on the new category to move there the selected questions.", -1), False, True, False)
        End If
    End Sub
    Private Sub CheckUpdates_Click(sender As Object, e As RoutedEventArgs) Handles mnuCheckUpdates.Click
        ' The localised texts carry brackets that are stripped before display.
        SendStatusMessage(D("[Checking on updates...]", -1).Replace("[", "").Replace("]", ""), False, False, False)
        Dim uC As String = UpdatesCheck()
        ' The returned text is compared with the same localised strings to choose the flags passed
        ' to SendStatusMessage, so D must give identical text in both places.
        Select Case uC
            Case D("[RALMEVAN is up-to-date!]", -1)
                SendStatusMessage(uC.Replace("[", "").Replace("]", ""), False, False, False)
            Case D("[It is not possible to check on updates.]", -1)
                SendStatusMessage(uC.Replace("[", "").Replace("]", ""), True, True, False)
            Case Else
                SendStatusMessage(uC.Replace("[", "").Replace("]", ""), False, True, False)
        End Select
    End Sub
    Private Sub CopyQ_Click(sender As Object, e As RoutedEventArgs) Handles mnuCopyQ.Click, popCopyQ.Click
        Dim nKey As String
        Dim qD As QuestionData
        Dim Qs As String = ""
        If dgvQuestionsDB.SelectedItems.Count > 0 Then
            ' Each copy replaces the previous internal list, and the clipboard gets one question
            ' per line through QuestionData.ToString.
            DB_QCopied.Clear()
            For Each item As KeyValuePair(Of String, QuestionData) In dgvQuestionsDB.SelectedItems
                nKey = item.Key
                qD = item.Value
                DB_QCopied.Add(New KeyValuePair(Of String, QuestionData)(nKey, qD))
                If Not String.IsNullOrEmpty(Qs) Then Qs &= vbNewLine
                Qs &= qD.ToString()
            Next
            ' Pasting also requires a category to be selected in the tree.
            mnuPasteQ.IsEnabled = Not IsNothing(trvCatListDB.SelectedItem)
            mnuEmptyDBQsClipboard.IsEnabled = True
            ' Comparing sender with mnuCutQ lets the same routine report a cut when it is invoked
            ' with that menu item.
            If sender.Equals(mnuCutQ) Then
                SendStatusMessage(D("Questions cut: ", -1) & Format(DB_QCopied.Count) & ".", False, False, False)
            Else
                SendStatusMessage(D("Questions copied: ", -1) & Format(DB_QCopied.Count) & ".", False, False, False)
            End If
            Try
                Clipboard.SetText(Qs)
            Catch ex As Exception
                ' A clipboard failure is only reported; DB_QCopied keeps the copied questions.
                SendStatusMessage(D("Copy", -1) & ": " & ex.Message, True, False, False)
            End Try
        End If
    End Sub
    Private Sub CopyQsWithNames_Click(sender As Object, e As RoutedEventArgs) Handles mnuCopyQsWithNames.Click
        Dim FromPath, ToPath As String
        Dim K As Integer = 0
        Dim J As Integer = 0
        Using Dlg As New Forms.FolderBrowserDialog With {.Description = D("Create a named copy of the questionnaires in this folder:", -1),
                                                         .SelectedPath = Options.PathCourse, .ShowNewFolderButton = True}
            If Dlg.ShowDialog() = Forms.DialogResult.OK Then
                ToPath = Dlg.SelectedPath
                If Not String.IsNullOrEmpty(ToPath) AndAlso Directory.Exists(ToPath) Then
                    ' A trailing backslash is ensured so that file names can be appended by
                    ' concatenation.
                    If Not ToPath.EndsWith("\") Then ToPath &= "\"
                    For Each iQ As QuestionnaireContents In Test.Contents
                        ' Source files are the course's per-test PDFs with a three-digit ID, e.g.
                        ' ID 7 becomes "ID007.pdf". Missing ones are skipped and counted neither
                        ' as created nor as failed.
                        FromPath = Options.PathCourse & "ESCVtest " & T_Label & "\ID" & Format(iQ.ID, "000") & ".pdf"
                        If File.Exists(FromPath) Then
                            Try
                                ' The target is named "ID007 [Family, Given].pdf", with forbidden
                                ' characters replaced by '-'.
                                File.Copy(FromPath, ToPath & "ID" & Format(iQ.ID, "000") & " [" &
                                          ReplaceForbiddenChars(ActualFamilyName(iQ.ID, Test, "→") & ", " & ActualGivenName(iQ.ID, Test, D("N/A", -1)) & "].pdf", "-"c))
                                K += 1
                            Catch ex As Exception
                                SendStatusMessage(D("Error creating file ""$$$"": ", -1).Replace("$$$",
                                                    ReplaceForbiddenChars(ActualFamilyName(iQ.ID, Test, "→") & ", " & ActualGivenName(iQ.ID, Test, D("N/A", -1)), "-"c) & ".pdf") & ex.Message,
                                                  True, True, True)
                                J += 1
                            End Try
                        End If
                    Next
                    ' K counts successful copies and J failed ones; any failure switches to the
                    ' warning summary.
                    If J = 0 Then
                        SendStatusMessage(D("Named copies created: ###.", -1).Replace("###", Format(K)), False, True, False)
                    Else
                        SendStatusMessage(D("Named copies created: #C#. Copies not created: #N#. See complete warnings' log for details.", -1).Replace(
                                          "#C#", Format(K)).Replace("#N#", Format(J)), True, True, False)
                    End If
                End If
            End If
        End Using
    End Sub
    Private Sub CopyTestCats_Click(sender As Object, e As RoutedEventArgs) Handles mnuCopyTestCats.Click, popCopyTestCats.Click
        Dim Category As String
        Dim Q As Integer
        ' The level format must match the one used in CategoryWithLevel, or the lookup below would
        ' find no row.
        Dim fmtLevels As String = GetLevelFormat(Test.Questions)
        If dgvCatTest.SelectedItems.Count > 0 Then
            T_QsInCatsCopied.Clear()
            For Each QD As QuestionData In T_SelQs
                Category = CategoryListSerialise(QD.Category)
                If Not Test.IgnoreLevels Then Category &= " / " & Format(QD.Level, fmtLevels)
                Q = 0
                For Each Qs As QuestionsInCategory In Test.CategoryList
                    ' Q receives the used count of the matching category row, and stays 0 if none
                    ' matches.
                    If Qs.CategoryWithLevel = Category Then
                        Q = Qs.Used
                        Exit For
                    End If
                Next
                T_QsInCatsCopied.Add(New QsInCatsCopied(Category, QD.IDForSerialisation, Q))
            Next
            If sender.Equals(mnuCutTestCats) Then
                ' The counts reported are selected rows, not copied questions.
                SendStatusMessage(D("Categories cut: ", -1) & Format(dgvCatTest.SelectedItems.Count) & ".", False, False, False)
            Else
                SendStatusMessage(D("Categories copied: ", -1) & Format(dgvCatTest.SelectedItems.Count) & ".", False, False, False)
            End If
            Try
                ' The list is placed on the clipboard as JSON, and pasting is enabled only if
                ' ClipboardContainsQs recognises it and no questionnaires exist yet.
                Clipboard.SetText(JsonSerializer.Serialize(T_QsInCatsCopied))
                mnuPasteTestCats.IsEnabled = ClipboardContainsQs() And Not Test.QuestionnairesCreated
            Catch ex As Exception
                SendStatusMessage(D("Copy", -1) & ": " & ex.Message, True, False, False)
            End Try
        End If
    End Sub
    Private Sub Course_Click(sender As Object, e As RoutedEventArgs) Handles mnuCourse.Click
        Dim dPath As String = Options.PathCourse
        Dim nPath As String
        Dim mR As MsgBoxResult
        ' An enabled save-test menu item marks unsaved test data: Cancel aborts, Yes saves first,
        ' No discards.
        If mnuSaveTestData.IsEnabled Then
            mR = MsgBox(D("Save changes to current test data before changing course?", -1),
                        MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel + MsgBoxStyle.DefaultButton3, Title)
            If mR = MsgBoxResult.Cancel Then Exit Sub
            If mR = MsgBoxResult.Yes Then SaveTestData(False)
        End If
        ' Without a stored course path the dialog opens at the application's home path.
        If String.IsNullOrEmpty(dPath) Then dPath = My.Application.HomePath
        Using Dlg As New Forms.FolderBrowserDialog With {.Description = D("Folder containing course data:", -1),
                                                         .SelectedPath = dPath, .ShowNewFolderButton = True}
            If Dlg.ShowDialog() = Forms.DialogResult.OK Then
                nPath = Dlg.SelectedPath
                If Not String.IsNullOrEmpty(nPath) AndAlso Directory.Exists(nPath) Then
                    If Not nPath.EndsWith("\") Then nPath &= "\"
                    Options.PathCourse = nPath
                    T_Ready = False
                    ' LoadCourse receives False only when called with mnuAddSelToTest as sender;
                    ' T_Ready stays False for the whole load.
                    LoadCourse(Not sender.Equals(mnuAddSelToTest))
                    T_Ready = True
                    SendStatusMessage(D("New course: ""$$$"".", -1).Replace("$$$", DirectoryName(Options.PathCourse)), False, False, True)
                    PopulateTestList()
                End If
            End If
        End Using
    End Sub
End Class
