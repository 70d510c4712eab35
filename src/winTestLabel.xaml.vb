' Lets the user pick a term from 1 to 9 and a number from 01 to 99, and returns the pair as text
' such as "2.05" in ResultString once OK is pressed. When the content is first rendered, both
' lists are filled and preselected from a four-character Tag. The number entries are then
' relabelled with titles read from TestData.xml in the matching course folders. Changing the term
' rebuilds those labels. The entry at index i always stands for number i+1, so the result is built
' from the selected indexes, not from the item text.
Partial Public Class winTestLabel

    ''' <summary>
    ''' Holds the chosen label so the caller can read it after the dialog closes; it starts as an
    ''' empty string.
    ''' </summary>
    Public Shared ReadOnly ResultStringProperty As System.Windows.DependencyProperty = System.Windows.DependencyProperty.Register(NameOf(ResultString), GetType(String), GetType(winTestLabel), New System.Windows.FrameworkPropertyMetadata("", System.Windows.FrameworkPropertyMetadataOptions.None))
    Public Property ResultString() As String
        Get
            Return CType(GetValue(ResultStringProperty), String)
        End Get
        Set(value As String)
            SetValue(ResultStringProperty, value)
        End Set
    End Property

    Private Sub RefreshSubtermList()

        Dim i As Integer, FieldString As String

        ' Resets all 99 entries to plain numbers first, so titles from a previously selected term
        ' don't linger; it assumes the list already holds 99 items.
        For i = 1 To 99
            cboSubterm.Items(i - 1) = Format$(i, "00")
        Next
        If System.IO.Directory.Exists(Options.PathCourse) = True Then
            If System.IO.Directory.EnumerateDirectories(Options.PathCourse, "ESCVtest ?.??").Count > 0 Then
                For Each DirString As String In System.IO.Directory.EnumerateDirectories(Options.PathCourse, "ESCVtest ?.??")
                    ' The fourth-to-last character is the term digit: "…ESCVtest 2.05" gives 2,
                    ' which must equal the selected term index plus one.
                    If CType(Val(Mid$(DirString, Len(DirString) - 3, 1)), Integer) = cboTerm.SelectedIndex + 1 Then
                        If DirString.EndsWith("\") = False Then
                            DirString = DirString & "\"
                        End If
                        If System.IO.File.Exists(DirString & "TestData.xml") = True Then
                            ' A folder whose file can't be read only beeps and keeps its plain
                            ' number; the remaining folders are still processed.
                            Try
                                Dim TextStream As System.IO.StreamReader
                                TextStream = System.IO.File.OpenText(DirString & "TestData.xml")
                                FieldString = TextStream.ReadToEnd()
                                TextStream.Close()
                                ' After the backslash is appended, the two characters before it
                                ' are the number: "…2.05\" gives "05", so entry 5 gets the file's
                                ' Title field.
                                RefreshSubtermListItem(CType(Val(Mid$(DirString, Len(DirString) - 2, 2)), Integer), modRALMEVAN.ExtractField("Title", FieldString))
                            Catch Exception As System.Exception
                                Beep()
                            End Try
                        End If
                    End If
                Next
            End If
        End If

    End Sub

    Private Sub RefreshSubtermListItem(Subterm As Integer, TestTitle As String, Optional RestoreIndex As Integer = -1)

        ' Numbers outside 1 to 99, such as 0 from non-digit characters, are dropped so the item
        ' index stays within 0 to 98.
        If Subterm < 1 Or Subterm > 99 Then Exit Sub
        ' With an empty title the trim leaves just "05"; otherwise the text is the number, a space
        ' and the title, cut to 66.
        TestTitle = modRALMEVAN.ShortenString(Trim$(Format$(Subterm, "00") & " " & TestTitle), 66)
        cboSubterm.Items(Subterm - 1) = TestTitle
        ' No caller here passes RestoreIndex, so the current selection is left alone.
        If RestoreIndex >= 0 Then cboSubterm.SelectedIndex = RestoreIndex

    End Sub

    Private Sub Translate()

        Title = modRALMEVAN.D("Test term and number", -1) & " - RALMEVAN by Alex Example"
        lblTerm.Content = modRALMEVAN.D("Term:", -1)
        lblSubterm.Content = modRALMEVAN.D("Number:", -1)
        lblOK.Content = modRALMEVAN.D("_OK", -1)
        lblCancel.Content = modRALMEVAN.D("_Cancel", -1)

    End Sub

    Private Sub winTestLabel_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered

        Dim i As Integer

        Translate()
        cboTerm.Items.Clear()
        For i = 1 To 9
            cboTerm.Items.Add(Format$(i))
        Next
        ' A Tag such as "2.05" selects term 2 (index 1); any Tag not four characters long leaves
        ' no term selected.
        If Len(CType(Me.Tag, String)) = 4 AndAlso CType(Val(Microsoft.VisualBasic.Strings.Left$(CType(Me.Tag, String), 1)), Integer) > 0 AndAlso CType(Val(Microsoft.VisualBasic.Strings.Left$(CType(Me.Tag, String), 1)), Integer) <= 9 Then
            cboTerm.SelectedIndex = CType(Val(Microsoft.VisualBasic.Strings.Left$(CType(Me.Tag, String), 1)), Integer) - 1
        End If
        cboSubterm.Items.Clear()
        For i = 1 To 99
            cboSubterm.Items.Add(Format$(i, "00"))
        Next
        RefreshSubtermList()
        ' The last two Tag characters pick the number: "05" selects index 4.
        If Len(CType(Me.Tag, String)) = 4 AndAlso CType(Val(Microsoft.VisualBasic.Strings.Right$(CType(Me.Tag, String), 2)), Integer) > 0 AndAlso CType(Val(Microsoft.VisualBasic.Strings.Right$(CType(Me.Tag, String), 2)), Integer) <= 99 Then
            cboSubterm.SelectedIndex = CType(Val(Microsoft.VisualBasic.Strings.Right$(CType(Me.Tag, String), 2)), Integer) - 1
        End If
        cboSubterm.Focus()
        ' Nothing here disables OK again; cmdOK_Click still beeps if either selection is missing.
        If cboTerm.SelectedIndex >= 0 And cboSubterm.SelectedIndex >= 0 Then cmdOK.IsEnabled = True

    End Sub

    Private Sub cboTerm_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTerm.SelectionChanged

        ' The count check skips the refresh while the lists are still being built during
        ' ContentRendered.
        If cboTerm.Items.Count = 9 And cboSubterm.Items.Count = 99 Then
            RefreshSubtermList()
            cboSubterm.SelectedIndex = 0
        End If

    End Sub

    Private Sub cmdOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdOK.Click

        If cboTerm.SelectedIndex < 0 Or cboSubterm.SelectedIndex < 0 Then
            Beep()
        Else
            Me.DialogResult = True
            ' For example, term index 1 and number index 4 give "2.05".
            ResultString = Format$(cboTerm.SelectedIndex + 1) & "." & Format$(cboSubterm.SelectedIndex + 1, "00")
            Me.Close()
        End If

    End Sub

End Class
