' Lets the user review a serialised list of QuestionData, read from the file path held in the
' window's Tag, and merge chosen entries into ESCVbase. Loaded deserialises the archive and sorts
' each entry into QsMaster as new, same-ID-changed or same-ID-identical by comparing its ID and
' question text with ESCVbase. ContentRendered then sets Ready, fills the grid collection Qs
' through the three filter check boxes and labels the controls. The activation buttons and grid
' edits change each row's Activated flag, and AddDB_SelectionChanged recounts the flags.
' AddQs_Click copies the activated entries into ESCVbase, stores a summary in ResultString and
' closes the window.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

Public Class WinAddDB
        ''' <summary>
        ''' Registered as a dependency property with an empty-string default, so ResultString stays
        ''' "" unless AddQs_Click sets it before closing.
        ''' </summary>
        Public Shared ReadOnly ResultStringProperty As DependencyProperty =
            DependencyProperty.Register(NameOf(ResultString), GetType(String), GetType(WinAddDB),
                                        New FrameworkPropertyMetadata(""))

        Public Property ResultString As String
            Get
                Return GetValue(ResultStringProperty)
            End Get
            Set
                SetValue(ResultStringProperty, Value)
            End Set
        End Property

#Region "Variables"
        ''' <summary>
        ''' Conflict codes stored in QuestionMerger.Conflicts; C_OK is zero, which AddDB_MouseDown
        ''' relies on when it tests Conflicts as a Boolean.
        ''' </summary>
        Private Const C_OK As Integer = 0
        Private Const C_SameIDDifferentQ As Integer = 1
        Private Const C_SameIDSameQ As Integer = 2
        ''' <summary>
        ''' Entries read from the archive; stays an empty list when the file cannot be read.
        ''' </summary>
        Private AddDB As New List(Of QuestionData)
        Private LevelFormat As String = "0"
        ''' <summary>
        ''' Per-axis flags, X and Y, set to 1 once AddDB_SizeChanged has pulled the window back
        ''' inside the screen on that axis.
        ''' </summary>
        Private Moved As New Point(0, 0)
        ''' <summary>
        ''' Rows bound to the grid: only the QsMaster entries whose conflict kind has its filter box
        ''' checked.
        ''' </summary>
        Private Qs As New ObservableCollection(Of QuestionMerger)
        ''' <summary>
        ''' Every imported entry keyed by its serialisation ID, whether shown or hidden; the
        ''' activation total and the final import read from here.
        ''' </summary>
        Private QsMaster As New Dictionary(Of String, QuestionMerger)
        ''' <summary>
        ''' False until ContentRendered, so the check-box and selection handlers ignore events
        ''' raised while Loaded is still setting up the controls.
        ''' </summary>
        Private Ready As Boolean = False
#End Region

        ''' <summary>
        ''' Joins the categories with " / " and appends the level formatted with LevelFormat. For example,
        ''' {"Math","Algebra"}, level 3 and LevelFormat "00" give "Math / Algebra / 03". An empty list gives
        ''' "/ 03".
        ''' </summary>
        Private Function CategoryListSerialise(ByRef CatList As List(Of String),
                                               ByVal Level As Integer,
                                               ByVal LevelFormat As String) As String

            Dim Temp As String = ""
            For Each Cat As String In CatList
                Temp &= Cat & " / "
            Next
            If String.IsNullOrEmpty(Temp) Then
                Temp = "/ "
            End If
            Temp &= Format(Level, LevelFormat)

            Return Temp
        End Function

        Private Sub Translate()
            Dim i As Integer
            ' Tag holds the archive path; only the part after the last backslash is shown, so
            ' "archives\quiz.xml" becomes "quiz.xml".
            Dim LocalTag As String = Tag
            Title = D("Import archive...", -1).Replace("...", "") & " - RALMEVAN by Welvetia Welnoria"
            i = InStrRev(LocalTag, "\")
            If i > 0 Then
                LocalTag = Mid(LocalTag, i + 1)
            End If
            lblAddDB.Content =
                D("Questions in ""$$$"": ", -1).Replace("$$$", LocalTag) &
                Format(AddDB.Count)
            ' The check-box Tags hold the counts written by AddDB_Loaded, so this must run after
            ' Loaded, as it does from ContentRendered.
            lblShowOK.Content = D("Show new questions [###]", -1).Replace("###", chkShowOK.Tag)
            lblShowSameIDDifferentQ.Content = D("Show modified questions [###]", -1).Replace("###", chkShowSameIDDifferentQ.Tag)
            lblShowSameIDSameQ.Content = D("Show duplicated questions [###]", -1).Replace("###", chkShowSameIDSameQ.Tag)
            clmEnabled.Header = ""
            clmQuestion.Header = D("Question:", -1).Replace(":", "")
            clmCategory.Header = D("Category", -1)
            AddDB_SelectionChanged(Me, Nothing)
            lblCancel.Content = D("_Cancel", -1)
        End Sub

        Private Sub AddDB_ContentRendered(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ContentRendered
            ' Ready is set before the calls below because both Show_CheckedChanged and
            ' AddDB_SelectionChanged do nothing while it is False.
            Ready = True
            ' Passing Me as sender makes Show_CheckedChanged handle all three filters, filling Qs
            ' for the first time from the current check states.
            Show_CheckedChanged(Me, Nothing)
            Translate()
            Me.cmdCancel.Focus()
        End Sub

        Private Sub AddDB_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

            Dim NewCount As Integer = 0
            Dim ChangedCount As Integer = 0
            Dim DuplicateCount As Integer = 0
            Dim Serializer As XmlSerializer
            Dim NewColumn As DataGridColumn

            ' Caps the grid at the primary screen size less a margin, but never below its minimum;
            ' on a 1920-pixel-wide screen the maximum width is 1856.
            dgvAddDB.MaxWidth = Math.Max(SystemParameters.PrimaryScreenWidth - 64, dgvAddDB.MinWidth)
            dgvAddDB.MaxHeight = Math.Max(SystemParameters.PrimaryScreenHeight - 256, dgvAddDB.MinHeight)
            dgvAddDB.MaxColumnWidth = SystemParameters.PrimaryScreenWidth
            Try
                ' Any failure to open or deserialise is caught and ignored, leaving AddDB empty,
                ' all counts zero and all three filters disabled.
                Using sourceXML As New StreamReader(CStr(Tag))
                    Serializer = New XmlSerializer(GetType(List(Of QuestionData)))
                    AddDB = CType(Serializer.Deserialize(sourceXML), List(Of QuestionData))
                End Using
            Catch ex As Exception
            End Try
            ' LevelFormat stays "0" when the archive is empty or unreadable. Both sides of the category
            ' comparison in AddDB_MouseDown use the same LevelFormat.
            If AddDB.Count > 0 Then LevelFormat = GetLevelFormat(AddDB)
            ' IDs must be unique within the archive: QsMaster.Add throws on a repeated key, and
            ' this loop is outside the Try.
            For Each ImportedQuestion In AddDB
                If ESCVbase.ContainsKey(ImportedQuestion.IDForSerialisation) Then
                    ' Only the question text decides between duplicate and modified; answers,
                    ' category and level are compared later, just for the popup in
                    ' AddDB_MouseDown.
                    If ESCVbase(ImportedQuestion.IDForSerialisation).Question = ImportedQuestion.Question Then
                        'ciò che viene dal DB è identico a quello che c'è già
                        QsMaster.Add(ImportedQuestion.IDForSerialisation, New QuestionMerger(False, CategoryListSerialise(ImportedQuestion.Category, ImportedQuestion.Level, LevelFormat), C_SameIDSameQ, ImportedQuestion.IDForSerialisation, ImportedQuestion.Question))
                        DuplicateCount += 1
                    Else
                        'ciò che viene dal DB ha lo stesso ID, ma è cambiato rispetto a quello che c'è già
                        QsMaster.Add(ImportedQuestion.IDForSerialisation, New QuestionMerger(True, CategoryListSerialise(ImportedQuestion.Category, ImportedQuestion.Level, LevelFormat), C_SameIDDifferentQ, ImportedQuestion.IDForSerialisation, ImportedQuestion.Question))
                        ChangedCount += 1

                    End If
                Else
                    'è una domanda nuova
                    QsMaster.Add(ImportedQuestion.IDForSerialisation, New QuestionMerger(True, CategoryListSerialise(ImportedQuestion.Category, ImportedQuestion.Level, LevelFormat), C_OK, ImportedQuestion.IDForSerialisation, ImportedQuestion.Question))
                    NewCount += 1
                End If
            Next

            ' The counts go into the check-box Tags for Translate to show; a kind with no entries
            ' has its filter unchecked and disabled so it cannot be shown empty.
            chkShowOK.Tag = Format(NewCount)
            If NewCount = 0 Then
                chkShowOK.IsEnabled = False
                chkShowOK.IsChecked = False
            End If
            chkShowSameIDDifferentQ.Tag = Format(ChangedCount)
            If ChangedCount = 0 Then
                chkShowSameIDDifferentQ.IsEnabled = False
                chkShowSameIDDifferentQ.IsChecked = False
            End If
            chkShowSameIDSameQ.Tag = Format(DuplicateCount)
            If DuplicateCount = 0 Then
                chkShowSameIDSameQ.IsEnabled = False
                chkShowSameIDSameQ.IsChecked = False
            End If
            ' Invert stays usable whenever anything was imported, while the other two activation
            ' buttons are enabled by AddDB_SelectionChanged from the live counts.
            cmdInvertActivation.IsEnabled = AddDB.Count > 0
            dgvAddDB.ItemsSource = Qs
            ' Initial sort is ascending on the third column's SortMemberPath; the other columns'
            ' arrows are cleared so only this one shows a sort direction.
            NewColumn = dgvAddDB.Columns(2)
            dgvAddDB.Items.SortDescriptions.Clear()
            dgvAddDB.Items.SortDescriptions.Add(New ComponentModel.SortDescription(NewColumn.SortMemberPath, ComponentModel.ListSortDirection.Ascending))
            For Each column As DataGridColumn In dgvAddDB.Columns
                column.SortDirection = Nothing
            Next
            NewColumn.SortDirection = ComponentModel.ListSortDirection.Ascending
            dgvAddDB.Items.Refresh()
        End Sub

        Private Sub AddDB_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs) Handles Me.SizeChanged

            ' Each axis is corrected once; after that the user may resize past the screen edge
            ' without the window moving again. On a 1920-pixel screen, Left 1500 and width 600
            ' reach 2100, so Left becomes 1320.
            If Moved.X = 0 Then
                If Me.Left + Me.ActualWidth > SystemParameters.PrimaryScreenWidth Then
                    Me.Left = Math.Max(0, SystemParameters.PrimaryScreenWidth - Me.ActualWidth)
                    Moved.X = 1
                End If
            End If

            If Moved.Y = 0 Then
                If Me.Top + Me.ActualHeight > SystemParameters.PrimaryScreenHeight Then
                    Me.Top = Math.Max(0, SystemParameters.PrimaryScreenHeight - Me.ActualHeight)
                    Moved.Y = 1
                End If
            End If
        End Sub

        Private Sub Activate_Changed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdActivateNone.Click, cmdActivateAll.Click, cmdInvertActivation.Click
            Dim i As Integer
            Dim Activate As Boolean = True

            ' Deactivate sets every target row False, Activate all sets True, and Invert flips
            ' each row on its own.
            If sender.Equals(cmdActivateNone) Then
                Activate = False
            End If
            For i = 0 To dgvAddDB.Items.Count - 1
                ' With fewer than two selected rows the action covers every row in the grid; with
                ' two or more it covers only the selected ones. Rows hidden by a filter are never
                ' touched, since Items holds only Qs.
                If dgvAddDB.SelectedItems.Count < 2 Or dgvAddDB.SelectedItems.Contains(dgvAddDB.Items(i)) Then
                    If sender.Equals(cmdInvertActivation) Then
                        Activate = Not CType(dgvAddDB.Items(i), QuestionMerger).Activated
                    End If
                    CType(dgvAddDB.Items(i), QuestionMerger).Activated = Activate
                End If
            Next
            ' Recounts so the button labels and the add total follow the new flags.
            AddDB_SelectionChanged(Me, Nothing)
        End Sub

        Private Sub AddDB_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles dgvAddDB.MouseDown

            If IsNothing(dgvAddDB.SelectedIndex) = False Then
                If dgvAddDB.SelectedIndex >= 0 Then
                    Dim Message As String
                    Dim g As QuestionMerger
                    g = dgvAddDB.SelectedItem
                    ' Conflicts is tested as a Boolean, so new entries (C_OK, zero) open no popup;
                    ' only modified (yellow border) and duplicate (red border) entries do.
                    If g.Conflicts Then
                        If g.Conflicts = C_SameIDDifferentQ Then
                            txtErrors.BorderBrush = Media.Brushes.Yellow
                            Message = D("A different question already exists with the same identifier of the selected one: ""$$$"".", -1).Replace("$$$", ESCVbase(g.ID).Question) & vbCrLf
                        Else
                            txtErrors.BorderBrush = Media.Brushes.Red
                            Message = D("The same question already exists with the same identifier of the selected one.", -1) & vbCrLf
                        End If
                        Message &= D("In category/level: ", -1)
                        ' Both category strings are built with the archive's LevelFormat, so the
                        ' same category and level compare equal here.
                        If g.Category = CategoryListSerialise(ESCVbase(g.ID).Category, ESCVbase(g.ID).Level, LevelFormat) Then
                            Message &= D("same.", -1) & vbCrLf
                        Else
                            Message &= """" & CategoryListSerialise(ESCVbase(g.ID).Category, ESCVbase(g.ID).Level, LevelFormat) & """." & vbCrLf
                        End If
                        Message &= D("Right answer", -1) & ": "
                        ' Answers(0) is reported as the right answer and the rest count as wrong
                        ' ones, so when the counts differ the existing entry's count minus one is
                        ' shown: 4 answers give "3.".
                        If AddDB(IndexOfQInListOfQD(g.ID, AddDB)).Answers(0) = ESCVbase(g.ID).Answers(0) Then
                            Message &= D("same.", -1) & vbCrLf
                        Else
                            Message &= """" & ESCVbase(g.ID).Answers(0) & """." & vbCrLf
                        End If
                        Message &= D("Wrong answers", -1) & ": "
                        If AddDB(IndexOfQInListOfQD(g.ID, AddDB)).Answers.Count = ESCVbase(g.ID).Answers.Count Then
                            Message &= D("same quantity.", -1)
                        Else
                            Message &= Format(ESCVbase(g.ID).Answers.Count - 1) & "."
                        End If
                        txtErrors.Text = Message
                        popErrors.IsOpen = True
                    End If
                End If
            End If
        End Sub

        Private Sub AddDB_SelectionChanged(ByVal sender As Object, ByVal e As Object) Handles dgvAddDB.SelectionChanged, dgvAddDB.CellEditEnding

            Dim i As Integer
            Dim ActiveCount As Integer = 0
            Dim Visible As Integer = 0
            If Ready Then

                For i = 0 To dgvAddDB.Items.Count - 1
                    ' Same target rule as Activate_Changed: all rows when fewer than two are
                    ' selected, else only the selected ones. Visible counts the targets and
                    ' ActiveCount the activated ones among them; with 5 targets and 2 active, both
                    ' Deactivate all and Activate all are enabled and labelled "[5]".
                    If dgvAddDB.SelectedItems.Count < 2 Or dgvAddDB.SelectedItems.Contains(dgvAddDB.Items(i)) Then
                        If CType(dgvAddDB.Items(i), QuestionMerger).Activated Then
                            ActiveCount += 1
                        End If
                        Visible += 1
                    End If
                Next
                cmdActivateNone.IsEnabled = ActiveCount > 0
                If cmdActivateNone.IsEnabled Then
                    lblActivateNone.Content = D("Deactivate all", -1) & " [" & Format(Visible) & "]"
                Else
                    lblActivateNone.Content = D("Deactivate all", -1)
                End If
                lblInvertActivation.Content = D("Invert", -1) & " [" & Format(Visible) & "]"
                cmdActivateAll.IsEnabled = ActiveCount < Visible
                If cmdActivateAll.IsEnabled Then
                    lblActivateAll.Content = D("Activate all", -1) & " [" & Format(Visible) & "]"
                Else
                    lblActivateAll.Content = D("Activate all", -1)
                End If

                ' The add total is recounted from zero over QsMaster rather than the grid, after
                ' copying each shown row's flag back by ID, so activated entries hidden by a
                ' filter still count.
                ActiveCount = 0
                'residuati su QsMaster gli attivati: espressi in numeri [«attivati»]
                For Each quemer In Qs
                    QsMaster(quemer.ID).Activated = quemer.Activated
                Next
                For Each QM In QsMaster
                    If QM.Value.Activated Then
                        ActiveCount += 1
                    End If
                Next
                cmdAddQs.IsEnabled = ActiveCount > 0
                ' The vbCrLf in the text passed to D is replaced with a space for this label.
                lblAddQs.Content = D("Add active" & vbCrLf & "questions", -1).Replace(vbCrLf, " ") & " [" & Format(ActiveCount) & "]"

            End If
        End Sub

        Private Sub AddQs_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAddQs.Click

            Dim i As Integer
            Dim NewID As String
            Dim SelectedQs As Integer = 0
            Dim Act As KeyValuePair(Of String, QuestionMerger)

            ' SelectedQs counts activated entries across QsMaster, including those currently
            ' hidden by the filters, and is the number reported at the end.
            For Each Act In QsMaster
                If Act.Value.Activated Then
                    SelectedQs += 1
                End If
            Next
            ' DialogResult is True on both exits, including the one that adds nothing, so the
            ' outcome is told apart only by ResultString.
            DialogResult = True
            ' The cap applies unless user name and address are both set and Decrypt of the stored
            ' password with the address equals the user name. With 95 questions already in
            ' ESCVbase and 6 selected, 101 exceeds 100 and nothing is added.
            If String.IsNullOrEmpty(Options.UserName) OrElse
               String.IsNullOrEmpty(Options.UserAddress) OrElse
               Decrypt(Options.UserPassword, Options.UserAddress) <> Options.UserName Then
                If ESCVbase.Count + SelectedQs > 100 Then
                    ResultString = D("Sorry, the archive of this demo version of RALMEVAN may contain a maximum of ### questions: please, consider making a donation or actively contributing in the development of RALMEVAN if you are interested in the unrestricted version.", -1).Replace("###", Format(100))
                    Me.Close()
                    Exit Sub
                End If

            End If
            For Each Act In QsMaster
                If Act.Value.Activated Then
                    i = IndexOfQInListOfQD(Act.Key, AddDB)
                    ' New entries keep their archive ID; modified and duplicate ones get a fresh
                    ' key from modRALMEVAN.NewID, since ESCVbase already holds their ID and Add
                    ' would throw on it.
                    If Act.Value.Conflicts = C_OK Then
                        NewID = Act.Key
                    Else
                        NewID = modRALMEVAN.NewID(ESCVbase)
                    End If
                    ' The stored QuestionData takes answers, category, level and question from the
                    ' archive entry, with both Boolean flags False.
                    ESCVbase.Add(NewID, New QuestionData(AddDB(i).Answers, AddDB(i).Category, False, False, NewID, AddDB(i).Level, AddDB(i).Question))
                End If
            Next
            ResultString = D("Questions added: ###.", -1).Replace("###", Format(SelectedQs))
            Close()
        End Sub

        Private Sub Show_CheckedChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkShowOK.Checked, chkShowOK.Unchecked, chkShowSameIDDifferentQ.Checked, chkShowSameIDDifferentQ.Unchecked, chkShowSameIDSameQ.Checked, chkShowSameIDSameQ.Unchecked
            Dim i As Integer

            If Ready Then

                ' Sender Me, used from ContentRendered, processes all three filters; a check-box
                ' event processes only its own kind.
                If sender.Equals(chkShowOK) Or sender.Equals(Me) Then
                    ' Checking adds every QsMaster entry of that kind; no row of that kind is in
                    ' Qs while its box is unchecked, so none is added twice.
                    If chkShowOK.IsChecked Then
                        For Each Act As KeyValuePair(Of String, QuestionMerger) In QsMaster
                            If Act.Value.Conflicts = C_OK Then
                                Me.Qs.Add(Act.Value)
                            End If
                        Next
                    Else
                        ' Removal runs backward so RemoveAt does not shift the rows not yet
                        ' visited.
                        i = Qs.Count - 1
                        Do While i >= 0
                            If Qs(i).Conflicts = C_OK Then
                                Qs.RemoveAt(i)
                            End If
                            i -= 1
                        Loop
                    End If
                End If

                If sender.Equals(chkShowSameIDDifferentQ) Or sender.Equals(Me) Then
                    If chkShowSameIDDifferentQ.IsChecked Then
                        For Each Act As KeyValuePair(Of String, QuestionMerger) In QsMaster
                            If Act.Value.Conflicts = C_SameIDDifferentQ Then
                                Me.Qs.Add(Act.Value)
                            End If
                        Next
                    Else
                        i = Qs.Count - 1
                        Do While i >= 0
                            If Qs(i).Conflicts = C_SameIDDifferentQ Then
                                Qs.RemoveAt(i)
                            End If
                            i -= 1
                        Loop
                    End If
                End If

                If sender.Equals(chkShowSameIDSameQ) Or sender.Equals(Me) Then
                    If chkShowSameIDSameQ.IsChecked Then
                        For Each Act As KeyValuePair(Of String, QuestionMerger) In QsMaster
                            If Act.Value.Conflicts = C_SameIDSameQ Then
                                Me.Qs.Add(Act.Value)
                            End If
                        Next
                    Else
                        i = Qs.Count - 1
                        Do While i >= 0
                            If Qs(i).Conflicts = C_SameIDSameQ Then
                                Qs.RemoveAt(i)
                            End If
                            i -= 1
                        Loop
                    End If
                End If
                ' Recounts for the new set of rows, then re-applies an ascending sort on the
                ' Category property.
                AddDB_SelectionChanged(Me, Nothing)
                dgvAddDB.Items.SortDescriptions.Clear()
                dgvAddDB.Items.SortDescriptions.Add(New ComponentModel.SortDescription("Category", ComponentModel.ListSortDirection.Ascending))
                dgvAddDB.Items.Refresh()
            End If
        End Sub

    End Class
