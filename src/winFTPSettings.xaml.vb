' Edits the FTP user name, password and remote path, and can verify them with a round trip of a
' small file. On load the fields are filled from Options. One change handler keeps the hidden and
' visible password boxes equal, decides whether the current fields still match the last verified
' values, and enables OK only when something differs from Options. Verify_Click writes a local
' trial file, uploads it, downloads it, compares it and deletes it, then records the verified
' values. Verifying_Click restores the input fields, and OK_Click writes everything back to
' Options.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input


Partial Public Class winFTPSettings
    Inherits Window

    ''' <summary>
    ''' Re-entrancy flag, so the handler's own copy between the two password boxes does not trigger
    ''' another round of copying.
    ''' </summary>
    Private UpdatingPassword As Boolean = False
    Private Verified As Boolean = Options.FTPVerified
    ''' <summary>
    ''' User name, password and path (indexes 0, 1, 2) that last passed verification, seeded from
    ''' Options and compared on every edit.
    ''' </summary>
    Private VerifiedStrings As String() = New String() {Options.FTPUsername, Options.FTPPassword, Options.FTPESCVPath}
    ''' <summary>
    ''' Tells whether VerifiedStrings really passed verification, while Verified tracks whether the
    ''' current fields still match them.
    ''' </summary>
    Private StringsVerified As Boolean = Options.FTPVerified


    ''' <summary>
    ''' Turns backslashes into slashes and ensures a trailing slash, for example "dir\sub" becomes
    ''' "dir/sub/", "a/" stays "a/" and an empty string becomes "/".
    ''' </summary>
    Private Function FormatPath(ByVal RawPath As String) As String

        Dim Result As String = RawPath.Replace("\", "/")
        If Result.EndsWith("/") = False Then Result += "/"

        Return Result

    End Function


    Private Sub Translate()
        Me.Title = D("FTP settings") + " - RALMEVAN by Sam Sample"
        lblUsername.Content = D("Username:")
        lblPassword.Content = D("Password:")
        chkPassword.Content = D("Show")
        lblPath.Content = D("Remote (existing) destination path:")
        lblVerifyFTP.Content = D("_Verify connection")
        lblOK.Content = D("_OK")
        lblCancel.Content = D("_Cancel")
    End Sub


    ''' <summary>
    ''' Filling the fields raises the change handler, which sets Verified and the states of the
    ''' Verify and OK buttons from these values.
    ''' </summary>
    Private Sub FTPSettings_Loaded(sender As Object, e As EventArgs) Handles MyBase.Loaded

        Translate()

        txtUsername.Text = Options.FTPUsername
        txtPasswordHide.Password = Options.FTPPassword
        txtPath.Text = Options.FTPESCVPath

        cmdCancel.Focus()

    End Sub


    ''' <summary>
    ''' Only the stored path is normalised, and the Verified state computed for the current fields
    ''' is saved with it.
    ''' </summary>
    Private Sub OK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdOK.Click

        Options.FTPUsername = txtUsername.Text
        Options.FTPPassword = txtPasswordHide.Password
        Options.FTPESCVPath = FormatPath(txtPath.Text)
        Options.FTPVerified = Verified

        Me.Close()

    End Sub


    ''' <summary>
    ''' Shared by all four input events, so e is typed As Object to accept both TextChanged and
    ''' PasswordChanged arguments.
    ''' </summary>
    Private Sub FTPSettings_TextChanged(sender As Object, e As Object) Handles _
        txtUsername.TextChanged,
        txtPasswordHide.PasswordChanged,
        txtPasswordShow.TextChanged,
        txtPath.TextChanged

        If UpdatingPassword = True Then Exit Sub

        ' Copies from the box the checkbox makes visible into the other, so txtPasswordHide always
        ' holds the password used below.
        If chkPassword.IsChecked Then
            UpdatingPassword = True
            txtPasswordHide.Password = txtPasswordShow.Text
            UpdatingPassword = False
        Else
            UpdatingPassword = True
            txtPasswordShow.Text = txtPasswordHide.Password
            UpdatingPassword = False
        End If

        ' Stays verified only if those values passed verification and all three fields still match the
        ' verified values.
        Verified = (StringsVerified And txtUsername.Text = VerifiedStrings(0) And txtPasswordHide.Password = VerifiedStrings(1) And txtPath.Text = VerifiedStrings(2))
        cmdVerifyFTP.IsEnabled = Not Verified
        ' OK stays disabled until a field or the verified state differs from Options, so retyping
        ' the saved values leaves it off.
        cmdOK.IsEnabled = (txtUsername.Text <> Options.FTPUsername) Or (txtPasswordHide.Password <> Options.FTPPassword) Or (txtPath.Text <> Options.FTPESCVPath) Or (Verified <> Options.FTPVerified)

    End Sub


    Private Sub Password_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles chkPassword.Checked, chkPassword.Unchecked

        If chkPassword.IsChecked Then
            txtPasswordShow.Visibility = Visibility.Visible
            txtPasswordHide.Visibility = Visibility.Collapsed
        Else
            txtPasswordHide.Visibility = Visibility.Visible
            txtPasswordShow.Visibility = Visibility.Collapsed
        End If

    End Sub


    Private Sub Verify_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdVerifyFTP.Click

        ' Hides the inputs and shows cmdVerifying, disabled, as a progress panel whose label grows
        ' with each step.
        Me.Cursor = Cursors.Wait

        cmdVerifyFTP.IsEnabled = False
        lblUsername.Visibility = Visibility.Collapsed
        txtUsername.Visibility = Visibility.Collapsed
        lblPassword.Visibility = Visibility.Collapsed
        chkPassword.Visibility = Visibility.Collapsed
        txtPasswordHide.Visibility = Visibility.Collapsed
        txtPasswordShow.Visibility = Visibility.Collapsed
        lblPath.Visibility = Visibility.Collapsed
        txtPath.Visibility = Visibility.Collapsed
        cmdVerifying.IsEnabled = False
        cmdVerifying.Visibility = Visibility.Visible
        lblVerifying.Content = D("Verifying FTP connection." + vbNewLine +
                                 "Creating trial file...")

        Try

            ' Starts True and each step ANDs in its own result, so one failure leaves it False
            ' while the later steps still run and report.
            Verified = True
            ' The check logs in with the typed user name and password, as it uses the typed path.
            Dim Login As New System.Net.NetworkCredential(txtUsername.Text, txtPasswordHide.Password)

            ' The marker text written here is what the download is later compared against.
            Dim Info As IO.StreamWriter = IO.File.CreateText(IO.Path.GetTempPath & "RALMEVAN-FTPtrial.txt")
            Info.Write("RALMEVAN by Sam Sample")
            Info.Flush()
            Info.Close()

            lblVerifying.Content += " [OK]" + vbNewLine +
                                    D("Sending trial file...")
            ' Any status other than "OK" is shown in brackets as returned and fails verification.
            Dim PutStatus As String = FTPput(IO.Path.GetTempPath & "RALMEVAN-FTPtrial.txt", FormatPath(txtPath.Text) & "RALMEVAN-FTPtrial.txt", True, Login)
            Verified = Verified And (PutStatus = "OK")

            lblVerifying.Content += " [" + PutStatus + "]" + vbNewLine +
                                    D("Retrieving trial file...")
            ' Element 0 is checked as the status and element 1 as the retrieved file text.
            Dim Response As String() = FTPget(FormatPath(txtPath.Text) & "RALMEVAN-FTPtrial.txt", True, Login)
            Verified = Verified And (Response(0) = "OK") And (Response(1) = "RALMEVAN by Sam Sample")
            ' On a successful download with different contents, the status is replaced by an
            ' explanation naming the normalised path.
            If Response(0) = "OK" And Response(1) <> "RALMEVAN by Sam Sample" Then Response(0) = D("The trial file was sent to ""$$$"" and later" + vbNewLine +
                                                                                                    "    it was retrieved, obtaining a different file.").Replace("$$$", FormatPath(txtPath.Text))

            lblVerifying.Content += " [" + Response(0) + "]" + vbNewLine +
                                    D("Deleting trial file...")
            ' Deletion still runs after an earlier failure, and its status reuses PutStatus.
            PutStatus = FTPdel(FormatPath(txtPath.Text) & "RALMEVAN-FTPtrial.txt", Login)
            Verified = Verified And (PutStatus = "OK")

            lblVerifying.Content += " [" + PutStatus + "]" + vbCrLf + vbCrLf + D("Click to close...")

        Catch ex As Exception
            Verified = False
            lblVerifying.Content += vbNewLine + D("Error: ") + ex.Message + vbCrLf + vbCrLf + D("Click to close...")
        End Try

        ' The values are recorded only on success, so later edits that return to them restore
        ' Verified without verifying again.
        If Verified Then
            cmdOK.IsEnabled = True
            VerifiedStrings(0) = txtUsername.Text
            VerifiedStrings(1) = txtPasswordHide.Password
            VerifiedStrings(2) = txtPath.Text
            StringsVerified = True
        End If

        ' Enabling the panel lets a click on it dismiss the report through Verifying_Click.
        cmdVerifying.IsEnabled = True
        cmdVerifyFTP.IsEnabled = Not Verified

        Me.Cursor = Cursors.Arrow

    End Sub


    ''' <summary>
    ''' Shows only the password box that matches the checkbox, leaving the other collapsed.
    ''' </summary>
    Private Sub Verifying_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdVerifying.Click

        cmdVerifying.Visibility = Visibility.Collapsed
        lblUsername.Visibility = Visibility.Visible
        txtUsername.Visibility = Visibility.Visible
        lblPassword.Visibility = Visibility.Visible
        chkPassword.Visibility = Visibility.Visible
        If chkPassword.IsChecked Then
            txtPasswordShow.Visibility = Visibility.Visible
        Else
            txtPasswordHide.Visibility = Visibility.Visible
        End If
        lblPath.Visibility = Visibility.Visible
        txtPath.Visibility = Visibility.Visible

    End Sub


End Class
