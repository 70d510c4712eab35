' Fills a LaTeX report template with data from the current test, and builds text summaries of a
' test's settings. CreateReport reads the template line by line, swaps each \RALMEVAN placeholder
' for generated text, and writes the result to a file in the temp folder. It returns "OK", or the
' exception message if anything fails. Placeholders handled through an Ind column replace the
' whole line with a block indented to that column; the others are substituted in place.
' CreateTestOptions supplies the TestOptions block, and CreateTestDetails loads a test's saved
' data file and then describes the shared Test as HTML or plain text.
Imports System.IO

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Placeholder checks run in a fixed order on the same line, so a later check sees the text
    ''' that earlier replacements produced. A line whose text ends up empty is not written.
    ''' </summary>
    Private Function CreateReport() As String
        Dim SOld As String, FA As Boolean, Ind As Integer, S As String, cnt As Integer, ColumnCount As Integer
        Dim SW As StreamWriter = Nothing, SR As StreamReader = Nothing
        ' Set to 1 once, before the loop, and not reset between template lines.
        Dim MaxColumnCount As Integer = 1

        Try
            SR = New StreamReader(Options.PathAssets & "Template.Report.LaTeX")
            ' The output always goes to the same name in the temp folder, so each run overwrites
            ' the previous report.
            SW = File.CreateText(Path.GetTempPath & "ESCVreport" & Options.LaTeXExtension)
            While Not SR.EndOfStream

                ' Literal "\%" is hidden as \RALMEVANPercent so the cut at the first "%" below keeps
                ' it. "%RALMEVAN" becomes "\RALMEVAN", so placeholders written as template comments still
                ' get replaced.
                SOld = SR.ReadLine.Replace("\%", "\RALMEVANPercent").Replace("%RALMEVAN", "\RALMEVAN")
                ' An empty template line would otherwise be dropped by the empty check before
                ' writing. The marker keeps it, and the marker is removed when the line is
                ' written, so the blank line survives.
                If String.IsNullOrEmpty(SOld) Then SOld = "RALMEVAN-EmptyLine"
                ' The template's own definition of \RALMEVAN is dropped from the output.
                If SOld.Contains("\newcommand{\RALMEVAN}") Then SOld = ""

                ' Ind is the zero-based column of the placeholder, or -1 when it is absent. The
                ' same pattern is used for every block placeholder below.
                Ind = InStr(SOld, "\newcommand{\RALMEVANPathAssets}") - 1
                If Ind >= 0 Then
                    ' Everything on the line after the command is discarded. The assets path is
                    ' written with forward slashes so LaTeX can read it.
                    SOld = Space(Ind) & "\newcommand{\RALMEVANPathAssets}{" & Options.PathAssets.Replace("\", "/")
                    ' A trailing slash is removed so the path stored in the macro never ends in
                    ' "/".
                    If SOld.EndsWith("/") Then SOld = Microsoft.VisualBasic.Left(SOld, Len(SOld) - 1)
                    SOld = SOld & "}"
                End If

                ' The inner If owns the Else. A line tagged {EN} keeps its text, without the tag,
                ' only when L is en; otherwise the line is emptied and not written. {IT} works the
                ' same way.
                If SOld.Contains("\RALMEVAN{EN}") Then If L = en Then SOld = SOld.Replace("\RALMEVAN{EN}", "") Else SOld = ""
                If SOld.Contains("\RALMEVAN{IT}") Then If L = it Then SOld = SOld.Replace("\RALMEVAN{IT}", "") Else SOld = ""

                If SOld.Contains("\RALMEVAN{Absentees}") Then SOld = SOld.Replace("\RALMEVAN{Absentees}", CreateAbsenteesList())

                ' This matches both Assessments placeholders. FA is true only when the match is
                ' \RALMEVAN{AssessmentsAndStatistics}.
                Ind = InStr(SOld, "\RALMEVAN{Assessments") - 1
                If Ind >= 0 Then
                    ' For example, if the placeholder starts at column 4, both searches return
                    ' index 4 when the line holds AssessmentsAndStatistics. For plain
                    ' {Assessments}, the second search gives -1, so FA is False.
                    FA = InStr(SOld, "\RALMEVAN{AssessmentsAndStatistics}") - 1 = Ind
                    SOld = ""
                    For Each Q As QuestionnaireContents In Test.Contents
                        ' A questionnaire counts as assessed when every question has a given
                        ' answer or its mark was set by hand. The same test is used for the marks
                        ' distribution and the assessed counts.
                        If Len(Q.GivenAnswers) = Test.NumberOfQuestions Or Q.ManualMark Then
                            SOld = SOld & CreateAssessment(FA, Ind, Test, Q)
                            SOld = SOld & vbNewLine & Space(Ind) & "\vspace{4.2ex}\\" & vbNewLine
                        End If
                    Next
                    ' Each assessment is followed by a newline, the vspace separator and another
                    ' newline. The last separator is removed here, and its preceding newline on
                    ' the next line. With no assessed questionnaires the line stays empty and is
                    ' dropped.
                    If SOld.EndsWith(Space(Ind) & "\vspace{4.2ex}\\" & vbNewLine) Then SOld = Microsoft.VisualBasic.Left(SOld, Len(SOld) - Len(Space(Ind) & "\vspace{4.2ex}\\" & vbNewLine))
                    If SOld.EndsWith(vbNewLine) Then SOld = Microsoft.VisualBasic.Left(SOld, Len(SOld) - Len(vbNewLine))
                End If

                Ind = InStr(SOld, "\RALMEVAN{CategoriesStatistics}") - 1
                ' Level statistics are requested only when levels are assessed and not ignored.
                If Ind >= 0 Then SOld = CreateCategoryStatistics(Not Test.IgnoreLevels And Test.AssessLevel, Ind)

                If SOld.Contains("\RALMEVAN{Course}") Then SOld = SOld.Replace("\RALMEVAN{Course}", DirectoryName(Options.PathCourse))

                Ind = InStr(SOld, "\RALMEVAN{MarksDistribution}") - 1
                If Ind >= 0 Then
                    SOld = ""
                    ' Pass points must lie strictly between the empty-sheet points and the maximum
                    ' points. Each failed check appends a message that starts with a newline.
                    If CInt(Val(txtPointsPass.Text)) <= CInt(Val(txtPointsEmpty.Text)) Or CInt(Val(txtPointsPass.Text)) >= CInt(Val(txtPointsMax.Text)) Then
                        SOld = SOld & vbNewLine & D("Pass points must be between #m# and #M#.", -1).Replace("#m#", Format(Val(txtPointsEmpty.Text) + 1, "")).Replace("#M#", Format(Val(txtPointsMax.Text) - 1, ""))
                    End If
                    ' The marks must satisfy MarkMin ≤ MarkEmpty ≤ MarkPass ≤ MarkMax.
                    If Val(txtMarkMin.Text) > Val(txtMarkEmpty.Text) Or Val(txtMarkEmpty.Text) > Val(txtMarkPass.Text) Or Val(txtMarkPass.Text) > Val(txtMarkMax.Text) Then SOld = SOld & vbNewLine & D("Marks must be not decreasing.", -1)
                    If Test.MarksDistributionColumnsSpan <= 0 Or Test.MarksDistributionColumnsSpan > Test.MarkMax Then SOld = SOld & vbNewLine & D("Column span must be a positive number not greater than ###.", -1).Replace("###", FormatMark(Test.MarkMax, Test.MarksStep, "#"))
                    ' For example, MarkMin 0, MarkMax 10 and span 3 give Ceiling(10/3) = 4
                    ' columns: [0,3), [3,6), [6,9) and [9,12).
                    If Test.MarksDistributionColumnsSpan > 0 Then ColumnCount = CInt(Math.Ceiling((Test.MarkMax - Test.MarkMin) / Test.MarksDistributionColumnsSpan))
                    If ColumnCount > 40 Then SOld = SOld & vbNewLine & D("Too many columns: please, increase column span.", -1)
                    ' The chart is built only when no validation message was collected.
                    If String.IsNullOrEmpty(SOld) Then
                        Dim MarkData(0 To ColumnCount - 1) As Integer
                        cnt = 0
                        For Each Q As QuestionnaireContents In Test.Contents
                            If Len(Q.GivenAnswers) = Test.NumberOfQuestions Or Q.ManualMark Then
                                cnt += 1
                                For A = 1 To ColumnCount
                                    ' And binds tighter than Or. A mark goes into column A when it
                                    ' lies in [MarkMin+(A-1)·span, MarkMin+A·span). A mark at or
                                    ' beyond the end of the last column goes into the last column.
                                    ' A mark below MarkMin lands in no column. Commas are turned
                                    ' into dots because Val reads only dots.
                                    If Val(Q.Mark.Replace(",", ".")) >= Test.MarkMin + (A - 1) * Test.MarksDistributionColumnsSpan And Val(Q.Mark.Replace(",", ".")) < Test.MarkMin + A * Test.MarksDistributionColumnsSpan Or A = ColumnCount And Val(Q.Mark.Replace(",", ".")) >= Test.MarkMin + ColumnCount * Test.MarksDistributionColumnsSpan Then
                                        MarkData(A - 1) += 1
                                        ' MaxColumnCount ends as the largest column count. It starts at 1,
                                        ' so an empty chart never divides by zero.
                                        If MarkData(A - 1) > MaxColumnCount Then
                                            MaxColumnCount = MarkData(A - 1)
                                        End If
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                        SOld = SOld & Space(Ind) & "\begin{tabular}{rl}" & vbNewLine
                        SOld = SOld & Space(Ind + 2) & "\multicolumn{2}{c}{" & D("Marks distribution", -1) & "}\\" & vbNewLine
                        For A = 1 To ColumnCount
                            ' The number of decimals in the labels follows the span. Str(2.5) is "
                            ' 2.5", so 4 - 3 gives one "#" and the format is "0.#". A whole-number
                            ' span gives "0".
                            If InStr(Str(Test.MarksDistributionColumnsSpan), ".") > 0 Then S = "0." & StrDup(Len(Str(Test.MarksDistributionColumnsSpan)) - InStr(Str(Test.MarksDistributionColumnsSpan), "."), "#") Else S = "0"
                            If Options.ReportUseColours Then
                                ' A column whose upper bound is below the pass mark is red. One
                                ' that only starts below it is orange, and the rest are green.
                                ' With pass mark 6 and span 3, [3,6) is orange because 6 is not
                                ' below 6.
                                If Test.MarkMin + A * Test.MarksDistributionColumnsSpan < Test.MarkPass Then
                                    SOld = SOld & Space(Ind + 2) & "\textcolor{red}{"
                                ElseIf Test.MarkMin + (A - 1) * Test.MarksDistributionColumnsSpan < Test.MarkPass Then
                                    SOld = SOld & Space(Ind + 2) & "\textcolor{orange}{"
                                Else
                                    SOld = SOld & Space(Ind + 2) & "\textcolor{green}{"
                                End If
                            End If
                            ' A column ending exactly at MarkMax gets a closed bracket. One that
                            ' runs past it is clamped: in the 0–10, span 3 example, the last label
                            ' is [9–10]. All others are half-open.
                            Select Case Test.MarkMin + A * Test.MarksDistributionColumnsSpan
                                Case Test.MarkMax
                                    SOld = SOld & "$[" & Format(Test.MarkMin + (A - 1) * Test.MarksDistributionColumnsSpan, S) & "\text{--}" & Format(Test.MarkMin + A * Test.MarksDistributionColumnsSpan, S) & "]$"
                                Case Is > Test.MarkMax
                                    SOld = SOld & "$[" & Format(Test.MarkMin + (A - 1) * Test.MarksDistributionColumnsSpan, S) & "\text{--}" & Format(Test.MarkMax, S) & "]$"
                                Case Else
                                    SOld = SOld & "$[" & Format(Test.MarkMin + (A - 1) * Test.MarksDistributionColumnsSpan, S) & "\text{--}" & Format(Test.MarkMin + A * Test.MarksDistributionColumnsSpan, S) & ")$"
                            End Select

                            If Options.ReportUseColours Then SOld = SOld & "}&" Else SOld = SOld & "&"
                            If Options.ReportUseColours Then
                                If Test.MarkMin + A * Test.MarksDistributionColumnsSpan < Test.MarkPass Then
                                    SOld = SOld & "\textcolor{red}{"
                                ElseIf Test.MarkMin + (A - 1) * Test.MarksDistributionColumnsSpan < Test.MarkPass Then
                                    SOld = SOld & "\textcolor{orange}{"
                                Else
                                    SOld = SOld & "\textcolor{green}{"
                                End If
                            End If
                            ' Bar width is scaled so that the fullest column is 32em long. With
                            ' counts 2 and 5, the widths are 12.8em and 32em. The comma is
                            ' replaced because the local decimal separator may be a comma, which
                            ' LaTeX lengths reject.
                            SOld = SOld & "\framebox{\rule{" & Format(32 * MarkData(A - 1) / MaxColumnCount, "0.###").Replace(",", ".") & "em}{0pt}" & Format(MarkData(A - 1), "")
                            If Options.ReportUseColours Then SOld = SOld & "}"
                            SOld = SOld & "}\\" & vbNewLine
                        Next
                        ' Drops the row break after the last row and keeps its newline.
                        If SOld.EndsWith("\\" & vbNewLine) Then SOld = Microsoft.VisualBasic.Left(SOld, Len(SOld) - 2 - Len(vbNewLine)) & vbNewLine

                        SOld = SOld & Space(Ind) & "\end{tabular}\\" & vbNewLine
                        ' A "~" in place of the space after each colon is a non-breaking space in
                        ' LaTeX.
                        SOld = SOld & Space(Ind) & "\vspace{1ex}" & CStr(lblStatistics.Content).Replace(": ", ":~")
                    Else
                        ' Every message starts with a newline, so the first one is removed before
                        ' each message is put in its own framebox line under the title.
                        If SOld.StartsWith(vbNewLine) Then SOld = Mid(SOld, Len(vbNewLine) + 1)
                        SOld = Space(Ind) & D("Marks distribution", -1) & "\\" & vbNewLine & Space(Ind) & "\framebox{" & SOld.Replace(vbNewLine, "}\\" & vbNewLine & Space(Ind) & "\framebox{") & "}"
                    End If
                End If

                Ind = InStr(SOld, "\RALMEVAN{MarksList") - 1
                ' The first argument is True only when the placeholder found is
                ' MarksListWithAbsentees.
                If Ind >= 0 Then SOld = CreateMarksList(Ind = InStr(SOld, "\RALMEVAN{MarksListWithAbsentees}") - 1, 8, 45, Ind)

                Ind = InStr(SOld, "\RALMEVAN{PointsAndMarksSettings}") - 1
                ' Reads the first entry of Test.Contents, so it needs at least one questionnaire.
                ' Otherwise the exception ends the report through the Catch.
                If Ind >= 0 Then SOld = CreatePointsAndMarksSettings(Ind, Test, Test.Contents(0))

                Ind = InStr(SOld, "\RALMEVAN{PointsToMarksGraph}") - 1
                If Ind >= 0 Then SOld = CreatePointsToMarksGraph(Ind, Test, Test.Contents(0))

                Ind = InStr(SOld, "\RALMEVAN{QuestionsStatistics}") - 1
                If Ind >= 0 Then SOld = CreateQuestionsStatistics(Ind)

                If SOld.Contains("\RALMEVAN{Subject}") Then SOld = SOld.Replace("\RALMEVAN{Subject}", Options.Subject)

                Ind = InStr(SOld, "\RALMEVAN{TestOptions}") - 1
                If Ind >= 0 Then SOld = CreateTestOptions(Ind, True, Test)

                If SOld.Contains("\RALMEVAN{TestTitle}") Then SOld = SOld.Replace("\RALMEVAN{TestTitle}", Test.Title)

                If SOld.Contains("\RALMEVAN{Version}") Then SOld = SOld.Replace("\RALMEVAN{Version}", My.Application.Version)
                If SOld.Contains("\RALMEVAN{Year}") Then SOld = SOld.Replace("\RALMEVAN{Year}", Test.Year)

                ' Cuts the line at its first "%", the start of a LaTeX comment. Escaped "\%" was
                ' hidden earlier and is not cut, but a "%" inside text substituted above also ends
                ' the line there. A line holding only a comment becomes empty and is not written.
                Ind = InStr(SOld, "%")
                If Ind > 0 Then SOld = Microsoft.VisualBasic.Left(SOld, Ind - 1)
                ' Restores the hidden escapes and turns the empty-line marker back into a blank
                ' line.
                If Not String.IsNullOrEmpty(SOld) Then SW.WriteLine(SOld.Replace("RALMEVAN-EmptyLine", "").Replace("\RALMEVANPercent", "\%"))
            End While
            Return "OK"
        Catch ex As Exception
            Beep()
            ' The message is returned as the result in place of "OK".
            Return ex.Message
        Finally
            If SR IsNot Nothing Then SR.Close()
            If SW IsNot Nothing Then SW.Close()
        End Try
    End Function

    ''' <summary>
    ''' Without the test's data file, only the title line is returned. With it, the categories,
    ''' question and answer counts and the assessed total follow. Plain text also gets the
    ''' questionnaires with compensation.
    ''' </summary>
    Private Function CreateTestDetails(TestID As String, HTML As Boolean, Optional Indentation As Integer = 0) As String
        Dim Answers As Integer, A As Integer = 0, CompensationText As String = "", Title As String

        If HTML Then
            Title = Space(Indentation) & "<strong>" & T_AvData(TestID).AvString & "</strong>"
        Else
            Title = DirectoryName(Options.PathCourse) & " " & TestID
            ' The bracketed value is added only when TestID is a key in T_AvData.
            If T_AvData.Keys.Contains(TestID) Then Title = Title & " [" & T_AvData(TestID).AvDouble.ToString & "]"
            Title = Title & ": " & T_AvData(TestID).AvString
        End If
        Title = Title & vbNewLine

        If File.Exists(Options.PathCourse & "ESCVtest " + TestID & "\" & "TestData.xml") Then
            ' The lines that follow read the shared Test, so this load has to come first.
            LoadTestData(Options.PathCourse & "ESCVtest " + TestID & "\" & "TestData.xml")
            If HTML Then
                Title = Title & Space(Indentation) & "<ul>" & vbNewLine
            End If
            For Each q As QuestionsInCategory In Test.CategoryList
                If HTML Then
                    Title = Title & Space(Indentation + 2) & "<li><strong>" & q.Used.ToString & "</strong>: " & AddLvl(q.CategoryWithLevel) & "</li>" & vbNewLine
                Else
                    Title = Title & "- " & q.Used.ToString & ": " & AddLvl(q.CategoryWithLevel) & vbNewLine
                End If
            Next
            If HTML Then
                Title = Title & Space(Indentation) & "</ul>" & vbNewLine & Space(Indentation)
            End If
            Title = Title & D("Questions for each questionnaire: ", -1)
            If HTML Then
                Title = Title & "<strong>" + Format(Test.NumberOfQuestions, "") + "</strong>.<br>" & vbNewLine & Space(Indentation)
            Else
                Title = Title & Format(Test.NumberOfQuestions, "") & ". "
            End If

            Title = Title & D("Answers for each question:", -1) & " "

            ' Zero answers means the count varies: the largest answer count among the questions is
            ' shown as "up to N". A negative value shows its absolute value as "up to N", and a
            ' positive one is shown as is.
            Select Case Test.NumberOfAnswers
                Case 0
                    Answers = 0
                    For Each Q As QuestionData In Test.Questions
                        If Q.Answers.Count > Answers Then Answers = Q.Answers.Count
                    Next
                    Title = Title & D("Up to ###", -1).ToLowerInvariant.Replace("###", Format(Answers, ""))
                Case Is < 0
                    Title = Title & D("Up to ###", -1).ToLowerInvariant.Replace("###", Format(Math.Abs(Test.NumberOfAnswers), ""))
                Case Else
                    Title = Title & Format(Test.NumberOfAnswers, "")
            End Select
            Title = Title & "."
            If HTML Then Title = Title & "<br>"

            Title = Title & vbNewLine
            If HTML Then Title = Title & Space(Indentation)
            ' Counted with the same rule as the report: every question answered, or a manual mark.
            For Each Q In Test.Contents
                If Len(Q.GivenAnswers) = Test.NumberOfQuestions Or Q.ManualMark Then A += 1
            Next
            Title = Title & D("Assessed questionnaires:", -1) & " "
            If HTML Then
                Title = Title & "<strong>" & Format(A, "") & "</strong>"
            Else
                Title = Title & Format(A, "")
            End If
            Title = Title & "/" & Format(Test.NumberOfQuestionnairesToBeCreated, "") & "." & vbNewLine
            If Not HTML Then
                For Each Q As QuestionnaireContents In Test.Contents
                    ' Each call may add text for one questionnaire to CompensationText, and
                    ' entries are separated by blank lines. The blank lines become bullets: "a",
                    ' blank line, "b" turns into "- a" and "- b".
                    CreateMemento(CompensationText, Q)
                Next
                If String.IsNullOrEmpty(CompensationText) Then
                    Title = Title & vbNewLine & D("No questionnaires with compensation.", -1)
                Else
                    Title = Title & vbNewLine & D("List of questionnaires with compensation:", -1) & vbNewLine & "- " & CompensationText.Replace(vbNewLine & vbNewLine, vbNewLine & "- ")
                End If
            End If
        End If


        Return Title
    End Function

    ''' <summary>
    ''' Builds a two-column LaTeX tabular, indented to the given column, listing categories with
    ''' their used counts followed by the test's settings. IncludeDataForReport adds the assessed
    ''' count and the same-questions row. The same-questions row is the last one and has no trailing
    ''' row break.
    ''' </summary>
    Private Function CreateTestOptions(Indentation As Integer, IncludeDataForReport As Boolean, ByRef T As TestData) As String

        Dim Result As String, EL As List(Of String), S As String, Idx As Integer, cnt As Integer

        Result = Space(Indentation) & "\begin{tabular}{rl}" & vbNewLine
        For Each Q As QuestionsInCategory In T.CategoryList
            S = AddLvl(Q.CategoryWithLevel)
            ' FormatCategory splits the label into pieces for the width of 80. When there is more
            ' than one piece, each gets its own row, continuation rows are indented by half an
            ' inch, and only the last carries the dot leader and the count.
            EL = FormatCategory(S, 80)
            If EL.Count = 1 Then
                Result = Result & Space(Indentation + 2) & "\multicolumn{1}{l}{" & S & "\dotfill:}&" & Format(Q.Used, "") & "\\" & vbNewLine
            Else
                For Idx = 0 To EL.Count - 1
                    Result = Result & Space(Indentation + 2) & "\multicolumn{1}{l}{"
                    If Idx > 0 Then Result = Result & "\hspace{0.5in}"
                    Result = Result & EL(Idx)
                    If Idx < EL.Count - 1 Then
                        Result = Result & "}\\" & vbNewLine
                    Else
                        Result = Result & "\dotfill:}&" & Format(Q.Used, "") & "\\" & vbNewLine
                    End If
                Next
            End If
        Next
        Result = Result & Space(Indentation + 2) & "\hline" & vbNewLine
        Result = Result & Space(Indentation + 2) & D("Total number of questions for each questionnaire:", -1) & "&" & Format(T.NumberOfQuestions, "") & "\\" & vbNewLine
        Result = Result & Space(Indentation + 2) & D("Answers for each question:", -1) & "&"
        ' Same rule as in CreateTestDetails: zero takes the largest answer count of the questions,
        ' negative shows the absolute value, both as "up to N".
        Select Case T.NumberOfAnswers
            Case 0
                Idx = 0
                For Each Q As QuestionData In T.Questions
                    If Q.Answers.Count > Idx Then Idx = Q.Answers.Count
                Next
                Result = Result & D("Up to ###", -1).ToLowerInvariant.Replace("###", Format(Idx, ""))
            Case Is < 0
                Result = Result & D("Up to ###", -1).ToLowerInvariant.Replace("###", Format(Math.Abs(T.NumberOfAnswers), ""))
            Case Else
                Result = Result & Format(T.NumberOfAnswers, "")
        End Select
        Result = Result & "\\" & vbNewLine
        If IncludeDataForReport Then
            cnt = 0
            For Each Q In T.Contents
                If Len(Q.GivenAnswers) = T.NumberOfQuestions Or Q.ManualMark Then cnt += 1
            Next
            Result = Result & Space(Indentation + 2) & D("Assessed questionnaires:", -1) & "&" & Format(cnt, "") & "/" & Format(T.NumberOfQuestionnairesToBeCreated, "") & "\\" & vbNewLine
        End If
        Result = Result & Space(Indentation + 2) & "\hline" & vbNewLine & Space(Indentation + 2) & D("Assessment of difficulty levels:", -1) & "&"
        If T.AssessLevel Then Result = Result & "\checkmark" Else Result = Result & "$\times$"
        Result = Result & "\\" & vbNewLine & Space(Indentation + 2) & D("Keep categories separate", -1) & ":&"
        If T.KeepCategoriesSeparate Then Result = Result & "\checkmark" Else Result = Result & "$\times$"
        Result = Result & "\\" & vbNewLine
        If IncludeDataForReport Then
            Result = Result & Space(Indentation + 2) & D("Same questions for everyone", -1) & ":&"
            If T.SameQuestionsForEveryone Then Result = Result & "\checkmark" & vbNewLine Else Result = Result & "$\times$" & vbNewLine
        End If
        Return Result & Space(Indentation) & "\end{tabular}"
    End Function

End Class
