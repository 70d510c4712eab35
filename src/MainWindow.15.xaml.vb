' Menu, button and context-menu handlers of the main window for the question archive, tests, marks
' and generated documents. Report and wrapper creation each generate a source into the temp
' folder, compile it, move the resulting PDF (and optionally the source) into the test folder
' built from Options.PathCourse and T_Label, and gather any error texts into one string shown as a
' status message. Question and subtree deletion keep ESCVbase, DB_SelQs, DB_SelCatsSubtree and the
' category tree's Tag counts in step. Mark editing writes to T_AvData, then redisplays the
' averages and saves them.
Imports System.Drawing.Imaging
Imports System.ComponentModel
Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' X carries the status of each stage: "OK" after a successful generate or compile step, an
    ''' empty string after clean moves, or otherwise the error text that is finally shown and that
    ''' causes any partial Report.* files to be removed.
    ''' </summary>
    Private Sub CreateReport_Click(sender As Object, e As RoutedEventArgs) Handles mnuCreateReport.Click, cmdCreateReport.Click

        Dim X As String

        ' A PDF or a saved source from an earlier run counts as an existing report; the default
        ' button is No, so pressing Enter keeps it.
        If File.Exists(Options.PathCourse + "ESCVtest " + T_Label + "\Report.pdf") Or File.Exists(Options.PathCourse + "ESCVtest " + T_Label + "\Report" + Options.LaTeXExtension) Then
            If MsgBox(D("The report has already been created. Do you want to overwrite it?", -1), MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Title) = MsgBoxResult.No Then Exit Sub
        End If

        ' Old Report.* files are removed first because File.Move throws when the destination
        ' already exists.
        FileCleaner(Options.PathCourse + "ESCVtest " + T_Label, "Report.*", False)

        X = CreateReport()

        If X = "OK" Then

            EnablerDisabler(False)
            ' Compile runs between the two EnablerDisabler calls; the re-enabling call runs only
            ' if Compile returns instead of throwing.
            X = Compile("ESCVreport", 15)
            EnablerDisabler(True)

            If X = "OK" Then

                ' Cleared so that only move failures, not the "OK" text, reach the error message
                ' below.
                X = ""

                Try
                    File.Move(Path.GetTempPath() + "ESCVreport.pdf", Options.PathCourse + "ESCVtest " + T_Label + "\Report.pdf")
                Catch ex As Exception
                    X = ex.Message
                End Try

                Try
                    ' The source is moved only when Options.LaTeXSaveSource is set; its failure
                    ' text is appended after any PDF failure, separated by a line break.
                    If Options.LaTeXSaveSource Then File.Move(Path.GetTempPath() + "ESCVreport" + Options.LaTeXExtension, Options.PathCourse + "ESCVtest " + T_Label + "\Report" + Options.LaTeXExtension)
                Catch ex As Exception
                    If Not String.IsNullOrEmpty(X) Then X += vbCrLf
                    X += ex.Message
                End Try

                ' Temp files named ESCVreport.* are removed whether or not the moves succeeded.
                FileCleaner(Path.GetTempPath, "ESCVreport.*", False)

            End If

        End If

        ' X is non-empty both when generation or compilation returned something other than "OK"
        ' and when a move failed; either way the partial report files in the test folder are
        ' deleted.
        If Not String.IsNullOrEmpty(X) Then
            SendStatusMessage(D("It is not possible to create the report: ", -1) + X, True, True, False)
            FileCleaner(Options.PathCourse + "ESCVtest " + T_Label, "Report.*", False)
        End If

        ' The show-report menu follows what is on disk after this run, so it ends disabled if the
        ' cleanup removed everything.
        mnuShowReport.IsEnabled = File.Exists(Options.PathCourse + "ESCVtest " + T_Label + "\Report.pdf") Or File.Exists(Options.PathCourse + "ESCVtest " + T_Label + "\Report" + Options.LaTeXExtension)

        ' The report viewer is invoked even after a failure.
        ShowReport_Click(Me, Nothing)

    End Sub
    ''' <summary>
    ''' Same sequence as report creation, applied to the Wrapper files and the ESCVwrapper temp
    ''' files, with its own Compile argument.
    ''' </summary>
    Private Sub CreateWrapper_Click(sender As Object, e As RoutedEventArgs) Handles mnuCreateWrapper.Click, cmdCreateWrapper.Click

        Dim X As String

        If File.Exists(Options.PathCourse + "ESCVtest " + T_Label + "\Wrapper.pdf") Or File.Exists(Options.PathCourse + "ESCVtest " + T_Label + "\Wrapper" + Options.LaTeXExtension) Then
            If MsgBox(D("The wrapper has already been created. Do you want to overwrite it?", -1), MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Title) = MsgBoxResult.No Then Exit Sub
        End If

        FileCleaner(Options.PathCourse + "ESCVtest " + T_Label, "Wrapper.*", False)

        X = CreateWrapper()

        If X = "OK" Then

            EnablerDisabler(False)
            X = Compile("ESCVwrapper", 7)
            EnablerDisabler(True)

            If X = "OK" Then

                X = ""

                Try
                    File.Move(Path.GetTempPath() + "ESCVwrapper.pdf", Options.PathCourse + "ESCVtest " + T_Label + "\Wrapper.pdf")
                Catch ex As Exception
                    X = ex.Message
                End Try

                Try
                    If Options.LaTeXSaveSource Then File.Move(Path.GetTempPath() + "ESCVwrapper" + Options.LaTeXExtension, Options.PathCourse + "ESCVtest " + T_Label + "\Wrapper" + Options.LaTeXExtension)
                Catch ex As Exception
                    If Not String.IsNullOrEmpty(X) Then X += vbCrLf
                    X += ex.Message
                End Try

                FileCleaner(Path.GetTempPath, "ESCVwrapper.*", False)

            End If

        End If

        If Not String.IsNullOrEmpty(X) Then
            SendStatusMessage(D("It is not possible to create the wrapper: ", -1) + X, True, True, False)
            FileCleaner(Options.PathCourse + "ESCVtest " + T_Label, "Wrapper.*", False)
        End If

        mnuShowWrapper.IsEnabled = File.Exists(Options.PathCourse + "ESCVtest " + T_Label + "\Wrapper.pdf") Or File.Exists(Options.PathCourse + "ESCVtest " + T_Label + "\Wrapper" + Options.LaTeXExtension)

        ShowWrapper_Click(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Passing mnuCutQ as sender makes DeleteQ_Click skip its confirmation box; the copy runs first
    ''' so the questions are held before they are removed.
    ''' </summary>
    Private Sub CutQ_Click(sender As Object, e As RoutedEventArgs) Handles mnuCutQ.Click, popCutQ.Click

        CopyQ_Click(mnuCutQ, Nothing)
        DeleteQ_Click(mnuCutQ, Nothing)

    End Sub
    ''' <summary>
    ''' Copy, then removal, both given mnuCutTestCats as sender.
    ''' </summary>
    Private Sub CutTestCats_Click(sender As Object, e As RoutedEventArgs) Handles mnuCutTestCats.Click, popCutTestCats.Click

        CopyTestCats_Click(mnuCutTestCats, Nothing)
        RemoveCatsFromTest_Click(mnuCutTestCats, Nothing)

    End Sub

    ''' <summary>
    ''' The sender decides two things: whether the selected grid rows or every question in DB_SelQs
    ''' are touched, and whether each is switched on, switched off or flipped.
    ''' </summary>
    Private Sub DeActivateQs_Click(sender As Object, e As RoutedEventArgs) Handles mnuActivateSelQs.Click, mnuActivateAllQs.Click, mnuInvertSelQs.Click, mnuInvertAllQs.Click, mnuDeactivateSelQs.Click, mnuDeactivateAllQs.Click, popActivateSelQs.Click, popActivateAllQs.Click, popInvertSelQs.Click, popInvertAllQs.Click, popDeactivateSelQs.Click, popDeactivateAllQs.Click

        Dim Qitem As KeyValuePair(Of String, QuestionData), Qstate As Boolean

        If sender.Equals(mnuActivateSelQs) Or sender.Equals(mnuInvertSelQs) Or sender.Equals(mnuDeactivateSelQs) Or
           sender.Equals(popActivateSelQs) Or sender.Equals(popInvertSelQs) Or sender.Equals(popDeactivateSelQs) Then
            For Each Qitem In dgvQuestionsDB.SelectedItems
                If sender.Equals(mnuInvertSelQs) Or sender.Equals(popInvertSelQs) Then
                    Qstate = Not Qitem.Value.Enabled
                Else
                    ' For non-invert senders every item gets the same state, True only for the
                    ' activate items.
                    Qstate = sender.Equals(mnuActivateSelQs) Or sender.Equals(popActivateSelQs)
                End If
                Qitem.Value.Enabled = Qstate
            Next
        Else
            For Each Qitem In DB_SelQs
                If sender.Equals(mnuInvertAllQs) Or sender.Equals(popInvertAllQs) Then
                    Qstate = Not Qitem.Value.Enabled
                Else
                    Qstate = sender.Equals(mnuActivateAllQs) Or sender.Equals(popActivateAllQs)
                End If
                Qitem.Value.Enabled = Qstate
            Next
            ' After the loop Qstate holds the value given to the last item, so for invert it
            ' reflects only that item; with DB_SelQs empty it keeps its default False, leaving
            ' Activate all enabled.
            mnuActivateAllQs.IsEnabled = Not Qstate
            mnuDeactivateAllQs.IsEnabled = Qstate
        End If

        SetAddToTestLabels()

        ' Saving is offered whenever the archive holds any question, since Enabled flags have
        ' changed.
        mnuSaveDB.IsEnabled = ESCVbase.Count > 0

    End Sub
    Private Sub DeleteQ_Click(sender As Object, e As RoutedEventArgs) Handles mnuDeleteQ.Click, popDeleteQ.Click

        Dim TVI As TreeViewItem

        ' A cut (sender mnuCutQ) skips the confirmation because the user already asked for
        ' removal.
        If Not sender.Equals(mnuCutQ) Then
            If MsgBox(D("Delete the selected questions from archive?", -1), MsgBoxStyle.Question + MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton2, D("Delete - ", -1) + "RALMEVAN by ZaldeRia") = MsgBoxResult.Cancel Then Exit Sub
        End If

        If dgvQuestionsDB.SelectedItems.Count > 0 Then
            ' Walks the selection backwards so that, if removals shrink SelectedItems through the
            ' data binding, the indices still to be visited stay valid.
            For i = dgvQuestionsDB.SelectedItems.Count - 1 To 0 Step -1
                ' Each question is removed by key from the archive and from DB_SelCatsSubtree, and
                ' as a key-value pair from DB_SelQs.
                ESCVbase.Remove(CType(dgvQuestionsDB.SelectedItems(i), KeyValuePair(Of String, QuestionData)).Key)
                DB_SelCatsSubtree.Remove(CType(dgvQuestionsDB.SelectedItems(i), KeyValuePair(Of String, QuestionData)).Key)
                DB_SelQs.Remove(CType(dgvQuestionsDB.SelectedItems(i), KeyValuePair(Of String, QuestionData)))

                ' The selected tree node and each of its ancestors store a question count in Tag;
                ' every deleted question lowers each count on that path by one. Val turns an empty
                ' Tag into 0.
                TVI = CType(trvCatListDB.SelectedItem, TreeViewItem)
                TVI.Tag = CInt(Val(TVI.Tag)) - 1
                While Not IsNothing(TVI.Parent)
                    TVI = CType(TVI.Parent, TreeViewItem)
                    TVI.Tag = CInt(Val(TVI.Tag)) - 1
                End While

            Next
            ' Bindings and info are refreshed once, after the whole batch.
            RefreshDBBindingsAndInfo()
        End If

        SetAddToTestLabels()

    End Sub
    Private Sub DeleteSubtreeDB(sender As Object, e As RoutedEventArgs) Handles mnuDeleteSubtreeDB.Click

        Dim KsToDelete As List(Of String) = New List(Of String), i As Integer, Qitem As KeyValuePair(Of String, QuestionData), SubCats() As String, TVI As TreeViewItem, X As String

        ' The path is split before deleting because DB_SelCatsSubtree is cleared below, yet its
        ' segments are needed to reselect a node in the rebuilt tree.
        SubCats = Split(DB_SelCatsSubtree(0), " / ")

        If MsgBox(D("Delete the selected subtree from archive?", -1), MsgBoxStyle.Question + MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton2, D("Delete - ", -1) + "RALMEVAN by ZaldeRia") = MsgBoxResult.Cancel Then Exit Sub
        ' Two confirmations, both defaulting to Cancel, precede any removal.
        If MsgBox(D("The subtree ""$$$"" will be definitively deleted." + vbCrLf + "Are you really really sure?", -1).Replace("$$$", DB_SelCatsSubtree(0)), MsgBoxStyle.Critical + MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton2, D("Delete - ", -1) + "RALMEVAN by ZaldeRia") = MsgBoxResult.Cancel Then Exit Sub

        ' Keys are gathered first and removed in a second loop because removing from ESCVbase
        ' while enumerating it would break the enumeration. A question matches if its serialised
        ' category equals the path or starts with it plus " / ": for path "A / B", both "A / B"
        ' and "A / B / C" match, but "A / BC" does not.
        For Each Qitem In ESCVbase
            X = CategoryListSerialise(Qitem.Value.Category)
            If X = DB_SelCatsSubtree(0) OrElse X.StartsWith(DB_SelCatsSubtree(0) & " / ") Then KsToDelete.Add(Qitem.Key)
        Next
        For Each X In KsToDelete
            ESCVbase.Remove(X)
        Next
        DB_SelQs.Clear()
        DB_SelCatsSubtree.Clear()

        ' The tree is rebuilt from the remaining archive rather than patched, and the menus that
        ' need questions follow the new count.
        DB_CatTree = CreateCategoryTree(ESCVbase, D("ESCVbase [EN]", -1))
        mnuShowQInSubtree.IsEnabled = ESCVbase.Count > 0
        mnuSearchCatDB.IsEnabled = ESCVbase.Count > 0
        mnuLevelsFilter.IsEnabled = ESCVbase.Count > 0
        trvCatListDB.ItemsSource = DB_CatTree

        If ESCVbase.Count = 0 Then
            ' With the archive empty there is nothing to select, so SelectAndOpenAndSubject is
            ' called instead.
            SelectAndOpenAndSubject()
        Else
            ' Walks down from the root through every path segment except the last, expanding along
            ' the way, so the parent of the deleted subtree ends up selected; for "A / B / C" the
            ' walk matches A, then B. A segment with no matching child leaves the walk at the
            ' current node, and a one-segment path selects the root.
            TVI = CType(trvCatListDB.Items(0), TreeViewItem)
            For i = 0 To SubCats.Count - 2
                For Each TVI1 As TreeViewItem In TVI.Items
                    If TVI1.Header.ToString = SubCats(i) Then
                        TVI.IsExpanded = True
                        TVI = TVI1
                        Exit For
                    End If
                Next
            Next
            TVI.IsExpanded = True
            TVI.IsSelected = True
        End If

        SetAddToTestLabels()

        ' Set unconditionally because the archive has changed.
        mnuSaveDB.IsEnabled = True

    End Sub

    Private Sub DeleteTest_Click(sender As Object, e As RoutedEventArgs) Handles mnuDeleteTest.Click, cmdDeleteTest.Click

        If MsgBox(D("Delete test ""$$$""?", -1).Replace("$$$", T_Label + " [" + Test.Title + "]"), MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Title) = MsgBoxResult.No Then Exit Sub

        If MsgBox(D("Test ""$$$"" will be definitively deleted." + vbCrLf + "Are you really really sure?", -1).Replace("$$$", T_Label + " [" + Test.Title + "]"), MsgBoxStyle.Critical + MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton2, Title) = MsgBoxResult.Cancel Then Exit Sub

        ' The test folder goes to the recycle bin; a dialog appears only on error, and cancelling
        ' it is ignored.
        If Directory.Exists(Options.PathCourse + "ESCVtest " + T_Label) Then FileIO.FileSystem.DeleteDirectory(Options.PathCourse + "ESCVtest " + T_Label, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.DoNothing)
        InitialiseQuestionnaire(False)
        ' The first character and the last two characters of T_Label are read as integers, e.g. a
        ' label starting "3" and ending "07" gives 3 and 7; Val yields 0 for non-digits.
        RemoveTestAndTermFromAvData(CInt(Val(Microsoft.VisualBasic.Left(T_Label, 1))), CInt(Val(Microsoft.VisualBasic.Right(T_Label, 2))))
        PopulateTestList()
        SaveAvData()

        ' Pasting categories is offered only if the clipboard holds questions and the current test
        ' has no questionnaires created.
        mnuPasteTestCats.IsEnabled = ClipboardContainsQs() And Not Test.QuestionnairesCreated

    End Sub

    ''' <summary>
    ''' The sender picks both the image extension and the dialog icon; a sender matching none of the
    ''' three leaves ext empty, and nothing happens.
    ''' </summary>
    Private Sub EditAnswers_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowPNG.Click, mnuShowJPG.Click, mnuShowJPEG.Click, popShowPNG.Click, popShowJPG.Click, popShowJPEG.Click

        Dim EAD As EditAnswersData = New EditAnswersData, ext As String = "", winIcon As ImageSource = Icon

        If sender.Equals(mnuShowPNG) Or sender.Equals(popShowPNG) Then
            winIcon = CType(mnuShowPNG.Icon, Controls.Image).Source
            ext = ".png"
        End If
        If sender.Equals(mnuShowJPG) Or sender.Equals(popShowJPG) Then
            winIcon = CType(mnuShowJPG.Icon, Controls.Image).Source
            ext = ".jpg"
        End If
        If sender.Equals(mnuShowJPEG) Or sender.Equals(popShowJPEG) Then
            winIcon = CType(mnuShowJPEG.Icon, Controls.Image).Source
            ext = ".jpeg"
        End If

        If Not String.IsNullOrEmpty(ext) Then

            ' The id in dgvAssess.Tag is used only when its image exists, named "ID" plus the id
            ' padded to three digits (Tag 7 with .png gives ID007.png); otherwise
            ' FirstAnswersImage supplies one, and a negative result means no dialog opens.
            If IsNothing(dgvAssess.Tag) OrElse Not File.Exists(Options.PathCourse + "ESCVtest " + T_Label + "\ID" + Format(CInt(Val(dgvAssess.Tag)), "000") + ext) Then
                EAD.ID = FirstAnswersImage(ext)
            Else
                EAD.ID = CInt(Val(dgvAssess.Tag))
            End If

            If EAD.ID >= 0 Then

                EAD.TestLabel = T_Label
                ' The dialog's image height is the assessment grid's height plus the system menu
                ' bar height.
                EAD.ImageHeight = CInt(grdAssessment.ActualHeight + SystemParameters.MenuBarHeight)

                Dim EAW As winEditAnswers = New winEditAnswers With {
                    .Icon = winIcon,
                    .Owner = Me,
                    .Tag = EAD
                }
                ' ShowDialog returns a nullable Boolean; only True marks test data unsaved,
                ' redraws the coloured answers and starts T_MDCSTimer with Tag set to True.
                If EAW.ShowDialog Then
                    mnuSaveTestData.IsEnabled = True
                    RefreshColouredGivenAnswers()
                    T_MDCSTimer.Tag = True
                    T_MDCSTimer.Start()
                End If

            End If

        End If

    End Sub
    ''' <summary>
    ''' Each HTML template opens in the editor chosen in the options; the path is wrapped in quotes
    ''' so spaces keep it a single argument.
    ''' </summary>
    Private Sub EditHTMLAveragesTemplate_Click(sender As Object, e As RoutedEventArgs) Handles mnuEditHTMLAveragesTemplate.Click

        If String.IsNullOrEmpty(Options.PathHTMLEditor) Then
            SendStatusMessage(D("Please, select an HTML editor.", -1), True, True, False)
        Else
            Process.Start(Options.PathHTMLEditor, """" + Options.PathAssets + "Template.Averages.html""")
        End If

    End Sub
    ''' <summary>
    ''' Same pattern as the averages template, for the course template.
    ''' </summary>
    Private Sub EditHTMLCourseTemplate_Click(sender As Object, e As RoutedEventArgs) Handles mnuEditHTMLCourseTemplate.Click

        If String.IsNullOrEmpty(Options.PathHTMLEditor) Then
            SendStatusMessage(D("Please, select an HTML editor.", -1), True, True, False)
        Else
            Process.Start(Options.PathHTMLEditor, """" + Options.PathAssets + "Template.Course.html""")
        End If

    End Sub
    ''' <summary>
    ''' Same pattern, for the index template.
    ''' </summary>
    Private Sub EditHTMLindexTemplate_Click(sender As Object, e As RoutedEventArgs) Handles mnuEditHTMLindexTemplate.Click

        If String.IsNullOrEmpty(Options.PathHTMLEditor) Then
            SendStatusMessage(D("Please, select an HTML editor.", -1), True, True, False)
        Else
            Process.Start(Options.PathHTMLEditor, """" + Options.PathAssets + "Template.index.html""")
        End If

    End Sub
    ''' <summary>
    ''' Process.Start on the file itself lets the program associated with its extension open the
    ''' template; a missing file only produces a status message.
    ''' </summary>
    Private Sub EditQuestionnaireTemplate_Click(sender As Object, e As RoutedEventArgs) Handles mnuEditQuestionnaireTemplate.Click

        If File.Exists(Options.PathAssets + "Template.Questionnaire.LaTeX") Then
            Process.Start(Options.PathAssets + "Template.Questionnaire.LaTeX")
        Else
            SendStatusMessage(D("File ""$$$"" not found.", -1).Replace("$$$", Options.PathAssets + "Template.Questionnaire.LaTeX"), True, True, False)
        End If

    End Sub
    ''' <summary>
    ''' Same pattern as the questionnaire template, for the records template.
    ''' </summary>
    Private Sub EditRecordsTemplate_Click(sender As Object, e As RoutedEventArgs) Handles mnuEditRecordsTemplate.Click

        If File.Exists(Options.PathAssets + "Template.Records.LaTeX") Then
            Process.Start(Options.PathAssets + "Template.Records.LaTeX")
        Else
            SendStatusMessage(D("File ""$$$"" not found.", -1).Replace("$$$", Options.PathAssets + "Template.Records.LaTeX"), True, True, False)
        End If

    End Sub
    ''' <summary>
    ''' Same pattern, for the report template.
    ''' </summary>
    Private Sub EditReportTemplate_Click(sender As Object, e As RoutedEventArgs) Handles mnuEditReportTemplate.Click

        If File.Exists(Options.PathAssets + "Template.Report.LaTeX") Then
            Process.Start(Options.PathAssets + "Template.Report.LaTeX")
        Else
            SendStatusMessage(D("File ""$$$"" not found.", -1).Replace("$$$", Options.PathAssets + "Template.Report.LaTeX"), True, True, False)
        End If

    End Sub
    Private Sub EditSelectedMark_Click(sender As Object, e As RoutedEventArgs) Handles mnuEditSelectedMark.Click, popEditSelectedMark.Click

        ' ID comes from the menu item's Tag and keys T_AvData; its first four characters fill #T#,
        ' and from the sixth character on it holds names separated by "|", shown joined with ", ".
        Dim ID As String = CStr(mnuEditSelectedMark.Tag), mark As String = "", pt As Point, resp As String, upD As Boolean = False

        ' TranslatePoint with Nothing gives the grid's offset within the window; in a normal
        ' window Left and Top are added to reach screen coordinates for the input box.
        pt = dgvAverages.TranslatePoint(New Point(0, 0), Nothing)
        If Not String.IsNullOrEmpty(ID) Then

            If T_AvData.ContainsKey(ID) Then mark = T_AvData(ID).AvString

            If WindowState = WindowState.Normal Then
                pt.X += Left
                pt.Y += Top
            End If
            ' Commas become dots so Val reads either decimal form: "7,5" gives 7.5 instead of 7.
            ' Cancel returns an empty string, which changes nothing.
            resp = InputBox(D("Enter mark for test #T# of #N# [#m#-#M# or <-> to remove it]:", -1).Replace("#T#", Microsoft.VisualBasic.Left(ID, 4)).Replace("#N#", Mid(ID, 6).Replace("|", ", ")).Replace("#m#", FormatMark(Test.MarkMin, Test.MarksStep, "#")).Replace("#M#", FormatMark(Test.MarkMax, Test.MarksStep, "#")), D("Edit mark - ", -1) + Title, mark, CInt(pt.X), CInt(pt.Y)).Replace(",", ".")

            ' "-" removes the mark; it counts as a change only if a mark existed.
            If resp = "-" Then
                If T_AvData.ContainsKey(ID) Then
                    T_AvData.Remove(ID)
                    upD = True
                End If
            ElseIf Not resp = "" Then
                ' The typed value is passed through FormatMark with Test.MarksStep before being
                ' checked against MarkMin to MarkMax, both bounds inclusive.
                resp = FormatMark(Val(resp), Test.MarksStep, "0")
                If Val(resp) >= Test.MarkMin And Val(resp) <= Test.MarkMax Then
                    If T_AvData.ContainsKey(ID) Then
                        T_AvData.Item(ID).AvString = resp
                    Else
                        ' A new row is created with Double.NaN as its first argument and the text
                        ' mark as its second.
                        T_AvData.Add(ID, New AveragesDataRow(Double.NaN, resp, ID))
                    End If
                    upD = True
                Else
                    SendStatusMessage(D("Mark ### is not valid.", -1).Replace("###", resp), True, True, False)
                End If
            End If

            ' Averages are redisplayed and saved only when something actually changed.
            If upD Then
                ShowAverages(False, False)
                SaveAvData()
            End If

        End If

    End Sub
    ''' <summary>
    ''' Same pattern as the other LaTeX templates, for the wrapper template.
    ''' </summary>
    Private Sub EditWrapperTemplate_Click(sender As Object, e As RoutedEventArgs) Handles mnuEditWrapperTemplate.Click

        If File.Exists(Options.PathAssets + "Template.Wrapper.LaTeX") Then
            Process.Start(Options.PathAssets + "Template.Wrapper.LaTeX")
        Else
            SendStatusMessage(D("File ""$$$"" not found.", -1).Replace("$$$", Options.PathAssets + "Template.Wrapper.LaTeX"), True, True, False)
        End If

    End Sub
    Private Sub EmptyDBQsClipboard_Click(sender As Object, e As RoutedEventArgs) Handles mnuEmptyDBQsClipboard.Click, popEmptyDBQsClipboard.Click

        ' The internal list is cleared before the clipboard is touched, so a clipboard error still
        ' leaves it empty and the menus below still disabled.
        DB_QCopied.Clear()
        Try
            ' Clipboard access can throw when another process holds the clipboard; the failure is
            ' reported only as a status message.
            If Clipboard.ContainsText Then Clipboard.Clear()
        Catch ex As Exception
            SendStatusMessage(D("Empty clipboard", -1) + ": " + ex.Message, True, False, False)
        End Try

        mnuPasteQ.IsEnabled = False
        mnuEmptyDBQsClipboard.IsEnabled = False

    End Sub
    Private Sub EmptyTestCatsClipboard_Click(sender As Object, e As RoutedEventArgs) Handles mnuEmptyTestCatsClipboard.Click, popEmptyTestCatsClipboard.Click

        ' Same clearing as for archive questions, applied to the copied test categories.
        T_QsInCatsCopied.Clear()
        Try
            If Clipboard.ContainsText Then Clipboard.Clear()
        Catch ex As Exception
            SendStatusMessage(D("Empty clipboard", -1) + ": " + ex.Message, True, False, False)
        End Try

    End Sub

    Private Sub Exit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click

        ' Close raises the window's closing events, so any handlers attached to them run as with
        ' any other close.
        Close()

    End Sub

End Class
