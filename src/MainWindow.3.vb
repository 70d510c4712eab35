' Code-behind for the main window that switches the test setup between an editable state and a
' locked state once questionnaires exist, rebuilds the averages grid, navigates the category tree
' to a question, starts the TCP server, and provides small string and label helpers. The methods
' share window-level state: Test, Options, T_Label, T_AvData, Averages, DB_CatTree and ESCVbase.
' ShowAverages reads columns built by CreateAveragesColumnsList and data filled by CreateAverages,
' and it must run after them. ShowQ relies on ShowCat to select the node it finds.
Imports System.Drawing.Printing
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits Window

#Region "Variables"

#End Region

#Region "Subs"

    ''' <summary>
    ''' Stores the flag on Test first, then swaps which menu items are shown, and enables or
    ''' disables the test options. The term and subterm combo boxes and labels are left untouched,
    ''' so they keep whatever state they had.
    ''' </summary>
    Private Sub SetQuestionnairesCreated(Value As Boolean)

        Test.QuestionnairesCreated = Value

        If Value Then
            mnuCopyQsWithNames.IsEnabled = Test.UseNames
            cmdDeleteTest.Visibility = Visibility.Visible
            mnuDeleteTest.IsEnabled = True
            mnuAddSelToTest.Visibility = Visibility.Collapsed
            mnuAddAllToTest.Visibility = Visibility.Collapsed
            mnuRemoveQsFromTest.Visibility = Visibility.Collapsed
            mnuRemoveCatsFromTest.Visibility = Visibility.Collapsed
        Else
            mnuCopyQsWithNames.IsEnabled = False
            cmdDeleteTest.Visibility = Visibility.Collapsed
            ' Even before questionnaires exist, deleting is allowed when a folder for the current
            ' test label already exists under the course path.
            mnuDeleteTest.IsEnabled = IO.Directory.Exists(Options.PathCourse & "ESCVtest " & T_Label)
            mnuAddSelToTest.Visibility = Visibility.Visible
            mnuAddAllToTest.Visibility = Visibility.Visible
            mnuRemoveQsFromTest.Visibility = Visibility.Visible
            mnuRemoveCatsFromTest.Visibility = Visibility.Visible
        End If

        mnuCreateQuestionnaires.IsEnabled = Not Value
        mnuPrintQuestionnaires.IsEnabled = Value

        clmUsed.IsReadOnly = Value

        ' Only the direct visual children of grdTestOptions are visited, so controls nested inside
        ' another panel are not enabled or disabled here.
        For i = 0 To VisualTreeHelper.GetChildrenCount(grdTestOptions) - 1
            If Not IsNothing(TryCast(VisualTreeHelper.GetChild(grdTestOptions, i), CheckBox)) Then
                CType(VisualTreeHelper.GetChild(grdTestOptions, i), CheckBox).IsEnabled = Not Value
            End If
            If Not IsNothing(TryCast(VisualTreeHelper.GetChild(grdTestOptions, i), ComboBox)) _
                AndAlso CType(VisualTreeHelper.GetChild(grdTestOptions, i), ComboBox).Name <> "cboTestTerm" _
                And CType(VisualTreeHelper.GetChild(grdTestOptions, i), ComboBox).Name <> "cboTestSubterm" Then CType(VisualTreeHelper.GetChild(grdTestOptions, i), ComboBox).IsEnabled = Not Value
            If Not IsNothing(TryCast(VisualTreeHelper.GetChild(grdTestOptions, i), Label)) _
                AndAlso CType(VisualTreeHelper.GetChild(grdTestOptions, i), Label).Name <> "lblTestTerm" _
                And CType(VisualTreeHelper.GetChild(grdTestOptions, i), Label).Name <> "lblTestSubterm" Then CType(VisualTreeHelper.GetChild(grdTestOptions, i), Label).IsEnabled = Not Value
            If Not IsNothing(TryCast(VisualTreeHelper.GetChild(grdTestOptions, i), TextBox)) Then CType(VisualTreeHelper.GetChild(grdTestOptions, i), TextBox).IsEnabled = Not Value
        Next

        ' Re-runs the names handler with no event args so that controls depending on UseNames
        ' match the new state.
        TestNames_CheckedChanged(Me, Nothing)

    End Sub

    ''' <summary>
    ''' The first four grid columns are treated as fixed. Any extra columns left by a previous call
    ''' are removed from the end, and then one column is added per entry in cTcols.
    ''' </summary>
    Private Sub ShowAverages(ResetTestList As Boolean, Optional PreSort As Boolean = False)
        Dim dStyle, fStyle, hStyle As New Style()
        Dim cTcols As List(Of String) = CreateAveragesColumnsList()
        CreateAverages(ResetTestList, cTcols)

        If dgvAverages.Columns.Count > 4 Then
            For i = dgvAverages.Columns.Count - 1 To 4 Step -1
                dgvAverages.Columns.RemoveAt(i)
            Next
        End If

        dStyle.Setters.Add(New Setter With {.Property = TextBlock.BackgroundProperty, .Value = SystemColors.ControlBrush})
        dStyle.Setters.Add(New Setter With {.Property = TextBlock.FontWeightProperty, .Value = FontWeights.Bold})
        dStyle.Setters.Add(New Setter With {.Property = TextBlock.ForegroundProperty, .Value = SystemColors.ControlTextBrush})
        dStyle.Setters.Add(New Setter With {.Property = TextBlock.PaddingProperty, .Value = New Thickness(3, 0, 3, 0)})
        dStyle.Setters.Add(New Setter With {.Property = TextBlock.TextAlignmentProperty, .Value = TextAlignment.Center})

        fStyle.Setters.Add(New Setter With {.Property = TextBlock.BackgroundProperty, .Value = SystemColors.ControlBrush})
        fStyle.Setters.Add(New Setter With {.Property = TextBlock.ForegroundProperty, .Value = SystemColors.ControlTextBrush})
        fStyle.Setters.Add(New Setter With {.Property = TextBlock.PaddingProperty, .Value = New Thickness(3, 0, 3, 0)})
        fStyle.Setters.Add(New Setter With {.Property = TextBlock.TextAlignmentProperty, .Value = TextAlignment.Center})

        hStyle.Setters.Add(New Setter With {.Property = Control.HorizontalContentAlignmentProperty, .Value = HorizontalAlignment.Center})

        If Averages.Count > 0 Then
            Dim kAverage As String
            ' Columns use a 1-based index into Marks, so cTcols(0) binds to Value.Marks[1]. The
            ' header appends the average with up to three decimals: 7.25 gives " [7.25]", 6 gives
            ' " [6]", and a missing entry gives " [?]".
            For i As Integer = 1 To cTcols.Count
                If T_AvData.ContainsKey(cTcols(i - 1)) Then
                    kAverage = " [" & Format(T_AvData(cTcols(i - 1)).AvDouble, "0.###") & "]"
                Else
                    kAverage = " [?]"
                End If
                dgvAverages.Columns.Add(New DataGridTextColumn With {.Binding = New Binding("Value.Marks[" & Format(i, "") & "]"), .CanUserResize = False, .ElementStyle = fStyle, .Header = cTcols(i - 1) & kAverage, .HeaderStyle = hStyle, .Width = DataGridLength.Auto})
            Next
        End If

        ' Clearing ItemsSource first forces the grid to rebind to Averages and its new column set,
        ' even when the collection instance is unchanged.
        dgvAverages.ItemsSource = Nothing
        dgvAverages.ItemsSource = Averages

        If PreSort Then
            dgvAverages.Items.SortDescriptions.Clear()
            dgvAverages.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("Key", System.ComponentModel.ListSortDirection.Ascending))
            dgvAverages.Items.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Searches recursively through the descendants of TV, never TV itself. Every match found by
    ''' Equals is selected and scrolled into view, and the loop keeps going after a match.
    ''' </summary>
    Private Shared Sub ShowCat(ByRef TVIfound As TreeViewItem, ByRef TV As TreeViewItem)
        For Each item As TreeViewItem In TV.Items

            If item.Equals(TVIfound) Then
                item.IsSelected = True
                item.BringIntoView()
            Else
                ShowCat(TVIfound, item)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Pushes Test values that have no data binding into their controls, after running the category
    ''' edit handler and the question count update.
    ''' </summary>
    Private Sub ShowNotBindedTestData()
        Dim cboAText As String = ""

        CatTest_CellEditEnding(Me, Nothing)

        NumberOfTestQuestionsChanged()

        ' NumberOfAnswers encodes its mode. A positive value is an exact count shown as a number,
        ' zero means all answers, and a negative value means "up to", so -3 shows as "Up to 3".
        ' Integer.MinValue matches no case and leaves the text empty.
        Select Case Test.NumberOfAnswers
            Case Is > 0
                cboAText = Format(Test.NumberOfAnswers, "")
            Case 0
                cboAText = D("All available answers")
            Case Is > Integer.MinValue
                cboAText = D("Up to ###").Replace("###", Format(Math.Abs(Test.NumberOfAnswers), ""))
        End Select

        ' The answer combo is selected only when the text exactly matches an existing item;
        ' otherwise its selection is cleared.
        If Not String.IsNullOrEmpty(cboAText) And cboTestAnswers.Items.Contains(cboAText) Then
            cboTestAnswers.SelectedItem = cboAText
        Else
            cboTestAnswers.SelectedIndex = -1
        End If

        chkTestNames.IsChecked = Test.UseNames
        txtUnnamedCompensatedQuestionnaires.Text = Format(Test.UnnamedCompensatedQuestionnaires, "")
        ' Formatted with no decimals plus a percent sign, so 12.6 shows as "13%".
        txtUnnamedCompensation.Text = Format(Test.UnnamedCompensation, "0") & "%"

        chkTestIgnoreLevels.IsChecked = Test.IgnoreLevels

    End Sub

    Private Sub ShowQ(QID As String)
        Dim i As Integer
        Dim TVItem As TreeViewItem
        ' An unknown QID only reports a status message. An empty category tree, where Count is
        ' zero and converts to False, does nothing.
        If Not ESCVbase.ContainsKey(QID) Then
            SendStatusMessage(D("The selected question does not exist in current archive."), True, True, False)
        ElseIf DB_CatTree.Count Then

            ' Walks the question's category path from the root. At each level it takes the first
            ' child whose header equals the next name. If a name is not found, the current node
            ' stays put and the remaining names are tried from there.
            TVItem = DB_CatTree.Item(0)
            For Each s In ESCVbase(QID).Category
                For i = 0 To TVItem.Items.Count - 1
                    If CType(TVItem.Items.Item(i), TreeViewItem).Header.ToString = s Then
                        TVItem = CType(TVItem.Items.Item(i), TreeViewItem)
                        Exit For
                    End If
                Next
            Next

            ' If no name matched, TVItem is still the root, and ShowCat only searches descendants,
            ' so nothing gets selected.
            ShowCat(TVItem, DB_CatTree(0))

            ' Selects the grid row whose KeyValuePair key equals QID. If no row matches, the
            ' selection is unchanged.
            For i = 0 To dgvQuestionsDB.Items.Count - 1
                If CType(dgvQuestionsDB.Items.Item(i), KeyValuePair(Of String, QuestionData)).Key = QID Then
                    dgvQuestionsDB.SelectedIndex = i
                    Exit For
                End If
            Next
        End If

    End Sub

    Private Sub StartTCPServer()

        ' The port must be in 49152-65535 and the address must belong to this host. The empty
        ' check comes first, and IPAddress.TryParse rejects malformed text without throwing.
        Dim tcpAddress As IPAddress = Nothing
        ' AndAlso short-circuits, so the DNS lookup runs only after the flag, address, port and
        ' parse checks have passed.
        If Not Options.TCPServerStarted _
            AndAlso Options.TCPIPAddress <> "" _
            AndAlso Options.TCPPort >= 49152 AndAlso Options.TCPPort <= 65535 _
            AndAlso IPAddress.TryParse(Options.TCPIPAddress, tcpAddress) _
            AndAlso Dns.GetHostEntry(Dns.GetHostName).AddressList.Contains(tcpAddress) Then

            SendStatusMessage(D("Server $$$ online on port: ###.").Replace("$$$", Options.TCPIPAddress).Replace("###", Options.TCPPort.ToString))
            SaveText(My.Application.HomePath & "ESCVserver.log", FormatStatusMessage(D("ESCVserver@$$$:### online.").Replace("$$$", Options.TCPIPAddress).Replace("###", Options.TCPPort.ToString), , True), , True)

            ' A background thread does not keep the process alive when the window closes. Setting
            ' TCPServerStarted makes later calls take the "already running" branch.
            Dim ESCVserver As New System.Threading.Thread(AddressOf modRALMEVAN.ESCVserver) With {.IsBackground = True}
            ESCVserver.Start()
            Options.TCPServerStarted = True

        ElseIf Options.TCPServerStarted Then
            SendStatusMessage(D("The TCP server is already running: restart RALMEVAN to restart it."), True, True)
        ElseIf Options.TCPIPAddress <> "" Then
            ' With an empty address and no running server, no message is shown, but the settings
            ' header is still refreshed.
            SendStatusMessage(D("Error starting TCP server. Please, check the settings."), True, True)
        End If

        RefreshTCPSettingsHeader()

    End Sub

    Private Sub StatusTimerTick(sender As Object, e As EventArgs)
        ' Stopping the timer first makes each Start produce exactly one archive of the status
        ' message.
        StatusTimer.Stop()
        ArchiveStatusMessage()
    End Sub

    ''' <summary>
    ''' Concatenates S n times: StringDup(3, "ab") returns "ababab", and any n below 1 returns "".
    ''' </summary>
    Private Function StringDup(n As Integer, S As String) As String
        Dim i As Integer
        StringDup = ""
        For i = 1 To n
            StringDup = StringDup & S
        Next i
    End Function

    Private Sub Swap(ByRef A As String, ByRef B As String)
        Dim T As String
        T = A
        A = B
        B = T
    End Sub

    ''' <summary>
    ''' A valid label is four characters: a digit 1-9, a dot, then two characters whose Val is 1-99.
    ''' For example, "3.07" passes, while "3.00", "0.12" and "3.7" fail.
    ''' </summary>
    Private Function TestLabelOK() As Boolean
        TestLabelOK = True
        If Len(T_Label) <> 4 Then
            TestLabelOK = False
        ElseIf CInt(Val(Strings.Left(T_Label, 1))) < 1 Or CInt(Val(Strings.Left(T_Label, 1))) > 9 Then
            TestLabelOK = False
        ElseIf Mid(T_Label, 2, 1) <> "." Then
            TestLabelOK = False
        ElseIf CInt(Val(Right(T_Label, 2))) < 1 Or CInt(Val(Right(T_Label, 2))) > 99 Then
            TestLabelOK = False
        End If
    End Function

    Private Function TestOrTermInAvData(tID As String) As Boolean

        ' A trailing dot is appended, so a term "3" becomes "3." (length 2) and a test "3.07"
        ' becomes "3.07." (length 5). Any other length returns False.
        If Not tID.EndsWith(".") Then tID &= "."

        If Len(tID) <> 2 And Len(tID) <> 5 Then
            Return False
        Else
            For Each i As KeyValuePair(Of String, AveragesDataRow) In T_AvData
                ' Keys of five characters or fewer are skipped. A longer key such as "3.07.12"
                ' starting with the prefix returns True only when its AvString is not empty.
                If Len(i.Key) <= 5 Then
                Else
                    If i.Key.StartsWith(tID) Then
                        If Not String.IsNullOrEmpty(i.Value.AvString) Then Return True
                    End If
                End If
            Next i

            Return False
        End If
    End Function

#End Region

End Class
