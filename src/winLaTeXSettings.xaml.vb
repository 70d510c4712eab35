' A WPF dialog for editing the LaTeX compiler settings held in Options. On load, each Options
' value is copied into its control. Every edit reruns a check that enables OK only when something
' differs from Options and the compiler path and extension are well formed. Leaving a text box
' trims it and adds a missing .exe suffix or leading dot. OK writes the trimmed values back to
' Options and closes the window.
Imports Microsoft.Win32
Imports System.Windows

Partial Public Class winLaTeXSettings
    Private Sub Translate()
        Me.Title = D("LaTeX settings", -1) & " - RALMEVAN by Jane Example"
        lblCompiler.Content = D("LaTeX compiler executable:", -1)
        lblBrowse.Content = D("Browse...", -1)
        lblArguments.Content = D("Arguments for the compiler:", -1)
        lblCompilationCycles.Content = D("Compilation cycles:", -1)
        lblExtension.Content = D("Extension of LaTeX source files:", -1)
        chkSaveSource.Content = D("Save source files", -1)
        chkShowCompilation.Content = D("Show LaTeX compiler's output", -1)
        lblOK.Content = D("_OK", -1)
        lblCancel.Content = D("_Cancel", -1)
    End Sub

    Private Sub LaTeXSettings_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded
        Translate()
        txtCompiler.Text = Options.LaTeXCompiler
        txtArguments.Text = Options.LaTeXArguments
        ' The combo box index is zero-based while cycles count from one, so a stored value of 3
        ' selects index 2; OK_Click adds the 1 back.
        cboCompilationCycles.SelectedIndex = Options.LaTeXCompilationCycles - 1

        chkSaveSource.IsChecked = Options.LaTeXSaveSource
        chkShowCompilation.IsChecked = Options.LaTeXShowCompilation
        txtExtension.Text = Options.LaTeXExtension

        cmdCancel.Focus()

    End Sub

    Private Sub Browse_Click(sender As Object, e As RoutedEventArgs) Handles cmdBrowse.Click
        Dim f As New OpenFileDialog With {
            .CheckFileExists = True,
            .DereferenceLinks = True,
            .FileName = Options.LaTeXCompiler,
            .Filter = D("Executable files (*.exe)|*.exe|All files (*.*)|*.*", -1),
            .Multiselect = False,
            .Title = D("LaTeX compiler executable:", -1),
            .ValidateNames = True}

        If f.ShowDialog Then
            Dim s As String = f.FileName
            ' The chosen file is used only if it still exists; otherwise the box keeps its current
            ' text.
            If Not String.IsNullOrEmpty(s) AndAlso
                IO.File.Exists(s) Then
                txtCompiler.Text = s
            End If
        End If
    End Sub

    Private Sub OK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        ' Values are trimmed the same way Settings_Changed compares them, so what is saved matches
        ' what enabled the button.
        Options.LaTeXCompiler = Trim(txtCompiler.Text)
        Options.LaTeXArguments = Trim(txtArguments.Text)
        Options.LaTeXCompilationCycles = cboCompilationCycles.SelectedIndex + 1

        Options.LaTeXSaveSource = chkSaveSource.IsChecked.Value
        Options.LaTeXShowCompilation = chkShowCompilation.IsChecked.Value
        Options.LaTeXExtension = Trim(txtExtension.Text)

        Me.Close()
    End Sub

    Private Sub Settings_Changed(sender As Object, e As Object) Handles txtArguments.TextChanged, txtCompiler.TextChanged,
        chkSaveSource.Unchecked, chkSaveSource.Checked, chkShowCompilation.Unchecked,
        chkShowCompilation.Checked, cboCompilationCycles.SelectionChanged, txtExtension.TextChanged
        ' OK needs at least one field to differ from Options, a compiler path ending in .exe with
        ' something before it, and an extension made of a dot plus at least one character, with
        ' exactly one dot in total. For example, ".tex" passes, "." fails on length and ".a.b"
        ' fails because it has two dots.
        cmdOK.IsEnabled = (Not Trim(txtCompiler.Text) = Options.LaTeXCompiler Or
                          Not Trim(txtArguments.Text) = Options.LaTeXArguments Or
                          Not cboCompilationCycles.SelectedIndex = Options.LaTeXCompilationCycles - 1 Or
                          Not Trim(txtExtension.Text) = Options.LaTeXExtension Or
                          Not chkSaveSource.IsChecked.Value = Options.LaTeXSaveSource Or
                          Not chkShowCompilation.IsChecked.Value = Options.LaTeXShowCompilation) And
                          Trim(txtCompiler.Text).ToLowerInvariant.EndsWith(".exe") And
                          Len(Trim(txtCompiler.Text)) > 4 And
                          Trim(txtExtension.Text).StartsWith(".") And
                          Len(Trim(txtExtension.Text)) > 1 And
                          Len(txtExtension.Text) - Len(txtExtension.Text.Replace(".", "")) = 1
    End Sub

    Private Sub TextBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtArguments.LostFocus, txtCompiler.LostFocus, txtExtension.LostFocus

        If sender.Equals(txtArguments) Then
            txtArguments.Text = Trim(txtArguments.Text)
        End If

        If sender.Equals(txtCompiler) Then
            txtCompiler.Text = Trim(txtCompiler.Text)
            ' "pdflatex" becomes "pdflatex.exe", while a name already ending in the suffix in any
            ' case, such as "X.EXE", is left alone.
            If Not txtCompiler.Text.ToLowerInvariant.EndsWith(".exe") Then
                txtCompiler.Text &= ".exe"

            End If
        End If

        If sender.Equals(txtExtension) Then
            txtExtension.Text = Trim(txtExtension.Text)
            ' Typing "tex" becomes ".tex", which then passes the extension rule. Setting Text
            ' raises TextChanged, so the OK check reruns.
            If Not txtExtension.Text.StartsWith(".") Then
                txtExtension.Text = "." & txtExtension.Text

            End If
        End If
    End Sub
End Class
