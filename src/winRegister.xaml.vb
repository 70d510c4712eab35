''' <summary>
''' A dialog that shows the stored registration name, address and password and checks new entries
''' against each other. On loading, the fields are filled from Options. On OK, the data is accepted
''' only if Decrypt of the password, with the address as second argument, returns exactly the name.
''' On success, the three values are saved to Options and a trailing "demo" is removed from the
''' version. A masked and a plain password box are kept in sync, so either one can be shown.
''' </summary>
Public Class winRegister

    Private UpdatingPassword As Boolean = False 'is set True temporarily while a password is being updated

    Private Sub Translate()
        Title = D("Registration", -1) & " - RALMEVAN by Alex Rivera"
        lblUsername.Content = D("Name:", -1)
        lblAddress.Content = D("Address:", -1)
        lblPassword.Content = D("Password:", -1)
        chkPassword.Content = D("Show", -1)
        lblComputerID.Content = D("ID:", -1)
        lblOK.Content = D("_OK", -1)
        lblCancel.Content = D("_Cancel", -1)
    End Sub

    Private Sub Register_Loaded(sender As Object, e As EventArgs) Handles MyBase.Loaded

        Translate()

        txtUsername.Text = Options.UserName
        txtAddress.Text = Options.UserAddress
        txtPasswordHide.Password = Options.UserPassword
        txtComputerID.Text = ComputerID

        cmdCancel.Focus()

    End Sub

    Private Sub OK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click

        Try
            ' If Decrypt throws, the Catch below gives the same "not valid" message.
            If Decrypt(txtPasswordHide.Password, txtAddress.Text) = txtUsername.Text Then
                Options.UserName = txtUsername.Text
                Options.UserAddress = txtAddress.Text
                Options.UserPassword = txtPasswordHide.Password
                ' This removes the last four characters, so a version of "2.1demo" becomes "2.1".
                If My.Application.Version.EndsWith("demo") Then My.Application.Version = Strings.Left(My.Application.Version, Len(My.Application.Version) - 4)
                MsgBox(D("RALMEVAN is now unrestricted!", -1), MsgBoxStyle.Information, D("Thanks!", -1) & " - RALMEVAN by Alex Rivera")
            Else
                MsgBox(D("Sorry, registration data are not valid.", -1), MsgBoxStyle.Exclamation, "RALMEVAN by Alex Rivera")
            End If
        Catch ex As Exception
            MsgBox(D("Sorry, registration data are not valid.", -1), MsgBoxStyle.Exclamation, "RALMEVAN by Alex Rivera")
        End Try

        ' The window closes whether or not the data were accepted.
        Close()

    End Sub

    'show or hide the real password

    Private Sub Password_Checked(sender As Object, e As RoutedEventArgs) Handles chkPassword.Unchecked, chkPassword.Checked

        ' IsChecked is nullable; Nothing counts as unchecked here and shows the masked box.
        If chkPassword.IsChecked Then
            txtPasswordShow.Visibility = Visibility.Visible
            txtPasswordHide.Visibility = Visibility.Hidden
        Else
            txtPasswordHide.Visibility = Visibility.Visible
            txtPasswordShow.Visibility = Visibility.Hidden
        End If

    End Sub

    Private Sub Registration_TextChanged(sender As Object, e As Object) Handles txtPasswordHide.PasswordChanged, txtUsername.TextChanged, txtPasswordShow.TextChanged, txtAddress.TextChanged

        If Not UpdatingPassword Then

            If chkPassword.IsChecked Then
                ' Writing to the other box raises this same handler again, and the flag makes that
                ' nested call do nothing.
                UpdatingPassword = True
                txtPasswordHide.Password = txtPasswordShow.Text
                UpdatingPassword = False
            Else
                UpdatingPassword = True
                txtPasswordShow.Text = txtPasswordHide.Password
                UpdatingPassword = False
            End If

            ' OK is enabled only while some field differs from the saved Options, so retyping the
            ' stored values leaves it disabled.
            cmdOK.IsEnabled = txtUsername.Text <> Options.UserName Or txtAddress.Text <> Options.UserAddress Or txtPasswordHide.Password <> Options.UserPassword

        End If

    End Sub

End Class
