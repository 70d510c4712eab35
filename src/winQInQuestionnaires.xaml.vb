' Shows, for a chosen questionnaire and question number, which question sits at that position,
' with its text and category path. It then lists every questionnaire in the shared Test that
' contains the same question, with its position, the optional names and how the answer there was
' assessed. Loaded fills both combo boxes. Each selection change, and each activation of the
' window, rebuilds the label, the text box and the grid from Test.
Imports System.Windows

Public Class winQInQuestionnaires

    Private Sub Translate()

        ' The translated text spans several lines, so line breaks become spaces and the ellipsis
        ' is removed to make a one-line title.
        Title = D("Search" & vbCrLf & "question in" & vbCrLf & "questionnaires...", -1).Replace(vbCrLf, " ").Replace("...", "") & " - RALMEVAN by Alex Sample"
        lblID.Content = D("ID:", -1)
        lblQuestionNumber.Content = D("Question number:", -1)
        lblQuestion.Content = D("Question:", -1)
        clmID.Header = D("ID:", -1).Replace(":", "")
        clmFamilyName.Header = D("Family name", -1)
        clmGivenName.Header = D("Given name", -1)
        clmQuestionNumber.Header = D("#Q", -1)
        clmAssessment.Header = D("Ass.", -1)
        clmAnswer.Header = D("Given answer", -1)
        lblCancel.Content = D("_Close", -1)

    End Sub

    Private Sub QInQuestionnaires_Activated(ByVal sender As Object, ByVal e As System.EventArgs) _
      Handles Me.Activated

        ' Re-runs the search with the current selections, so the grid is rebuilt whenever the
        ' window is activated. Nothing happens until both boxes have a selection.
        Question_TextChanged(Me, Nothing)

    End Sub

    Private Sub QsInQuestionnaires_Loaded(ByVal sender As Object, ByVal e As System.EventArgs) _
      Handles MyBase.Loaded

        Dim i As Integer
        Dim sOutput As String

        If Test.UseNames Then
            clmFamilyName.Visibility = Visibility.Visible
            clmGivenName.Visibility = Visibility.Visible
        Else
            clmFamilyName.Visibility = Visibility.Collapsed
            clmGivenName.Visibility = Visibility.Collapsed
        End If

        Translate()

        For Each Questionnaire As QuestionnaireContents In Test.Contents
            ' Entries begin with the zero-padded ID, for example "007 (…)". The search later reads
            ' that leading number back with Val.
            sOutput = Format(Questionnaire.ID, "000")
            If Test.UseNames Then
                sOutput &= " (" & ActualFamilyName(Questionnaire.ID, Test, "→")
                ' The given name is added only when it is non-empty, which avoids a dangling
                ' comma.
                If Not String.IsNullOrEmpty(ActualGivenName(Questionnaire.ID, Test, "")) Then _
                  sOutput &= ", " & ActualGivenName(Questionnaire.ID, Test, "")
                sOutput &= ")"
            End If
            cboID.Items.Add(sOutput)
        Next
        For i = 1 To Test.NumberOfQuestions
            cboQuestionNumber.Items.Add(Format(i))
        Next
        cboID.Focus()

    End Sub

    Private Sub Question_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) _
        Handles cboID.SelectionChanged, cboQuestionNumber.SelectionChanged

        Dim c As String
        Dim i, n As Integer

        Dim s As String = D("Question:", -1).Replace(":", "") & " ["

        If IsNothing(cboID.SelectedItem) Or IsNothing(cboQuestionNumber.SelectedItem) Then Exit Sub
        ' Val takes the leading digits of the item text, so "012 (…)" yields 12. Anything reading
        ' below 1 aborts the search.
        If CInt(Val(cboID.SelectedItem.ToString)) < 1 Or CInt(Val(cboQuestionNumber.SelectedItem.ToString)) < 1 Then Exit Sub
        dgvQsFound.Items.Clear()
        Dim iID As Integer = CInt(Val(cboID.SelectedItem.ToString))
        Dim iNum As Integer = CInt(Val(cboQuestionNumber.SelectedItem.ToString))
        ' Question numbers are 1-based but QuestionsID is 0-based, so position 3 reads index 2. sQ
        ' is the question identifier stored at that position.
        Dim sQ As String = Test.Contents(IndexOfQuestionnaireContent(iID, Test)).QuestionsID(iNum - 1)

        i = IndexOfQInListOfQD(sQ, Test.Questions)
        If i >= 0 Then
            txtQuestion.Text = Test.Questions(i).Question
            For Each c In Test.Questions(i).Category
                s &= c & "/"
            Next
        Else
            txtQuestion.Text = ""
        End If
        ' Categories are joined with "/" inside brackets, so categories X and Y give "Question
        ' [X/Y]:". When no category was added, s still ends with "[" and the plain label is used
        ' instead.
        If s.EndsWith("/") Then
            s = Strings.Left(s, Len(s) - 1) & "]:"
        Else
            s = D("Question:", -1)
        End If
        lblQuestion.Content = s
        i = IndexOfQInListOfQD(sQ, Test.Questions)
        If i >= 0 Then
            For Each q As QuestionnaireContents In Test.Contents
                ' Each questionnaire holding sQ becomes one row. Its position is the first
                ' occurrence found by IndexOf, plus 1.
                If q.QuestionsID.Contains(sQ) Then
                    Dim fO As New QsInQuestionnaires With {.QuestionnaireID = Format(q.ID, "000"),
                                                           .QuestionNumber = q.QuestionsID.IndexOf(sQ) + 1}
                    If Test.UseNames Then
                        fO.FamilyName = ActualFamilyName(q.ID, Test, "→")
                        fO.GivenName = ActualGivenName(q.ID, Test, "")
                    End If
                    ' GivenAnswers holds one character per question position. A string too short
                    ' to reach this position marks the questionnaire as not assessed.
                    If Len(q.GivenAnswers) > q.QuestionsID.IndexOf(sQ) Then
                        Select Case Mid(q.GivenAnswers, q.QuestionsID.IndexOf(sQ) + 1, 1)
                            Case "0"
                                fO.Assessment = "✕"
                                fO.Answer = D("[null answer]", -1)
                            Case "_"
                                fO.Assessment = "Ø"
                                fO.Answer = D("[empty answer]", -1)
                            Case Else
                                If AnswerChars.Contains(Mid(q.GivenAnswers, q.QuestionsID.IndexOf(sQ) + 1, 1)) Then
                                    ' The given letter is an A-based index into this question's
                                    ' AnswersOrder string, and the character found there is an
                                    ' a-based index into the question's Answers. For example,
                                    ' given "C" reads the third character; "a" there gives n=0,
                                    ' the correct answer, while "c" gives n=2 and shows Answers(2)
                                    ' as wrong.
                                    n = AscW(Mid(q.AnswersOrder(q.QuestionsID.IndexOf(sQ)),
                                                 AscW(Mid(q.GivenAnswers, q.QuestionsID.IndexOf(sQ) + 1, 1)) - AscW("A"c) + 1, 1)) -
                                        AscW("a"c)
                                    If n = 0 Then
                                        fO.Assessment = "✓"
                                        fO.Answer = Test.Questions(i).Answers(0)
                                    ElseIf n > 0 And n < Test.Questions(i).Answers.Count Then
                                        fO.Assessment = "✕"
                                        fO.Answer = Test.Questions(i).Answers(n)
                                    End If
                                End If
                        End Select
                    Else
                        fO.Assessment = "?"
                        fO.Answer = D("[questionnaire not assessed]", -1)
                    End If
                    dgvQsFound.Items.Add(fO)
                End If
            Next
        End If

    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) _
        Handles cmdCancel.Click

        Close()

    End Sub

End Class
