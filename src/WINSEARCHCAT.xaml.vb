' Lets the user pick a category and search for it, or count its matches. On load it translates the
' captions with D, sets SearchCatOpt as the DataContext, and fills the combo box with the sorted,
' distinct categories of all ESCVbase entries. Search and count are done by the first open
' MainWindow. The count is stored in MainWindow.DB_ItemsThatMatch and shown in the search label,
' which resets whenever an option or the selection changes.
Option Strict On
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class winSearchCat
    ''' <summary>
    ''' Filled once on load, skipping duplicates, so each category appears once.
    ''' </summary>
    Private Categories As New List(Of String)


    Private Sub Translate()
        Title = D("Search category", -1) & " - RALMEVAN by John Smith"
        lblSearchedText.Content = D("_Search", -1).Replace("_", "") & ":"
        chkMatchCase.Content = D("Match case", -1)
        chkWholeText.Content = D("Whole text", -1)
        chkBackward.Content = D("Backward", -1)
        chkSubTree.Content = D("In subtree", -1)
        lblSearch.Content = D("_Search", -1)
        lblCountAll.Content = D("Count _all", -1)
        lblCancel.Content = D("_Close", -1)
    End Sub

    Private Sub Search_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded
        Translate()
        DataContext = SearchCatOpt

        For Each kvp In ESCVbase
            For Each cat In kvp.Value.Category
                If Not Categories.Contains(cat) Then Categories.Add(cat)
            Next
        Next
        Categories.Sort()
        cboSearch.ItemsSource = Categories
        cboSearch.Focus()
    End Sub


    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Close()
    End Sub


    Private Sub CheckBoxes_CheckedChanged(sender As Object, e As RoutedEventArgs) Handles chkSubTree.Checked, chkSubTree.Unchecked, chkWholeText.Checked, chkWholeText.Unchecked, chkMatchCase.Checked, chkMatchCase.Unchecked
        ' Any option change clears a shown count, since the count no longer matches the new
        ' options.
        lblSearch.Content = D("_Search", -1).Replace("_", "")
    End Sub

    Private Sub CountAll_Click(sender As Object, e As RoutedEventArgs) Handles cmdCountAll.Click
        MainWindow.DB_ItemsThatMatch = Application.Current.Windows.OfType(Of MainWindow).FirstOrDefault.SearchTheTreeView()
        If IsNothing(MainWindow.DB_ItemsThatMatch) Then
            lblSearch.Content = D("_Search", -1).Replace("_", "")
        ElseIf MainWindow.DB_ItemsThatMatch.Contains(Nothing) Then
            ' A Nothing entry is not counted as a found item: for example, five entries with one
            ' Nothing show 4.
            lblSearch.Content = D("Search (items found: ###)", -1).Replace("###", Format(MainWindow.DB_ItemsThatMatch.Count - 1))
        Else
            lblSearch.Content = D("Search (items found: ###)", -1).Replace("###", Format(MainWindow.DB_ItemsThatMatch.Count))
        End If
    End Sub

    Private Sub Search_Click(sender As Object, e As RoutedEventArgs) Handles cmdSearch.Click
        ' Because of this guard, the click does nothing while no category is chosen.
        If cmdSearch.IsEnabled Then Application.Current.Windows.OfType(Of MainWindow).FirstOrDefault.SearchCat()
    End Sub
    Private Sub Search_TextChanged(sender As Object, e As Object) Handles cboSearch.SelectionChanged
        ' Both buttons are enabled only while the combo text is non-empty.
        cmdCountAll.IsEnabled = Not String.IsNullOrEmpty(cboSearch.Text)
        cmdSearch.IsEnabled = Not String.IsNullOrEmpty(cboSearch.Text)
        lblSearch.Content = D("_Search", -1).Replace("_", "")
    End Sub



End Class
