' Dialog that runs a question search either in the archive or in the test contents, depending on
' the shared flag SearchQInDB. On load it translates its labels and binds to the matching options
' object, SearchQDBOpt or SearchQInQOpt. The Search and Count all buttons find the open MainWindow
' and call SearchQDB or SearchQTest, passing True to count and False to search. Editing the text
' or the options resets the Search label, and option changes also clear DB_SearchQ when searching
' the archive.
Imports System.Windows
Imports System.Windows.Controls

Public Class winSearchQ

    ' ------------------------------------------------------------------------------------------------------------------------------
    ' CARATTERISTICHE TECNICHE DELLA FINESTRA:
    ' ------------------------------------------------------------------------------------------------------------------------------
    '
    '   - serve da interfaccia a MainWindow.SearchQDB, MainWindow.SearchQTest;
    '   - le opzioni di ricerca sono memorizzate nella classe SearchQOpt
    '     (le istanze SearchQDBOpt e SearchQInQOpt indicano gli estremi della ricerca).
    '
    ' ------------------------------------------------------------------------------------------------------------------------------


    Private Sub Translate()
        ' The title depends on the window's Name, not on SearchQInDB, so the two can disagree.
        If Name = "winSearchQDB" Then Title = D("Search question in archive") & " - RALMEVAN by Paolo Verdani" _
        Else Title = D("Search question in test contents") & " - RALMEVAN by Paolo Verdani"
        lblSearchedText.Content = D("_Search").Replace("_", "") & ":"
        chkMatchCase.Content = D("Match case")
        chkBackward.Content = D("Backward")
        chkSubTree.Content = D("In subtree")
        lblSearchIn.Content = D("Where to search:")
        lblSearch.Content = D("_Search")
        lblCountAll.Content = D("Count _all")
        lblCancel.Content = D("_Close")
        ' Clearing first keeps exactly these five entries, whose order fixes the indices, with
        ' Everywhere at index 4.
        cboSearchIn.Items.Clear()
        cboSearchIn.Items.Add(D("Question:").Replace(":", ""))
        cboSearchIn.Items.Add(D("Right answer"))
        cboSearchIn.Items.Add(D("Wrong answers"))
        cboSearchIn.Items.Add(D("Any answer"))
        cboSearchIn.Items.Add(D("Everywhere")) ' consente di aggiungere nuovi elementi qui senza ripeterli in XAML
    End Sub

    Private Sub SearchQ_Loaded(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Loaded
        Translate()
        If SearchQInDB = True Then DataContext = SearchQDBOpt Else DataContext = SearchQInQOpt
        ' With five entries this selects index 4, Everywhere; the change also raises
        ' SelectionChanged and so runs Options_Changed.
        cboSearchIn.SelectedIndex = cboSearchIn.Items.Count - 1
        txtSearch.Focus()
    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub Options_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkMatchCase.Checked, chkMatchCase.Unchecked, cboSearchIn.SelectionChanged, chkSubTree.Checked, chkSubTree.Unchecked
        ' opzioni di ricerca modificate:
        lblSearch.Content = D("_Search").Replace("_", "") ' esce da eventuali stati particolari
        If SearchQInDB = True Then DB_SearchQ.Clear()
    End Sub

    Private Sub CountAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdCountAll.Click
        If cmdCountAll.IsEnabled = False Then Exit Sub
        Dim RALMEVAN1 As MainWindow = Application.Current.Windows.OfType(Of MainWindow).FirstOrDefault
        Dim result As Integer
        ' A negative count restores the plain label; a count of 3 shows the translated text with
        ' ### replaced by 3.
        If SearchQInDB = True Then result = RALMEVAN1.SearchQDB(True) Else result = RALMEVAN1.SearchQTest(True)
        If result < 0 Then lblSearch.Content = D("_Search").Replace("_", "") _
        Else lblSearch.Content = D("Search (items found: ###)").Replace("###", Format(result, ""))
    End Sub

    Private Sub Search_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdSearch.Click
        If cmdSearch.IsEnabled = False Then Exit Sub
        Dim RALMEVAN1 As MainWindow = Application.Current.Windows.OfType(Of MainWindow).FirstOrDefault
        If SearchQInDB = True Then RALMEVAN1.SearchQDB(False) Else RALMEVAN1.SearchQTest(False)
    End Sub

    Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles txtSearch.TextChanged
        ' Both buttons stay disabled while the text is empty, which the IsEnabled checks in the
        ' click handlers rely on.
        cmdCountAll.IsEnabled = Not String.IsNullOrEmpty(txtSearch.Text)
        cmdSearch.IsEnabled = Not String.IsNullOrEmpty(txtSearch.Text)
        lblSearch.Content = D("_Search").Replace("_", "")
    End Sub

End Class
