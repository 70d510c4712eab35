' Builds a student's LaTeX record by reading a records template line by line, replacing RALMEVAN
' metacommands with student, course and test data, and writing the result to a temporary file.
' Lines outside a BeginTestDetails/EndTestDetails block are expanded at once and appended to
' Frase. Lines inside that block are buffered in Paragraph. When EndTestDetails is reached, the
' buffer is replayed once for every questionnaire entry, in every test directory of the course,
' whose names match the student. The Submitted and TotalTests counters fill up during that replay
' and are substituted into the whole output only after the template has been read to its end. The
' result is "OK" or an error message, and the output file is written only when no error occurred.
Imports System.IO

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' S supplies the student's names and compensation, and Subject and Year are inserted verbatim
    ''' wherever their markers appear. Every exit path closes the template before returning, either
    ''' explicitly or in the Catch block.
    ''' </summary>
    Private Function CreateRecords(ByVal S As StudentData, ByVal Subject As String, ByVal Year As String) As String
        Dim Frase As String = ""
        Dim MarkerPos As Integer
        ' True while reading lines between BeginTestDetails and EndTestDetails; in that state
        ' lines are stored in Paragraph instead of being expanded.
        Dim UseParagraph As Boolean = False
        Dim Text As String
        Dim PosE As Integer
        Dim Suffix As String
        ' Counts every matching entry across all tests, whether or not it was submitted; Submitted
        ' counts only the submitted subset, so it never exceeds this value.
        Dim TotalTests As Integer = 0
        ' Holds the raw lines of the test-details block, after the per-line preprocessing but
        ' before any marker substitution, so they can be expanded again for each entry.
        Dim Paragraph As New List(Of String)
        Dim PathAnswers As String
        Dim Test As TestData
        Dim IsSubmitted As Boolean '  The test has been submitted.
        Dim Submitted As Integer = 0 ' Number of TAKEN tests
        ' Width text taken from the first StudentsAnswers marker met and reused for every later
        ' one.
        Dim DefaultSizeOfAnswersPicture As String = ""

        ' Declared outside the Try so that the Catch block can close the reader if an exception
        ' occurs after it was opened.
        Dim Template As StreamReader = Nothing
        Try
            Template = New StreamReader(Options.PathAssets & "Template.Records.LaTeX")
            Do While Not Template.EndOfStream
                ' Escaped percents are parked as \RALMEVANPercent so that cutting each line at its
                ' first "%" (a LaTeX comment) keeps them; they turn back into "\%" on output.
                ' "%RALMEVAN" turns commented-out metacommands into live ones.
                Text = Template.ReadLine().Replace("\%", "\RALMEVANPercent").Replace("%RALMEVAN", "\RALMEVAN")
                ' Blank template lines get a placeholder so the later non-empty check keeps them.
                ' The placeholder is removed on output, so a blank line becomes "" followed by
                ' vbCrLf, which preserves LaTeX paragraph breaks.
                If String.IsNullOrEmpty(Text) Then
                    Text = "RALMEVAN-EmptyLine"
                End If
                ' Any line holding the definition of the \RALMEVAN macro is blanked, so that
                ' definition never reaches the generated file.
                If Text.Contains("\newcommand{\RALMEVAN}") Then
                    Text = "" ' Escaping \RALMEVAN macro definition.
                End If
                ' The line defining \RALMEVANPathAssets is rebuilt. The marker's column is kept as
                ' spaces, the real assets path is written with forward slashes, and one trailing
                ' slash is dropped. With the marker at InStr position 5 and path "C:\A\", the line
                ' becomes four spaces, then the definition, then "{C:/A}". Anything else on the
                ' original line is discarded.
                MarkerPos = InStr(Text, "\newcommand{\RALMEVANPathAssets}") - 1
                If MarkerPos >= 0 Then
                    Text = Space(MarkerPos) & "\newcommand{\RALMEVANPathAssets}{" & Options.PathAssets.Replace("\", "/")
                    If Text.EndsWith("/") Then
                        Text = Strings.Left(Text, Len(Text) - 1)
                    End If
                    Text = Text & "}"
                End If

                If UseParagraph Then
                    ' The EndTestDetails line itself produces no output; Text is reset here and
                    ' reused to accumulate every expansion of the buffered block.
                    If Text.Contains("\RALMEVAN{EndTestDetails}") Then
                        UseParagraph = False
                        Text = ""
                        ' The "?" wildcards each match one character, so only directories named
                        ' like "ESCVtest" followed by a space and a pattern such as "1.02" are
                        ' visited, in the order the file system returns them.
                        For Each TestDirectory In IO.Directory.EnumerateDirectories(Options.PathCourse, "ESCVtest ?.??")
                            ' A trailing backslash is guaranteed so the file names below can be
                            ' appended directly.
                            If Not TestDirectory.EndsWith("\") Then
                                TestDirectory &= "\"
                            End If

                            ' Test directories without a TestData.xml are skipped silently and
                            ' contribute nothing to the counters.
                            If File.Exists(TestDirectory & "TestData.xml") Then
                                Test = LoadAndConvertTestData(TestDirectory & "TestData.xml", "OK")

                                For Each Entry As QuestionnaireContents In Test.Contents
                                    ' Entries match only when the test uses names and both family
                                    ' and given name equal the student's. Several matching entries
                                    ' in one test each produce their own expansion and are each
                                    ' counted.
                                    If Test.UseNames AndAlso ActualFamilyName(Entry.ID, Test, "") = S.FamilyName AndAlso ActualGivenName(Entry.ID, Test, "") = S.GivenName Then
                                        ' An entry counts as taken when it has exactly one given
                                        ' answer per question, or when it was marked manually. For
                                        ' example, 20 questions with 19 answers counts as not
                                        ' taken unless ManualMark is set.
                                        IsSubmitted = (Len(Entry.GivenAnswers) = Test.NumberOfQuestions) Or Entry.ManualMark
                                        If IsSubmitted Then
                                            Submitted += 1
                                        End If
                                        TotalTests += 1

                                        ' Reassigning the loop variable changes only this pass's
                                        ' copy, so Paragraph stays intact for the next entry and
                                        ' the next test.
                                        For Each DetailLine In Paragraph
                                            ' Language markers keep the line, with the marker
                                            ' removed, only for the matching interface language;
                                            ' otherwise the whole line is blanked.
                                            If DetailLine.Contains("\RALMEVAN{EN}") Then
                                                If L = en Then
                                                    DetailLine = DetailLine.Replace("\RALMEVAN{EN}", "")
                                                Else
                                                    DetailLine = ""
                                                End If
                                            End If
                                            If DetailLine.Contains("\RALMEVAN{IT}") Then
                                                If L = it Then
                                                    DetailLine = DetailLine.Replace("\RALMEVAN{IT}", "")
                                                Else
                                                    DetailLine = ""
                                                End If
                                            End If

                                            ' A false condition truncates the line just before the
                                            ' marker instead of blanking it.
                                            ' "ab\RALMEVAN{IfCompensation}cd" gives "abcd" when
                                            ' the student's compensation is positive, and "ab"
                                            ' otherwise.
                                            MarkerPos = InStr(DetailLine, "\RALMEVAN{IfCompensation}")
                                            If MarkerPos > 0 Then
                                                If S.Compensation > 0 Then
                                                    DetailLine = DetailLine.Replace("\RALMEVAN{IfCompensation}", "")
                                                Else
                                                    DetailLine = Strings.Left(DetailLine, MarkerPos - 1)
                                                End If
                                            End If
                                            ' This is the complement of IfCompensation: zero or
                                            ' negative student compensation keeps the rest of the
                                            ' line.
                                            MarkerPos = InStr(DetailLine, "\RALMEVAN{IfNoCompensation}")
                                            If MarkerPos > 0 Then
                                                If S.Compensation <= 0 Then
                                                    DetailLine = DetailLine.Replace("\RALMEVAN{IfNoCompensation}", "")
                                                Else
                                                    DetailLine = Strings.Left(DetailLine, MarkerPos - 1)
                                                End If
                                            End If

                                            '   IfNoDispensation
                                            MarkerPos = InStr(DetailLine, "\RALMEVAN{IfNoDispensation}")
                                            If MarkerPos > 0 Then
                                                If Entry.ActualCompensation = 0 Then
                                                    DetailLine = DetailLine.Replace("\RALMEVAN{IfNoDispensation}", "")
                                                Else
                                                    DetailLine = Strings.Left(DetailLine, MarkerPos - 1)
                                                End If
                                            End If
                                            '   IfDispensation
                                            MarkerPos = InStr(DetailLine, "\RALMEVAN{IfDispensation}")
                                            ' Unlike the two compensation markers above, both
                                            ' dispensation markers test the entry's own
                                            ' ActualCompensation for this test, not the student's
                                            ' overall Compensation.
                                            If MarkerPos > 0 Then
                                                If Entry.ActualCompensation > 0 Then
                                                    DetailLine = DetailLine.Replace("\RALMEVAN{IfDispensation}", "")
                                                Else
                                                    DetailLine = Strings.Left(DetailLine, MarkerPos - 1)
                                                End If
                                            End If

                                            ' The taken/not-taken markers blank the whole line
                                            ' when their condition fails, rather than cutting at
                                            ' the marker.
                                            If DetailLine.Contains("\RALMEVAN{IfTestNotTaken}") Then
                                                If IsSubmitted Then
                                                    DetailLine = ""
                                                Else
                                                    DetailLine = DetailLine.Replace("\RALMEVAN{IfTestNotTaken}", "")
                                                End If
                                            End If
                                            If DetailLine.Contains("\RALMEVAN{IfTestTaken}") Then
                                                If IsSubmitted Then
                                                    DetailLine = DetailLine.Replace("\RALMEVAN{IfTestTaken}", "")
                                                Else
                                                    DetailLine = ""
                                                End If
                                            End If

                                            MarkerPos = InStr(DetailLine, "\RALMEVAN{IfUsedBy[")
                                            If MarkerPos >= 1 Then
                                                PosE = InStr(MarkerPos, DetailLine, "]}")
                                                ' 19 is the length of "\RALMEVAN{IfUsedBy[". For
                                                ' "a\RALMEVAN{IfUsedBy[x]}b", position 2 and PosE 22
                                                ' give "axb" when the entry is used as ID, and "ab"
                                                ' otherwise. Without a closing "]}" the line is left
                                                ' as it is, and only the first occurrence is
                                                ' handled.
                                                If PosE >= MarkerPos + 19 Then
                                                    If Entry.UseAsID > 0 Then
                                                        DetailLine = Strings.Left(DetailLine, MarkerPos - 1) & Mid(DetailLine, MarkerPos + 19, PosE - MarkerPos - 19) &
                                                                         Right(DetailLine, Len(DetailLine) - PosE - 1)
                                                    Else
                                                        DetailLine = Strings.Left(DetailLine, MarkerPos - 1) & Right(DetailLine, Len(DetailLine) - PosE - 1)
                                                    End If
                                                End If
                                            End If

                                            MarkerPos = InStr(DetailLine, "\RALMEVAN{Assessments") - 1
                                            If MarkerPos >= 0 Then
                                                ' The flag is true when the marker found is
                                                ' \RALMEVAN{AssessmentsAndStatistics}. The line is
                                                ' replaced entirely by what CreateAssessment
                                                ' returns, and the marker's 0-based offset is passed
                                                ' along.
                                                DetailLine = CreateAssessment(InStr(DetailLine, "\RALMEVAN{AssessmentsAndStatistics}") - 1 = MarkerPos,
                                                                    MarkerPos, Test, Entry)
                                            End If

                                            ' A BeginTestDetails marker inside the buffered block
                                            ' is reported as nesting; the reader is closed by hand
                                            ' because there is no Finally block.
                                            If DetailLine.Contains("\RALMEVAN{BeginTestDetails") Then
                                                Template.Close()
                                                Return D("The file ""$$$"" contains nested instances of the metacommand ""BeginTestDetails"".", -1).Replace("$$$", Options.PathAssets & "Template.Records.LaTeX")
                                            End If

                                            If DetailLine.Contains("\RALMEVAN{Compensation}") Then
                                                ' The percent sign is written as \RALMEVANPercent so
                                                ' that the "%" cut below does not truncate it. The
                                                ' value is clamped to 0..100.
                                                DetailLine = DetailLine.Replace("\RALMEVAN{Compensation}", Math.Max(0, Math.Min(S.Compensation, 100)).ToString & "\RALMEVANPercent")
                                            End If
                                            If DetailLine.Contains("\RALMEVAN{Course}") Then
                                                ' The course name is taken from the course directory
                                                ' path through DirectoryName.
                                                DetailLine = DetailLine.Replace("\RALMEVAN{Course}", DirectoryName(Options.PathCourse))
                                            End If

                                            ' Like the assessments and test-options markers, this
                                            ' one replaces the entire line with generated text,
                                            ' and the marker's 0-based offset is passed to the
                                            ' generator.
                                            MarkerPos = InStr(DetailLine, "\RALMEVAN{PointsAndMarksSettings}") - 1
                                            If MarkerPos >= 0 Then
                                                DetailLine = CreatePointsAndMarksSettings(MarkerPos, Test, Entry)
                                            End If
                                            MarkerPos = InStr(DetailLine, "\RALMEVAN{PointsToMarksGraph}") - 1
                                            If MarkerPos >= 0 Then
                                                DetailLine = CreatePointsToMarksGraph(MarkerPos, Test, Entry)
                                            End If

                                            ' The answers image is looked up as ID plus a
                                            ' three-digit ID, trying .png, .jpg and .jpeg in that
                                            ' order, and the first existing file wins; ID 7 looks
                                            ' for "ID007.png" first. The base path is wrapped as
                                            ' {"…"} with the extension outside the braces, so
                                            ' \includegraphics can accept the space that the
                                            ' matched directory names contain.
                                            MarkerPos = InStr(DetailLine, "\RALMEVAN{StudentsAnswers[")
                                            If MarkerPos >= 1 Then
                                                PathAnswers = ""
                                                For Each Extension In {".png", ".jpg", ".jpeg"}
                                                    If File.Exists(TestDirectory & "ID" & Format(Entry.ID, "000") & Extension) Then
                                                        PathAnswers = "{""" & TestDirectory.Replace("\", "/") & "ID" & Format(Entry.ID, "000") & """}" & Extension
                                                        Exit For
                                                    End If
                                                Next
                                                If String.IsNullOrEmpty(DefaultSizeOfAnswersPicture) Then
                                                    PosE = InStr(MarkerPos, DetailLine, "]}")
                                                    ' 26 is the length of "\RALMEVAN{StudentsAnswers[". The
                                                    ' width is taken once, from the first occurrence,
                                                    ' and kept for all later tests. The replacements
                                                    ' below match only markers that carry that same text
                                                    ' between the brackets.
                                                    If PosE >= MarkerPos + 26 Then
                                                        DefaultSizeOfAnswersPicture = Mid(DetailLine, MarkerPos + 26, PosE - MarkerPos - 26)
                                                    End If
                                                End If
                                                ' A missing image produces a minipage of the same
                                                ' width holding a translated notice. A comma decimal
                                                ' separator is changed to a dot, so a width of
                                                ' "0,45" becomes "0.45\textwidth".
                                                If String.IsNullOrEmpty(PathAnswers) Then
                                                    DetailLine = DetailLine.Replace("\RALMEVAN{StudentsAnswers[" & DefaultSizeOfAnswersPicture & "]}",
                                                                    "\begin{minipage}{" & Trim(DefaultSizeOfAnswersPicture.Replace(",", ".")) & "\textwidth}\begin{center}~\\" & D("Image of answers' sheet missing!", -1) &
                                                                    "\\\vspace{-1.666ex}~\end{center}\end{minipage}")
                                                Else
                                                    DetailLine = DetailLine.Replace("\RALMEVAN{StudentsAnswers[" & DefaultSizeOfAnswersPicture & "]}",
                                                                    "\includegraphics[width=" & Trim(DefaultSizeOfAnswersPicture.Replace(",", ".")) & "\textwidth]{" & PathAnswers & "}")
                                                End If
                                            End If

                                            ' Inside the block the name comes from the entry
                                            ' through ActualFamilyName and ActualGivenName, given
                                            ' "$\rightarrow$" and a translated "N/A" as their
                                            ' fallback arguments.
                                            If DetailLine.Contains("\RALMEVAN{StudentsName}") Then
                                                DetailLine = DetailLine.Replace("\RALMEVAN{StudentsName}", "\textbf{" & ActualFamilyName(Entry.ID, Test, "$\rightarrow$") & "}, " & ActualGivenName(Entry.ID, Test, D("N/A", -1)))
                                            End If

                                            If DetailLine.Contains("\RALMEVAN{Subject}") Then
                                                DetailLine = DetailLine.Replace("\RALMEVAN{Subject}", Subject)
                                            End If

                                            If DetailLine.Contains("\RALMEVAN{Dispensation}") Then
                                                ' The per-test dispensation is printed in points
                                                ' with default number formatting, while the
                                                ' student's compensation elsewhere is a percentage.
                                                DetailLine = DetailLine.Replace("\RALMEVAN{Dispensation}", Format(Entry.ActualCompensation, "") & " " & D("Points", -1))
                                            End If

                                            ' The label is the four characters just before the
                                            ' trailing backslash, so ".../ESCVtest 1.02\" gives
                                            ' "1.02". An entry used as ID appends "-", the
                                            ' translated "ID:" label without its colon, and the
                                            ' three-digit ID.
                                            If DetailLine.Contains("\RALMEVAN{TestLabel}") Then
                                                Suffix = ""
                                                If Entry.UseAsID > 0 Then
                                                    Suffix = "-" & D("ID:", -1).Replace(":", "") & Format(Entry.ID, "000")
                                                End If
                                                DetailLine = DetailLine.Replace("\RALMEVAN{TestLabel}", Mid(TestDirectory, Len(TestDirectory) - 4, 4) & Suffix)
                                            End If

                                            MarkerPos = InStr(DetailLine, "\RALMEVAN{TestOptions}") - 1
                                            If MarkerPos >= 0 Then
                                                ' The False argument is passed to CreateTestOptions
                                                ' unchanged here, and the whole line is replaced by
                                                ' its result.
                                                DetailLine = CreateTestOptions(MarkerPos, False, Test)
                                            End If
                                            If DetailLine.Contains("\RALMEVAN{TestTitle}") Then
                                                DetailLine = DetailLine.Replace("\RALMEVAN{TestTitle}", Test.Title)
                                            End If

                                            If DetailLine.Contains("\RALMEVAN{Version}") Then
                                                DetailLine = DetailLine.Replace("\RALMEVAN{Version}", My.Application.Version)
                                            End If
                                            If DetailLine.Contains("\RALMEVAN{Year}") Then
                                                DetailLine = DetailLine.Replace("\RALMEVAN{Year}", Year)
                                            End If

                                            ' Everything from the first "%" on is treated as a
                                            ' LaTeX comment and removed; escaped percents survive
                                            ' because they are still \RALMEVANPercent at this
                                            ' point. Lines that end up empty are not written.
                                            MarkerPos = InStr(DetailLine, "%")
                                            If MarkerPos > 0 Then
                                                DetailLine = Strings.Left(DetailLine, MarkerPos - 1)
                                            End If
                                            If Not String.IsNullOrEmpty(DetailLine) Then
                                                Text = Text & DetailLine & vbCrLf
                                            End If
                                        Next
                                    End If
                                Next
                            End If

                        Next
                        If Text.EndsWith(vbCrLf) Then
                            ' Removes the last newline breaking sequence.
                            Text = Strings.Left(Text, Len(Text) - Len(vbCrLf))
                        End If
                        ' If no test had a matching entry, the block contributes nothing at all;
                        ' otherwise all its expansions are appended as a single chunk, with
                        ' placeholders restored.
                        If Not String.IsNullOrEmpty(Text) Then
                            Frase &= Text.Replace("RALMEVAN-EmptyLine", "").Replace("\RALMEVANPercent", "\%") & vbCrLf
                        End If
                    Else
                        ' Lines are buffered with the percent and PathAssets preprocessing already
                        ' applied, so each replay starts from the same text.
                        Paragraph.Add(Text)
                    End If
                Else ' If UseParagraph Then
                    ' Outside the block the same language filter applies, and student-level
                    ' markers are resolved once, using S instead of a questionnaire entry.
                    If Text.Contains("\RALMEVAN{EN}") Then
                        If L = en Then
                            Text = Text.Replace("\RALMEVAN{EN}", "")
                        Else
                            Text = ""
                        End If
                    End If
                    If Text.Contains("\RALMEVAN{IT}") Then
                        If L = it Then
                            Text = Text.Replace("\RALMEVAN{IT}", "")
                        Else
                            Text = ""
                        End If
                    End If

                    MarkerPos = InStr(Text, "\RALMEVAN{IfCompensation}")
                    If MarkerPos > 0 Then
                        If S.Compensation > 0 Then
                            Text = Text.Replace("\RALMEVAN{IfCompensation}", "")
                        Else
                            Text = Strings.Left(Text, MarkerPos - 1)
                        End If
                    End If
                    MarkerPos = InStr(Text, "\RALMEVAN{IfNoCompensation}")
                    If MarkerPos > 0 Then
                        If S.Compensation <= 0 Then
                            Text = Text.Replace("\RALMEVAN{IfNoCompensation}", "")
                        Else
                            Text = Strings.Left(Text, MarkerPos - 1)
                        End If
                    End If

                    ' The BeginTestDetails line is consumed without output and switches to
                    ' buffering for the following lines.
                    If Text.Contains("\RALMEVAN{BeginTestDetails") Then
                        If UseParagraph Then
                            Template.Close()
                            Return D("The file ""$$$"" contains nested instances of the metacommand ""BeginTestDetails"".", -1).Replace("$$$", Options.PathAssets & "Template.Records.LaTeX")
                        Else
                            Text = ""
                            UseParagraph = True
                        End If
                    End If

                    ' Outside the block the compensation marker is replaced only when the
                    ' compensation is positive, and then capped at 100; otherwise the marker text
                    ' is left on the line.
                    If S.Compensation > 0 Then
                        If Text.Contains("\RALMEVAN{Compensation}") Then
                            Text = Text.Replace("\RALMEVAN{Compensation}", Math.Min(S.Compensation, 100).ToString & "\RALMEVANPercent")
                        End If
                    End If
                    If Text.Contains("\RALMEVAN{Course}") Then
                        Text = Text.Replace("\RALMEVAN{Course}", DirectoryName(Options.PathCourse))
                    End If

                    ' An EndTestDetails met outside a block means it had no matching
                    ' BeginTestDetails, so generation stops with an error.
                    If Text.Contains("\RALMEVAN{EndTestDetails}") Then
                        Template.Close()
                        Return D("The file ""$$$"" contains an instance of the metacommand ""EndTestDetails"" not preceded by ""BeginTestDetails"".", -1).Replace("$$$", Options.PathAssets & "Template.Records.LaTeX")
                    End If

                    ' Outside the block the name comes straight from S, with the family name in
                    ' bold.
                    If Text.Contains("\RALMEVAN{StudentsName}") Then
                        Text = Text.Replace("\RALMEVAN{StudentsName}", "\textbf{" & S.FamilyName & "}, " & S.GivenName)
                    End If

                    If Text.Contains("\RALMEVAN{Subject}") Then
                        Text = Text.Replace("\RALMEVAN{Subject}", Subject)
                    End If

                    If Text.Contains("\RALMEVAN{Version}") Then
                        Text = Text.Replace("\RALMEVAN{Version}", My.Application.Version)
                    End If
                    If Text.Contains("\RALMEVAN{Year}") Then
                        Text = Text.Replace("\RALMEVAN{Year}", Year)
                    End If

                    ' The same comment stripping as inside the block, so a line made only of a
                    ' LaTeX comment disappears entirely.
                    MarkerPos = InStr(Text, "%")
                    If MarkerPos > 0 Then
                        Text = Strings.Left(Text, MarkerPos - 1)
                    End If

                    If Not String.IsNullOrEmpty(Text) Then
                        Frase &= Text.Replace("RALMEVAN-EmptyLine", "").Replace("\RALMEVANPercent", "\%") & vbCrLf
                    End If
                End If ' If UseParagraph Then
            Loop
            ' The counters are final only after every test has been scanned, so both markers are
            ' replaced across the finished text, including lines produced before the block. For
            ' example, three matching entries of which two were submitted give "2" for TakenTests
            ' and "3" for TotalTests.
            Frase = Frase.Replace("\RALMEVAN{TakenTests}", Format(Submitted, "")).Replace("\RALMEVAN{TotalTests}", Format(TotalTests, ""))

            ' Reaching the end of the template while still buffering means EndTestDetails is
            ' missing; nothing is written in that case.
            If UseParagraph Then
                Template.Close()
                Return D("The file ""$$$"" contains an instance of the metacommand ""BeginTestDetails"" not followed by ""EndTestDetails"".", -1).Replace("$$$", Options.PathAssets & "Template.Records.LaTeX")
            End If
            Template.Close()

            ' The output always goes to the same temporary file name, and File.CreateText
            ' overwrites any earlier record.
            Dim LaTeXFile As StreamWriter = File.CreateText(IO.Path.GetTempPath & "ESCVrecords" & Options.LaTeXExtension)
            LaTeXFile.Write(Frase)
            LaTeXFile.Close()
            Return "OK"
        Catch ex As Exception
            ' Any exception, for instance a missing template or an I/O failure, beeps and returns
            ' the exception message, so callers treat any result other than "OK" as an error text.
            Beep()
            If Template IsNot Nothing Then Template.Close()
            Return ex.Message
        End Try
    End Function
End Class
