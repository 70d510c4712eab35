' Shows an about window that fills its labels on load, then starts two background threads. One
' thread downloads an acknowledgements text and starts a timer. The other runs an update check and
' posts its result to the UI through Dispatcher.Invoke. The first timer tick that finds text sets
' the label, sizes the frame to it and shows it. Later ticks scroll the label upward in a loop.
' Registering through a modal dialog adds or removes a "demo" suffix on the version string, then
' relabels the window without resetting the update-check text.
Imports System.IO, System.Net, System.Windows.Threading, System.Windows.Media, System.Threading
Imports System.Windows, System.Windows.Controls

Public Class winAbout
    ''' <summary>
    ''' The 666 ms interval is the delay before the first tick only; that tick reveals the frame and
    ''' drops the interval to 42 ms for scrolling.
    ''' </summary>
    Private ReadOnly AcknowledgementsTimer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(666)}
    ''' <summary>
    ''' While empty, the tick handler never reveals the frame.
    ''' </summary>
    Private AcknowledgementsList As String = ""

    ''' <summary>
    ''' Runs on its own thread. Any download failure leaves the list empty and the timer stopped, so
    ''' the frame stays hidden.
    ''' </summary>
    Private Sub Acknowledgements()
        Try
            AcknowledgementsList = New WebClient().DownloadString("https://www.ralmevan-author.example/RALMEVAN.Thanks.txt")
            AcknowledgementsTimer.Start()
        Catch ex As Exception
            AcknowledgementsList = ""
            AcknowledgementsTimer.Stop()
        End Try
    End Sub

    Private Sub AcknowledgementsTimerTick(sender As Object, e As EventArgs)
        If fraAcknowledgements.Visibility = Visibility.Visible Then
            ' Moves up one unit per tick, about 24 units per second at 42 ms.
            lblAcknowledgements.SetValue(Canvas.TopProperty, CDbl(lblAcknowledgements.GetValue(Canvas.TopProperty)) - 1)
            ' Wraps once the bottom edge passes above the canvas top. For example, a label 300
            ' high at top -301 gives -1 < 0, so it jumps back to the read-me button's height.
            If CDbl(lblAcknowledgements.GetValue(Canvas.TopProperty)) + lblAcknowledgements.ActualHeight < 0 Then lblAcknowledgements.SetValue(Canvas.TopProperty, cmdReadMe.ActualHeight)
        ElseIf Not String.IsNullOrEmpty(AcknowledgementsList) Then
            lblAcknowledgements.Content = D("Special thanks to:") & vbCrLf &
                                          vbCrLf & AcknowledgementsList
            ' Starts one unit lower than the wrap position, so the first pass begins just below
            ' where later passes restart.
            lblAcknowledgements.SetValue(Canvas.TopProperty, cmdReadMe.ActualHeight + 1)
            ' Measures the same string the label shows, with the label's font and the frame's DPI,
            ' and adds both horizontal margins so the widest line fits.
            fraAcknowledgements.Width = lblAcknowledgements.Margin.Left + (New FormattedText(D("Special thanks to:") & vbCrLf &
                                                                                             vbCrLf & AcknowledgementsList, Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
                                                                                             New Typeface(lblAcknowledgements.FontFamily, lblAcknowledgements.FontStyle, lblAcknowledgements.FontWeight, lblAcknowledgements.FontStretch),
                                                                                             lblAcknowledgements.FontSize, lblAcknowledgements.Foreground,
                                                                                             VisualTreeHelper.GetDpi(fraAcknowledgements).PixelsPerDip)).Width + lblAcknowledgements.Margin.Right
            fraAcknowledgements.Visibility = Visibility.Visible
            AcknowledgementsTimer.Interval = TimeSpan.FromMilliseconds(42)
        End If
    End Sub

    ''' <summary>
    ''' Runs on a background thread, so every label change is marshalled to the UI thread. The two
    ''' neutral results use normal weight; any other text is shown bold.
    ''' </summary>
    Private Sub Check()
        Dim txt As String

        txt = UpdatesCheck()
        If txt = D("[RALMEVAN is up-to-date!]") Or txt = D("[It is not possible to check on updates.]") Then
            Dispatcher.Invoke(New Action(Sub() lblCheck.FontWeight = FontWeights.Normal))
        Else
            Dispatcher.Invoke(New Action(Sub() lblCheck.FontWeight = FontWeights.DemiBold))
        End If
        Dispatcher.Invoke(New Action(Sub() lblCheck.Content = txt))
    End Sub

    ''' <summary>
    ''' Callers pass False after registration so an update-check result already shown is kept.
    ''' </summary>
    Private Sub Translate(ResetCheck As Boolean)
        Title = D("About RALMEVAN")
        lblVersion.Content = D("Version ??? for Windows operating systems").Replace("???", My.Application.Version)
        If ResetCheck Then lblCheck.Content = D("[Checking on updates...]")
        lblCopyright.Content = My.Application.Info.Copyright
        ' A missing name or a missing address counts as unregistered.
        If String.IsNullOrEmpty(Options.UserName) Or String.IsNullOrEmpty(Options.UserAddress) Then
            lblRegistration.Content = D("Registered to:") & " " & D("n/a [click to modify]")
        Else
            lblRegistration.Content = D("Registered to:") & vbCrLf & Options.UserName & " <" & Options.UserAddress & ">"
        End If
        lblReadMe.Content = D("_User manual")
        ' Exactly one of the two donate images is visible.
        If L = en Then
            imgDonateEN.Visibility = Visibility.Visible
            imgDonateIT.Visibility = Visibility.Hidden
        Else
            imgDonateEN.Visibility = Visibility.Hidden
            imgDonateIT.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub About_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.Escape Then Close()
    End Sub

    Private Sub About_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded
        Translate(True)
        ' The handler is attached before the download thread starts, so the timer that thread
        ' starts already has its tick handler.
        AddHandler AcknowledgementsTimer.Tick, AddressOf AcknowledgementsTimerTick
        Dim AcknowledgementsThread As New Thread(AddressOf Acknowledgements)
        AcknowledgementsThread.Start()
        Dim CheckThread As New Thread(AddressOf Check)
        CheckThread.Start()
    End Sub

    Private Sub Address_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles lblURL.MouseDown, lbleMail.MouseDown
        ' The label's content must be a TextBlock; its text is the address passed on.
        BrowserAndClipboard(CType(CType(sender, Label).Content, TextBlock).Text)
    End Sub

    Private Sub Donate_Click(sender As Object, e As RoutedEventArgs) Handles cmdDonate.Click
        BrowserAndClipboard("https://www.paypal.com/cgi-bin/webscr?cmd=_donations&business=YOUR_PAYPAL_BUSINESS_ID&currency_code=EUR&source=url")
    End Sub

    Private Sub Licence_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles imgLicence.MouseDown
        BrowserAndClipboard(D("https://creativecommons.org/licenses/by-nc-sa/4.0/"))
    End Sub

    Private Sub ReadMe_Click(sender As Object, e As RoutedEventArgs) Handles cmdReadMe.Click
        ' The manual path is the home path + "ReadMe." + the language + ".pdf".
        If File.Exists(My.Application.HomePath & "ReadMe." & Options.Language & ".pdf") Then
            Process.Start(My.Application.HomePath & "ReadMe." & Options.Language & ".pdf")
        Else
            ' The version is shown with its "demo" suffix removed.
            MsgBox(D("File ""$$$"" not found.").Replace("$$$", My.Application.HomePath & "ReadMe." & Options.Language & ".pdf") & vbCrLf &
                   vbCrLf &
                   D("Restore it from a distribution of RALMEVAN v###!").Replace("###", My.Application.Version.Replace("demo", "")), vbExclamation, "RALMEVAN by Alex Sample")
        End If
    End Sub

    Private Sub Registration_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles lblRegistration.MouseDown
        Dim winRegister As New winRegister With {.Owner = Me}
        winRegister.ShowDialog()
        ' The suffix follows registration state: it is appended once when details are missing and
        ' stripped when both are present.
        If String.IsNullOrEmpty(Options.UserName) Or String.IsNullOrEmpty(Options.UserAddress) Then
            If Not My.Application.Version.EndsWith("demo") Then My.Application.Version &= "demo"
        ElseIf My.Application.Version.EndsWith("demo") Then
            My.Application.Version = My.Application.Version.Replace("demo", "")
        End If
        Translate(False)
    End Sub
End Class
