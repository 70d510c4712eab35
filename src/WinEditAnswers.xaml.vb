' Shows the scanned answer sheets of a test's questionnaires and lets the user correct each one's
' given answers, either by clicking answer squares on the image or by typing in the grid. On load,
' qualifying entries of Test.Contents are copied into TC, and all edits touch only these copies.
' Changing the grid selection loads and renders that questionnaire's sheet. After every edit,
' ButtonEnabler compares TC with Test to enable OK. OK writes the answers back by ID; closing with
' pending changes asks for confirmation.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Input
Imports Emgu.CV
Imports Emgu.CV.Structure

Public Class winEditAnswers
    ''' <summary>
    ''' Last sheet image loaded by ShowQuestionnaire; clicks are measured against its pixel size.
    ''' </summary>
    Private AnswersSheet As Image(Of Bgr, Byte)
    Private Data As EditAnswersData
    ''' <summary>
    ''' Window height not taken by the image, measured once the content is rendered; -1 means not
    ''' yet measured.
    ''' </summary>
    Private DeltaHeight As Integer = -1
    Private PageData As LaTeXdata = InitialiseLaTeXData()
    Private Ready As Boolean = False
    ''' <summary>
    ''' Working copies of the questionnaires shown in the grid and bound as its ItemsSource.
    ''' </summary>
    Private TC As New ObservableCollection(Of QuestionnaireContents)

    ''' <summary>
    ''' Enables OK only while at least one copy's GivenAnswers differs from its source entry in
    ''' Test, found by ID. With an empty TC, OK stays disabled.
    ''' </summary>
    Private Sub ButtonEnabler()
        Dim I As Integer
        Dim Modifications As Boolean = False

        For I = 0 To TC.Count - 1
            If TC(I).GivenAnswers <> Test.Contents(IndexOfQuestionnaireContent(TC(I).ID, Test)).GivenAnswers Then
                Modifications = True
            End If
        Next I
        cmdOK.IsEnabled = Modifications
    End Sub

    ''' <summary>
    ''' Euclidean distance between two points; for example, (0,0) and (3,4) give 5.
    ''' </summary>
    Private Function Modulus(P1 As Point, P2 As Point) As Double
        Return Math.Sqrt(((P2.X - P1.X) * (P2.X - P1.X)) + ((P2.Y - P1.Y) * (P2.Y - P1.Y)))
    End Function

    ''' <summary>
    ''' Reloads the sheet image for the ID and renders it over the currently selected row's answers.
    ''' The image is drawn only when the selected row matches the ID; otherwise the window beeps and
    ''' closes.
    ''' </summary>
    Private Sub ShowQuestionnaire(ID As Integer)
        Dim Extension As String

        ' Every existing extension is loaded in turn, so with several files present the last match
        ' wins: .png over .jpg over .jpeg. If none exists, the previous image stays.
        For Each Extension In {".jpeg", ".jpg", ".png"}
            If System.IO.File.Exists(Options.PathCourse & "ESCVtest " & Data.TestLabel & "\ID" & Format(ID, "000") & Extension) Then
                AnswersSheet = New Image(Of Bgr, Byte)(Options.PathCourse & "ESCVtest " & Data.TestLabel & "\ID" & Format(ID, "000") & Extension)
            End If
        Next Extension

        If dgvQuestionnaires.SelectedIndex >= 0 AndAlso TC(dgvQuestionnaires.SelectedIndex).ID = ID Then
            ' The GDI bitmap handle is converted into a WPF BitmapSource so the Image control can
            ' show it.
            imgAnswers.Source = System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(PrepareOutputFrame(AnswersSheet, TC(dgvQuestionnaires.SelectedIndex), PageData).ToBitmap().GetHbitmap(), IntPtr.Zero, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())
        Else
            Beep()
            Close()
        End If
    End Sub

    Private Sub Translate()
        Title = D("Show answers' sheets [$$$]").Replace(" [$$$]", " - ") & "RALMEVAN by ZaldeRia"
        clmID.Header = D("ID:").Replace(":", "")
        clmFamilyName.Header = D("Family name")
        clmGivenName.Header = D("Given name")
        clmGivenAnswers.Header = D("Given answers")
        lblOK.Content = D("_OK")
        lblCancel.Content = D("_Cancel")
    End Sub

    ''' <summary>
    ''' Pending changes are signalled by the OK button being enabled, so only then is the user
    ''' asked. Answering No cancels the close.
    ''' </summary>
    Private Sub EditAnswers_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If cmdOK.IsEnabled AndAlso MsgBox(D("All changes will be lost. Are you sure?"), vbYesNo Or vbQuestion Or vbDefaultButton2, Title) = MsgBoxResult.No Then e.Cancel = True
    End Sub

    Private Sub EditAnswers_ContentRendered(sender As Object, e As EventArgs) Handles MyBase.ContentRendered
        ' Records how much of the window height is not the image, so SizeChanged can give the
        ' image all the remaining height.
        DeltaHeight = CInt(Me.ActualHeight - imgAnswers.ActualHeight)
        Ready = True
    End Sub

    Private Sub EditAnswers_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim i As Integer
        Dim P As Integer
        Dim ReselectID As Integer = -1

        If IsNothing(Tag) Then
            Beep()
            Close()
        End If
        Translate()
        ' Tag carries the dialog's parameters: the test label, the ID to preselect and an optional
        ' image height.
        Data = CType(Tag, EditAnswersData)
        For P = 0 To Test.Contents.Count - 1
            ' Only questionnaires that have a sheet image in any of the three formats and are not
            ' marked manually are listed.
            If (IO.File.Exists(Options.PathCourse & "ESCVtest " & Data.TestLabel & "\ID" & Format(Test.Contents(P).ID, "000") & ".png") Or
                IO.File.Exists(Options.PathCourse & "ESCVtest " & Data.TestLabel & "\ID" & Format(Test.Contents(P).ID, "000") & ".jpg") Or
                IO.File.Exists(Options.PathCourse & "ESCVtest " & Data.TestLabel & "\ID" & Format(Test.Contents(P).ID, "000") & ".jpeg")) And
                Not Test.Contents(P).ManualMark Then
                ' Fields are copied one by one, including the answer order list and the student
                ' names, so editing TC leaves Test.Contents untouched until OK.
                TC.Add(New QuestionnaireContents)
                TC(TC.Count - 1).ID = Test.Contents(P).ID
                TC(TC.Count - 1).GivenAnswers = Test.Contents(P).GivenAnswers
                TC(TC.Count - 1).RightAnswers = Test.Contents(P).RightAnswers
                For i = 0 To Test.Contents(P).AnswersOrder.Count - 1
                    TC(TC.Count - 1).AnswersOrder.Add(Test.Contents(P).AnswersOrder(i))
                Next i
                If Not IsNothing(Test.Contents(P).Student) Then
                    TC(TC.Count - 1).Student = New StudentData
                    TC(TC.Count - 1).Student.FamilyName = Test.Contents(P).Student.FamilyName
                    TC(TC.Count - 1).Student.GivenName = Test.Contents(P).Student.GivenName
                End If
                TC(TC.Count - 1).UseAsID = Test.Contents(P).UseAsID
                ' Remembers the grid position of the questionnaire whose ID was requested, so it
                ' can be selected after binding.
                If Test.Contents(P).ID = Data.ID Then ReselectID = TC.Count - 1
            End If
        Next P
        If Test.UseNames Then
            clmFamilyName.Visibility = Visibility.Visible
            clmGivenName.Visibility = Visibility.Visible
        Else
            clmFamilyName.Visibility = Visibility.Collapsed
            clmGivenName.Visibility = Visibility.Collapsed
        End If
        If Data.ImageHeight > 0 Then imgAnswers.Height = Data.ImageHeight
        dgvQuestionnaires.ItemsSource = TC
        If ReselectID >= 0 Then
            dgvQuestionnaires.SelectedIndex = ReselectID
            ShowQuestionnaire(TC(ReselectID).ID)
        End If
        dgvQuestionnaires.Focus()
        ButtonEnabler()
    End Sub

    Private Sub EditAnswers_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        If Ready And DeltaHeight >= 0 Then
            imgAnswers.Height = Me.ActualHeight - DeltaHeight
            ' Only in a normal window state is the minimum width fixed to the image width plus
            ' room for the two buttons.
            If Me.WindowState = WindowState.Normal Then Me.MinWidth = imgAnswers.ActualWidth + 1.5 * cmdOK.ActualWidth + cmdCancel.ActualWidth
        End If
    End Sub

    ''' <summary>
    ''' Toggles the answer square nearest to the click. The click is first converted to sheet
    ''' coordinates with a 0.1 scale and an upward Y axis.
    ''' </summary>
    Private Sub Answers_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles imgAnswers.MouseLeftButtonDown
        Dim I As Integer = -1
        Dim Q As Double
        Dim MinDistance As Double = Double.MaxValue
        Dim V As String
        Dim Y As Integer
        Dim Z As Integer
        Dim Pointed As Point = e.GetPosition(imgAnswers)
        Dim Choice As Integer = -1

        If dgvQuestionnaires.SelectedIndex >= 0 Then
            ' Example: a 2000×2800 sheet shown at 500×700 is scaled by 4. A click at (50,100)
            ' becomes X = 0.1×50×4 = 20 and Y = 0.1×(2800−100×4) = 240.
            Pointed.X = 0.1 * Pointed.X * AnswersSheet.Width / imgAnswers.ActualWidth
            Pointed.Y = 0.1 * (AnswersSheet.Height - Pointed.Y * AnswersSheet.Height / imgAnswers.ActualHeight)
            ' Searches every square of every question; the question count is the length of
            ' RightAnswers, and each question's option count is the length of its AnswersOrder
            ' entry.
            For Z = 1 To Len(TC(dgvQuestionnaires.SelectedIndex).RightAnswers)
                For Y = 1 To TC(dgvQuestionnaires.SelectedIndex).AnswersOrder(Z - 1).Count
                    Q = Modulus(SquareCentre(Z, Y, PageData), Pointed)
                    If Q < MinDistance Then
                        MinDistance = Q
                        Choice = Y
                        I = Z
                    End If
                Next Y
            Next Z
            If I > 0 And Choice > 0 Then
                Q = Modulus(SquareCentre(I, Choice, PageData), Pointed)
                ' Inside about 5.625 units of a square's centre, the click toggles that answer:
                ' picking the already given letter clears it to "_", and any other letter replaces
                ' it.
                If Q < 6.75 / 1.2 Then
                    If Mid(TC(dgvQuestionnaires.SelectedIndex).GivenAnswers, I, 1) = Mid(AnswerChars, Choice, 1) Then
                        V = "_"
                    Else
                        V = Mid(AnswerChars, Choice, 1)
                    End If
                ElseIf Choice = 1 And Q < 15 Then
                    V = "0"
                Else
                    V = Mid(TC(dgvQuestionnaires.SelectedIndex).GivenAnswers, I, 1)
                End If
                Mid(TC(dgvQuestionnaires.SelectedIndex).GivenAnswers, I, 1) = V
                ShowQuestionnaire(TC(dgvQuestionnaires.SelectedIndex).ID)
                ButtonEnabler()
            End If
        End If
    End Sub

    Private Sub OK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        Dim i As Integer

        For i = 0 To TC.Count - 1
            Test.Contents(IndexOfQuestionnaireContent(TC(i).ID, Test)).GivenAnswers = TC(i).GivenAnswers
        Next i
        ' OK is disabled first, so the Closing handler triggered by setting DialogResult does not
        ' ask for confirmation.
        cmdOK.IsEnabled = False
        DialogResult = True
    End Sub

    Private Sub Questionnaires_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles dgvQuestionnaires.CellEditEnding
        ' The typed text is padded with spaces or cut to exactly NumberOfQuestions characters
        ' before conversion. For 4 questions, "AB" becomes "AB  ". Afterwards "|" is removed, "×"
        ' becomes "0" and blanks become "_". Empty text is left as it is.
        If Not String.IsNullOrEmpty(TC(dgvQuestionnaires.SelectedIndex).GivenAnswers) Then TC(dgvQuestionnaires.SelectedIndex).GivenAnswers = GAPublicConverter(Strings.Left(TC(dgvQuestionnaires.SelectedIndex).GivenAnswers & StrDup(Test.NumberOfQuestions, " "), Test.NumberOfQuestions), TC(dgvQuestionnaires.SelectedIndex).AnswersOrder).Replace("|", "").Replace("×", "0").Replace(" ", "_")
        ButtonEnabler()
        ShowQuestionnaire(TC(dgvQuestionnaires.SelectedIndex).ID)
    End Sub

    Private Sub Questionnaires_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles dgvQuestionnaires.SelectionChanged
        Dim ID As Integer = -1

        ' Only the first newly selected row is shown; deselection leaves ID at -1 and shows
        ' nothing.
        If e.AddedItems.Count > 0 Then ID = CType(e.AddedItems(0), QuestionnaireContents).ID
        If ID >= 0 Then ShowQuestionnaire(ID)
    End Sub

End Class
