' Builds each questionnaire's question list, shuffled answer order and answer key, then turns the
' marked questionnaires in Test.Contents into a LaTeX report of how often each answer was chosen.
' For each question, CreateQuestionnaireContents stores a string of lowercase original-answer
' letters in printed order. CreateQuestionsStatistics reads that same string back to map a printed
' choice onto the original answer, and both treat original answer 'a' (index 0) as the right one.
' Randomness comes from VB's Rnd, and both functions read the shared Test state.
Imports System.IO, System.Text
Imports System.Windows.Markup, System.Xaml
Imports Emgu.CV, Emgu.CV.CvEnum, Emgu.CV.OCR, Emgu.CV.Structure
Imports System.Text.Json

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Public Function CreateQuestionnaireContents(QnID As Integer) As QuestionnaireContents

        'inputs: the questions, their order, the determination of the right answer
        Dim QuestionsID, RandomisedA, AnswerABCDE As String
        Dim MyRandom As Integer
        ' QnID counts from 1, since the student copied below is taken from Students(QnID - 1).
        Dim qn As New QuestionnaireContents With {.ID = QnID, .QuestionsID = CreateListOfQs}     'random order of questions

        'determine the order of the answers:
        For Each QuestionsID In qn.QuestionsID
            RandomisedA = AnswerChars.ToLowerInvariant

            ' Takes one lowercase letter per answer, so a question with three answers starts from
            ' the first three letters of AnswerChars.
            AnswerABCDE = Strings.Left(RandomisedA, Test.Questions(IndexOfQInListOfQD(QuestionsID, Test.Questions)).Answers.Count)
            If Test.NumberOfAnswers <> 0 Then   'the questionnaire may have a fixed number of answers: randomly remove answers
                Do While Len(AnswerABCDE) > Math.Abs(Test.NumberOfAnswers)
                    ' The removal index runs from 1 to length-1, so the first letter, original
                    ' answer 'a', is never dropped. With NumberOfAnswers of 3 or -3, a five-answer
                    ' question keeps 'a' plus two others picked at random.
                    AnswerABCDE = AnswerABCDE.Remove(CInt(1 + Math.Floor((Len(AnswerABCDE) - 1) * Rnd())), 1)
                Loop
            End If

            RandomisedA = ""
            ' Each pass moves one randomly chosen remaining letter to the end of RandomisedA, so
            ' every kept letter appears exactly once, in random order.
            Do While Not String.IsNullOrEmpty(AnswerABCDE)
                MyRandom = CInt(Math.Floor(Len(AnswerABCDE) * Rnd()))
                RandomisedA += Mid(AnswerABCDE, MyRandom + 1, 1)
                AnswerABCDE = AnswerABCDE.Remove(MyRandom, 1)
            Loop

            ' The position of each letter in this string is the printed position of that original
            ' answer, and the statistics below depend on that mapping.
            qn.AnswersOrder.Add(RandomisedA)

            'register the right answer:
            qn.RightAnswers += Mid(AnswerChars,
                                   InStr(RandomisedA,
                                         "a"), 1)
        Next

        ' Questionnaires numbered beyond the student list get no student. Otherwise the student's
        ' fields are copied into a new StudentData rather than sharing the list entry.
        If Test.UseNames AndAlso Test.Students.Count >= QnID Then
            qn.Student = New StudentData With {.Compensation = Test.Students(QnID - 1).Compensation,
                                               .FamilyName = Test.Students(QnID - 1).FamilyName,
                                               .GivenName = Test.Students(QnID - 1).GivenName,
                                               .Status = Test.Students(QnID - 1).Status,
                                               .UseAlternativeFont = Test.Students(QnID - 1).UseAlternativeFont,
                                               .Withdrawn = Test.Students(QnID - 1).Withdrawn}
        End If

        Return qn
    End Function

    'how many times each answer was given
    Private Function CreateQuestionsStatistics(Indentation As Integer) As String
        Dim Lv, LvFormat As String
        Dim ACat As List(Of String)
        Dim GivenAnswer As Char
        Dim AnswerIndex, QID, i, Count As Integer
        Dim Sortie As String
        'key: question and category ID, value:
        'data(0) = number of times the question and category have been assessed (should correspond to the number of valid questionnaires)
        'data(1) = number of times the question/category has received a null answer
        'data(2) = number of times the question/category has been left blank
        'data(3) = number of times the question/category has received a right answer
        'data(4) = number of times the first wrong answer was given, etc
        Dim data As New SortedDictionary(Of String, Dictionary(Of String, List(Of Integer)))

        LvFormat = GetLevelFormat(Test.Questions)

        For Each QnC In Test.Contents
            ' Only questionnaires with an answer for every question, or with a manual mark, are
            ' counted, so partly read sheets do not skew the figures.
            If Len(QnC.GivenAnswers) = Test.NumberOfQuestions Or QnC.ManualMark Then
                For Each QuestionID As String In QnC.QuestionsID
                    QID = IndexOfQInListOfQD(QuestionID, Test.Questions)
                    ' Questions are grouped by serialised category, plus the formatted level
                    ' unless levels are ignored. The SortedDictionary then orders the report by
                    ' this key.
                    Lv = CategoryListSerialise(Test.Questions(QID).Category)
                    If Not Test.IgnoreLevels Then Lv &= " / " & Format(Test.Questions(QID).Level, LvFormat)

                    'add the new entry if necessary
                    If Not data.ContainsKey(Lv) Then data.Add(Lv, New Dictionary(Of String, List(Of Integer)))
                    ' A new list gets Answers.Count + 3 slots, and slot 0 starts at 1 because this
                    ' occurrence already counts as one assessment.
                    If Not data(Lv).ContainsKey(QuestionID) Then
                        data(Lv).Add(QuestionID, New List(Of Integer))
                        data(Lv)(QuestionID).Add(1)
                        For i = 1 To Test.Questions(QID).Answers.Count + 2
                            data(Lv)(QuestionID).Add(0)
                        Next
                    Else
                        data(Lv)(QuestionID)(0) += 1
                    End If

                    ' The given answer is read at the question's position within this
                    ' questionnaire, not within Test.Questions.
                    GivenAnswer = CChar(Mid(QnC.GivenAnswers, QnC.QuestionsID.IndexOf(QuestionID) + 1, 1))
                    ' A '0' maps to slot 1 (null) and '_' to slot 2 (blank). A letter maps to its
                    ' printed position from 'A', and anything below 'A' is also counted as blank.
                    Select Case GivenAnswer
                        Case "0"c
                            AnswerIndex = -2
                        Case "_"c
                            AnswerIndex = -1
                        Case Else
                            AnswerIndex = AscW(GivenAnswer) - AscW("A"c)
                            If AnswerIndex < 0 Then AnswerIndex = -1
                    End Select

                    If AnswerIndex >= 0 Then
                        ' Converts the printed position into the original answer index. For
                        ' example, given 'B' with order "cab", the second letter 'a' gives 0,
                        ' which lands in slot 3, the right answer.
                        AnswerIndex = AscW(Mid(QnC.AnswersOrder(QnC.QuestionsID.IndexOf(QuestionID)), AnswerIndex + 1, 1)) _
                            - AscW("a"c)
                    End If

                    ' Grows the list with zeros whenever an index falls past its end, so the
                    ' increment below cannot go out of range.
                    If data(Lv)(QuestionID).Count <= AnswerIndex + 3 Then
                        For i = data(Lv)(QuestionID).Count To AnswerIndex + 3
                            data(Lv)(QuestionID).Add(0)
                        Next
                    End If
                    data(Lv)(QuestionID)(AnswerIndex + 3) += 1
                Next
            End If
        Next

        ' With no counted questionnaire, the result is an empty string rather than an empty
        ' enumerate.
        If data.Count > 0 Then Sortie = Space(Indentation) & "\begin{enumerate}[leftmargin=*,parsep=3ex]" & vbNewLine Else Sortie = ""
        For Each LvEntry In data
            ' The category's lines are joined with LaTeX line breaks, and the last line carries
            ' the question count.
            ACat = FormatCategory(AddLvl(LvEntry.Key), 88)
            Sortie &= Space(Indentation + 2) & "\item "
            For QID = 0 To ACat.Count - 2
                Sortie &= ACat(QID) & "\\"
            Next
            Sortie &= ACat(ACat.Count - 1) & " [" & D("### questions", -1).Replace("###", Format(LvEntry.Value.Count, "")) & "]" & vbNewLine
            Sortie &= Space(Indentation + 2) & "\begin{enumerate}[label=\theenumi.\arabic*.,leftmargin=*,parsep=1.5ex]" & vbNewLine
            For Each Qn In LvEntry.Value
                ' "\%" in question and answer texts is replaced by the \RALMEVANPercent macro, the
                ' same one used for the percentages below.
                Sortie &= Space(Indentation + 4) & "\item " & Test.Questions(IndexOfQInListOfQD(Qn.Key, Test.Questions)).Question.Replace("\%", "\RALMEVANPercent") & "\\" & vbNewLine
                Sortie &= Space(Indentation + 6) & D("Question assessed in ### questionnaires.", -1).Replace("###", Format(Qn.Value(0), "")) & " ["
                If Options.ReportUseColours Then Sortie &= "\textcolor{green}{"
                ' Qn.Value(0) is at least 1 because every entry starts at 1, so these divisions
                ' never divide by zero.
                Sortie &= "\checkmark:" & Format(100 * LvEntry.Value(Qn.Key)(3) / Qn.Value(0), "0") & "\RALMEVANPercent"
                If Options.ReportUseColours Then Sortie &= "}"
                Sortie &= " $\emptyset$:" & Format(100 * LvEntry.Value(Qn.Key)(2) / Qn.Value(0), "0") & "\RALMEVANPercent "
                If Options.ReportUseColours Then Sortie &= "\textcolor{red}{"
                ' The wrong share adds null answers to all slots from 4 up. For example, with 20
                ' assessed, 12 right, 3 blank, 1 null and 4 wrong, the line reads 60, 15 and 25
                ' percent.
                Count = LvEntry.Value(Qn.Key)(1)
                For QID = 4 To LvEntry.Value(Qn.Key).Count - 1
                    Count += LvEntry.Value(Qn.Key)(QID)
                Next
                Sortie &= "$\pmb{\times}$:" & Format(100 * Count / Qn.Value(0), "0") & "\RALMEVANPercent"
                If Options.ReportUseColours Then Sortie &= "}"
                Sortie &= "]\\" & vbNewLine
                ' Each count is right-aligned in a fixed-width box before its answer text. Right
                ' answers are green, null and wrong answers are red, and blank answers stay
                ' uncoloured.
                Sortie &= Space(Indentation + 8) & "\makebox[1.558em][r]{"
                If Options.ReportUseColours Then Sortie &= "\textcolor{green}{"
                Sortie &= Format(LvEntry.Value(Qn.Key)(3), "") & ":"
                If Options.ReportUseColours Then Sortie &= "}"
                Sortie &= "}\rule{0.5em}{0pt}"
                If Options.ReportUseColours Then Sortie &= "\textcolor{green}{"
                Sortie &= Test.Questions(IndexOfQInListOfQD(Qn.Key, Test.Questions)).Answers(0).Replace("\%", "\RALMEVANPercent")
                If Options.ReportUseColours Then Sortie &= "}"
                Sortie &= "\\" & vbNewLine
                Sortie &= Space(Indentation + 8) & "\makebox[1.558em][r]{" & Format(LvEntry.Value(Qn.Key)(2), "") & ":}\rule{0.5em}{0pt}" & D("[empty answer]", -1) & "\\" & vbNewLine
                Sortie &= Space(Indentation + 8) & "\makebox[1.558em][r]{"
                If Options.ReportUseColours Then Sortie &= "\textcolor{red}{"
                Sortie &= Format(LvEntry.Value(Qn.Key)(1), "") & ":"
                If Options.ReportUseColours Then Sortie &= "}"
                Sortie &= "}\rule{0.5em}{0pt}"
                If Options.ReportUseColours Then Sortie &= "\textcolor{red}{"
                Sortie &= D("[null answer]", -1)
                If Options.ReportUseColours Then Sortie &= "}"
                Sortie &= "\\" & vbNewLine
                ' Lists one line for each wrong original answer, including those never chosen,
                ' whose count is 0.
                For QID = 4 To LvEntry.Value(Qn.Key).Count - 1
                    Sortie &= Space(Indentation + 8) & "\makebox[1.558em][r]{"
                    If Options.ReportUseColours Then Sortie &= "\textcolor{red}{"
                    Sortie &= Format(LvEntry.Value(Qn.Key)(QID), "") & ":"
                    If Options.ReportUseColours Then Sortie &= "}"
                    Sortie &= "}\rule{0.5em}{0pt}"
                    If Options.ReportUseColours Then Sortie &= "\textcolor{red}{"
                    ' Slot QID holds original answer QID-3, the reverse of the AnswerIndex + 3 mapping.
                    Sortie &= Test.Questions(IndexOfQInListOfQD(Qn.Key, Test.Questions)).Answers(QID - 3).Replace("\%", "\RALMEVANPercent")
                    If Options.ReportUseColours Then Sortie &= "}"
                    Sortie &= "\\" & vbNewLine
                Next
                ' Drops the forced line break after the last answer line so that the item ends
                ' cleanly before the next \item or \end.
                If Sortie.EndsWith("\\" & vbNewLine) Then Sortie = Strings.Left(Sortie, Len(Sortie) - Len("\\" & vbNewLine)) & vbNewLine
            Next
            Sortie &= Space(Indentation + 2) & "\end{enumerate}" & vbNewLine
        Next
        ' Closes the outer list only when it was opened at the top.
        If data.Count > 0 Then Sortie &= Space(Indentation) & "\end{enumerate}"

        Return Sortie
    End Function

End Class
