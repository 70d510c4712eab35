' Runs a dialog for editing a working copy of the student list in Test.Students, then writes it to
' a CSV file and back into Test.Students when the user confirms. NewList holds the copy, and every
' button handler changes it and then calls RefreshButtons and, where rows were added or removed,
' RefreshList. A timer polls the clipboard and parses any new text with ListFromClipboard, which
' reads the same quoted, semicolon-separated line format that copying and saving write. OK is
' enabled only when the copy differs from Test.Students and every entry is valid.
Imports System.Windows
Imports System.Windows.Controls

Public Class winStudents
    ''' <summary>
    ''' Clipboard text last parsed by ListFromClipboard; the timer compares against it so unchanged
    ''' text is not parsed again on every tick.
    ''' </summary>
    Private ClipboardContent As String = ""
    Private DispatcherTimer As New System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Working copy shown in the grid; grid row indexes are used directly as indexes into this
    ''' list.
    ''' </summary>
    Private NewList As New List(Of StudentData)

    ''' <summary>
    ''' Updates the paste label and button when the clipboard holds text that differs from the last
    ''' parsed text.
    ''' </summary>
    Private Sub DispatcherTimer_Tick(sender As Object, e As EventArgs)
        Dim NewContentPresent As Boolean = False

        ' Any exception from clipboard access leaves NewContentPresent False, so the tick changes
        ' nothing.
        Try
            If Clipboard.ContainsText AndAlso Clipboard.GetText <> ClipboardContent Then
                NewContentPresent = True
            End If
        Catch ex As Exception

        End Try

        If NewContentPresent Then
            Dim l As List(Of StudentData) = ListFromClipboard()

            If l.Count > 0 Then
                lblPasteStudents.Content = D("Paste", -1) + " (" + l.Count.ToString + ")"
            Else
                lblPasteStudents.Content = D("Paste", -1)
            End If

            ' Paste is allowed only when at least one row parsed and the combined total stays at
            ' or below 999, the same cap that cmdAddStudent uses.
            cmdPasteStudents.IsEnabled = (l.Count > 0) And (l.Count + NewList.Count <= 999)
        End If
    End Sub

    ''' <summary>
    ''' Status order: empty or duplicate names give Incorrect first, then Withdrawn, then Different
    ''' for an alternative font or compensation above zero, otherwise Normal.
    ''' </summary>
    Private Function EvaluateStatus(ByRef s As StudentData, ByRef sList As List(Of StudentData)) As Integer
        Dim counter As Integer = 0

        If s.FamilyName = "" Or s.GivenName = "" Then Return StudentStatus.Incorrect

        ' With no list, the entry counts as unique; otherwise s is expected to be in sList, so
        ' exactly one match means no duplicate. For example, "Doe"/"Ann" and " doe "/"ANN" give a
        ' counter of 2, and both become Incorrect.
        If IsNothing(sList) Then
            counter = 1
        Else
            For Each t As StudentData In sList
                If t.FamilyName.Trim.ToLowerInvariant = s.FamilyName.Trim.ToLowerInvariant AndAlso
                t.GivenName.Trim.ToLowerInvariant = s.GivenName.Trim.ToLowerInvariant Then counter += 1
            Next
        End If

        If counter <> 1 Then Return StudentStatus.Incorrect
        If s.Withdrawn Then Return StudentStatus.Withdrawn
        If s.UseAlternativeFont Or s.Compensation > 0 Then Return StudentStatus.Different

        Return StudentStatus.Normal
    End Function

    ''' <summary>
    ''' Parses clipboard text into students and records that text in ClipboardContent as a side
    ''' effect. Quotes are removed, lines are split on CR or LF with blank lines dropped, and fields
    ''' are split on ";" or ",".
    ''' </summary>
    Private Function ListFromClipboard() As List(Of StudentData)
        Dim output As New List(Of StudentData)

        Try
            If Not Clipboard.ContainsText Then Return output
            ClipboardContent = Clipboard.GetText
            Dim v() As String = ClipboardContent.Replace("""", "").Split(New String() {vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)

            For Each w As String In v
                Dim e() As String = w.Split(New String() {";", ","}, StringSplitOptions.None)

                Dim WithdrawnIsX As Boolean = False, FamilyName As String = "", GivenName As String = "", Compensation As Integer = 0, UseAlternativeFont As Boolean = False

                If e.Count > 1 Then
                    ' A blank or "x" first field with at least three fields is read as the
                    ' copy/save layout. For example, "X";"Doe";"Jane";"15%";"X" becomes
                    ' X;Doe;Jane;15%;X, giving withdrawn, Doe, Jane, compensation Val("15%") = 15,
                    ' and alternative font on.
                    If (e(0).Trim = "" Or e(0).Trim.ToLowerInvariant = "x") And e.Count > 2 Then
                        WithdrawnIsX = e(0).Trim.ToLowerInvariant = "x"
                        FamilyName = e(1).Trim
                        GivenName = e(2).Trim

                        If e.Count > 3 Then
                            ' Compensation is clamped to 0..100; a value too large for CInt
                            ' throws, and the Catch then empties the whole result.
                            Compensation = Math.Max(0, Math.Min(CInt(Val(Trim(e(3)))), 100))

                            If e.Count > 4 Then
                                UseAlternativeFont = e(4).Trim.ToLowerInvariant = "x"
                            Else
                                UseAlternativeFont = CInt(Val(Trim(e(3)))) <> 0
                            End If
                        End If
                    Else
                        ' Otherwise the first two fields are family and given name, as in
                        ' Doe,Jane,20.
                        FamilyName = e(0).Trim
                        GivenName = e(1).Trim

                        If e.Count > 2 Then
                            Compensation = Math.Max(0, Math.Min(CInt(Val(Trim(e(2)))), 100))
                            UseAlternativeFont = CInt(Val(Trim(e(2)))) <> 0
                        End If
                    End If
                End If

                ' Names longer than 128 characters are cut to 127 characters plus an ellipsis,
                ' which keeps the length at 128.
                If Len(FamilyName) > 128 Then FamilyName = Strings.Left(FamilyName, 127) + "…"
                If Len(GivenName) > 128 Then GivenName = Strings.Left(GivenName, 127) + "…"

                ' Lines with fewer than two fields, or with either name empty, are skipped.
                If FamilyName <> "" And GivenName <> "" Then output.Add(New StudentData(Compensation, FamilyName, GivenName, 0, UseAlternativeFont, WithdrawnIsX))
            Next
        Catch ex As Exception
            ' Any failure returns an empty list rather than a partial one.
            output.Clear()
        End Try

        Return output
    End Function

    ''' <summary>
    ''' Refreshes labels and enablement from NewList and the grid selection. RefreshVisualisation
    ''' recomputes every status first, which edits that can change validity require.
    ''' </summary>
    Private Sub RefreshButtons(RefreshVisualisation As Boolean)
        ' A different count already counts as a change; with equal counts, entries are compared
        ' field by field at the same index.
        Dim NewListChanged As Boolean = NewList.Count <> Test.Students.Count

        If RefreshVisualisation Then
            For Each s As StudentData In NewList
                s.Status = EvaluateStatus(s, NewList)
            Next
        End If

        ' Reruns the clipboard check so the paste cap reflects the current NewList.Count.
        DispatcherTimer_Tick(Me, Nothing)

        If dgvStudents.SelectedItems.Count > 0 Then
            lblCopyStudents.Content = D("Copy", -1) + " (" + dgvStudents.SelectedItems.Count.ToString + ")"
            lblSwapNames.Content = D("Swap names", -1) + " (" + dgvStudents.SelectedItems.Count.ToString + ")"
            lblRemoveStudent.Content = D("Remove", -1) + " (" + dgvStudents.SelectedItems.Count.ToString + ")"
        Else
            lblCopyStudents.Content = D("Copy", -1)
            lblSwapNames.Content = D("Swap names", -1)
            lblRemoveStudent.Content = D("Remove", -1)
        End If

        cmdCopyStudents.IsEnabled = dgvStudents.SelectedItems.Count > 0
        cmdSwapNames.IsEnabled = dgvStudents.SelectedItems.Count > 0
        cmdAddStudent.IsEnabled = NewList.Count < 999
        cmdRemoveStudent.IsEnabled = dgvStudents.SelectedItems.Count > 0

        If NewList.Count = Test.Students.Count Then
            For i As Integer = 0 To NewList.Count - 1
                If NewList(i).Withdrawn <> Test.Students(i).Withdrawn Then NewListChanged = True
                If NewList(i).FamilyName <> Test.Students(i).FamilyName Then NewListChanged = True
                If NewList(i).GivenName <> Test.Students(i).GivenName Then NewListChanged = True
                If NewList(i).Compensation <> Test.Students(i).Compensation Then NewListChanged = True
                If NewList(i).UseAlternativeFont <> Test.Students(i).UseAlternativeFont Then NewListChanged = True

                If NewListChanged Then Exit For
            Next
        End If

        Dim CountWithdrawn As Integer = 0
        For Each s As StudentData In NewList
            ' Any Incorrect entry forces OK off, even when the list has changed.
            If s.Status = StudentStatus.Incorrect Then NewListChanged = False
            If s.Withdrawn Then CountWithdrawn += 1
        Next

        ' Shows total minus withdrawn equals active, for example 25-3=22.
        lblOK.Content = D("_OK", -1) + " (" + NewList.Count.ToString + "-" + CountWithdrawn.ToString + "=" + (NewList.Count - CountWithdrawn).ToString + ")"
        cmdOK.IsEnabled = NewListChanged
    End Sub

    ''' <summary>
    ''' Sorts with StudentData's own comparison and rebinds the grid. Clearing ItemsSource first
    ''' makes the grid reread the plain List, which raises no change notifications.
    ''' </summary>
    Private Sub RefreshList()
        NewList.Sort()
        dgvStudents.ItemsSource = Nothing
        dgvStudents.ItemsSource = NewList
    End Sub

    ''' <summary>
    ''' Each line is an optional "X" for withdrawn, then ;"family";"given";"N%"; and an optional "X"
    ''' for the alternative font.
    ''' </summary>
    Private Sub SaveStudents()
        Dim Text As String = ""

        NewList.Sort()

        For Each s As StudentData In NewList
            If s.Withdrawn Then Text += """X"""

            Text += ";"""
            ' An empty name is written as its translated column header, so no field is left blank.
            If s.FamilyName = "" Then
                Text += D("Family name", -1)
            Else
                ' Quotes, commas and semicolons are stripped so that a name cannot break the field
                ' separators on reading.
                Text += Trim(s.FamilyName.Replace("""", "").Replace(",", "").Replace(";", ""))
            End If

            Text += """;"""
            If s.GivenName = "" Then
                Text += D("Given name", -1)
            Else
                Text += Trim(s.GivenName.Replace("""", "").Replace(",", "").Replace(";", ""))
            End If

            Text += """;""" + Math.Max(0, Math.Min(s.Compensation, 100)).ToString + "%"";"

            If s.UseAlternativeFont Then Text += """X"""

            Text += vbNewLine
        Next

        SaveText(Options.PathCourse + DirectoryName(Options.PathCourse) + ".csv", Text, CSVHeader, False)
    End Sub

    Private Sub Translate()
        ' Newlines in the translated caption become spaces and "..." is removed for the window
        ' title.
        Me.Title = D("Edit students'" + vbNewLine + "list...", -1).Replace(vbNewLine, " ").Replace("...", "") + " - RALMEVAN by Sam Example"

        clmWithdrawn.Header = D("W.", -1)
        clmFamilyName.Header = D("Family name", -1)
        clmGivenName.Header = D("Given name", -1)
        clmCompensation.Header = D("Comp. (%)", -1)
        clmUseAlternativeFont.Header = D("Alt. font", -1)
        lblPasteStudents.Content = D("Paste", -1)
        lblAddStudent.Content = D("Add", -1)
        lblCancel.Content = D("_Cancel", -1)
    End Sub

    Private Sub winStudents_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Translate()

        ' Copies each student into new objects, so edits do not touch Test.Students until OK;
        ' statuses are judged against Test.Students.
        For Each s As StudentData In Test.Students
            NewList.Add(New StudentData(s.Compensation, s.FamilyName, s.GivenName, EvaluateStatus(s, Test.Students), s.UseAlternativeFont, s.Withdrawn))
        Next

        RefreshList()

        AddHandler DispatcherTimer.Tick, AddressOf DispatcherTimer_Tick
        ' Polls the clipboard about every two-thirds of a second.
        DispatcherTimer.Interval = TimeSpan.FromMilliseconds(666)
        DispatcherTimer.Start()

        ' False is passed because statuses were already set when the copies were made.
        RefreshButtons(False)
        cmdCancel.Focus()
    End Sub

    ''' <summary>
    ''' Stops polling and detaches the handler so the timer no longer touches this closed window.
    ''' </summary>
    Private Sub winStudents_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        DispatcherTimer.Stop()
        RemoveHandler DispatcherTimer.Tick, AddressOf DispatcherTimer_Tick
    End Sub

    Private Sub cmdAddStudent_Click(sender As Object, e As RoutedEventArgs) Handles cmdAddStudent.Click
        ' The new entry has empty names and so becomes Incorrect, which keeps OK disabled until it
        ' is filled in.
        NewList.Add(New StudentData(0, "", "", 0, False, False))

        RefreshButtons(True)
        RefreshList()
    End Sub

    Private Sub cmdCopyStudents_Click(sender As Object, e As RoutedEventArgs) Handles cmdCopyStudents.Click
        Dim i As Integer, TextToCopy As String = ""

        ' Matches grid items to NewList by index and writes the same line layout as SaveStudents,
        ' but without stripping characters or clamping compensation.
        For i = 0 To dgvStudents.Items.Count - 1
            If dgvStudents.SelectedItems.Contains(dgvStudents.Items(i)) Then
                If NewList(i).Withdrawn Then TextToCopy += """X"""

                TextToCopy += ";""" + NewList(i).FamilyName + """;""" + NewList(i).GivenName + """;""" + NewList(i).Compensation.ToString + "%"";"

                If NewList(i).UseAlternativeFont Then TextToCopy += """X"""

                TextToCopy += vbNewLine
            End If
        Next

        ' A failure to set the clipboard is ignored.
        Try
            Clipboard.SetText(TextToCopy)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes the file first, then replaces the contents of Test.Students with fresh copies whose
    ''' status is 0.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        SaveStudents()

        Test.Students.Clear()

        For Each s As StudentData In NewList
            Test.Students.Add(New StudentData(s.Compensation, s.FamilyName, s.GivenName, 0, s.UseAlternativeFont, s.Withdrawn))
        Next

        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub cmdPasteStudents_Click(sender As Object, e As RoutedEventArgs) Handles cmdPasteStudents.Click
        Dim l As List(Of StudentData) = ListFromClipboard()

        ' Rechecks the 999 cap because the clipboard may have changed since the last tick; beeps
        ' if nothing can be pasted.
        If Not IsNothing(l) AndAlso l.Count > 0 AndAlso l.Count + NewList.Count <= 999 Then
            For Each s As StudentData In l
                NewList.Add(New StudentData(s.Compensation, s.FamilyName, s.GivenName, 0, s.UseAlternativeFont, s.Withdrawn))
            Next

            RefreshButtons(True)
            RefreshList()
        Else
            Beep()
        End If
    End Sub

    Private Sub cmdRemoveStudent_Click(sender As Object, e As RoutedEventArgs) Handles cmdRemoveStudent.Click
        ' Walks backwards so that removing an entry does not shift the indexes still to be
        ' checked.
        For i As Integer = dgvStudents.Items.Count - 1 To 0 Step -1
            If dgvStudents.SelectedItems.Contains(dgvStudents.Items(i)) Then
                NewList.RemoveAt(i)
            End If
        Next

        RefreshButtons(True)
        RefreshList()
    End Sub

    Private Sub cmdSwapNames_Click(sender As Object, e As RoutedEventArgs) Handles cmdSwapNames.Click
        Dim i As Integer, TempName As String

        ' Swaps the names in place for each selected row, matching grid index to NewList index;
        ' the list is not re-sorted here.
        For i = 0 To dgvStudents.Items.Count - 1
            If dgvStudents.SelectedItems.Contains(dgvStudents.Items(i)) Then
                TempName = NewList(i).GivenName
                NewList(i).GivenName = NewList(i).FamilyName
                NewList(i).FamilyName = TempName
            End If
        Next

        RefreshButtons(False)
    End Sub

    ''' <summary>
    ''' Strips separator characters from both names of the edited row, then re-evaluates every
    ''' status, since an edit can create or resolve a duplicate.
    ''' </summary>
    Private Sub dgvStudents_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgvStudents.CellEditEnding
        Dim CurrentRow As Integer = e.Row.GetIndex

        NewList(CurrentRow).FamilyName = Trim(NewList(CurrentRow).FamilyName.Replace("""", "").Replace(",", "").Replace(";", ""))
        NewList(CurrentRow).GivenName = Trim(NewList(CurrentRow).GivenName.Replace("""", "").Replace(",", "").Replace(";", ""))

        RefreshButtons(True)
    End Sub

    ''' <summary>
    ''' Check box changes can alter the Withdrawn or Different status, so statuses are recomputed.
    ''' </summary>
    Private Sub dgvStudents_CheckedChanged(sender As Object, e As RoutedEventArgs)
        RefreshButtons(True)
    End Sub

    Private Sub dgvStudents_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgvStudents.SelectionChanged
        RefreshButtons(False)
    End Sub
End Class
