' A dialog for editing the TCP server options. On load it fills the address list with a disabled
' entry followed by the host's addresses, then copies the stored Options into the controls. Every
' later edit runs SettingsChanged, which compares the controls with Options to enable OK, and
' enables Start server only under its own conditions. OK and Start server both write the controls
' back through UpdateOptions before closing, and they differ only in the DialogResult they set.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Net

Partial Public Class winTCPSettings

    Private Sub SettingsChanged()
        Dim blnChanged As Boolean = False

        ' Index 0 is the disabled entry and stands for an empty stored address. With no selection
        ' (-1), the address is left out of the comparison.
        If cboIPAddress.SelectedIndex >= 0 Then
            If cboIPAddress.SelectedIndex = 0 Then
                If Options.TCPIPAddress <> "" Then
                    blnChanged = True
                End If
            Else
                If cboIPAddress.Items(cboIPAddress.SelectedIndex).ToString() <> Options.TCPIPAddress Then
                    blnChanged = True
                End If
            End If
        End If

        ' Val reads only the leading number, so "60622abc" gives 60622 and empty text gives 0.
        ' Rounding makes "60622.4" compare as 60622.
        If Math.Round(Val(txtPort.Text)) <> Options.TCPPort Then
            blnChanged = True
        End If
        If chkStartServerOnStartup.IsChecked <> Options.TCPStartServerOnStartup Then
            blnChanged = True
        End If
        If chkClearServerLogOnStartup.IsChecked <> Options.TCPClearLogOnStartup Then
            blnChanged = True
        End If

        ' Needs an index above 0, so the disabled entry never allows a start. For example, port
        ' 50000 with a real address and no running server enables the button, while port 1024 does
        ' not.
        cmdStartServer.IsEnabled = (Math.Round(Val(txtPort.Text)) >= 49152 And Math.Round(Val(txtPort.Text)) <= 65535) And cboIPAddress.SelectedIndex > 0 And Not Options.TCPServerStarted
        cmdOK.IsEnabled = blnChanged
    End Sub

    Private Sub Translate()
        Title = D("TCP server settings", -1) & " - RALMEVAN by Jane Doe"
        lblIPAddress.Content = D("IP address:", -1)
        lblPort.Content = D("Port (49152-65535):", -1)
        chkStartServerOnStartup.Content = D("Start TCP server automatically", -1)
        chkClearServerLogOnStartup.Content = D("Clear server log at startup", -1)
        If Options.TCPServerStarted Then
            lblWarning.Content = D("The TCP server is already running: restart RALMEVAN to restart it.", -1) & vbNewLine & D("Warning: the connection is not encrypted, use only in trusted local networks.", -1)
        Else
            lblWarning.Content = D("Warning: the connection is not encrypted, use only in trusted local networks.", -1)
        End If
        lblStartServer.Content = D("Start _server", -1)
        lblOK.Content = D("_OK", -1)
        lblCancel.Content = D("_Cancel", -1)
    End Sub

    Private Sub UpdateOptions()
        If cboIPAddress.SelectedIndex >= 0 Then
            If cboIPAddress.SelectedIndex = 0 Then
                ' The empty string is how the disabled choice is stored, which matches the checks
                ' in SettingsChanged and Loaded.
                Options.TCPIPAddress = ""
            Else
                Options.TCPIPAddress = cboIPAddress.Items(cboIPAddress.SelectedIndex).ToString()
            End If
        End If

        Options.TCPPort = CInt(Val(txtPort.Text))
        Options.TCPStartServerOnStartup = chkStartServerOnStartup.IsChecked.Value
        Options.TCPClearLogOnStartup = chkClearServerLogOnStartup.IsChecked.Value
    End Sub

    Private Sub winTCPSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim strHostName As String = Dns.GetHostName()
        Dim iSelectedIndex As Integer = 0

        Translate()
        ' Added first so that index 0 always means disabled. The selection stays 0 unless a host
        ' address equals the stored one, so an empty or unknown stored address selects disabled.
        ' If an address appears more than once, the last match wins.
        cboIPAddress.Items.Add(D("Server disabled", -1))
        If Dns.GetHostEntry(strHostName).AddressList.Count > 0 Then
            For Each lIPAddress As IPAddress In Dns.GetHostEntry(strHostName).AddressList
                cboIPAddress.Items.Add(lIPAddress.ToString())
                If lIPAddress.ToString() = Options.TCPIPAddress Then
                    iSelectedIndex = cboIPAddress.Items.Count - 1
                End If
            Next
        End If
        ' Setting these controls fires their change handlers, so SettingsChanged runs against
        ' values that equal Options and leaves OK disabled.
        cboIPAddress.SelectedIndex = iSelectedIndex
        txtPort.Text = Options.TCPPort.ToString()
        chkStartServerOnStartup.IsChecked = Options.TCPStartServerOnStartup
        chkClearServerLogOnStartup.IsChecked = Options.TCPClearLogOnStartup
        cmdCancel.Focus()
    End Sub

    ''' <summary>
    ''' A single handler covers both checkboxes, checked and unchecked, so any toggle re-evaluates
    ''' both buttons.
    ''' </summary>
    Private Sub ClearServerLogOnStartup_Checked(sender As Object, e As RoutedEventArgs) Handles chkStartServerOnStartup.Checked, chkStartServerOnStartup.Unchecked, chkClearServerLogOnStartup.Checked, chkClearServerLogOnStartup.Unchecked
        SettingsChanged()
    End Sub

    Private Sub IPAddress_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboIPAddress.SelectionChanged
        SettingsChanged()
    End Sub

    Private Sub OK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        UpdateOptions()
        ' OK reports False and Start server reports True, and both save the options first, so the
        ' caller can read the result to decide whether to start.
        DialogResult = False
        Close()
    End Sub

    Private Sub Port_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtPort.LostFocus
        ' Out-of-range or non-numeric text is reset to 60622 when focus leaves the box. This
        ' change fires TextChanged, which reruns SettingsChanged.
        If Math.Round(Val(txtPort.Text)) < 49152 Or Math.Round(Val(txtPort.Text)) > 65535 Then
            txtPort.Text = "60622"
        End If
    End Sub

    Private Sub Port_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtPort.TextChanged
        SettingsChanged()
    End Sub

    Private Sub StartServer_Click(sender As Object, e As RoutedEventArgs) Handles cmdStartServer.Click
        UpdateOptions()
        DialogResult = True
        Close()
    End Sub

End Class
