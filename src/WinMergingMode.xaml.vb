Imports System.Windows
Imports System.Windows.Controls

Public Class winMergingMode

    Private Sub Translate()
        Title = D("Multiple marks merger [$$$]...").Replace(" [$$$]...", "") & " - RALMEVAN by ZaldeRia"
        lblMergingMode.Content = D("If a student has more than one mark in a test, merge them using:")
        cboMergingMode.Items.Add(D("the minimum mark"))
        cboMergingMode.Items.Add(D("the average of the marks"))
        cboMergingMode.Items.Add(D("the maximum mark"))
        lblOK.Content = D("_OK")
        lblCancel.Content = D("_Cancel")
    End Sub

    Private Sub MergingMode_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Translate()
        ' Stored values outside the range are clamped; for example, 5 selects index 2.
        cboMergingMode.SelectedIndex = Math.Max(0, Math.Min(Options.MergingMode + 1, 2))
        cmdCancel.Focus()
    End Sub

    Private Sub OK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        Options.MergingMode = cboMergingMode.SelectedIndex - 1
        DialogResult = True
        Close()
    End Sub

    Private Sub MergingMode_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboMergingMode.SelectionChanged
        ' OK is enabled only when the selection differs from the stored mode.
        cmdOK.IsEnabled = Options.MergingMode <> cboMergingMode.SelectedIndex - 1
    End Sub

End Class
