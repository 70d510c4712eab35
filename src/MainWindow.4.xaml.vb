' Builds LaTeX fragments for a test from the shared Test state: a randomised list of question IDs,
' a table of results and marks, a table of points and mark settings, and a pgfplots graph that
' maps points to marks. CreateListOfQs is the only method here that writes to Test, by filling
' Test.CategoryLengths. It then reads those lengths back to decide which blocks of the list are
' shuffled. The other methods only read Test, or the TestData and QuestionnaireContents passed in.
' They return LaTeX text whose lines are indented by the given number of spaces.
Imports System.IO.Compression
Imports System.Net.Mime.MediaTypeNames
Imports System.Printing
Imports System.Windows


Imports RALMEVAN.modRALMEVAN

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Questions are drawn per used category, as Cs.Used distinct IDs picked at random. Each
    ''' category's candidates are the questions whose serialised category equals Cat1 and, unless
    ''' IgnoreLevels is set, whose level equals the level parsed from CategoryWithLevel.
    ''' </summary>
    Private Function CreateListOfQs() As List(Of String)
        'This function fills CategoryLengths, and returns a list of IDs, scrambled it chosen, ordered by category

        Dim CatText As String = ""
        Dim Cat1 As String
        Dim LPar As Integer, Index As Integer, i As Integer
        Dim Lev As Integer
        Dim OutList As New List(Of String)
        ' KeepSep becomes true only when CategoryLengths is empty on entry. A later call therefore
        ' reuses the stored lengths instead of appending a second set.
        Dim KeepSep As Boolean = False

        ' KeepSeparateColumns is allowed only when categories are different with each questionnaire
        If Test.KeepCategoriesSeparate And Test.CategoryLengths.Count = 0 Then KeepSep = True

        If Test.SameQuestionsForEveryone And Test.Contents.Count > 0 Then
            'Use the same questions for each questionnaire: copy the first one and, if requested, scramble it
            For Each a As String In Test.Contents(0).QuestionsID
                OutList.Add(a)
            Next
        Else
            For Each Cs As QuestionsInCategory In Test.CategoryList
                If Cs.Used > 0 Then
                    'Allow to ignore levels: in this case search in the entire category tree by using only the name, ad set an impossible Lev value
                    If Test.IgnoreLevels Then
                        ' Pointing LPar one past the end makes Cat1 the whole CategoryWithLevel
                        ' string. Together with Lev = 0 and the IgnoreLevels test below, this lets
                        ' questions of any level match.
                        LPar = Len(Cs.CategoryWithLevel) + 1
                    Else
                        ' For "Algebra / 2", InStrRev returns 8, so Cat1 is "Algebra" (Left with 7
                        ' characters) and Mid from position 11 gives "2" for the level.
                        LPar = InStrRev(Cs.CategoryWithLevel, " / ")
                    End If

                    If LPar > 0 Then
                        Cat1 = Strings.Left(Cs.CategoryWithLevel, LPar - 1)

                        If KeepSep Then
                            ' Only adjacent entries with the same name merge. For example,
                            ' "Algebra / 1" (Used 2) followed by "Algebra / 2" (Used 3) gives a
                            ' single length of 5, so both levels are shuffled as one block.
                            If Cat1 = CatText And Test.CategoryLengths.Count > 0 Then
                                Test.CategoryLengths(Test.CategoryLengths.Count - 1) += Cs.Used
                            Else
                                Test.CategoryLengths.Add(Cs.Used)
                            End If
                            CatText = Cat1
                        End If


                        Dim L2 As New List(Of String)
                        If Test.IgnoreLevels Then
                            Lev = 0
                        Else
                            Lev = Val(Mid(Cs.CategoryWithLevel, LPar + 3))
                        End If
                        For Each q As QuestionData In Test.Questions
                            If CategoryListSerialise(q.Category) = Cat1 And (q.Level = Lev Or Test.IgnoreLevels) Then
                                L2.Add(q.IDForSerialisation)
                            End If
                        Next

                        ' The category must offer at least Cs.Used matching questions, because
                        ' each pick removes one entry from L2.
                        For i = 0 To Cs.Used - 1
                            ' Rnd returns a value in [0, 1), so Index always lies between 0 and
                            ' L2.Count - 1. Removing the picked entry keeps any ID from being
                            ' chosen twice.
                            Index = CInt(Math.Floor(L2.Count * Rnd()))
                            OutList.Add(L2(Index))
                            L2.RemoveAt(Index)
                        Next
                    End If
                End If
            Next
        End If

        ' Lengths of 3 and 2 shuffle positions 0-2 and 3-4 separately, which keeps each category's
        ' questions together.
        If Test.KeepCategoriesSeparate Then
            LPar = 0
            For Each l As Integer In Test.CategoryLengths
                ScrambleList(OutList, LPar, LPar + l - 1)
                LPar += l
            Next
        Else
            ScrambleList(OutList, 0, -1)
        End If
        Return OutList
    End Function 'CreateListOfQs

    Private Function CreateMarksList(ByVal IncludeAbsentees As Boolean, ByVal MaxColumns As Integer, ByVal MaxRows As Integer, ByVal Indentation As Integer) As String
        'This solution allows no more than MaxRows * MaxColumns rows.
        Dim NofColumns As Integer, NofRows As Integer, i As Integer, j As Integer, NOfRes As Integer
        ' A result counts if every question was answered, if it has a manual mark, or if absentees
        ' are requested. The same test selects the rows in both layouts below.
        NOfRes = 0
        For Each res In Test.Contents
            If Len(res.GivenAnswers) = Test.NumberOfQuestions Or IncludeAbsentees Or res.ManualMark Then NOfRes += 1
        Next
        If NOfRes = 0 Then 'No questionnaires filled in, return nothing
            CreateMarksList = ""
        ElseIf NOfRes <= MaxRows Then 'Simple case, one column, all rows in the row
            ' The table has an ID column and a Mark column, plus two name columns when UseNames is
            ' set.
            CreateMarksList = Strings.Space(Indentation) & "\begin{tabular}{|r|"
            If Test.UseNames Then CreateMarksList &= "ll|"
            CreateMarksList &= "r|}" & vbCrLf
            CreateMarksList &= Strings.Space(Indentation + 2) & "\hline" & vbCrLf
            CreateMarksList &= Strings.Space(Indentation + 2) & "\rule{0pt}{2.426ex}" & D("ID:", -1).Replace(":", "") & "&"
            If Test.UseNames Then CreateMarksList &= D("Family name", -1) & "&" & D("Given name", -1) & "&"
            CreateMarksList &= D("Mark", -1) & "\\" & vbCrLf
            CreateMarksList &= Strings.Space(Indentation + 2) & "\hline" & vbCrLf
            CreateMarksList &= Strings.Space(Indentation + 2) & "\hline" & vbCrLf

            i = 1
            For Each a In Test.Contents
                If Len(a.GivenAnswers) = Test.NumberOfQuestions Or IncludeAbsentees Or a.ManualMark Then
                    CreateMarksList &= Strings.Space(Indentation + 2)
                    'Repeat \rule{0pt}{2.426ex} on the row following a blank line
                    'This is necessary because imediately after a blank row ('\\\hline' or '\\\cline{...}') the extra space added by \rule{0pt}{2.426ex} disappears
                    'This visual improvement can be skipped by alternating white and grey lines
                    If i Mod 5 = 1 Then CreateMarksList &= "\rule{0pt}{2.426ex}"
                    ' i counts only the printed rows, so the strut and the \hline after every
                    ' fifth row follow the visible row numbers.
                    CreateMarksList &= Format(a.ID, "") & "&"
                    If Test.UseNames Then CreateMarksList &= "\textbf{" & ActualFamilyName(a.ID, Test, "$\rightarrow$") & "}" & "&" & ActualGivenName(a.ID, Test, "") & "&"
                    ' An incomplete result without a manual mark is printed as a centred marker
                    ' instead of a mark.
                    If Len(a.GivenAnswers) <> Test.NumberOfQuestions And Not a.ManualMark Then
                        CreateMarksList &= "\multicolumn{1}{|c|}{\textbf{" & D("A", -1) & "}"
                    Else
                        CreateMarksList &= "\textbf{" & a.Mark
                    End If

                    CreateMarksList &= "}\\" & vbCrLf
                    If i Mod 5 = 0 Then
                        CreateMarksList &= Strings.Space(Indentation + 2) & "\hline" & vbCrLf
                    End If

                    i += 1
                End If
            Next
            ' When the count is a multiple of 5, the last row already ended with \hline, so no
            ' second one is added.
            If Not CreateMarksList.EndsWith(Strings.Space(Indentation + 2) & "\hline" & vbCrLf) Then CreateMarksList &= Strings.Space(Indentation + 2) & "\hline" & vbCrLf
            CreateMarksList &= Strings.Space(Indentation) & "\end{tabular}"
            Return CreateMarksList
        ElseIf NOfRes <= MaxRows * MaxColumns Then
            'Complicated case: more than one column
            NofRows = 5 * ((NOfRes + 5 * MaxColumns - 1) \ (5 * MaxColumns)) 'Column length: multiple of 5
            ' With 23 results and MaxColumns 3, NofRows = 5 * ((23 + 14) \ 15) = 10 and NofColumns
            ' = (23 + 9) \ 10 = 3, so the last column holds 3 entries.
            NofColumns = (NOfRes + NofRows - 1) \ NofRows
            ' The first index is the column, the second the row, and the third is 0 for the ID
            ' cell and 1 for the mark cell.
            Dim ColumnLines(NofColumns - 1, NofRows - 1, 1) As String 'Data

            i = 0
            For Each a In Test.Contents
                If Len(a.GivenAnswers) = Test.NumberOfQuestions Or IncludeAbsentees Or a.ManualMark Then
                    ' Entries fill the table down each column before moving right, because i \
                    ' NofRows picks the column and i Mod NofRows the row.
                    ColumnLines(i \ NofRows, i Mod NofRows, 0) = Format(a.ID, "")
                    If Len(a.GivenAnswers) <> Test.NumberOfQuestions And Not a.ManualMark Then
                        ' The column spec repeats "|r|r|", which puts a double bar between column
                        ' pairs. A \multicolumn replaces its cell's bars, so every column but the
                        ' last has to restore "||".
                        If 1 + (i \ NofRows) < NofColumns Then
                            ColumnLines(i \ NofRows, i Mod NofRows, 1) = "\multicolumn{1}{|c||}{\textbf{" & D("A", -1) & "}}"
                        Else
                            ColumnLines(i \ NofRows, i Mod NofRows, 1) = "\multicolumn{1}{|c|}{\textbf{" & D("A", -1) & "}}"
                        End If
                    Else
                        ColumnLines(i \ NofRows, i Mod NofRows, 1) = "\textbf{" & a.Mark & "}"
                    End If
                    i += 1
                End If
            Next

            ' Each ID and Mark pair takes two LaTeX columns, so pair j spans columns 2j-1 and 2j,
            ' which the \cline ranges below rely on.
            CreateMarksList = Strings.Space(Indentation) & "\begin{tabular}{" & StringDup(NofColumns, "|r|r|") & "}" & vbCrLf
            CreateMarksList &= Strings.Space(Indentation + 2) & "\hline" & vbCrLf
            CreateMarksList &= Strings.Space(Indentation + 2) & "\rule{0pt}{2.426ex}"
            For j = 1 To NofColumns
                CreateMarksList &= D("ID:", -1).Replace(":", "") & "&" & D("Mark", -1) & "&"
            Next
            ' The trailing "&" is replaced by the row terminator. The same step at 174 ends data
            ' rows where the last column has no entry.
            If CreateMarksList.EndsWith("&") Then CreateMarksList = Strings.Left(CreateMarksList, Len(CreateMarksList) - 1) & "\\" & vbCrLf

            CreateMarksList &= Strings.Space(Indentation + 2) & "\hline" & vbCrLf
            CreateMarksList &= Strings.Space(Indentation + 2) & "\hline" & vbCrLf
            For i = 1 To NofRows
                CreateMarksList &= Strings.Space(Indentation + 2)
                If i Mod 5 = 1 Then CreateMarksList &= "\rule{0pt}{2.426ex}"
                For j = 1 To NofColumns
                    If Not String.IsNullOrEmpty(ColumnLines(j - 1, i - 1, 0)) Then CreateMarksList &= ColumnLines(j - 1, i - 1, 0) & "&" & ColumnLines(j - 1, i - 1, 1) & "&"
                Next
                If CreateMarksList.EndsWith("&") Then CreateMarksList = Strings.Left(CreateMarksList, Len(CreateMarksList) - 1) & "\\" & vbCrLf
                'Horizontal separation ines span from column 1 to upper column
                If i Mod 5 = 0 Then
                    ' In the 23-result example the remainder is 3, so the lines after rows 5 and
                    ' 10 are \cline{1-4}, leaving out the last column's empty part. A remainder of
                    ' 0, or one that reaches i, gets a full \hline.
                    If i <= NOfRes Mod NofRows OrElse NOfRes Mod NofRows = 0 Then
                        CreateMarksList &= Strings.Space(Indentation + 2) & "\hline" & vbCrLf
                    Else
                        CreateMarksList &= Strings.Space(Indentation + 2) & "\cline{1-" & Format(2 * NofColumns - 2, "") & "}" & vbCrLf
                    End If
                ElseIf i < NofRows Then
                    ' This closes the bottom of the last column when its entries end before a
                    ' multiple of 5. With a remainder of 3, it draws \cline{5-6} after row 3.
                    If String.IsNullOrEmpty(ColumnLines(NofColumns - 1, i, 0)) AndAlso Not IsNothing(ColumnLines(NofColumns - 1, i - 1, 0)) Then
                        CreateMarksList &= Strings.Space(Indentation + 2) & "\cline{" & Format(2 * NofColumns - 1, "") & "-" & Format(2 * NofColumns, "") & "}" & vbCrLf
                    End If
                End If
            Next
            ' NofRows is a multiple of 5, so the last row always received a separator line, and no
            ' closing \hline is needed.
            CreateMarksList &= Strings.Space(Indentation) & "\end{tabular}"
        Else
            ' This is reached when the count exceeds MaxRows * MaxColumns.
            CreateMarksList = "\framebox{" & D("Error: marks' list is too long.", -1) & "}"
        End If
    End Function 'CreateMarksList

    Private Function CreatePointsAndMarksSettings(ByVal Indentation As Integer, ByRef T As TestData, ByRef TC As QuestionnaireContents) As String
        CreatePointsAndMarksSettings = Strings.Space(Indentation) & "\begin{tabular}{|l||r|r|r|r|}" & vbCrLf
        CreatePointsAndMarksSettings &= Strings.Space(Indentation + 2) & "\hline" & vbCrLf
        ' The points row reads the first questionnaire of T, while the pass requirement below uses
        ' TC.
        CreatePointsAndMarksSettings &= Strings.Space(Indentation + 2) & "\makebox[4em][l]{" & D("Points", -1) & ":}&\makebox[2.5em][r]{0}&\makebox[2.5em][r]{" & Format(T.Contents(0).PointsEmpty, "") & "}" & "&\makebox[2.5em][r]{" & Format(T.Contents(0).PointsPass, "") & "}" & "&\makebox[2.5em][r]{" & Format(T.Contents(0).PointsMax, "") & "}\\" & vbCrLf
        CreatePointsAndMarksSettings &= Strings.Space(Indentation + 2) & "\hline" & vbCrLf
        CreatePointsAndMarksSettings &= Strings.Space(Indentation + 2) & "\makebox[4em][l]{" & D("Mark", -1) & ":}&\makebox[2.5em][r]{" & FormatMark(T.MarkMin, T.MarksStep, "#") & "}" & "&\makebox[2.5em][r]{" & FormatMark(T.MarkEmpty, T.MarksStep, "#") & "}" & "&\makebox[2.5em][r]{" & FormatMark(T.MarkPass, T.MarksStep, "#") & "}" & "&\makebox[2.5em][r]{" & FormatMark(T.MarkMax, T.MarksStep, "#") & "}\\" & vbCrLf
        CreatePointsAndMarksSettings &= Strings.Space(Indentation + 2) & "\hline" & vbCrLf
        CreatePointsAndMarksSettings &= Strings.Space(Indentation) & "\end{tabular}\\" & vbCrLf
        CreatePointsAndMarksSettings &= Strings.Space(Indentation) & "\vspace{0.681ex}" & vbCrLf
        ' With 30 questions, PointsEmpty 30, PointsPass 54 and PointsMax 90, the range is
        ' ceil(30*24/60) = 12 to ceil(30*54/90) = 18, printed as "12--18".
        CreatePointsAndMarksSettings &= Strings.Space(Indentation) & "(" & D("Pass requirements: [?] right answers.", -1).Replace("[?]", CInt(Math.Ceiling(T.NumberOfQuestions * (TC.PointsPass - TC.PointsEmpty) / (TC.PointsMax - TC.PointsEmpty))).ToString & "--" & CInt(Math.Ceiling(T.NumberOfQuestions * TC.PointsPass / TC.PointsMax)).ToString) & " " & D("Marks step:", -1) & " " & T.MarksStep.ToString & ")\\"
    End Function

    Private Function CreatePointsToMarksGraph(ByVal Indentation As Integer, ByRef T As TestData, ByRef TC As QuestionnaireContents) As String
        Dim i As Integer, LastMark As Double = T.MarkMin
        ' Without answers or questionnaires the method returns an empty string, so callers can
        ' append the result unconditionally.
        If T.NumberOfAnswers > 0 AndAlso Not IsNothing(T.Contents) AndAlso T.Contents.Count > 0 Then
            CreatePointsToMarksGraph = Strings.Space(Indentation) & "\begin{tikzpicture}" & vbCrLf
            ' Str writes a period as the decimal separator whatever the culture and adds a leading
            ' space for positive numbers, hence the Trim calls. For PointsMax 100 the x step is
            ' max(1, floor(100/24)) = 4. The y step is always a whole multiple of MarksStep:
            ' MarkMin 1, MarkMax 10 and MarksStep 0.25 give floor(9/8) = 1, so the step is 0.25.
            CreatePointsToMarksGraph &= Strings.Space(Indentation + 2) & "\begin{axis}[grid=both,xtick={0," & Strings.Trim(Str(Math.Max(1, Math.Floor(TC.PointsMax / 24)))) & ",...," & Strings.Trim(Str(TC.PointsMax)) & "},ytick={" & Strings.Trim(Str(T.MarkMin)) & "," & Strings.Trim(Str(T.MarkMin + CInt(Math.Max(1, Math.Floor((T.MarkMax - T.MarkMin) / (32 * T.MarksStep)))) * T.MarksStep)) & ",..." & "," & Strings.Trim(Str(T.MarkMax)) & "},xlabel={\rule{327.5pt}{0pt}" & D("Points", -1) & "},ylabel={\rule{277.5pt}{0pt}" & D("Mark", -1) & "},title={" & D("Assessment graph", -1) & "}]" & vbCrLf

            ' The four CreateAddplot calls all start at 0 points and MarkMin and end at the max,
            ' pass or empty settings, in the given colours.
            CreatePointsToMarksGraph &= CreateAddplot(0, T.MarkMin, TC.PointsMax, T.MarkMax, "green", Indentation + 4, True)
            CreatePointsToMarksGraph &= CreateAddplot(0, T.MarkMin, TC.PointsPass, T.MarkPass, "red", Indentation + 4, True)
            CreatePointsToMarksGraph &= CreateAddplot(0, T.MarkMin, TC.PointsPass, T.MarkPass, "green", Indentation + 4, False)
            CreatePointsToMarksGraph &= CreateAddplot(0, T.MarkMin, TC.PointsEmpty, T.MarkEmpty, "red", Indentation + 4, False)

            ' With "jump mark left", each mark holds until the next listed point, so only points
            ' where the mark changes are needed.
            CreatePointsToMarksGraph &= Strings.Space(Indentation + 4) & "\addplot+[jump mark left,mark=*,ultra thick,black]coordinates{" & vbCrLf
            For i = 0 To TC.PointsMax
                ' Only 0, PointsMax and points where the mark rises are emitted. If marks for 0 to
                ' 4 points are 1, 1, 2, 2, 3, the coordinates are (0,1), (2,2) and (4,3).
                If i = 0 OrElse i = TC.PointsMax OrElse MarkFromPoints(i, T, TC) > LastMark Then
                    LastMark = MarkFromPoints(i, T, TC)
                    CreatePointsToMarksGraph &= Strings.Space(Indentation + 6) & "(" & Format(i, "") & "," & Strings.Trim(Str(LastMark)) & ")" & vbCrLf
                End If
            Next
            CreatePointsToMarksGraph &= Strings.Space(Indentation + 4) & "};" & vbCrLf
            CreatePointsToMarksGraph &= Strings.Space(Indentation + 2) & "\end{axis}" & vbCrLf
            CreatePointsToMarksGraph &= Strings.Space(Indentation) & "\end{tikzpicture}\\"
        Else
            CreatePointsToMarksGraph = ""
        End If
    End Function 'CreatePointsToMarksGraph

End Class
