' A dialog for choosing where a loaded marks column goes: a term from 1 to 9, a number from 01 to
' 99 and a title. The caller passes the existing columns through lblWarning.Tag and the rows to
' show through the window's Tag. The Loaded handler must read both before anything reads the
' fields. OK stores "term.number title" in ResultString and sets DialogResult to True.
Imports System.Windows

Public Class winLoadAveragesColumn
    Public Shared ReadOnly ResultStringProperty As _
    DependencyProperty = DependencyProperty.Register( _
    "ResultString", GetType(String), GetType(winLoadAveragesColumn), _
    New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.None))
    ''' <summary>
    ''' Rows from the window's Tag, bound unchanged to the grid.
    ''' </summary>
    Private DataList As Dictionary(Of Integer, AveragesColumn)
    ''' <summary>
    ''' Keys look like "1.05" (term, dot, two-digit number), and each value is that column's title.
    ''' </summary>
    Private ExistingColumns As Dictionary(Of String, String)
    '
    'Properties
    '
    Public Property ResultString() As String
        Get
            Return CType(GetValue(ResultStringProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(ResultStringProperty, value)
        End Set
    End Property
    '
    'Methods
    '
    Private Sub RefreshSubtermList()
        ' The selection is saved here and restored at the end, so rewriting all 99 item texts
        ' leaves the same number chosen.
        Dim BM As Integer
        BM = cboSubterm.SelectedIndex
        For I As Integer = 1 To 99
            ' For example, term index 0 and I = 5 give the key "1.05", and the item becomes "05 "
            ' plus its title.
            If ExistingColumns.ContainsKey(Format(cboTerm.SelectedIndex + 1, "") _
                + "." + Format(I, "00")) Then
                cboSubterm.Items(I - 1) = Trim(Format(I, "00") _
                    + " " + ExistingColumns(Format(cboTerm.SelectedIndex + 1, "") _
                    + "." + Format(I, "00")))
            Else
                cboSubterm.Items(I - 1) = Format(I, "00")
            End If
        Next
        cboSubterm.SelectedIndex = BM
    End Sub
    Private Sub RefreshSubtermListItem(Subterm As Integer, TestTitle As String)
        ' Numbers outside 1 to 99 have no item, so they are ignored.
        If Subterm >= 1 And Subterm <= 99 Then
            TestTitle = ShortenString(Trim(Format(Subterm, "00") + " " + TestTitle), 66)
            cboSubterm.Items(Subterm - 1) = TestTitle
        End If
    End Sub
    Private Sub Translate()
        Title = D("Load marks column from CSV file...", -1).Replace("...", "") + " - RALMEVAN by Jane Example"
        lblTerm.Content = D("Term:", -1)
        lblSubterm.Content = D("Number:", -1)
        lblTitle.Content = D("Title:", -1)
        clmID.Header = D("ID:", -1).Replace(":", "")
        clmFamilyName.Header = D("Family name", -1)
        clmGivenName.Header = D("Given name", -1)
        clmMark.Header = D("Mark", -1)
        lblOK.Content = D("_OK", -1)
        lblCancel.Content = D("_Cancel", -1)
        ' Rebuilds the warning and title for the current selection. It reads ExistingColumns, so
        ' the field must already be set.
        cbo_SelectionChanged(Me, Nothing)
    End Sub
    '
    'Events
    '
    Private Sub LoadAveragesColumn_Loaded(sender As Object, e As RoutedEventArgs) _
            Handles Me.Loaded
        ' This must run before Translate, which reaches cbo_SelectionChanged and uses this
        ' dictionary.
        ExistingColumns = lblWarning.Tag
        Translate()
        For K As Integer = 1 To 9
            cboTerm.Items.Add(Format(K, ""))
        Next K
        For K As Integer = 1 To 99
            cboSubterm.Items.Add(Format(K, "00"))
        Next K
        ' The 99 placeholder items must exist first, because RefreshSubtermList overwrites them by
        ' index.
        RefreshSubtermList()
        DataList = Tag
        dgvDataLoaded.ItemsSource = DataList
        cmdCancel.Focus()
    End Sub
    Private Sub cbo_SelectionChanged(sender As Object, _
                e As Controls.SelectionChangedEventArgs) _
                Handles cboTerm.SelectionChanged, cboSubterm.SelectionChanged

        ' AndAlso lets ContainsKey run only when both lists have a selection, so no key is built
        ' from an index of -1.
        If (cboTerm.SelectedIndex >= 0 And cboSubterm.SelectedIndex >= 0) _
                    AndAlso ExistingColumns.ContainsKey( _
                    Format(cboTerm.SelectedIndex + 1, "") + "." _
                    + Format(cboSubterm.SelectedIndex + 1, "00")) Then
            lblWarning.Content = _
                D("Warning: column ""$$$"" already exists: its marks will be" + vbNewLine _
                + "overwritten. To restore current marks reload a CSV file" + vbNewLine _
                + "or save a new assessment of the test, if available.", -1).Replace( _
                "$$$", Format(cboTerm.SelectedIndex + 1, "") + "." _
                        + Format(cboSubterm.SelectedIndex + 1, "00"))
        Else
            lblWarning.Content = ""
        End If
        If cboSubterm.SelectedIndex >= 0 Then
            ' Mid from position 4 drops the "NN " prefix, so "05 Quiz" gives "Quiz".
            txtTitle.Text = Trim(Mid(cboSubterm.Items(cboSubterm.SelectedIndex).ToString, 4))
        Else
            txtTitle.Text = ""
        End If
        cmdOK.IsEnabled = cboTerm.SelectedIndex >= 0 And cboSubterm.SelectedIndex >= 0
    End Sub
    Private Sub cboTerm_SelectionChanged(sender As Object, _
                e As Controls.SelectionChangedEventArgs) _
                Handles cboTerm.SelectionChanged
        RefreshSubtermList()
    End Sub
    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        ' For example, term index 1, number index 4 and title "Quiz" give "2.05 Quiz". Trim
        ' removes the trailing space when the title is empty.
        ResultString = Trim(Format(cboTerm.SelectedIndex + 1, "") + "." _
                    + Format(cboSubterm.SelectedIndex + 1, "00") + " " + txtTitle.Text)
        DialogResult = True
        Close()
    End Sub
    Private Sub txtTitle_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtTitle.LostFocus
        Dim Subterm As Integer = cboSubterm.SelectedIndex + 1
        If Subterm >= 1 And Subterm <= 99 Then
            ' The item is rewritten only when the typed title differs from what it shows. The
            ' number is then selected again.
            If cboSubterm.Items(Subterm - 1).ToString <> Format(Subterm, "00") _
                + " " + txtTitle.Text Then
                RefreshSubtermListItem(Subterm, txtTitle.Text)
                cboSubterm.SelectedIndex = Subterm - 1
            End If
        End If
    End Sub
End Class
