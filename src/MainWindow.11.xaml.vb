' Holds several MainWindow helpers: saving a test's results to a JSON file, shuffling part of a
' string list, searching categories and questions, status-bar messages, and refreshing labels,
' title and column widths. The question searches keep a "find next" cursor in the Tag of their
' menu item, where -1 means no current item. Each call scans onward from the cursor, wrapping
' around, and stores the new position. The archive search also builds its candidate list once,
' while DB_SearchQ is empty, and reuses it on later calls. SearchTheTreeView fills the shared
' DB_ItemsThatMatch list, and SearchCat then reads it to choose a category.
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Builds a TestDataJson snapshot of Test, with one QuestionnaireContentsJson per entry of
    ''' Test.Contents, and writes it to JsonName. It returns "OK" on success or the exception's
    ''' message instead of throwing, so callers must compare the result with "OK".
    ''' </summary>
    Private Function SaveTestDataJson(JsonName As String) As String
        Dim tTestData As New TestDataJson With {
            .assessLevel = Not Test.IgnoreLevels And Test.AssessLevel,
            .htmlIndex = Options.HTMLindex,
            .id = T_Label,
            .numberOfQuestions = Test.NumberOfQuestions,
            .title = Test.Title
        }
        For Each qc As QuestionnaireContents In Test.Contents
            Dim tQC As New QuestionnaireContentsJson With {
                .actualCompensation = qc.ActualCompensation,
                .givenAnswers = qc.GivenAnswers,
                .numberOfAnswersEmpty = qc.NumberOfAnswersEmpty,
                .numberOfAnswersNO = qc.NumberOfAnswersNO,
                .numberOfAnswersOK = qc.NumberOfAnswersOK,
                .points = qc.Points,
                .pointsEmpty = qc.PointsEmpty,
                .pointsMax = qc.PointsMax,
                .qID = qc.ID,
                .rightAnswers = qc.RightAnswers
            }
            ' Only questionnaires with given answers get status 1. All others keep the status
            ' value the JSON object starts with.
            If Not String.IsNullOrEmpty(qc.GivenAnswers) Then tQC.status = 1
            For Each qID As String In qc.QuestionsID
                ' Levels follow the order of QuestionsID; each ID is looked up by its index in
                ' Test.Questions.
                tQC.levels.Add(Test.Questions(IndexOfQInListOfQD(qID, Test.Questions)).Level)
            Next qID
            For Each Answer As String In qc.AnswersOrder
                ' Stores the character count of each AnswersOrder entry, so "ABCD" is recorded as
                ' 4.
                tQC.possibleAnswers.Add(Len(Answer))
            Next Answer
            ' Student names are written only when the test uses names; otherwise those fields keep
            ' their initial values.
            If Test.UseNames Then
                tQC.studentFamilyName = ActualFamilyName(qc.ID, Test, "→")
                tQC.studentGivenName = ActualGivenName(qc.ID, Test, D("N/A", -1))
            End If
            tTestData.contents.Add(tQC)
        Next qc
        Try
            ' File.CreateText overwrites any existing file. Exceptions from creating or writing
            ' the file are caught and returned as the message text.
            Dim TempWriter As System.IO.StreamWriter = System.IO.File.CreateText(JsonName)
            TempWriter.Write(JsonSerializer.Serialize(tTestData))
            TempWriter.Flush()
            TempWriter.Close()
        Catch ex As Exception
            Return ex.Message
        End Try
        Return "OK"
    End Function
    ''' <summary>
    ''' Shuffles the inclusive range MinIndex..MaxIndex of the list in place; a MaxIndex of -1 means
    ''' the last index.
    ''' </summary>
    Private Sub ScrambleList(ByRef List As List(Of String), Optional MinIndex As Integer = 0, Optional MaxIndex As Integer = -1)
        ' mescola una Lista con un minimo di operazioni che garantiscono
        ' un'alta probabilita' che tutte le parole cambino di posto
        Dim i As Integer
        Dim SwapCount As Integer = 1
        If MaxIndex < 0 Then MaxIndex = List.Count - 1
        ' An empty list, a one-element range, a negative start or an end past the last index
        ' leaves the list unchanged. For an empty list, MaxIndex becomes -1, which is not greater
        ' than MinIndex 0.
        If MinIndex < 0 Or MaxIndex <= MinIndex Or MaxIndex >= List.Count Then Exit Sub
        ' With two elements the ratio would be Log(0), which yields zero swaps, so SwapCount stays 1.
        If MaxIndex - MinIndex > 1 Then
            ' Each swap hits a given position with probability about 2/n, where n = MaxIndex -
            ' MinIndex + 1. SwapCount is the smallest count with ((n - 2) / n) ^ SwapCount <= 0.0027. For n =
            ' 10, Log(0.0027) / Log(0.8) = 26.5, so 27 swaps are made; for n = 3 it gives 6.
            SwapCount = CInt(Math.Ceiling(Math.Log(0.0027) / Math.Log((MaxIndex - MinIndex - 1) / (MaxIndex - MinIndex + 1))))
        End If
        For i = 1 To SwapCount
            ' Rnd() returns a value in [0, 1), so Floor(n * Rnd()) + MinIndex always falls inside
            ' the range. Both positions are drawn independently, so a swap can pick the same slot
            ' twice and change nothing.
            Swap(List(CInt(Math.Floor((MaxIndex - MinIndex + 1) * Rnd())) + MinIndex), List(CInt(Math.Floor((MaxIndex - MinIndex + 1) * Rnd())) + MinIndex))
        Next i
    End Sub
    ''' <summary>
    ''' Runs a fresh tree search and picks which matching category to show. A Nothing entry in the
    ''' match list marks the current position. The next match after it is chosen, or the one before
    ''' it when searching backward, wrapping at the ends.
    ''' </summary>
    Public Sub SearchCat()
        DB_ItemsThatMatch = SearchTheTreeView()
        Dim ti As Integer
        Dim tCatLTVI As TreeViewItem = DB_LastSelectedCat
        Try
            ' When the search text is empty, SearchTheTreeView has already posted its own status
            ' message, so this exits quietly.
            If IsNothing(DB_ItemsThatMatch) Or String.IsNullOrEmpty(SearchCatOpt.Text) Then
                Exit Sub
            ElseIf DB_ItemsThatMatch.Count = 0 Then
                ' Err.Raise throws straight into the Catch below, so "no items" is reported
                ' through the same status-bar path as other errors.
                Err.Raise(-1, , D("No items found.", -1))
            ElseIf DB_ItemsThatMatch.Contains(Nothing) Then
                ' A list holding only the marker has no real match. With one real match, nothing
                ' is shown when CategoryFound reports true for the last selected category.
                If DB_ItemsThatMatch.Count = 1 Then
                    Err.Raise(-1, , D("No items found.", -1))
                ElseIf DB_ItemsThatMatch.Count = 2 Then
                    If CategoryFound(tCatLTVI) Then
                        Exit Sub
                    End If
                End If
                If SearchCatOpt.Backward Then
                    ' Adding Count - 1 steps back one place without going negative. With 5 entries
                    ' and the marker at 0 this gives 4; with the marker at 2 it gives 1.
                    ti = (DB_ItemsThatMatch.IndexOf(Nothing) + DB_ItemsThatMatch.Count - 1) Mod DB_ItemsThatMatch.Count
                Else
                    ti = (DB_ItemsThatMatch.IndexOf(Nothing) + 1) Mod DB_ItemsThatMatch.Count
                    If CategoryFound(tCatLTVI) Then
                        ' Moving forward, one more entry is skipped when CategoryFound is true.
                        ' For example, with 3 entries and the marker at 1, ti becomes 2 and then
                        ' 0.
                        ti = (ti + 1) Mod DB_ItemsThatMatch.Count
                    End If
                End If
            ElseIf SearchCatOpt.Backward Then
                ' With no marker, the search starts from the last match when going backward and
                ' from the first when going forward.
                ti = DB_ItemsThatMatch.Count - 1
            Else
                ti = 0
            End If
        Catch ex As Exception
            SendStatusMessage(D("Search category", -1) & ": " & ex.Message, False, True)
            Exit Sub
        End Try
        ShowCat(DB_ItemsThatMatch(ti), DB_CatTree(0))
    End Sub
    ''' <summary>
    ''' Finds the next archive question, after the cursor in mnuSearchQDB.Tag, whose chosen text
    ''' contains the search text, then shows it. With CountAll it instead counts every match and
    ''' returns the count. It returns 0 after a normal search and -1 when a subtree search has no
    ''' selected category.
    ''' </summary>
    Public Function SearchQDB(CountAll As Boolean) As Integer
        Dim i, j As Integer
        Dim tStr As String
        Dim SearchPos As Integer
        Dim Item As String = "", tQstr As String
        Dim ThisSearchCat As String = ""
        Dim Found As Boolean
        Dim tCounter As Integer = 0
        Me.Cursor = Cursors.Wait
        ' Candidates are gathered only while DB_SearchQ is empty, so repeated "find next" calls
        ' walk the same list.
        If DB_SearchQ.Count = 0 Then
            If SearchQDBOpt.Subtree Then
                If IsNothing(trvCatListDB.SelectedItem) Then
                    SendStatusMessage(D("Please, select a category.", -1), True, True)
                    SearchQDB = -1
                    Exit Function
                End If
                ' A subtree search keeps only questions whose serialised category starts with the
                ' selected one's. Questions with an empty category are always kept.
                ThisSearchCat = CategoryListSerialise(CreateCategoryListDB(trvCatListDB.SelectedItem))
            End If
            DB_SearchQ.Clear()
            DB_SearchQSorted.Clear()
            For Each kvp As KeyValuePair(Of String, QuestionData) In ESCVbase
                tStr = CategoryListSerialise(kvp.Value.Category)
                If String.IsNullOrEmpty(tStr) OrElse tStr.StartsWith(ThisSearchCat) Then
                    DB_SearchQ.Add(kvp.Key, tStr)
                End If
            Next
            ' The keys are sorted by their serialised category, so the search visits questions in
            ' category order.
            DB_SearchQSorted = (From tPair In DB_SearchQ Order By tPair.Value Select tPair.Key).ToList
            ' Resets the cursor because the candidate list was just rebuilt.
            mnuSearchQDB.Tag = -1
        End If
        SearchPos = Val(mnuSearchQDB.Tag)
        ' Count is added before Mod because VB's Mod keeps the sign of the dividend. With no
        ' current item the loop visits every position; otherwise it visits Count - 1 positions
        ' and never returns to the cursor itself.
        Dim LastI As Integer = If(SearchPos = -1, DB_SearchQSorted.Count, DB_SearchQSorted.Count - 1)
        ' Going backward with no cursor, SearchPos is set to Count so that i = 1 lands on the last
        ' item. With 5 items this visits 4, 3, 2, 1, 0. Going forward from cursor 3, it visits 4,
        ' 0, 1 and 2. An empty list makes LastI 0 or -1, so the loop, and its Mod by zero, never
        ' runs.
        If SearchPos = -1 And SearchQDBOpt.Backward Then SearchPos = DB_SearchQSorted.Count
        For i = 1 To LastI
            If SearchQDBOpt.Backward Then
                Item = DB_SearchQSorted(((DB_SearchQSorted.Count + SearchPos - i) Mod DB_SearchQSorted.Count))
            Else
                Item = DB_SearchQSorted(((DB_SearchQSorted.Count + SearchPos + i) Mod DB_SearchQSorted.Count))
            End If
            ' A question deleted, cut or reloaded away since the candidates were gathered is
            ' skipped.
            If Not ESCVbase.ContainsKey(Item) Then Continue For

            tQstr = ""
            ' Where selects the text to search: 0 is the question, 1 the first answer, 2 every
            ' answer after the first, and 3 all answers. Any other value uses the question
            ' followed by all answers.
            Select Case SearchQDBOpt.Where
                Case 0
                    tQstr = ESCVbase(Item).Question
                Case 1
                    tQstr = ESCVbase(Item).Answers(0)
                Case 2
                    For j = 1 To ESCVbase(Item).Answers.Count - 1
                        tQstr = tQstr & ESCVbase(Item).Answers(j) & vbNewLine
                    Next j
                Case 3
                    For Each Ans As String In ESCVbase(Item).Answers
                        tQstr = tQstr & Ans & vbNewLine
                    Next Ans
                Case Else
                    tQstr = ESCVbase(Item).Question
                    For Each Ans As String In ESCVbase(Item).Answers
                        tQstr = tQstr & Ans & vbNewLine
                    Next Ans
            End Select

            If SearchQDBOpt.MatchCase Then
                Found = tQstr.Contains(SearchQDBOpt.Text)
            Else
                ' A case-insensitive search lowercases both strings with the invariant culture.
                Found = tQstr.ToLowerInvariant.Contains(SearchQDBOpt.Text.ToLowerInvariant)
            End If

            If Found Then
                ' Counting never moves the cursor or stops early, so afterwards Found and Item
                ' reflect only the last item visited.
                If CountAll Then
                    tCounter += 1
                Else
                    If SearchQDBOpt.Backward Then
                        ' The matched position becomes the new cursor, so the next call continues
                        ' after it.
                        mnuSearchQDB.Tag = (DB_SearchQSorted.Count + SearchPos - i) Mod DB_SearchQSorted.Count
                    Else
                        mnuSearchQDB.Tag = (DB_SearchQSorted.Count + SearchPos + i) Mod DB_SearchQSorted.Count
                    End If
                    Exit For
                End If
            End If
        Next i
        ' In counting mode this condition is false, so the "no items" status message is posted
        ' whatever the count.
        If Found And Not CountAll And Not String.IsNullOrEmpty(Item) Then
            ShowQ(Item)
        Else
            SendStatusMessage(D("Search question in archive", -1) & ": " & D("No items found.", -1), False, True)
        End If
        mnuSearchNextQDB.IsEnabled = True
        Me.Cursor = Cursors.Arrow
        SearchQDB = tCounter
    End Function
    ''' <summary>
    ''' Applies the same cursor-and-wrap search as SearchQDB to the test's T_SelQs list. The cursor
    ''' is kept in mnuSearchQTest.Tag, nothing is filtered or cached first, and a match is shown by
    ''' selecting its row in dgvQuestionsTest.
    ''' </summary>
    Public Function SearchQTest(CountAll As Boolean) As Integer
        Dim i, SearchPos, tCounter As Integer
        Dim tIndex As Integer
        Dim tQstr As String
        Dim Found As Boolean
        tCounter = 0
        Me.Cursor = Cursors.Wait
        SearchPos = Val(mnuSearchQTest.Tag)
        Dim LastI As Integer = If(SearchPos = -1, T_SelQs.Count, T_SelQs.Count - 1)
        If SearchPos = -1 And SearchQInQOpt.Backward Then SearchPos = T_SelQs.Count
        For i = 1 To LastI
            If SearchQInQOpt.Backward Then
                tIndex = ((T_SelQs.Count + SearchPos - i) Mod T_SelQs.Count)
            Else
                tIndex = ((T_SelQs.Count + SearchPos + i) Mod T_SelQs.Count)
            End If
            tQstr = ""
            Select Case SearchQInQOpt.Where
                Case 0
                    tQstr = T_SelQs.Item(tIndex).Question
                Case 1
                    tQstr = T_SelQs.Item(tIndex).Answers(0)
                Case 2
                    For j As Integer = 1 To T_SelQs.Item(tIndex).Answers.Count - 1
                        tQstr = tQstr & T_SelQs.Item(tIndex).Answers(j) & vbNewLine
                    Next j
                Case 3
                    For Each Ans As String In T_SelQs.Item(tIndex).Answers
                        tQstr = tQstr & Ans & vbNewLine
                    Next Ans
                Case Else
                    tQstr = T_SelQs.Item(tIndex).Question
                    For Each Ans As String In T_SelQs.Item(tIndex).Answers
                        tQstr = tQstr & Ans & vbNewLine
                    Next Ans
            End Select

            If SearchQInQOpt.MatchCase Then
                Found = tQstr.Contains(SearchQInQOpt.Text)
            Else
                Found = tQstr.ToLowerInvariant.Contains(SearchQInQOpt.Text.ToLowerInvariant)
            End If

            If Found Then
                If CountAll Then
                    tCounter += 1
                Else
                    If SearchQInQOpt.Backward Then
                        mnuSearchQTest.Tag = (T_SelQs.Count + SearchPos - i) Mod T_SelQs.Count
                    Else
                        mnuSearchQTest.Tag = (T_SelQs.Count + SearchPos + i) Mod T_SelQs.Count
                    End If
                    Exit For
                End If
            End If
        Next i
        ' tIndex is an Integer, so IsNothing(tIndex) is always False and the test depends only on
        ' Found and CountAll.
        If Found And Not CountAll And Not IsNothing(tIndex) Then
            dgvQuestionsTest.SelectedItem = T_SelQs(tIndex)
        Else
            SendStatusMessage(D("Search question in test contents", -1) & ": " & D("No items found.", -1), False, True)
        End If
        mnuSearchNextQTest.IsEnabled = True
        Me.Cursor = Cursors.Arrow
        SearchQTest = tCounter
    End Function
    ''' <summary>
    ''' Returns a new empty list when there is nothing to search. Otherwise it clears the shared
    ''' DB_ItemsThatMatch, fills it through RecursiveSearch, starting from the last selected
    ''' category for a subtree search or from the root, and returns that same list instance.
    ''' </summary>
    Public Function SearchTheTreeView() As List(Of TreeViewItem)
        If String.IsNullOrEmpty(SearchCatOpt.Text) Or (SearchCatOpt.Subtree And IsNothing(DB_LastSelectedCat)) Then
            SendStatusMessage(D("Search category", -1) & ": " & D("No items to be searched.", -1), False, True)
            Return New List(Of TreeViewItem)
        End If
        ' "Search next" becomes available once a real search has run.
        mnuSearchNextCatDB.IsEnabled = True
        Dim tCatLTVI As TreeViewItem
        If SearchCatOpt.Subtree Then
            tCatLTVI = DB_LastSelectedCat
        Else
            tCatLTVI = DB_CatTree(0)
        End If
        DB_ItemsThatMatch.Clear()
        RecursiveSearch(tCatLTVI)
        Return DB_ItemsThatMatch
    End Function
    ''' <summary>
    ''' Seeds an empty archive with a node for the configured subject. It then expands and selects
    ''' the root, fills cboSubject with the non-empty headers of the root's children, and selects
    ''' the child whose header matches the subject, ignoring case. Because a WPF TreeView has a
    ''' single selection, selecting that child replaces the root's selection.
    ''' </summary>
    Private Sub SelectAndOpenAndSubject()
        Dim tSubject As String = Options.Subject
        If ESCVbase.Count = 0 And Not String.IsNullOrEmpty(tSubject) Then
            CType(trvCatListDB.Items(0), TreeViewItem).Items.Add(New TreeViewItem With {.Header = tSubject})
        End If
        If trvCatListDB.Items.Count > 0 Then
            CType(trvCatListDB.Items(0), TreeViewItem).IsExpanded = True
            CType(trvCatListDB.Items(0), TreeViewItem).IsSelected = True
            If CType(trvCatListDB.Items(0), TreeViewItem).Items.Count > 0 Then
                cboSubject.Items.Clear()
                For Each ti As TreeViewItem In CType(trvCatListDB.Items(0), TreeViewItem).Items
                    If Not String.IsNullOrEmpty(ti.Header.ToString) Then cboSubject.Items.Add(ti.Header.ToString)
                    If ti.Header.ToString.ToLowerInvariant = tSubject.ToLowerInvariant Then
                        ti.IsExpanded = True
                        ti.IsSelected = True
                    End If
                Next
                cboSubject.Text = tSubject
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shows Message in the mnuStatus item, shortened with "..." when it is too wide, starts a
    ''' timer whose length depends on the message length, and beeps or pops up the full text. It
    ''' then appends the message to the log file. OnlyForLog skips the display, and an empty message
    ''' only runs the timer's tick handler.
    ''' </summary>
    Public Sub SendStatusMessage(Message As String, Optional IsRedAlert As Boolean = False, Optional MakeNoise As Boolean = False, Optional OnlyForLog As Boolean = False)
        Dim FitMessage As String = Message
        ' LenMess starts at Len - 1, so the first shortening already drops one character.
        Dim LenMess As Integer = Len(Message) - 1
        If String.IsNullOrEmpty(Message) Then
            StatusTimerTick(Me, Nothing)
            Exit Sub
        End If
        If Not OnlyForLog Then 'sign on console
            StatusTimer.Stop()
            If Message.Contains(D("LaTeX compiler time-out (click to show latest compiled file)", -1)) Then
                FitMessage = "-> " & FitMessage
                ' LenMess is increased by the three prefix characters so that truncation still
                ' counts them.
                LenMess += 3
            End If
            ' The header text is measured with the menu's own font and DPI. While it is wider than
            ' about 61.8% of the window, each pass keeps the first LenMess characters and adds
            ' "...", which also removes the previous ellipsis. For a 40-character message this
            ' gives 39 characters plus "...", then 38 plus "...", and so on. The floor is 16
            ' characters plus "...".
            While New FormattedText(
              "  [ " & FitMessage & " ] ", System.Globalization.CultureInfo.CurrentCulture,
              FlowDirection.LeftToRight,
              New Typeface(mnuStatus.FontFamily, mnuStatus.FontStyle, mnuStatus.FontWeight, mnuStatus.FontStretch),
              mnuStatus.FontSize, mnuStatus.Foreground,
              VisualTreeHelper.GetDpi(mnuStatus).PixelsPerDip).Width > Me.ActualWidth / 1.618 And LenMess > 15
                FitMessage = Strings.Left(FitMessage, LenMess) & "..."
                LenMess -= 1
            End While
            ' The current header is archived before being replaced, unless it is the empty "  [  ]
            ' " form.
            If mnuStatus.Header.ToString <> "  [  ] " Then ArchiveStatusMessage()
            mnuStatus.Header = "  [ " & FitMessage & " ] "
            If IsRedAlert Then
                mnuStatus.Background = Brushes.Red
                mnuStatus.Foreground = Brushes.Yellow
            Else
                mnuStatus.Background = SystemColors.HighlightBrush
                mnuStatus.Foreground = SystemColors.HighlightTextBrush
            End If
            mnuStatus.Visibility = Visibility.Visible
            ' Display time grows with the full message length: 6664 ms plus 64 ms per character,
            ' so 50 characters give 9864 ms.
            StatusTimer.Interval = TimeSpan.FromMilliseconds(6664 + 64 * Len(Message))
            StatusTimer.Start()
            ' A message shown in full, with or without the "-> " prefix, can only beep. A
            ' truncated one is also shown whole in a modal message box, with an exclamation icon
            ' for red alerts.
            If FitMessage = Message Or FitMessage = "-> " & Message Then
                If MakeNoise Then
                    Beep()
                End If
            ElseIf IsRedAlert Then
                MsgBox(Message, CType(vbExclamation + vbOKOnly, MsgBoxStyle), "RALMEVAN by John Doe")
            Else
                MsgBox(Message, CType(vbInformation + vbOKOnly, MsgBoxStyle), "RALMEVAN by John Doe")
            End If
        End If
        'write on log file
        SaveText(My.Application.HomePath & "RALMEVAN.log", FormatStatusMessage(Message, IsRedAlert, True), ALStrings.A_VB(36), True)
    End Sub
    ''' <summary>
    ''' Counts the enabled questions in DB_SelQs, adds their keys to DB_SelCatsSubtree and writes
    ''' the counts into the "add to test" menu headers and labels. Entry 0 of DB_SelCatsSubtree is
    ''' never removed or counted, which is why the subtree figure is Count - 1.
    ''' </summary>
    Private Sub SetAddToTestLabels()
        Dim EnabledCount As Integer = 0
        For Each kvp As KeyValuePair(Of String, QuestionData) In DB_SelQs
            If kvp.Value.Enabled Then
                EnabledCount += 1
                If Not DB_SelCatsSubtree.Contains(kvp.Key) Then
                    DB_SelCatsSubtree.Add(kvp.Key)
                End If
            End If
        Next kvp
        ' The menu is enabled whenever any question is selected, even when none is enabled; the
        ' count then reads 0.
        mnuAddSelToTest.IsEnabled = DB_SelQs.Count > 0
        If mnuAddSelToTest.IsEnabled Then
            ' Menu headers replace the line breaks with spaces, while the button labels keep them.
            mnuAddSelToTest.Header = D("Add active" & vbNewLine & "questions", -1).Replace(vbNewLine, " ") & " [" & Format(EnabledCount, S_VB(28)) & "]"
            lblAddSelToTest.Content = D("Add active" & vbNewLine & "questions", -1) & " [" & Format(EnabledCount, S_VB(28)) & "]"
        Else
            mnuAddSelToTest.Header = D("Add active" & vbNewLine & "questions", -1).Replace(vbNewLine, " ")
            lblAddSelToTest.Content = D("Add active" & vbNewLine & "questions", -1)
        End If
        ' Iterating downward keeps RemoveAt from shifting entries that have not been checked yet.
        For i As Integer = DB_SelCatsSubtree.Count - 1 To 1 Step -1
            If Not ESCVbase(DB_SelCatsSubtree(i)).Enabled Then DB_SelCatsSubtree.RemoveAt(i)
        Next
        ' Whether the subtree item is enabled is decided elsewhere; this only updates its text.
        If mnuAddAllToTest.IsEnabled Then
            mnuAddAllToTest.Header = D("Add active" & vbNewLine & "questions of" & vbNewLine & "whole subtree", -1).Replace(vbNewLine, " ") & " [" & Format(DB_SelCatsSubtree.Count - 1, S_VB(28)) & "]"
            lblAddAllToTest.Content = D("Add active" & vbNewLine & "questions of" & vbNewLine & "whole subtree", -1) & vbNewLine & "[" & Format(DB_SelCatsSubtree.Count - 1, S_VB(28)) & "]"
        Else
            mnuAddAllToTest.Header = D("Add active" & vbNewLine & "questions of" & vbNewLine & "whole subtree", -1).Replace(vbNewLine, " ")
            lblAddAllToTest.Content = D("Add active" & vbNewLine & "questions of" & vbNewLine & "whole subtree", -1)
        End If
    End Sub
    ''' <summary>
    ''' For a valid four-character test label, the averages row keyed by that label gets the test
    ''' title, or is created with it. A row keyed by the label's first two characters is also made
    ''' to exist, so "AB12" also ensures "AB".
    ''' </summary>
    Private Sub SetAvDataCurrentTestTitle()
        Dim tCT As String = T_Label
        If Not TestLabelOK() Or Not Len(tCT) = 4 Then Exit Sub
        If T_AvData.ContainsKey(tCT) Then
            T_AvData(tCT).AvString = Test.Title
        Else
            T_AvData.Add(tCT, New AveragesDataRow(1.0, Test.Title, tCT))
        End If
        ' An existing two-character row is left unchanged; only a missing one is added, with empty
        ' text.
        tCT = Strings.Left(tCT, 2)
        If Not T_AvData.ContainsKey(tCT) Then
            T_AvData.Add(tCT, New AveragesDataRow(1.0, "", tCT))
        End If
    End Sub
    ''' <summary>
    ''' Restores the saved image source by simulating a click on the matching menu item. The two
    ''' fixed source names map to their own items. Any other name is compared with the item headers
    ''' from T_FirstCamera onward, and the first match wins. If nothing matches, nothing is clicked.
    ''' </summary>
    Private Sub SetImagesSource()
        Select Case Options.ImagesSource
            Case "LocalImages"
                ' The event's Source tells SetImagesSource_Click which menu item was chosen.
                SetImagesSource_Click(Me, New RoutedEventArgs With {.RoutedEvent = MouseLeftButtonDownEvent, .Source = mnuImportFromLocalImages})
            Case "AndroidData"
                SetImagesSource_Click(Me, New RoutedEventArgs With {.RoutedEvent = MouseLeftButtonDownEvent, .Source = mnuImportFromAndroid})
            Case Else
                For i As Integer = T_FirstCamera To mnuSetImagesSource.Items.Count - 1
                    If CStr(CType(mnuSetImagesSource.Items(i), MenuItem).Header) = Options.ImagesSource Then
                        SetImagesSource_Click(Me, New RoutedEventArgs With {.RoutedEvent = MouseLeftButtonDownEvent, .Source = CType(mnuSetImagesSource.Items(i), MenuItem)})
                        Exit For
                    End If
                Next i
        End Select
    End Sub
    ''' <summary>
    ''' Builds the window title from the course folder, the test label, the subject and the
    ''' application name. For example, a course path, subject "Math" and an open area with a valid
    ''' label "AB12" give "&lt;folder&gt; AB12 [Math] - " followed by the application name. The
    ''' label appears only when a course path is set, and "- " only when a course path or subject is
    ''' set.
    ''' </summary>
    Private Sub SetMainWindowTitle()
        Dim tAppNameStr As String = "RALMEVAN by John Doe"
        Dim tPairStr As String = ""
        Dim AreaOpen As Boolean = mnuOpenManager.IsChecked Or mnuOpenAssessment.IsChecked
        If AreaOpen And TestLabelOK() Then tPairStr = T_Label & " "
        If Not String.IsNullOrEmpty(Options.PathCourse) Or Not String.IsNullOrEmpty(Test.Subject) Then tAppNameStr = "- " & tAppNameStr
        If Not String.IsNullOrEmpty(Test.Subject) Then tAppNameStr = "[" & Test.Subject & "] " & tAppNameStr
        If Not String.IsNullOrEmpty(Options.PathCourse) Then tAppNameStr = DirectoryName(Options.PathCourse) & " " & tPairStr & tAppNameStr
        Me.Title = tAppNameStr
        ' The menu and label always show T_Label, even when TestLabelOK fails.
        mnuTestLabel.Header = D("Test term and number", -1) & " [" & T_Label & "]..."
        lblTestLabel.Content = T_Label & "..."
    End Sub

    ''' <summary>
    ''' Runs only while the manager area is open. When LastSectionWithMouse is -1 the left column
    ''' gets the configured star ratio, when it is 1 the right column does, and otherwise both are
    ''' equal. For example, a ratio of 2 gives the favoured column two thirds of the width.
    ''' </summary>
    Private Sub SetManagerColumnsWidth()
        If Not mnuOpenManager.IsChecked Then Exit Sub
        Select Case LastSectionWithMouse
            Case -1
                clmSX.Width = New System.Windows.GridLength(Options.ManagerColumnsWidthRatio, GridUnitType.Star)
                clmDX.Width = New System.Windows.GridLength(1.0, GridUnitType.Star)
            Case 1
                clmSX.Width = New System.Windows.GridLength(1.0, GridUnitType.Star)
                clmDX.Width = New System.Windows.GridLength(Options.ManagerColumnsWidthRatio, GridUnitType.Star)
            Case Else
                clmSX.Width = New System.Windows.GridLength(1.0, GridUnitType.Star)
                clmDX.Width = New System.Windows.GridLength(1.0, GridUnitType.Star)
        End Select
    End Sub

End Class
