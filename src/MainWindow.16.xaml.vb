' Switches the window among four views (main, manager, assessment, averages), loads a test's data
' before the assessment view is shown, steps the pass mark by keyboard, and pastes categories
' copied as JSON into the current test. Open_Click works out the view to show from the sender's
' control name, so menu items, buttons, the list and the Enter key handler all share one path.
' Shared state links the handlers: mnuSaveTestData.IsEnabled marks unsaved test data, T_Ready and
' T_AskLabel gate assessment and label queries, and T_QsInCatsCopied keeps the pasted clipboard
' payload.
Imports System.ComponentModel
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Xml

Partial Public Class MainWindow
    Inherits Window

#Region "Class variables"

    ' Used to notify that the query about labels has not been performed yet in the current test.

    ' The timer used to display current time and timers' values: a Dispatcher timer.

    ' Used to store the questions to be pasted from clipboard, to close as much as possible the time gap
    ' between cut or copy of categories and pasting them in the catalog; otherwise, system clipboard can
    ' be overwritten by other apps between the two operations, w/o the user's knowledge.

    ' Used as mutual exclusion semaphore to prevent interaction during lengthly functions like saving/loading of files.

#End Region

#Region "Assessment window"

    ''' <summary>
    ''' Removes the three-character prefix with Mid, which is 1-based, so "cmdOpenManager" becomes
    ''' "OpenManager". The Select Case below and the branches above compare only against that
    ''' stripped name.
    ''' </summary>
    Private Sub Open_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles _
        mnuOpenMain.Click, mnuOpenManager.Click, mnuOpenAssessment.Click, mnuOpenAverages.Click,
        cmdOpenManager.Click, cmdOpenAssessment.Click, cmdOpenAverages.Click,
        lstOpenAssessment.MouseDoubleClick
        Dim WhatToOpen As String = CType(sender, Control).Name
        Dim I As Integer
        If WhatToOpen.StartsWith("mnu") Or WhatToOpen.StartsWith("cmd") Or WhatToOpen.StartsWith("lst") Then
            WhatToOpen = Mid(WhatToOpen, 4)
        End If
        ' A control named only "mnu", "cmd" or "lst" leaves an empty name, which beeps and changes
        ' nothing.
        If String.IsNullOrEmpty(WhatToOpen) Then
            Beep()
            Exit Sub
        End If
        ' Only a switch to Main or Averages asks about pending test data. Choosing the manager or
        ' assessment view keeps the save command enabled and the changes pending.
        If mnuSaveTestData.IsEnabled AndAlso (WhatToOpen = "OpenMain" Or WhatToOpen = "OpenAverages") Then
            ' DefaultButton3 makes Cancel the default. Cancel leaves the current view unchanged;
            ' No drops the pending changes by disabling the save command.
            Select Case MsgBox(D("Save changes to current test data?", -1),
                    MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton3, Title)
                Case MsgBoxResult.Cancel
                    Exit Sub
                Case MsgBoxResult.Yes
                    SaveTestData(False)
                Case MsgBoxResult.No
                    mnuSaveTestData.IsEnabled = False
            End Select
        End If

        If WhatToOpen = "OpenAssessment" Then

            ' A Button or ListBox source takes its file from the list's selected index, and a
            ' MenuItem source takes it from the item's header. Any other source, or a Nothing
            ' argument, leaves without changing the view.
            If Not IsNothing(e) AndAlso (Not IsNothing(TryCast(e.Source, Button)) _
                Or Not IsNothing(TryCast(e.Source, ListBox))) Then ' case: click on the button "Open assessment" or on the same item selected or double-click in list
                ' The same index later disables the item at that position in mnuOpenAssessment, so
                ' the list and the menu must hold the questionnaires in the same order.
                I = lstOpenAssessment.SelectedIndex
                If I < 0 Then
                    SendStatusMessage(D("Please, select the questionnaire to be assessed.", -1), True, True, False)
                    Exit Sub
                End If
                ' T_Ready stays False while loading. It returns to True on cancel here, or when
                ' the assessment view is shown below.
                T_Ready = False
                ' Only the first four characters of the item name the folder. For an item "1234
                ' Physics", the path is Options.PathCourse & "ESCVtest 1234\TestData.xml".
                If LoadTestData(Options.PathCourse & "ESCVtest " _
                    & Strings.Left(CStr(CType(lstOpenAssessment.SelectedItem, ListBoxItem).Content), 4) & "\TestData.xml") = D("Cancelled by user.", -1) Then
                    T_Ready = True
                    Exit Sub
                End If
                ' Re-enables every questionnaire menu item, then disables only the one just
                ' loaded, so it can't be reopened while it is current.
                For Each MI As MenuItem In mnuOpenAssessment.Items
                    MI.IsEnabled = True
                Next
                CType(mnuOpenAssessment.Items(I), MenuItem).IsEnabled = False

            ElseIf Not IsNothing(e) AndAlso Not IsNothing(TryCast(e.Source, MenuItem)) Then ' case: menu item clicked (from top tabs and mnuOpenAssessments)
                T_Ready = False
                If LoadTestData(Options.PathCourse & "ESCVtest " _
                    & Strings.Left(CStr(CType(e.Source, MenuItem).Header), 4) & "\TestData.xml") = D("Cancelled by user.", -1) Then
                    T_Ready = True
                    Exit Sub
                End If
                For Each MI As MenuItem In mnuOpenAssessment.Items
                    MI.IsEnabled = True
                Next
                CType(e.Source, MenuItem).IsEnabled = False

            Else
                Exit Sub

            End If
            ' Clearing T_AskLabel keeps a later switch to the manager view from running the label
            ' query for this questionnaire.
            T_AskLabel = False ' a new questionnaire is to be assessed
        End If

        ' Resets every view to hidden and unchecked, then the Select Case shows exactly one. The
        ' Averages item's enabled state comes from its Tag, which CBool must be able to convert.
        mnuOpenMain.IsEnabled = True
        mnuOpenManager.IsEnabled = True
        mnuOpenAverages.IsEnabled = CBool(mnuOpenAverages.Tag)
        mnuOpenMain.IsChecked = False
        mnuOpenManager.IsChecked = False
        mnuOpenAssessment.IsChecked = False
        mnuOpenAverages.IsChecked = False
        mnuESCVbase.Visibility = Visibility.Collapsed
        mnuTest.Visibility = Visibility.Collapsed
        mnuAssessment.Visibility = Visibility.Collapsed
        mnuAverages.Visibility = Visibility.Collapsed
        mnuRecords.Visibility = Visibility.Collapsed
        grdMain.Visibility = Visibility.Collapsed
        grdManager.Visibility = Visibility.Collapsed
        grdAssessment.Visibility = Visibility.Collapsed
        grdAverages.Visibility = Visibility.Collapsed
        Select Case WhatToOpen
            Case "OpenMain"
                For Each MI As MenuItem In mnuOpenAssessment.Items
                    MI.IsEnabled = True
                Next
                mnuOpenMain.IsChecked = True
                mnuOpenMain.IsEnabled = False
                grdMain.Visibility = Visibility.Visible
            Case "OpenManager"
                For Each MI As MenuItem In mnuOpenAssessment.Items
                    MI.IsEnabled = True
                Next
                mnuOpenManager.IsChecked = True
                mnuOpenManager.IsEnabled = False
                mnuESCVbase.Visibility = Visibility.Visible
                mnuTest.Visibility = Visibility.Visible
                grdManager.Visibility = Visibility.Visible
                ' The label query runs only while T_AskLabel is True, and is cleared afterwards so
                ' it happens once.
                If T_AskLabel Then
                    TestLabel_Click(Me, Nothing)
                    T_AskLabel = False
                End If
            Case "OpenAssessment"
                mnuOpenAssessment.IsChecked = True
                mnuAssessment.Visibility = Visibility.Visible
                grdAssessment.Visibility = Visibility.Visible
                ' Name columns follow Test.UseNames. The pass and maximum points columns are
                ' hidden whenever NumberOfAnswers is positive.
                clmFamilyName.Visibility = If(Test.UseNames, Visibility.Visible, Visibility.Collapsed)
                clmGivenName.Visibility = If(Test.UseNames, Visibility.Visible, Visibility.Collapsed)
                clmPointsPass.Visibility = If(Test.NumberOfAnswers > 0, Visibility.Collapsed, Visibility.Visible)
                clmPointsMax.Visibility = If(Test.NumberOfAnswers > 0, Visibility.Collapsed, Visibility.Visible)
                ' The timer's Tag is reset to False before each start of the assessment view.
                T_Ready = True  ' from this point... the user can assess questionnaires.
                T_MDCSTimer.Tag = False
                T_MDCSTimer.Start()
            Case "OpenAverages"
                For Each MI As MenuItem In mnuOpenAssessment.Items
                    MI.IsEnabled = True
                Next
                mnuOpenAverages.IsChecked = True
                mnuOpenAverages.IsEnabled = False
                mnuAverages.Visibility = Visibility.Visible
                mnuRecords.Visibility = Visibility.Visible
                grdAverages.Visibility = Visibility.Visible
                ' The questionnaire is initialised before the averages are computed and shown.
                InitialiseQuestionnaire(True)
                ShowAverages(True, True)
        End Select
        SetMainWindowTitle()
    End Sub

    ''' <summary>
    ''' Enter goes through Open_Click with the list as both sender and Source. The name strips to
    ''' "OpenAssessment" and the ListBox branch loads the selected questionnaire.
    ''' </summary>
    Private Sub OpenAssessment_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles lstOpenAssessment.KeyDown
        If e.Key = Key.Enter Then
            Open_Click(lstOpenAssessment, New RoutedEventArgs With {.RoutedEvent = Control.MouseDoubleClickEvent, .Source = lstOpenAssessment})
        End If
    End Sub

    ''' <summary>
    ''' Right-click shows the details popup for the selected questionnaire, keyed by the same
    ''' four-character prefix used to load it. With no selection nothing happens.
    ''' </summary>
    Private Sub OpenAssessment_MouseRightButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles lstOpenAssessment.MouseRightButtonUp
        If lstOpenAssessment.SelectedIndex >= 0 Then
            txtCategories.Text = CreateTestDetails(Strings.Left(CStr(CType(lstOpenAssessment.SelectedItem, ListBoxItem).Content), 4), False, 0)
            popCategories.IsOpen = True
        End If
    End Sub

#End Region

#Region "Assessment"

    ''' <summary>
    ''' Up and Down step the pass mark by one, kept strictly between the empty and maximum marks.
    ''' With pass 9 and max 10, Up gives Min(10, 9) = 9. Val reads non-numeric text as 0.
    ''' </summary>
    Private Sub PointsPass_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtPointsPass.PreviewKeyDown
        If e.Key = Key.Up Then
            txtPointsPass.Text = Format(Math.Min(Val(txtPointsPass.Text) + 1, Val(txtPointsMax.Text) - 1))
        End If
        If e.Key = Key.Down Then
            txtPointsPass.Text = Format(Math.Max(Val(txtPointsPass.Text) - 1, Val(txtPointsEmpty.Text) + 1))
        End If
    End Sub

#End Region

#Region "Test manager"

    ''' <summary>
    ''' Pastes the clipboard's copied categories into the current test, adding each question not yet
    ''' present and restoring each category's Used count.
    ''' </summary>
    Private Sub PasteTestCats_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles mnuPasteTestCats.Click, popPasteTestCats.Click
        Dim ColorClipboard As Boolean = False
        Dim I As Integer = 0 ' count of questions pasted from clipboard

        ' Once questionnaires have been created, the question set is fixed and pasting is ignored.
        If Test.QuestionnairesCreated Then Exit Sub

        ' With no course path, the course dialog is offered once. If the path is still empty
        ' afterwards, the paste is abandoned.
        If String.IsNullOrEmpty(Options.PathCourse) Then
            Course_Click(mnuAddSelToTest, Nothing)
            If String.IsNullOrEmpty(Options.PathCourse) Then
                MsgBox(D("Please, set the course.", -1), MsgBoxStyle.Exclamation, "RALMEVAN by Sam Example")
                Exit Sub
            End If
        End If

        Try ' try to copy all data from clipboard
            ' Checking ContainsText first avoids an exception when the clipboard holds no text.
            ' Text that isn't valid JSON for the list is caught and reported with the same
            ' message.
            If Clipboard.ContainsText Then ' prevents annoying unhandled exception
                T_QsInCatsCopied = JsonSerializer.Deserialize(Of List(Of QsInCatsCopied))(Clipboard.GetText)
            Else
                SendStatusMessage(D("No categories found in clipboard.", -1), True, False, False)
                ColorClipboard = True
            End If
        Catch Ex As Exception
            SendStatusMessage(D("No categories found in clipboard.", -1), True, False, False)
            ColorClipboard = True
        End Try
        ' Deserializing the JSON literal null yields Nothing, which also ends the paste.
        If ColorClipboard OrElse IsNothing(T_QsInCatsCopied) Then Exit Sub

        For Each QC As QsInCatsCopied In T_QsInCatsCopied ' processing is necessary to update the catalog of the questionnaire (if not existing)
            If IndexOfQInListOfQD(QC.ID, Test.Questions) < 0 AndAlso ESCVbase.ContainsKey(QC.ID) Then
                ' Once the test holds five or more questions, further additions need the user name
                ' to equal the password decrypted with the address. If that check fails the loop
                ' stops, keeping questions already added: with four questions and three new ones,
                ' one is added and the next hits the check.
                If Test.Questions.Count >= 5 Then
                    If String.IsNullOrEmpty(Options.UserName) OrElse String.IsNullOrEmpty(Options.UserAddress) _
                            OrElse Decrypt(Options.UserPassword, Options.UserAddress) <> Options.UserName Then
                        MsgBox(D("Sorry, the questionnaires of this demo version of RALMEVAN may contain a " _
                            & "maximum of ### different questions: please, consider making a donation or actively " _
                            & "contributing in the development of RALMEVAN if you are interested in the unrestricted version.", -1).Replace("###", Format(5)) _
                            & vbCrLf & D("More details in the ""About RALMEVAN"" window (press <F1> to show it).", -1),
                            MsgBoxStyle.Exclamation, "RALMEVAN by Sam Example")
                        Exit For
                    End If
                End If
                Test.Questions.Add(New QuestionData(ESCVbase(QC.ID)))
                I += 1
            End If
        Next QC
        ' The second argument is True only when nothing was pasted.
        SendStatusMessage(D("Questions pasted: ###.", -1).Replace("###", Format(I)), (I = 0), False, False)
        ' Every question is rechecked against the whole list, not just the new ones.
        For Each QD As QuestionData In Test.Questions
            CheckQuestion(QD, Test.Questions)
        Next QD

        ' The category list is rebuilt from the questions, then each category takes Used from the
        ' first copied entry with the same CategoryWithLevel. The value is clamped to 0..Total, so
        ' Used 7 with Total 5 becomes 5, and -2 becomes 0.
        Test.CategoryList = CreateCategoryListTest() ' being built expressly for the catalog, contains the title of the categories
        For Each QIC As QuestionsInCategory In Test.CategoryList
            For Each QC As QsInCatsCopied In T_QsInCatsCopied
                If QC.Category = QIC.CategoryWithLevel Then
                    QIC.Used = Math.Max(0, Math.Min(QC.Used, QIC.Total))
                    Exit For
                End If
            Next QC
        Next QIC
        ' Rebinding the grid shows the new list object with its restored Used values.
        dgvCatTest.ItemsSource = Test.CategoryList

        NumberOfTestQuestionsChanged()
    End Sub

#End Region

End Class
