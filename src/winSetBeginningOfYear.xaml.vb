' Dialog that picks the month and day the school year begins, kept in Options.BeginningOfYear as a
' Point with the 1-based month in X and day in Y. Loading lists the month names and preselects the
' stored date; each month change rebuilds the day list; OK saves and closes.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class winSetBeginningOfYear
    Sub New()

        InitializeComponent()

    End Sub

    Private Sub Translate()

        Me.Title = D("Set beginning of school/academic year", -1) & " - RALMEVAN by Welvetia Welnoria"
        lblMonth.Content = D("Month:", -1)
        lblDay.Content = D("Day:", -1)
        lblOK.Content = D("_OK", -1)
        lblCancel.Content = D("_Close", -1)

    End Sub

    Private Sub BeginningOfYear_Loaded(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Loaded

        Call Translate()

        'set month list
        cboMonth.Items.Clear()
        ' Selecting the month fires Month_SelectionChanged, which fills cboDay, so the day check
        ' that follows sees that month's day count.
        For M As Integer = 1 To 12
            cboMonth.Items.Add(Format(New DateTime(1970, M, 11), "MMMM"))
        Next
        'set month
        If Options.BeginningOfYear.X > 0 And Options.BeginningOfYear.X <= cboMonth.Items.Count Then cboMonth.SelectedIndex = Options.BeginningOfYear.X - 1

        'set day
        If Options.BeginningOfYear.Y > 0 And Options.BeginningOfYear.Y <= cboDay.Items.Count Then cboDay.SelectedIndex = Options.BeginningOfYear.Y - 1

        cmdCancel.Focus()

    End Sub

    Private Sub Date_Changed(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cboMonth.SelectionChanged, cboDay.SelectionChanged

        ' OK is enabled only when both lists have a selection and the choice differs from the
        ' stored date.
        cmdOK.IsEnabled = ((Not Options.BeginningOfYear.X = cboMonth.SelectedIndex + 1) Or
                (Not Options.BeginningOfYear.Y = cboDay.SelectedIndex + 1)) And
                cboMonth.SelectedIndex >= 0 And
                cboDay.SelectedIndex >= 0

    End Sub

    Private Sub Month_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboMonth.SelectionChanged

        'save current day index
        Dim currDayIdx As Integer = cboDay.SelectedIndex
        'change max days
        cboDay.Items.Clear()
        ' Dates are built in 1970, not a leap year, so February gives 28 days: day 29 throws,
        ' ending the loop.
        For D As Integer = 1 To 31
            Try
                ' With no month selected, month 0 throws at day 1, leaving the list empty.
                cboDay.Items.Add(Format(New DateTime(1970, cboMonth.SelectedIndex + 1, D).Day, "00"))
            Catch ex As Exception
                Exit For
            End Try
        Next
        'restore last day
        If currDayIdx >= 0 And currDayIdx <= cboDay.Items.Count - 1 Then cboDay.SelectedIndex = currDayIdx

    End Sub

    Private Sub OK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdOK.Click

        'save date
        Options.BeginningOfYear = New System.Drawing.Point(cboMonth.SelectedIndex + 1, cboDay.SelectedIndex + 1)
        'close form
        Me.DialogResult = True
        Me.Close()

    End Sub

End Class
