' Helpers for the main window that colour students' answers in list boxes and text blocks, cap the
' text length of editable combo boxes, run the configured LaTeX compiler with a time limit, count
' students who have not withdrawn, and build LaTeX fragments for reports. The report builders read
' the shared Test and Options state and return LaTeX text: an absentees sentence, pgfplots bar
' outlines, and one minipage per assessed questionnaire that can embed statistics from
' CreateTestStatistics. Compile expects the LaTeX source to already exist in the temp folder as
' FileName plus Options.LaTeXExtension.
Imports RALMEVAN.modRALMEVAN
Imports RALMEVAN.modEmguCV
Imports System.IO
Imports System.Printing
Imports System.Text.Json
Imports System.Threading
Imports System.Windows.Xps
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Resources

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Const T_MaxArchivedStatusMessages As Integer = 16

#Region "General purpose"
    ''' <summary>
    ''' Every item must be a ListBoxItem, or the casts throw. Item 0 is painted with the green brush
    ''' when there are several items, and with the red brush when it is the only one. Afterwards,
    ''' every pair of items with identical Content is painted red, so duplicates stand out; other
    ''' items keep their current background.
    ''' </summary>
    Private Sub ColourAnswers(ByRef List As ListBox)
        Dim SameAnswerStuBrush As New SolidColorBrush(Color.FromArgb(255, 255, 160, 160))
        Dim SameAnswerTchBrush As New SolidColorBrush(Color.FromArgb(255, 160, 255, 160))
        If List.Items.Count > 0 Then
            CType(List.Items.Item(0), ListBoxItem).Background = SameAnswerTchBrush
            CType(List.Items.Item(0), ListBoxItem).Foreground = Brushes.Black
        End If
        If List.Items.Count = 1 Then
            CType(List.Items.Item(0), ListBoxItem).Background = SameAnswerStuBrush
            CType(List.Items.Item(0), ListBoxItem).Foreground = Brushes.Black
        ElseIf List.Items.Count > 1 Then
            CType(List.Items.Item(0), ListBoxItem).Background = SameAnswerTchBrush
            CType(List.Items.Item(0), ListBoxItem).Foreground = Brushes.Black
        End If

        ' Compares every pair once (j starts after i), so the cost grows with the square of the
        ' item count. An item matching several others is simply repainted red each time.
        Dim i, j As Integer
        For i = 0 To List.Items.Count - 1
            For j = i + 1 To List.Items.Count - 1
                If CStr(CType(List.Items.Item(i), ListBoxItem).Content) = CStr(CType(List.Items.Item(j), ListBoxItem).Content) Then
                    CType(List.Items.Item(i), ListBoxItem).Background = SameAnswerStuBrush
                    CType(List.Items.Item(i), ListBoxItem).Foreground = Brushes.Black
                    CType(List.Items.Item(j), ListBoxItem).Background = SameAnswerStuBrush
                    CType(List.Items.Item(j), ListBoxItem).Foreground = Brushes.Black
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds a coloured TextBlock from a raw answer string. q is the 1-based question index and
    ''' advances on every character except "|". When answers holds a string for question q, each
    ''' character of that string flags one option, and "a" marks an accepted option. Runs are
    ''' grouped five at a time with "|" separators, matching the five-column groups of the report
    ''' tables.
    ''' </summary>
    Private Function ColouredGivenAnswers(ByVal value As String, Optional ByVal answers As List(Of String) = Nothing) As TextBlock
        Dim v As Char
        Dim ResultTextBox As New TextBlock
        Dim MaxLetter, FirstLetter, QLen, i, q As Integer

        MaxLetter = AscW("Z"c)
        FirstLetter = AscW("A"c)
        ' The "|" characters in value use no question slot, so the limit adds their count.
        ' Example: NumberOfQuestions = 3 and value "AB|CD" give Min(5, 3 + 1) = 4, so "D" is never
        ' shown.
        For i = 1 To Math.Min(Len(value), Test.NumberOfQuestions + Len(value) - Len(value.Replace("|", "")))
            v = Mid(value, i, 1).ToUpperInvariant
            If v <> "|"c Then q += 1
            ' QLen is the character code just past the last defined option. Example: answers(q-1)
            ' = "ar" gives 2 + 65 = 67 ("C"), so "C" and later letters are marked as impossible.
            ' Without data, MaxValue disables this check.
            If v <> "|"c AndAlso Not IsNothing(answers) AndAlso answers.Count >= q Then
                QLen = Len(answers.Item(q - 1)) + FirstLetter
            Else
                QLen = Integer.MaxValue
            End If
            ' A "|" matches none of the branches below and adds no run.
            If v = " " Or v = "\" Or v = "_" Then
                ResultTextBox.Inlines.Add(New Run("_"))
            End If
            If v = "0" Or v = "×" Then
                ResultTextBox.Inlines.Add(New Run("×") With {.Foreground = Brushes.Red})
            End If

            ' Digits are mapped onto letters by adding 16 to the code: "1" (49) becomes "A" (65)
            ' and "9" becomes "I", so numeric and letter answers are handled alike.
            If v >= "1"c And v <= "9"c Then v = ChrW(AscW(v) + 16)
            If AscW(v) >= FirstLetter And AscW(v) <= MaxLetter Then
                If AscW(v) >= QLen Then   'Only if PossibleAnswers for the current question was defined and there is fewer answers than this one 
                    ResultTextBox.Inlines.Add(New Run("×") With {.Foreground = Brushes.Red})
                Else
                    If Not IsNothing(answers) AndAlso answers.Count >= q AndAlso Len(answers.Item(q - 1)) >= AscW(v) - FirstLetter + 1 Then   'Only if PossibleAnswers for the current question was defined
                        ' Picks the option flag by letter position. Example: "B" with answers(q-1)
                        ' = "ar" reads "r", so B is shown in red; "A" reads "a" and is shown in
                        ' green.
                        If Mid(answers.Item(q - 1), AscW(v) - FirstLetter + 1, 1) = "a" Then
                            ResultTextBox.Inlines.Add(New Run(v) With {.Foreground = Brushes.Green})
                        Else
                            ResultTextBox.Inlines.Add(New Run(v) With {.Foreground = Brushes.Red})
                        End If
                    Else
                        ResultTextBox.Inlines.Add(New Run(v))
                    End If
                End If
            End If
            ' A separator is added whenever the run count reaches 5, 11, 17 and so on, so every
            ' sixth inline is a "|". The check runs on every character, but the count only changes
            ' when a run was added.
            If ResultTextBox.Inlines.Count Mod 6 = 5 Then
                ResultTextBox.Inlines.Add(New Run("|"))
            End If
        Next
        ' A count that is a multiple of six means the last inline is a separator with nothing
        ' after it, so it is dropped.
        If ResultTextBox.Inlines.Count > 0 AndAlso ResultTextBox.Inlines.Count Mod 6 = 0 Then
            ResultTextBox.Inlines.Remove(ResultTextBox.Inlines.LastInline)
        End If

        Return ResultTextBox
    End Function

    ''' <summary>
    ''' Shortens the text of an editable ComboBox to MLength characters. Its internal TextBox is
    ''' reached through the template part PART_EditableTextBox, so the template must already be
    ''' applied.
    ''' </summary>
    Private Sub ComboBoxMaxLength(ByRef cbo As ComboBox, ByVal MLength As Integer)
        If Len(cbo.Text) > MLength Then
            Dim tb As TextBox = cbo.Template.FindName("PART_EditableTextBox", cbo)
            ' The caret is saved before Text is replaced and restored afterwards. It is clamped to
            ' the new length so it stays inside the shortened text.
            Dim ctp = tb.CaretIndex
            cbo.Text = Microsoft.VisualBasic.Left(cbo.Text, MLength)
            tb.CaretIndex = Math.Min(ctp, Len(cbo.Text))
        End If
    End Sub

    ''' <summary>
    ''' Runs the external LaTeX compiler Options.LaTeXCompilationCycles times on the source in the
    ''' temp folder. It returns "OK" unless a timeout or an exception stops it; otherwise it returns
    ''' the message. With zero or fewer cycles, the loop never runs and the result stays "OK".
    ''' </summary>
    Private Function Compile(ByVal FileName As String, ByVal TimeoutSeconds As Integer) As String
        Dim ActualTime As DateTime = Now
        Dim i As Integer

        If String.IsNullOrEmpty(Options.LaTeXCompiler) Then
            Return D("Please, select a LaTeX compiler.")
        End If
        Compile = "OK"
        ' ActualTime is taken once before the loop, so this is one budget shared by all cycles,
        ' not a limit per run. Example: 10 seconds and 3 cycles give 2 + 10 × 3 = 32 seconds in
        ' total.
        TimeoutSeconds = 2 + TimeoutSeconds * Options.LaTeXCompilationCycles
        For i = 1 To Options.LaTeXCompilationCycles
            Try
                Using MyReport As New Process()
                    MyReport.StartInfo.FileName = Options.LaTeXCompiler
                    ' The source path is quoted so spaces in the temp path survive. Trim drops the
                    ' trailing space when LaTeXArguments is empty.
                    MyReport.StartInfo.Arguments = Trim(ControlChars.Quote & Path.GetTempPath() & FileName & Options.LaTeXExtension & ControlChars.Quote & " " & Options.LaTeXArguments)
                    If Not Options.LaTeXShowCompilation Then MyReport.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    ' Using the temp folder as the working directory makes the compiler's output
                    ' files land beside the source.
                    MyReport.StartInfo.WorkingDirectory = Path.GetTempPath()
                    MyReport.Start()
                    ' Polls every 149 ms instead of blocking, and pumps pending window messages
                    ' through DoEvents so the window keeps responding while the compiler runs. Any
                    ' exception raised while pumping is ignored.
                    Do While DateDiff(DateInterval.Second, ActualTime, Now) < TimeoutSeconds And Not MyReport.HasExited
                        Thread.Sleep(149)
                        Try
                            System.Windows.Forms.Application.DoEvents()
                        Catch q As Exception
                        End Try
                    Loop
                    If Not MyReport.HasExited Then
                        MyReport.Kill()
                        ' After a timeout, the unfinished source is copied to RALMEVAN-LastError
                        ' plus the LaTeX extension so it can be opened later. Any earlier copy is
                        ' first sent to the recycle bin, because File.Copy does not overwrite an
                        ' existing file.
                        If File.Exists(Path.GetTempPath() & FileName & Options.LaTeXExtension) Then
                            If File.Exists(Path.GetTempPath() & "RALMEVAN-LastError" & Options.LaTeXExtension) Then FileIO.FileSystem.DeleteFile(Path.GetTempPath() & "RALMEVAN-LastError" & Options.LaTeXExtension, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin, FileIO.UICancelOption.DoNothing)
                            File.Copy(Path.GetTempPath() & FileName & Options.LaTeXExtension, Path.GetTempPath() & "RALMEVAN-LastError" & Options.LaTeXExtension)
                            Return D("LaTeX compiler time-out (click to show latest compiled file)")
                        Else
                            Return D("LaTeX compiler time-out.")
                        End If
                    End If
                End Using
            Catch EX As Exception
                ' Any failure, such as a missing compiler executable, ends all remaining cycles
                ' and returns the exception text in place of "OK".
                Return EX.Message
            End Try
        Next
    End Function
#End Region

#Region "Students' list management"
    ''' <summary>
    ''' Counts students whose Withdrawn flag is False. With ReloadList the list is read again from
    ''' the course CSV file; otherwise the in-memory Test.Students is used.
    ''' </summary>
    Private Function CountActiveStudents(ByVal ReloadList As Boolean) As Integer
        Dim StudentsList As List(Of StudentData)
        Dim T As Integer = 0
        Dim FileName As String

        If ReloadList Then
            ' The CSV lies in the course folder and is named from modEmguCV.DirectoryName applied
            ' to that folder path.
            FileName = Options.PathCourse + modEmguCV.DirectoryName(Options.PathCourse) + ".csv"
            StudentsList = LoadStudents(FileName)
        Else
            StudentsList = Test.Students
        End If
        For Each sd In StudentsList
            If sd.Withdrawn = False Then T += 1
        Next
        Return T
    End Function
#End Region

#Region "Reports: building a single assessment"
    ''' <summary>
    ''' Lists the questionnaires in Test.Contents that Assessed reports as not yet assessed. With
    ''' names it lists them as bold family name followed by given name; without names it gives only
    ''' their count.
    ''' </summary>
    Private Function CreateAbsenteesList() As String
        Dim st As String = ""
        For Each stc In Test.Contents
            If Not Assessed(stc.ID) Then
                If Test.UseNames Then
                    st += "\textbf{" + stc.Student.FamilyName + "} " + stc.Student.GivenName + ", "
                Else
                    ' Without names, st serves as a counter held as text. Example: two absentees
                    ' turn "" into "1" and then "2", giving "Absentees: 2".
                    st = Format(Val(st) + 1, "")
                End If
            End If
        Next
        ' Only the named form ends in ", "; the last separator becomes a full stop.
        If st.EndsWith(", ") Then
            st = Microsoft.VisualBasic.Left(st, Len(st) - 2) + "."
        End If
        If String.IsNullOrEmpty(st) Then
            Return D("No absentees.")
        Else
            If Test.UseNames Then
                Return D("Absentees' list: ") + st
            Else
                Return D("Absentees: ") + st
            End If
        End If
    End Function

    'Create one \addplot statement delimited by Indentation spaces
    'PointsMax is the number of points and MarkMax is the mark
    'Colour is the PGF/TikZ colour to be used and is 'ignored' if Options.ReportUseColours = False 
    'If AllLines = True then draw the 4 sides of the bar; otherwise draw only its right and top sides
    Private Function CreateAddplot(ByVal PointsMin As Integer, ByVal MarkMin As Double, ByVal PointsMax As Integer, ByVal MarkMax As Double, ByVal Colour As String, ByVal Indentation As Integer, ByVal AllLines As Boolean) As String
        ' Example with AllLines = False, points 3 to 5 and marks 2.5 to 4: the coordinates are
        ' (5,2.5), (5,4), (3,4). With AllLines = True, (3,2.5) is added at both ends to close the
        ' rectangle.
        Dim st As String = Space(Indentation) + "\addplot+[mark=none,thick,"
        If Options.ReportUseColours Then
            st += Colour
        Else
            st += "black"
        End If
        st += "]coordinates{" + vbCrLf

        If AllLines Then st += Space(Indentation + 2) + "(" + Format(PointsMin, "") + "," + Trim(Str(MarkMin)) + ")" + vbCrLf
        ' Str always writes a period as the decimal separator, as pgfplots needs, whatever the
        ' system culture. It puts a leading space before non-negative numbers, which Trim removes.
        st += Space(Indentation + 2) + "(" + Format(PointsMax, "") + "," + Trim(Str(MarkMin)) + ")" + vbCrLf
        st += Space(Indentation + 2) + "(" + Format(PointsMax, "") + "," + Trim(Str(MarkMax)) + ")" + vbCrLf
        st += Space(Indentation + 2) + "(" + Format(PointsMin, "") + "," + Trim(Str(MarkMax)) + ")" + vbCrLf
        If AllLines Then st += Space(Indentation + 2) + "(" + Format(PointsMin, "") + "," + Trim(Str(MarkMin)) + ")" + vbCrLf

        st += Space(Indentation) + "};" + vbCrLf

        Return st
    End Function

    'Create a LaTeX minipage containing one assessment and results tables, and statistics if AddStatistics = True 
    'Indentation indicates the number of spaces to use to indent most of LaTeX commands in the report file
    'TC is a QuestionnaireContents object in Test.Contents (should be the one being processed from main loop)
    Private Function CreateAssessment(ByVal AddStatistics As Boolean, ByVal Indentation As Integer, ByRef T As TestData, ByRef TC As QuestionnaireContents) As String
        ' Returns "" unless the questionnaire is fully answered (GivenAnswers length equals
        ' NumberOfQuestions) or was marked manually. The table has one label column plus 15
        ' question columns in groups of five. Questions are written in blocks of 15, each with a
        ' row of numbers, one of right answers and one of given answers, plus an optional points
        ' row.
        Dim res As String
        Dim i, j, HL As Integer

        CreateAssessment = ""
        If Len(TC.GivenAnswers) = T.NumberOfQuestions Or TC.ManualMark Then
            CreateAssessment += Space(Indentation) + "\begin{minipage}{\textwidth}\centering{" + vbCrLf
            CreateAssessment += Space(Indentation + 2) + "\begin{tabular}{r||c|c|c|c|c||c|c|c|c|c||c|c|c|c|c|}" + vbCrLf
            CreateAssessment += Space(Indentation + 4) + "\multicolumn{16}{l}{\rule{.65in}{0pt}"
            If T.UseNames Then
                CreateAssessment += "\textbf{" + ActualFamilyName(TC.ID, T, "$\rightarrow$") + "}, " + ActualGivenName(TC.ID, T, D("N/A")) + " --- "
            End If
            CreateAssessment += T.Title + "}\\" + vbCrLf
            CreateAssessment += Space(Indentation + 4) + "\multicolumn{16}{l}{\rule{.65in}{0pt}" + D("ID:") + "\textbf{" + Format(TC.ID, "") + "} \quad " + D("Answers' list") + " ("
            If Options.ReportUseColours Then CreateAssessment += "\textcolor{green}{"
            CreateAssessment += "\checkmark:" + Format(TC.NumberOfAnswersOK, "")
            If Options.ReportUseColours Then CreateAssessment += "}"
            CreateAssessment += " $\emptyset$:" + Format(TC.NumberOfAnswersEmpty, "") + " "
            If Options.ReportUseColours Then CreateAssessment += "\textcolor{red}{"
            CreateAssessment += "$\pmb{\times}$:" + Format(TC.NumberOfAnswersNO, "")
            If Options.ReportUseColours Then CreateAssessment += "}"
            ' TC.Mark is text that may hold a decimal comma. Val only understands a period, so the
            ' comma is replaced first.
            CreateAssessment += " " + D("Points") + ":" + Format(TC.Points, "") + " \textbf{" + D("Mark") + ":" + FormatMark(Val(TC.Mark.Replace(",", ".")), T.MarksStep, "#") + "})}\\" + vbCrLf
            ' Example: 32 questions give blocks i = 0, 1, 2 with j = 15, 15 and 2 columns. A full
            ' block closes with \hline; a partial one uses \cline{1-(j+1)} so rules cover only the
            ' used columns.
            For i = 0 To Int((T.NumberOfQuestions - 1) / 15)
                j = Math.Min(15, T.NumberOfQuestions - 15 * i)
                ' Only the first block leaves the empty label cell without a top rule
                ' (\cline{2-...}); later blocks sit under a full \hline.
                If i = 0 Then
                    CreateAssessment += Space(Indentation + 4) + "\cline{2-" + Format(j + 1, "") + "}"
                Else
                    CreateAssessment += Space(Indentation + 4) + "\hline"
                End If
                CreateAssessment += "&"
                For HL = 0 To j - 1
                    ' Question numbers are zero-padded to the digit count of NumberOfQuestions.
                    ' Example: 32 questions print 01, 02 … 32.
                    CreateAssessment += "\small{" & Format(15 * i + HL + 1, StrDup(Len(Format(T.NumberOfQuestions, "")), "0")) & "}" & "&"
                Next
                ' Removes the "&" left after the last number cell before ending the row.
                CreateAssessment = Microsoft.VisualBasic.Left(CreateAssessment, Len(CreateAssessment) - 1) + "\\" + vbCrLf
                CreateAssessment += Space(Indentation + 4)
                If j = 15 Then
                    CreateAssessment += "\hline"
                Else
                    CreateAssessment += "\cline{1-" + Format(j + 1, "") + "}"
                End If
                CreateAssessment += vbCrLf
                CreateAssessment += Space(Indentation + 4) + "\rule{0pt}{2.75ex}" + D("Right")
                For HL = 0 To j - 1
                    CreateAssessment += "&" + Mid(TC.RightAnswers, 15 * i + HL + 1, 1)
                Next
                CreateAssessment += "\\" + vbCrLf
                CreateAssessment += Space(Indentation + 4)
                If j = 15 Then
                    CreateAssessment += "\hline"
                Else
                    CreateAssessment += "\cline{1-" + Format(j + 1, "") + "}"
                End If
                CreateAssessment += vbCrLf
                CreateAssessment += Space(Indentation + 4) + "\rule{0pt}{2.75ex}" + D("Given")
                For HL = 0 To j - 1
                    CreateAssessment += "&"
                    res = Mid(TC.GivenAnswers, 15 * i + HL + 1, 1)
                    ' Positions past the end of GivenAnswers, as with a manual mark, read as "_",
                    ' and "_" leaves the cell blank.
                    If String.IsNullOrEmpty(res) Then
                        res = "_"
                    End If
                    If res = "0" Then
                        If Options.ReportUseColours Then CreateAssessment += "\textcolor{red}{"
                        CreateAssessment += "$\pmb{\times}$"
                        If Options.ReportUseColours Then CreateAssessment += "}"
                    ElseIf res <> "_" Then
                        ' A match prints a check mark and a mismatch prints the given letter in
                        ' bold. In colour mode, a mismatch opens both \textcolor and \textbf: the
                        ' "}" added to res closes the bold, and the "}" after res closes the
                        ' colour.
                        If Options.ReportUseColours Then
                            If res = Mid(TC.RightAnswers, 15 * i + HL + 1, 1) Then
                                CreateAssessment += "\textcolor{green}{"
                                res = "\checkmark"
                            Else
                                CreateAssessment += "\textcolor{red}{" + "\textbf{"
                                res += "}"
                            End If
                        Else
                            If res = Mid(TC.RightAnswers, 15 * i + HL + 1, 1) Then
                                res = "\checkmark"
                            Else
                                CreateAssessment += "\textbf{"
                                res += "}"
                            End If
                        End If
                        CreateAssessment += res
                        If Options.ReportUseColours Then CreateAssessment += "}"
                    End If
                Next
                If j = 15 Then
                    CreateAssessment += "\\" + vbCrLf + Space(Indentation + 4) + "\hline"
                Else
                    CreateAssessment += "\\" + vbCrLf + Space(Indentation + 4) + "\cline{1-" + Format(j + 1, "") + "}"
                End If
                CreateAssessment += vbCrLf
                ' The points row appears only when T.NumberOfAnswers is zero or less, or when
                ' levels are assessed.
                If T.NumberOfAnswers <= 0 Or T.AssessLevel Then
                    CreateAssessment += Space(Indentation + 4) + "\small{" + D("Points") + "}"
                    For HL = 0 To j - 1
                        ' The points shown are the number of options in that question's
                        ' AnswersOrder entry. They are multiplied by the question's Level, found
                        ' by its ID through IndexOfQInListOfQD, when AssessLevel is set and
                        ' IgnoreLevels is not.
                        Dim value As Integer = Len(TC.AnswersOrder(15 * i + HL))
                        If Not T.IgnoreLevels And T.AssessLevel Then
                            value *= T.Questions(IndexOfQInListOfQD(TC.QuestionsID(15 * i + HL), T.Questions)).Level
                        End If
                        CreateAssessment += "&\small{" + Format(value, "") + "}"
                    Next
                    CreateAssessment += "\\" + vbCrLf
                    CreateAssessment += Space(Indentation + 4)
                    If j = 15 Then
                        CreateAssessment += "\hline" + vbCrLf
                    Else
                        CreateAssessment += "\cline{1-" + Format(j + 1, "") + "}" + vbCrLf
                    End If
                End If
            Next
            ' The extra row appears for manual marks or for any bonus, penalty or penalty cause. A
            ' positive Penalty prints as bonus points, and a negative one as penalty points with
            ' its sign removed.
            If TC.ManualMark Or TC.Penalty <> 0 Or Not String.IsNullOrEmpty(TC.PenaltyCause) Then
                CreateAssessment += Space(Indentation + 4) + "\multicolumn{16}{l}{\rule{.65in}{0pt}"
                If TC.Penalty > 0 Then CreateAssessment += D("Bonus points: ") + Format(TC.Penalty, "") + " "
                If TC.Penalty < 0 Then CreateAssessment += D("Penalty points: ") + Format(-TC.Penalty, "") + " "
                If Not String.IsNullOrEmpty(TC.PenaltyCause) Then CreateAssessment += Trim(TC.PenaltyCause)
                ' Drops the trailing space left by the points text when no cause follows it.
                If CreateAssessment.EndsWith(" ") Then CreateAssessment = Microsoft.VisualBasic.Left(CreateAssessment, Len(CreateAssessment) - 1)
                CreateAssessment += "}" + vbCrLf
            End If
            CreateAssessment += Space(Indentation + 2) + "\end{tabular}\\" + vbCrLf
            ' The vertical space is added only in exactly the cases where the bonus/penalty row
            ' above was left out.
            If TC.Penalty = 0 And Not TC.ManualMark And String.IsNullOrEmpty(TC.PenaltyCause) Then CreateAssessment += Space(Indentation + 2) + "\vspace{3.608ex}" + vbCrLf
            ' Statistics are placed inside the same minipage, before it closes, with two more
            ' spaces of indentation.
            If AddStatistics Then
                CreateAssessment += CreateTestStatistics(TC, Indentation + 2, T)
            End If
            CreateAssessment += Space(Indentation) + "}\end{minipage}"
        End If
    End Function
#End Region

End Class
