' Handles the main window's test-building, assessment grid, averages grid, asset folder, camera
' filter and category-tree menu events. Most handlers copy state between a main menu item and its
' matching popup item, so right-click menus always mirror the main menu at the moment of the
' click. Grid Tags carry selection state between handlers: dgvAssess.Tag holds the selected
' questionnaire ID, written on selection change and read on mouse down, and
' mnuEditSelectedMark.Tag holds a test-and-pupil key. Adding questions edits Test.Questions in
' place, then rebuilds the category list, rebinds the grid and restores the previous category
' selection.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class MainWindow
    Inherits Window

    Private Sub AddToTest_Click(sender As Object, e As RoutedEventArgs) Handles mnuAddSelToTest.Click, mnuAddAllToTest.Click, cmdAddSelToTest.Click, cmdAddAllToTest.Click
        ' Checking the subtree option forces add-all whichever button or menu was used; otherwise
        ' only the two "all" senders select it.
        Dim AddAll As Boolean = (mnuShowQInSubtree.IsChecked Or sender.Equals(mnuAddAllToTest) Or sender.Equals(cmdAddAllToTest))

        Dim i As Integer
        Dim j As Integer
        Dim TObj As QuestionData
        Dim PathChunks() As String
        Dim SelCategories As New List(Of String)
        Dim Overwritten As Integer

        ' Entry 0 of DB_SelCatsSubtree is treated as the subtree's category path, split into
        ' levels; the add-all loop starts at 1 because the later entries are used as question
        ' keys.
        PathChunks = Split(DB_SelCatsSubtree(0), " / ")
        Overwritten = 0

        ' Course_Click gives the user a chance to set the course; if the path is still empty, the
        ' handler leaves before touching the test.
        If String.IsNullOrEmpty(Options.PathCourse) Then
            Course_Click(mnuAddSelToTest, Nothing)
            If String.IsNullOrEmpty(Options.PathCourse) Then
                MsgBox(D("Please, set the course."), MsgBoxStyle.Exclamation, "RALMEVAN by Lena Farrow")
                Exit Sub
            End If
        End If

        ' Rebinding ItemsSource further down drops the grid selection, so the selected category
        ' keys are saved here and reapplied afterwards.
        For Each cL As QuestionsInCategory In dgvCatTest.SelectedItems
            SelCategories.Add(cL.CategoryWithLevel)
        Next

        If AddAll Then
            For i = 1 To DB_SelCatsSubtree.Count - 1
                If ESCVbase.ContainsKey(DB_SelCatsSubtree(i)) Then
                    ' A question already in the test is removed before being re-added, so it moves
                    ' to the end and is counted as overwritten rather than duplicated.
                    j = IndexOfQInListOfQD(DB_SelCatsSubtree(i), Test.Questions)
                    If j >= 0 Then
                        Test.Questions.RemoveAt(j)
                        Overwritten += 1
                    End If

                    ' The limit check runs after that removal, so replacing a question never
                    ' counts toward the limit. With 5 questions present, re-adding one of them
                    ' drops the count to 4 and succeeds, while a new sixth one stops the loop
                    ' unless the user fields pass the Decrypt comparison.
                    If Test.Questions.Count >= 5 Then
                        If String.IsNullOrEmpty(Options.UserName) OrElse String.IsNullOrEmpty(Options.UserAddress) OrElse Decrypt(Options.UserPassword, Options.UserAddress) <> Options.UserName Then
                            MsgBox(D("Sorry, the questionnaires of this demo version of RALMEVAN may contain a maximum of ### different questions: please, consider making a donation or actively contributing in the development of RALMEVAN if you are interested in the unrestricted version.").Replace("###", Format(5, "")) & vbCrLf & D("More details in the ""About RALMEVAN"" window (press <F1> to show it)."), MsgBoxStyle.Exclamation, "RALMEVAN by Lena Farrow")
                            ' Leaving the loop keeps every question added so far; the refresh
                            ' steps below still run.
                            Exit For
                        End If
                    End If

                    TObj = New QuestionData(ESCVbase(DB_SelCatsSubtree(i)))

                    If mnuShowQInSubtree.IsChecked Then
                        'Category
                        For j = TObj.Category.Count - 1 To PathChunks.Count() Step -1
                            TObj.Category.RemoveAt(j)
                        Next
                    End If

                    Test.Questions.Add(TObj)
                End If
            Next
        Else
            ' Selected questions only
            For Each CItem In DB_SelQs
                ' Disabled entries in DB_SelQs are skipped entirely and are never counted as
                ' overwritten.
                If CItem.Value.Enabled Then
                    j = IndexOfQInListOfQD(CItem.Key, Test.Questions)
                    If j >= 0 Then
                        Test.Questions.RemoveAt(j)
                        Overwritten += 1
                    End If

                    If Test.Questions.Count >= 5 Then
                        If String.IsNullOrEmpty(Options.UserName) OrElse String.IsNullOrEmpty(Options.UserAddress) OrElse Decrypt(Options.UserPassword, Options.UserAddress) <> Options.UserName Then
                            MsgBox(D("Sorry, the questionnaires of this demo version of RALMEVAN may contain a maximum of ### different questions: please, consider making a donation or actively contributing in the development of RALMEVAN if you are interested in the unrestricted version.").Replace("###", Format(5, "")) & vbCrLf & D("More details in the ""About RALMEVAN"" window (press <F1> to show it)."), MsgBoxStyle.Exclamation, "RALMEVAN by Lena Farrow")
                            Exit For
                        End If
                    End If

                    Test.Questions.Add(New QuestionData(CItem.Value))
                End If
            Next
        End If

        If Overwritten > 0 Then
            MsgBox(D("Preexisting questions overwritten: ") & Overwritten.ToString, MsgBoxStyle.Information, "RALMEVAN by Lena Farrow")
        End If

        ' Each question is checked against the whole final list, including questions that were
        ' already in the test.
        For Each TObj In Test.Questions
            CheckQuestion(TObj, Test.Questions)
        Next

        Test.CategoryList = CreateCategoryListTest()

        dgvCatTest.ItemsSource = Test.CategoryList

        For i = 0 To dgvCatTest.Items.Count - 1
            If SelCategories.Contains(DirectCast(dgvCatTest.Items(i), QuestionsInCategory).CategoryWithLevel) Then dgvCatTest.SelectedItems.Add(dgvCatTest.Items(i))
        Next

        NumberOfTestQuestionsChanged()
    End Sub

    Private Sub Assess_BeginningEdit(sender As Object, e As DataGridBeginningEditEventArgs) Handles dgvAssess.BeginningEdit
        ' When a Note cell is opened with no cause yet, a default cause is filled in from the
        ' row's state so the user can accept or edit it.
        If CStr(e.Column.Header) = D("Note") Then
            If String.IsNullOrEmpty(DirectCast(e.Row.Item, QuestionnaireContents).PenaltyCause) Then
                ' Commas are swapped for dots because Val reads only dots: a mark of "2,5" becomes
                ' 2.5. A manual mark at or below the empty-test mark counts as a cancelled test.
                If DirectCast(e.Row.Item, QuestionnaireContents).ManualMark AndAlso Val(DirectCast(e.Row.Item, QuestionnaireContents).Mark.Replace(",", ".")) <= Test.MarkEmpty Then
                    DirectCast(e.Row.Item, QuestionnaireContents).PenaltyCause = D("(test cancelled)")
                ElseIf DirectCast(e.Row.Item, QuestionnaireContents).Penalty < 0 Then
                    DirectCast(e.Row.Item, QuestionnaireContents).PenaltyCause = D("(delay in delivery)")
                End If
            End If
        End If
    End Sub

    Private Sub Assess_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgvAssess.CellEditEnding
        ' Surrounding blanks are trimmed, so a note of only spaces ends up empty.
        DirectCast(e.Row.Item, QuestionnaireContents).PenaltyCause = Trim(DirectCast(e.Row.Item, QuestionnaireContents).PenaltyCause)
        mnuSaveTestData.IsEnabled = True
        ' The timer is flagged through its Tag before it starts; saving also becomes available.
        T_MDCSTimer.Tag = True
        T_MDCSTimer.Start()
    End Sub

    Private Sub Assess_KeyUp(sender As Object, e As KeyEventArgs) Handles dgvAssess.KeyUp
        RefreshColouredGivenAnswers()
    End Sub

    Private Sub Assess_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles dgvAssess.MouseDown
        Dim ClickedIndex As Integer = -1

        ' The Tag holds the selected questionnaire ID, or Nothing with no selection, in which case
        ' ClickedIndex stays -1.
        If Not IsNothing(dgvAssess.Tag) Then
            ClickedIndex = IndexOfQuestionnaireContent(CInt(Val(dgvAssess.Tag)), Test)
        End If

        ' Only right clicks refresh the popup. Some items are collapsed rather than disabled, so
        ' unavailable actions disappear from the menu.
        If e.ChangedButton = MouseButton.Right Then
            popShowReport.Header = mnuShowReport.Header
            popShowReport.IsEnabled = mnuShowReport.IsEnabled

            popShowWrapper.Header = mnuShowWrapper.Header
            popShowWrapper.IsEnabled = mnuShowWrapper.IsEnabled

            popSelectedQuestionnaire.Header = FormatIDnNames(ClickedIndex)
            popShowPDF.Header = mnuShowPDF.Header
            popShowPDF.Visibility = If(mnuShowPDF.IsEnabled, Visibility.Visible, Visibility.Collapsed)
            popManualMark.Header = mnuManualMark.Header
            popManualMark.IsChecked = mnuManualMark.IsChecked
            popManualMark.Visibility = If(mnuManualMark.IsEnabled, Visibility.Visible, Visibility.Collapsed)
            popUseAsID.Header = mnuUseAsID.Header
            popUseAsID.IsChecked = mnuUseAsID.IsChecked
            popUseAsID.Visibility = If(mnuUseAsID.IsEnabled, Visibility.Visible, Visibility.Collapsed)

            popShowPNG.Header = mnuShowPNG.Header
            ' Each image item is shown only when FirstAnswersImage finds a file with that
            ' extension, checked again at click time.
            popShowPNG.Visibility = If(FirstAnswersImage(".png") >= 0, Visibility.Visible, Visibility.Collapsed)
            popShowJPG.Header = mnuShowJPG.Header
            popShowJPG.Visibility = If(FirstAnswersImage(".jpg") >= 0, Visibility.Visible, Visibility.Collapsed)
            popShowJPEG.Header = mnuShowJPEG.Header
            popShowJPEG.Visibility = If(FirstAnswersImage(".jpeg") >= 0, Visibility.Visible, Visibility.Collapsed)
        End If
    End Sub

    Private Sub Assess_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgvAssess.SelectionChanged
        Dim ClickedID As Integer = -1

        If e.AddedItems.Count > 0 Then
            ClickedID = DirectCast(e.AddedItems(0), QuestionnaireContents).ID
            ' The ID is stored for Assess_MouseDown; Nothing marks an empty selection.
            dgvAssess.Tag = ClickedID
            mnuManualMark.IsChecked = DirectCast(e.AddedItems(0), QuestionnaireContents).ManualMark
        Else
            dgvAssess.Tag = Nothing
            mnuManualMark.IsChecked = False
        End If

        mnuSelectedQuestionnaire.IsEnabled = (e.AddedItems.Count > 0)
        ' The PDF is looked up in the test folder under a three-digit ID, so ID 7 means
        ' "ID007.pdf". With no selection, the AndAlso skips the file check.
        mnuShowPDF.IsEnabled = (e.AddedItems.Count > 0 AndAlso File.Exists(Options.PathCourse & "ESCVtest " & T_Label & "\ID" & Format(ClickedID, "000") & ".pdf"))
        mnuManualMark.IsEnabled = (e.AddedItems.Count > 0)

        ' With no selection, ClickedID is -1 and that lookup result is passed on unchanged.
        RefreshUseAsIDHeader(IndexOfQuestionnaireContent(ClickedID, Test))
        If e.AddedItems.Count > 0 AndAlso DirectCast(e.AddedItems(0), QuestionnaireContents).UseAsID > 0 Then
            mnuUseAsID.IsChecked = True
        Else
            mnuUseAsID.IsChecked = False
        End If
        ' Use-as-ID is available only when the test uses names.
        mnuUseAsID.IsEnabled = (e.AddedItems.Count > 0 AndAlso Test.UseNames)

        mnuShowPNG.IsEnabled = (FirstAnswersImage(".png") >= 0)
        mnuShowJPG.IsEnabled = (FirstAnswersImage(".jpg") >= 0)
        mnuShowJPEG.IsEnabled = (FirstAnswersImage(".jpeg") >= 0)

        RefreshColouredGivenAnswers()
    End Sub

    Private Sub Assets_Click(sender As Object, e As RoutedEventArgs) Handles mnuAssets.Click
        Dim SelectedPath As String

        ' Cancelling the save prompt changes nothing. Otherwise the archive of the new or unchanged
        ' assets folder is loaded again, whatever the dialog's outcome.
        If LoadDB(True, True) <> "OK" Then Exit Sub

        Using FBD As Forms.FolderBrowserDialog = New Forms.FolderBrowserDialog With {.Description = D("Folder containing RALMEVAN assets:"), .SelectedPath = Options.PathAssets, .ShowNewFolderButton = True}
            If FBD.ShowDialog() = Forms.DialogResult.OK Then
                SelectedPath = FBD.SelectedPath
                If Not String.IsNullOrEmpty(SelectedPath) AndAlso Directory.Exists(SelectedPath) Then
                    ' A trailing backslash is added because file names are appended directly to
                    ' PathAssets elsewhere.
                    If Not SelectedPath.EndsWith("\") Then SelectedPath &= "\"
                    Options.PathAssets = SelectedPath

                    mnuAssets.Header = D("Assets") & " [" & ShortenString(Options.PathAssets, 66) & "]..."
                    ' The new folder is kept even when the base file for the current language is
                    ' missing; only a status message warns about it.
                    If Not File.Exists(Options.PathAssets & "ESCVbase." & Options.Language & ".xml") Then SendStatusMessage(D("File ""$$$"" not found.").Replace("$$$", Options.PathAssets & "ESCVbase." & Options.Language & ".xml"), True, True, False)
                End If
            End If
        End Using
        ' Reload runs whatever the dialog's outcome, including Cancel.
        LoadDB(False, False)
    End Sub

    Private Sub Averages_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles dgvAverages.MouseDown
        ' The selection handler is rerun on every click because clicking another column in an
        ' already selected row changes CurrentColumn without raising SelectionChanged. It ignores
        ' its event argument, but the sender must be the DataGrid.
        Averages_SelectionChanged(sender, Nothing)

        If e.ChangedButton = MouseButton.Right Then
            popSetAveragesFormat.Header = mnuSetAveragesFormat.Header
            popEditSelectedMark.Header = mnuEditSelectedMark.Header
            popEditSelectedMark.IsEnabled = mnuEditSelectedMark.IsEnabled
        End If
    End Sub

    Private Sub Averages_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgvAverages.SelectionChanged
        Dim CTitle As String
        Dim AnySelectedPupil As Boolean = False

        For Each P In dgvAverages.SelectedItems
            ' Rows with no family name never enable record saving.
            If Not String.IsNullOrEmpty(DirectCast(P, KeyValuePair(Of Integer, AveragesTableRow)).Value.FamilyName) Then AnySelectedPupil = True
        Next

        mnuSaveRecords.IsEnabled = AnySelectedPupil

        ' Editing is reset first, so it stays disabled unless a matching column and named pupil
        ' are found below.
        mnuEditSelectedMark.Tag = ""
        mnuEditSelectedMark.IsEnabled = False
        mnuEditSelectedMark.Header = D("Edit selected mark...")

        If Not IsNothing(DirectCast(sender, DataGrid).CurrentColumn) Then
            CTitle = Strings.Left(DirectCast(sender, DataGrid).CurrentColumn.Header.ToString, 4)
            ' The column header must start with pattern d.dd, with the first digit and the last
            ' two digits at least 1: "2.05" passes, while "0.05" and "2.00" fail.
            If Len(CTitle) = 4 AndAlso Val(Strings.Left(CTitle, 1)) >= 1 AndAlso Mid(CTitle, 2, 1) = "." AndAlso Val(Right(CTitle, 2)) >= 1 Then
                For Each P In dgvAverages.SelectedItems
                    ' Only the first selected row that has both names is used, producing a Tag
                    ' such as "2.05.Family|Given".
                    If Not (String.IsNullOrEmpty(DirectCast(P, KeyValuePair(Of Integer, AveragesTableRow)).Value.FamilyName) Or String.IsNullOrEmpty(DirectCast(P, KeyValuePair(Of Integer, AveragesTableRow)).Value.GivenName)) Then
                        CTitle &= "." & DirectCast(P, KeyValuePair(Of Integer, AveragesTableRow)).Value.FamilyName & "|" & DirectCast(P, KeyValuePair(Of Integer, AveragesTableRow)).Value.GivenName
                        mnuEditSelectedMark.Header = D("Edit selected mark...").Replace("...", " (" & D("_Test").Replace("_", "") & " " & Strings.Left(CTitle, 4) & ", " & D("ID:") & Format(DirectCast(P, KeyValuePair(Of Integer, AveragesTableRow)).Key, "000") & ")...")
                        mnuEditSelectedMark.IsEnabled = True
                        mnuEditSelectedMark.Tag = CTitle
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub CameraFilterPowerHistogram_Click(sender As Object, e As RoutedEventArgs) Handles mnuCameraFilterPowerHistogram.Click
        ' The input box is placed at the Assessment menu's position; the window offset is added
        ' only in Normal state.
        Dim WPos As Point = mnuAssessment.TranslatePoint(New Point(0, 0), Nothing)
        If WindowState = WindowState.Normal Then
            WPos.X += Left
            WPos.Y += Top
        End If

        ' The entry is read with commas as dots, clamped to 0..42 and rounded to two places:
        ' "3,456" becomes 3.46 and "50" becomes 42. Cancel or text that is not a number gives Val
        ' 0.
        Options.CameraFilterPowerHistogram = Math.Round(Math.Max(0, Math.Min(Val(InputBox(D("Enter value for filter strength (between 0 and 42, 1 is neutral):"), D("Contrast adjustment") & " - RALMEVAN by Lena Farrow", Format(Options.CameraFilterPowerHistogram, "0.##"), CInt(WPos.X), CInt(WPos.Y)).Replace(",", ".")), 42)), 2, MidpointRounding.AwayFromZero)
        ' The item is checked only for values that change the image, so 0 and the neutral 1 show
        ' it unchecked.
        mnuCameraFilterPowerHistogram.IsChecked = (Options.CameraFilterPowerHistogram > 0.0 And Options.CameraFilterPowerHistogram <> 1.0)
        CameraFilters_CheckedChange(Me, Nothing)
        ' The filter setting is marked as changed even when the entered value equals the old one.
        T_PowerHistogramChanged = True
    End Sub

    Private Sub CameraFilters_CheckedChange(sender As Object, e As RoutedEventArgs) Handles mnuCameraFilterAutogamma.Checked, mnuCameraFilterAutogamma.Unchecked, mnuCameraFilterStretchHistogram.Checked, mnuCameraFilterStretchHistogram.Unchecked
        ' Nothing is updated until T_Ready is set, so checked-state events raised earlier leave
        ' the headers as they are.
        If T_Ready Then
            Dim Label As String
            ' The header label has three characters, one per filter in a fixed order, each either
            ' the first character of the filter's D text or "-".
            If Options.CameraFilterAutogamma Then
                Label = Strings.Left(D("Autogamma"), 1)
            Else
                Label = "-"
            End If

            If Options.CameraFilterStretchHistogram Then
                Label &= Strings.Left(D("Stretch histogram"), 1)
            Else
                Label &= "-"
            End If

            If mnuCameraFilterPowerHistogram.IsChecked Then
                Label &= Strings.Left(D("Contrast adjustment"), 1)
            Else
                Label &= "-"
            End If

            mnuCameraFilters.Header = D("Camera filters [$$$]").Replace("$$$", Label)

            If mnuCameraFilterPowerHistogram.IsChecked Then
                mnuCameraFilterPowerHistogram.Header = D("Contrast adjustment") & " [" & Format(Options.CameraFilterPowerHistogram, "0.##") & "]..."
            Else
                mnuCameraFilterPowerHistogram.Header = D("Contrast adjustment") & "..."
            End If
        End If
    End Sub

    Private Sub CancelMove_Click(sender As Object, e As RoutedEventArgs) Handles mnuCancelMove.Click
        ' Emptying the pending list is what switches the category popup back to its normal items.
        DB_QChangingCat.Clear()
        mnuMoveHere.Tag = Nothing
    End Sub

    Private Sub CatListDB_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles trvCatListDB.MouseDown
        If e.ChangedButton = MouseButton.Right Then
            ' A pending move shows only the first three popup items; otherwise those are hidden
            ' and the rest are shown.
            If DB_QChangingCat.Count > 0 Then
                For iix As Integer = 0 To popCatListDB.Items.Count - 1
                    If iix < 3 Then
                        CType(popCatListDB.Items(iix), Control).Visibility = Visibility.Visible
                    Else
                        CType(popCatListDB.Items(iix), Control).Visibility = Visibility.Collapsed
                    End If
                Next

                ' Move-here needs a selected node whose serialised category differs from that of
                ' the first pending question only.
                mnuMoveHere.IsEnabled = Not IsNothing(trvCatListDB.SelectedItem) AndAlso CategoryListSerialise(CreateCategoryListDB(CType(trvCatListDB.SelectedItem, TreeViewItem))) <> CategoryListSerialise(ESCVbase(DB_QChangingCat(0)).Category)
            Else
                For iix As Integer = 0 To popCatListDB.Items.Count - 1
                    If iix < 3 Then
                        CType(popCatListDB.Items(iix), Control).Visibility = Visibility.Collapsed
                    Else
                        CType(popCatListDB.Items(iix), Control).Visibility = Visibility.Visible
                    End If
                Next

                ' Normal popup items copy header and enabled state from their main menu
                ' counterparts.
                popNewCatDB.Header = mnuNewCatDB.Header
                popNewCatDB.IsEnabled = mnuNewCatDB.IsEnabled
                popRenameCatDB.Header = mnuRenameCatDB.Header
                popRenameCatDB.IsEnabled = mnuRenameCatDB.IsEnabled
                popSearchCatDB.Header = mnuSearchCatDB.Header
                popSearchCatDB.IsEnabled = mnuSearchCatDB.IsEnabled
                popSearchNextCatDB.Header = mnuSearchNextCatDB.Header
                popSearchNextCatDB.IsEnabled = mnuSearchNextCatDB.IsEnabled
                popExportDB.Header = mnuExportDB.Header
                popExportDB.IsEnabled = mnuExportDB.IsEnabled
            End If
        End If
    End Sub

End Class
