' Writes a LaTeX source file by streaming the questionnaire template from the assets folder and
' rewriting it line by line. Each template line passes through a fixed chain of \RALMEVAN marker
' tests: conditional markers keep, trim or drop the line, and content markers expand into text or
' multi-line blocks. The blocks include the answer grid with its binary ID circles, the enumerated
' questions and answers, and the header macro definitions. QnID 0 turns the run into a
' question-bank export, which has no grid squares, keeps LaTeX comments and uses placeholders
' instead of test values. The chain runs in a set order, so later tests see what earlier ones
' produced, and comment stripping comes after all expansion.
Imports System.IO.Compression
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps.Serialization
Imports System.Xaml
Imports RALMEVAN.modRALMEVAN
Imports RALMEVAN.modEmguCV

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Builds the LaTeX file line by line from the template by expanding \RALMEVAN markers. QnID 0
    ''' exports the question bank, and then TC must be supplied. With EditDB, questions are looked
    ''' up in ESCVbase instead of Test.Questions. When TC is omitted, it is looked up by ID and
    ''' returned through ByRef. The result is "OK" on success and a message otherwise.
    ''' </summary>
    Private Function CreateQuestionnaire(ByVal QnID As Integer, Optional ByRef TC As QuestionnaireContents = Nothing,
                                         Optional EditDB As Boolean = False) As String

        ' One below the code of "A", so ChrW(n + k) gives the k-th capital letter: k = 1 gives A
        ' and k = 3 gives C.
        Dim n As Integer = AscW("A"c) - 1
        ' QnID in binary, left-padded with zeros to exactly 10 characters. For example, 7 becomes
        ' 0000000111. The range check below caps QnID at 999, which fits in 10 bits.
        Dim IDBits As String = Strings.Right(Strings.StrDup(10, "0") & Convert.ToString(QnID, 2), 10)
        ' Position returned by SquareCentre for a question and answer slot, reused for every grid
        ' element.
        Dim P As Point
        Dim sOut As String
        ' Zero-based column where a marker starts, or -1 when absent, since InStr is 1-based and
        ' returns 0. The conditional markers that truncate instead keep InStr's 1-based value. It
        ' also sets the indentation of the generated block so it lines up with the template.
        Dim Cols2Here As Integer
        Dim NumOfCols As Integer
        ' The loops below keep only the cells where iQuestion + i < 4, which
        ' gives 4 + 3 + 2 + 1 = 10 circles, one per bit of IDBits.
        Dim MaxK As Integer = 4
        ' Set and cleared by the BeginFrontMatter and EndFrontMatter marker lines. It decides at
        ' write time whether the lines in between are emitted.
        Dim IsInFrontMatter As Boolean = False
        Dim Tout As System.IO.StreamWriter = Nothing
        Dim LatexLine As String
        ' Supplies QuestionsPerColumn and is passed to SquareCentre, so the letter headers and the
        ' squares share one layout.
        Dim PageData As LaTeXdata = InitialiseLaTeXData()
        Dim iQuestion, iAnswer, i As Integer
        Dim CircleFill As String
        Dim NumOfColumns As Integer
        Dim AlternativeFont As Boolean = False
        Dim IsCompensable As Boolean = False
        ' The question being printed. It falls back to a placeholder text when the ID cannot be
        ' resolved.
        Dim T1Q As QuestionData

        ' Rejects the ID before any lookup or file is touched. Zero is allowed and selects the
        ' bank export.
        If QnID > 999 Or QnID < 0 Then Return D("ID must be betwen 1 and ###.").Replace("###", Format(999, ""))

        ' Without TC, the contents are found by ID and handed back through the ByRef parameter. A
        ' bank export has no ID to look up, so it needs TC from the caller.
        If IsNothing(TC) Then
            If QnID = 0 Then
                Return D("No questions to edit.")
            Else
                i = IndexOfQuestionnaireContent(QnID, Test)
                If i >= 0 Then
                    TC = Test.Contents(i)
                Else
                    Return D("Error creating contents of questionnaire ###.").Replace("###", Format(QnID, ""))
                End If
            End If
        End If

        ' The compensation and font flags stay False for the bank export.
        If QnID > 0 Then
            If Test.UseNames Then
                ' Named tests take both flags from the student record. Any compensation above zero
                ' counts.
                IsCompensable = TC.Student.Compensation > 0
                AlternativeFont = TC.Student.UseAlternativeFont
            Else
                ' Unnamed tests compensate the highest IDs. For example, with 30 questionnaires
                ' and 5 compensated, IDs 26 to 30 are compensable.
                IsCompensable = QnID > Test.NumberOfQuestionnairesToBeCreated - Test.UnnamedCompensatedQuestionnaires
                ' Unnamed tests have no per-student font choice, so the alternative font follows
                ' compensation.
                AlternativeFont = IsCompensable
            End If
        End If

        ' Declared outside Try so the Catch block can close it.
        Dim Tin As System.IO.StreamReader = Nothing
        Try
            Tin = New System.IO.StreamReader(Options.PathAssets & "Template.Questionnaire.LaTeX")

            ' The output goes to the temp folder. For example, ID 7 writes RALMEVAN-ID007 with the
            ' LaTeX extension, replacing any existing file.
            Tout = System.IO.File.CreateText(IO.Path.GetTempPath & "RALMEVAN-ID" & Format(QnID, "000") & Options.LaTeXExtension)

            ' Every iteration writes at most one WriteLine call, but expanded markers can make
            ' that one call span many physical lines.
            Do While Not Tin.EndOfStream

                ' An escaped \% is hidden as \RALMEVANPercent so the comment stripping further down
                ' does not cut the line there. It is turned back into \% on write. "%RALMEVAN" becomes
                ' "\RALMEVAN", so markers written inside LaTeX comments are still recognised.
                LatexLine = Tin.ReadLine.Replace("\%", "\RALMEVANPercent").Replace("%RALMEVAN", "\RALMEVAN")

                ' The placeholder makes blank template lines non-empty, so they pass the length
                ' test at write time and keep LaTeX paragraph breaks. It is erased again on
                ' output.
                If String.IsNullOrEmpty(LatexLine) Then LatexLine = "RALMEVAN-EmptyLine"

                ' The template's own \RALMEVAN command definition is removed from the output.
                If LatexLine.Contains("\newcommand{\RALMEVAN}") Then LatexLine = ""

                'set the path of assets:
                Cols2Here = (InStr(LatexLine, "\newcommand{\RALMEVANPathAssets}") - 1)

                ' The whole line is replaced, so anything else on it is discarded.
                If Cols2Here >= 0 Then
                    ' LaTeX paths need forward slashes. For example, C:\Assets\ becomes C:/Assets,
                    ' because the trailing slash is removed next.
                    LatexLine = Space(Cols2Here) &
                                "\newcommand{\RALMEVANPathAssets}{" &
                                Options.PathAssets.Replace("\", "/")

                    If LatexLine.EndsWith("/") Then LatexLine = Strings.Left(LatexLine, Len(LatexLine) - 1)
                    LatexLine &= "}"
                End If

                ' Str always uses a period as decimal separator and adds a leading space for
                ' positive numbers, which Trim removes. The pattern is used for every number
                ' written here, so output does not depend on the culture.
                If LatexLine.Contains("\usepackage{geometry}") Then _
                    LatexLine = LatexLine.Replace("\usepackage{geometry}",
                           "\usepackage[margin=" & Trim(Str(12.7)) & "mm]{geometry}")

                ' Language-tagged lines are kept without the tag only when L equals the matching
                ' value. Otherwise the whole line is dropped.
                If LatexLine.Contains("\RALMEVAN{EN}") Then
                    If L = en Then
                        LatexLine = LatexLine.Replace("\RALMEVAN{EN}", "")
                    Else
                        LatexLine = ""
                    End If
                End If

                If LatexLine.Contains("\RALMEVAN{IT}") Then
                    If L = it Then
                        LatexLine = LatexLine.Replace("\RALMEVAN{IT}", "")
                    Else
                        LatexLine = ""
                    End If
                End If

                ' Requires both front matter and the automatic grid. The manual-grid test below is
                ' its counterpart.
                If LatexLine.Contains("\RALMEVAN{IfAutomaticGrid}") Then
                    If Test.AddFrontMatter And Test.UseAutomaticGrid Then
                        LatexLine = LatexLine.Replace("\RALMEVAN{IfAutomaticGrid}", "")
                    Else
                        LatexLine = ""
                    End If
                End If

                ' Unlike most conditionals, a false result cuts the line at the marker instead of
                ' dropping it. For example, "text \RALMEVAN{IfCompensation} more" becomes "text "
                ' when not compensable.
                Cols2Here = (InStr(LatexLine, "\RALMEVAN{IfCompensation}"))
                If Cols2Here > 0 Then
                    If IsCompensable Then
                        LatexLine = LatexLine.Replace("\RALMEVAN{IfCompensation}", "")
                    Else
                        LatexLine = Microsoft.VisualBasic.Left(LatexLine, Cols2Here - 1)
                    End If
                End If

                ' A positive NumberOfAnswers means every question has the same answer count. The
                ' IfVariableAnswers test below covers the opposite case.
                If LatexLine.Contains("\RALMEVAN{IfConstantAnswers}") Then
                    If Test.NumberOfAnswers > 0 Then
                        LatexLine = LatexLine.Replace("\RALMEVAN{IfConstantAnswers}", "")
                    Else
                        LatexLine = ""
                    End If
                End If

                ' The bank export never gets front matter, whatever AddFrontMatter says.
                If LatexLine.Contains("\RALMEVAN{IfFrontMatter}") Then
                    If QnID > 0 AndAlso Test.AddFrontMatter Then
                        LatexLine = LatexLine.Replace("\RALMEVAN{IfFrontMatter}", "")
                    Else
                        LatexLine = ""
                    End If
                End If

                If LatexLine.Contains("\RALMEVAN{IfLevelAssessed}") Then
                    If Test.AssessLevel Then
                        LatexLine = LatexLine.Replace("\RALMEVAN{IfLevelAssessed}", "")
                    Else
                        LatexLine = ""
                    End If
                End If

                ' Exact complement of the IfLevelAssessed test.
                If LatexLine.Contains("\RALMEVAN{IfLevelNotAssessed}") Then
                    If Test.AssessLevel Then
                        LatexLine = ""
                    Else
                        LatexLine = LatexLine.Replace("\RALMEVAN{IfLevelNotAssessed}", "")
                    End If
                End If

                If LatexLine.Contains("\RALMEVAN{IfManualGrid}") Then
                    If Test.AddFrontMatter And Not Test.UseAutomaticGrid Then
                        LatexLine = LatexLine.Replace("\RALMEVAN{IfManualGrid}", "")
                    Else
                        LatexLine = ""
                    End If
                End If

                If LatexLine.Contains("\RALMEVAN{IfNames}") Then
                    If QnID > 0 AndAlso Test.UseNames Then
                        LatexLine = LatexLine.Replace("\RALMEVAN{IfNames}", "")
                    Else
                        LatexLine = ""
                    End If
                End If

                ' Counterpart of IfCompensation, and it also truncates rather than drops. Here the
                ' text before the marker survives when the questionnaire is compensable.
                Cols2Here = (InStr(LatexLine, "\RALMEVAN{IfNoCompensation}"))
                If Cols2Here > 0 Then
                    If IsCompensable Then
                        LatexLine = Microsoft.VisualBasic.Left(LatexLine, Cols2Here - 1)
                    Else
                        LatexLine = LatexLine.Replace("\RALMEVAN{IfNoCompensation}", "")
                    End If
                End If

                ' Complement of IfFrontMatter, so the bank export always keeps these lines.
                If LatexLine.Contains("\RALMEVAN{IfNoFrontMatter}") Then
                    If QnID > 0 AndAlso Test.AddFrontMatter Then
                        LatexLine = ""
                    Else
                        LatexLine = LatexLine.Replace("\RALMEVAN{IfNoFrontMatter}", "")
                    End If
                End If

                If LatexLine.Contains("\RALMEVAN{IfNoNames}") Then
                    If QnID > 0 AndAlso Test.UseNames Then
                        LatexLine = ""
                    Else
                        LatexLine = LatexLine.Replace("\RALMEVAN{IfNoNames}", "")
                    End If
                End If

                ' Truncates at the marker like the compensation tests, driven by the font flag set
                ' above.
                Cols2Here = (InStr(LatexLine, "\RALMEVAN{IfUseAlternativeFont}"))
                If Cols2Here > 0 Then
                    If AlternativeFont Then
                        LatexLine = LatexLine.Replace("\RALMEVAN{IfUseAlternativeFont}", "")
                    Else
                        LatexLine = Microsoft.VisualBasic.Left(LatexLine, Cols2Here - 1)
                    End If
                End If

                If LatexLine.Contains("\RALMEVAN{IfVariableAnswers}") Then
                    If Test.NumberOfAnswers <= 0 Then
                        LatexLine = LatexLine.Replace("\RALMEVAN{IfVariableAnswers}", "")
                    Else
                        LatexLine = ""
                    End If
                End If

                ' The marker line is replaced by a whole block: a picture with squares read by
                ' position, or a table to fill in by hand.
                Cols2Here = (InStr(LatexLine, "\RALMEVAN{AnswersGrid}") - 1)
                If Cols2Here >= 0 Then
                    If Test.UseAutomaticGrid Then
                        LatexLine = Space(Cols2Here) &
                                    "\clearpage\thispagestyle{empty}" & vbCrLf &
                                    "\begin{picture}(" &
                                    Trim(Str(184.6)) & "," & Trim(Str(271.6)) & ")" & vbCrLf
                        ' The border is drawn thick, then the pen goes back to thin for the
                        ' circles and squares.
                        LatexLine &= Space(Cols2Here + 2) & "\thicklines" & vbCrLf
                        LatexLine &= Space(Cols2Here + 2) &
                                     "\put(0,0){\line(1,0){" & Trim(Str(184.6)) & "}}" & vbCrLf
                        LatexLine &= Space(Cols2Here + 2) &
                                     "\put(0," & Trim(Str(271.6)) & "){\line(1,0){" & Trim(Str(184.6)) & "}}" & vbCrLf
                        LatexLine &= Space(Cols2Here + 2) &
                                     "\put(0,0){\line(0,1){" & Trim(Str(271.6)) & "}}" & vbCrLf
                        LatexLine &= Space(Cols2Here + 2) &
                                     "\put(" & Trim(Str(184.6)) & ",0){\line(0,1){" & Trim(Str(271.6)) & "}}" & vbCrLf
                        LatexLine &= Space(Cols2Here + 2) & "\thinlines" & vbCrLf

                        ' Only cells with iQuestion + i < 4 are kept, giving a triangle in the
                        ' bottom-right corner. The first bit goes to the single cell of row i = 3
                        ' and the last four bits fill row i = 0. For QnID 7, the last three bits
                        ' are 1, so the circles at x 176.6, 179.6 and 182.6 on y 2 are filled.
                        For i = MaxK - 1 To 0 Step -1
                            For iQuestion = MaxK - 1 To 0 Step -1
                                If iQuestion + i < MaxK Then
                                    ' A leading "1" selects the filled circle form.
                                    If IDBits.StartsWith("1") Then CircleFill = "*" Else CircleFill = ""
                                    ' Consumes the bit just used. The last character is never
                                    ' removed, but it is read only once, by the final cell.
                                    If Len(IDBits) > 1 Then IDBits = Mid(IDBits, 2)
                                    LatexLine &= Space(Cols2Here + 2) &
                                                 "\put(" & Trim(Str(182.6 - 3 * iQuestion)) &
                                                 "," & Trim(Str(2 + 3 * i)) &
                                                 "){\circle" & CircleFill & "{2.5}}" & vbCrLf
                                End If
                            Next iQuestion
                        Next i

                        ' The label sits at 184.6 × (3 − √5) / 2, about 70.5 units from the left.
                        ' It is raised to the top edge and then lowered by three times its own
                        ' height.
                        If Options.AskForSignature Then
                            LatexLine &= Space(Cols2Here + 2) &
                                         "\put(" & Trim(Str(184.6 * (3 - Math.Sqrt(5)) / 2)) & "," & Trim(Str(271.6)) & "){" &
                                         "\raisebox{-3\height}{" & D("Signature:") & "}}" & vbCrLf
                        End If

                        NumOfColumns = Test.NumberOfQuestions
                        NumOfCols = PageData.QuestionsPerColumn

                        ' iQuestion steps by the questions per column, so it is the first question
                        ' of each column. With 45 questions and 20 per column, it takes 1, 21 and
                        ' 41, giving three rows of letter headers.
                        For iQuestion = 1 To NumOfColumns Step NumOfCols
                            LatexLine &= Space(Cols2Here + 2)
                            For iAnswer = 1 To Test.MaxNumberOfAnswers
                                P = SquareCentre(iQuestion, iAnswer, PageData)
                                ' Each letter is centred 7.5 units above the square of the first
                                ' question in that column.
                                LatexLine &= "\put(" & Trim(Str(P.X)) & "," & Trim(Str(P.Y + 7.5)) &
                                             "){\ESCVc" & ChrW(n + iAnswer) & "}"
                            Next iAnswer
                            LatexLine &= vbCrLf
                        Next iQuestion

                        ' Math.Sign makes the loop run zero times for the bank export. For any
                        ' questionnaire it runs once per question, since QnID is never negative
                        ' here.
                        For iQuestion = 1 To Test.NumberOfQuestions * Math.Sign(QnID)
                            ' Answer slot 0 is the position of the question number, to the left of
                            ' its squares.
                            P = SquareCentre(iQuestion, 0, PageData)
                            LatexLine &= Space(Cols2Here + 2) &
                                         "\ESCVqnumber{" & Trim(Str(P.X)) & "}{" & Trim(Str(P.Y)) & "}{" &
                                         Right("~" & iQuestion.ToString, 2) & ".}" & vbCrLf
                            ' The number of squares comes from this questionnaire's answer order,
                            ' so each question can have a different count.
                            For iAnswer = 1 To TC.AnswersOrder(iQuestion - 1).Count
                                'Insert the squares in the LaTeX file:
                                P = SquareCentre(iQuestion, iAnswer, PageData)
                                ' The \ESCVsquare arguments are left x, bottom y, side, right x
                                ' and top y of a 5-unit square centred on P. A grey letter marks
                                ' the middle. The circle of diameter 2.5 is centred 4.75 below P,
                                ' so its top is 1 unit below the square.
                                LatexLine &= Space(Cols2Here + 2) &
                                             "\ESCVsquare{" & Trim(Str(P.X - 5 * 0.5)) & "}{" &
                                             Trim(Str(P.Y - 5 * 0.5)) &
                                             "}{" & Trim(Str(5)) & "}{" & Trim(Str(P.X + 5 * 0.5)) & "}{" &
                                             Trim(Str(P.Y + 5 * 0.5)) & "}" &
                                             "\put(" & Trim(Str(P.X)) & "," & Trim(Str(P.Y)) &
                                             "){\textcolor{RALMEVANGrey}{\ESCVc" & ChrW(n + iAnswer) & "}}" &
                                             "\put(" & Trim(Str(P.X)) & "," & Trim(Str(P.Y - 5 * 0.5 - 1 - 1.25)) &
                                             "){\circle{" & Trim(Str(5 * 0.5)) & "}}" & vbCrLf
                            Next iAnswer
                        Next iQuestion

                        ' Closes the picture without a trailing CRLF, because WriteLine adds the
                        ' final line end.
                        LatexLine &= Space(Cols2Here) & "\end{picture}"
                    Else
                        Dim qpc As Integer
                        ' Columns per table row, capped at 20. Below the cap, 1 + (n − 1) Mod 20
                        ' equals n; for example, 13 questions give 13.
                        If Test.NumberOfQuestions > 20 Then qpc = 20 Else qpc = 1 + (Test.NumberOfQuestions - 1) Mod 20

                        LatexLine = Space(Cols2Here) & "\begin{center}\small" & vbCrLf
                        ' The column spec is built per group of five. For example, 13 questions
                        ' make ((13 − 1) \ 5) + 1 = 3 groups.
                        LatexLine &=
                            Space(Cols2Here + 2) & "\begin{tabular}{" & StringDup(((qpc - 1) \ 5) + 1, "|c|c|c|c|c|") & "}" & vbCrLf

                        ' One pair of rows per 20 questions. For example, 45 questions give blocks
                        ' i = 0, 1 and 2 holding 20, 20 and 5 cells.
                        For i = 0 To (Test.NumberOfQuestions - 1) \ 20
                            NumOfColumns = Math.Min(Test.NumberOfQuestions - 20 * i, 20)
                            ' Only the last block may be short, so its rules use \cline over the
                            ' used cells rather than a full \hline.
                            If i = (Test.NumberOfQuestions - 1) \ 20 Then
                                sOut = "\cline{1-" & NumOfColumns.ToString & "}"
                            Else
                                sOut = "\hline"
                            End If
                            LatexLine &= Space(Cols2Here + 4) & "\hline" & vbCrLf & Space(Cols2Here + 4)
                            For iQuestion = 0 To NumOfColumns - 1
                                If iQuestion = 0 Then LatexLine &= "\rule{0pt}{2.378ex}"
                                ' Numbers are zero-padded to the digit count of the total. For
                                ' example, 45 questions print 01 to 45.
                                LatexLine &=
                                    Format(20 * i + iQuestion + 1,
                                           StrDup(Len(Format(Test.NumberOfQuestions, "")), "0")) & "&"
                            Next iQuestion
                            ' The trailing "&" after the last number is replaced with the row end.
                            If LatexLine.EndsWith("&") Then LatexLine = Microsoft.VisualBasic.Left(LatexLine, Len(LatexLine) - 1) &
                                                                        "\\" & vbCrLf
                            ' The second row holds empty cells 2.107em wide and 4ex tall for the
                            ' answers. The first has no leading "&", so NumOfColumns − 1 more
                            ' follow.
                            LatexLine &= Space(Cols2Here + 4) & sOut & vbCrLf &
                                         Space(Cols2Here + 4) & "\rule{0pt}{4ex}\rule{2.107em}{0pt}" &
                                         StringDup(NumOfColumns - 1, "&\rule{2.107em}{0pt}") & "\\" & vbCrLf &
                                         Space(Cols2Here + 4) & sOut & vbCrLf
                        Next i
                        LatexLine &= Space(Cols2Here + 2) & "\end{tabular}" & vbCrLf &
                                     Space(Cols2Here + 2) & "\thispagestyle{empty}" & vbCrLf
                        LatexLine &= Space(Cols2Here) & "\end{center}\normalsize" & vbCrLf &
                                     Space(Cols2Here) & "\vspace{\fill}"
                    End If
                End If

                ' The marker line itself is never written. It only switches the front-matter state
                ' for the lines after it.
                If LatexLine.Contains("\RALMEVAN{BeginFrontMatter}") Then
                    IsInFrontMatter = True
                    LatexLine = ""
                End If

                ' The percentage is written as \RALMEVANPercent so the comment stripping below
                ' cannot cut it off. It becomes \% on write.
                If IsCompensable AndAlso LatexLine.Contains("\RALMEVAN{Compensation}") Then
                    If IsNothing(TC.Student) Then
                        LatexLine = LatexLine.Replace("\RALMEVAN{Compensation}",
                                                      Format(Test.UnnamedCompensation, "0") & "\RALMEVANPercent")
                    Else
                        ' The student value is clamped to 0 to 100. For example, 130 prints 100
                        ' and −5 prints 0.
                        LatexLine = LatexLine.Replace("\RALMEVAN{Compensation}",
                                                      Math.Max(0, Math.Min(TC.Student.Compensation, 100)).ToString &
                                                      "\RALMEVANPercent")
                    End If
                End If

                If LatexLine.Contains("\RALMEVAN{Course}") Then
                    ' Replaced by the value DirectoryName returns for Options.PathCourse.
                    LatexLine = LatexLine.Replace("\RALMEVAN{Course}", DirectoryName(Options.PathCourse))
                End If

                If LatexLine.Contains("\RALMEVAN{EndFrontMatter}") Then
                    IsInFrontMatter = False
                    LatexLine = ""
                End If

                Cols2Here = (InStr(LatexLine, "\RALMEVAN{Header}") - 1)

                ' The marker line is rebuilt from scratch with macro definitions used by the
                ' AnswersGrid block.
                If Cols2Here >= 0 Then
                    LatexLine = ""
                    If Test.UseAutomaticGrid Then
                        For i = 1 To Test.MaxNumberOfAnswers
                            ' Each answer letter gets a length holding its printed width, which
                            ' its \ESCVc command uses to centre it.
                            LatexLine &= Space(Cols2Here) & "\newlength{\ESCVlen" & ChrW(n + i) &
                                         "}\setlength{\ESCVlen" & ChrW(n + i) & "}{\widthof{" & ChrW(n + i) & "}}" & vbCrLf
                        Next i
                        'set the width of question number:
                        If QnID > 0 Then LatexLine &= Space(Cols2Here) & "\newlength{\ESCVlenQN}" &
                                                      "\setlength{\ESCVlenQN}{\widthof{\texttt{~~~}}}" & vbCrLf &
                                                      Space(Cols2Here) & "\setlength{\unitlength}{1mm}" & vbCrLf

                        For i = 1 To Test.MaxNumberOfAnswers
                            ' \ESCVc<letter> shifts left by half the letter's width and down by
                            ' half its height, so \put places the letter's centre on the point.
                            LatexLine &= Space(Cols2Here) & "\newcommand{\ESCVc" & ChrW(n + i) & "}" &
                                         "{\raisebox{-0.5\height}{\hspace{-0.5\ESCVlen" &
                                         ChrW(n + i) & "}" & ChrW(n + i) & "}}" & vbCrLf
                        Next i

                        ' \ESCVqnumber centres a typewriter question number in a three-tilde-wide
                        ' slot. \ESCVsquare draws four sides from the corner arguments.
                        If QnID > 0 Then LatexLine &= Space(Cols2Here) &
                                                      "\newcommand{\ESCVqnumber}[3]{\put(#1,#2){" &
                                                      "\raisebox{-0.5\height}{\hspace{-0.5\ESCVlenQN}" &
                                                      "\texttt{#3}}}}" & vbCrLf &
                                                      Space(Cols2Here) & "\newcommand{\ESCVsquare}[5]" &
                                                      "{" &
                                                      "\put(#1,#2){\line(1,0){#3}}" &
                                                      "\put(#1,#2){\line(0,1){#3}}" &
                                                      "\put(#4,#2){\line(0,1){#3}}" &
                                                      "\put(#1,#5){\line(1,0){#3}}" &
                                                      "}"
                        ' Removes the final CRLF, since WriteLine supplies its own line end.
                        If LatexLine.EndsWith(vbCrLf) Then LatexLine = Microsoft.VisualBasic.Left(LatexLine,
                                                                                                  Len(LatexLine) - Len(vbCrLf))
                    Else
                        ' The manual table needs zero column padding so its fixed-width rules set
                        ' the cell size.
                        LatexLine &= Space(Cols2Here) & _
                                     "\setlength\tabcolsep{0pt}"
                    End If
                End If

                ' Test values appear only on real questionnaires. The bank export shows a
                ' bracketed placeholder.
                If LatexLine.Contains("\RALMEVAN{NumberOfAnswers}") Then
                    If QnID > 0 Then
                        LatexLine = LatexLine.Replace("\RALMEVAN{NumberOfAnswers}",
                                                      Format(Test.MaxNumberOfAnswers, ""))
                    Else
                        LatexLine = LatexLine.Replace("\RALMEVAN{NumberOfAnswers}",
                                                      "[NumberOfAnswers]")
                    End If
                End If

                If LatexLine.Contains("\RALMEVAN{NumberOfQuestions}") Then
                    If QnID > 0 Then
                        LatexLine = LatexLine.Replace("\RALMEVAN{NumberOfQuestions}",
                                                      Format(Test.NumberOfQuestions, ""))
                    Else
                        LatexLine = LatexLine.Replace("\RALMEVAN{NumberOfQuestions}",
                                                      "[NumberOfQuestions]")
                    End If
                End If

                ' The ID is always three digits, for example "007", and follows the label text
                ' from D.
                If LatexLine.Contains("\RALMEVAN{QuestionnaireID}") Then
                    LatexLine = LatexLine.Replace("\RALMEVAN{QuestionnaireID}",
                                                  D("ID:") & Format(QnID, "000"))
                End If

                'LaTeX all question-answers:
                Cols2Here = (InStr(LatexLine, "\RALMEVAN{QuestionsAndAnswers}") - 1)
                ' The whole marker line becomes a nested enumerate with one item per question ID
                ' in TC, in TC's order.
                If Cols2Here >= 0 Then
                    LatexLine = Space(Cols2Here) & "\begin{enumerate}" & vbCrLf
                    For iQuestion = 0 To TC.QuestionsID.Count - 1
                        'first, get the test question corresponding to iQuestion:
                        i = IndexOfQInListOfQD(TC.QuestionsID(iQuestion), Test.Questions)
                        ' Default shown when the ID is not found in the chosen source, so a
                        ' missing question prints a notice instead of failing.
                        T1Q = New QuestionData With {.Level = 0, .Question = D("The selected question does not exist in current archive.")}
                        If EditDB Then
                            If ESCVbase.ContainsKey(TC.QuestionsID(iQuestion)) Then T1Q = ESCVbase.Item(TC.QuestionsID(iQuestion))
                        Else
                            If i >= 0 Then T1Q = Test.Questions(i)
                        End If
                        ' The ID comment survives because percent stripping applies only when QnID
                        ' > 0.
                        If QnID = 0 And EditDB Then
                            LatexLine &= Space(Cols2Here + 2) & _
                                         D("% QuestionID (do not modify!): $$$ %").Replace("$$$",
                                                                                           TC.QuestionsID(iQuestion)) & _
                                         vbCrLf
                        End If
                        LatexLine &= Space(Cols2Here + 2) & "\RALMEVANBeginQuestion "
                        ' The bank export shows each question's level instead of points.
                        If QnID = 0 Then
                            'This is a database of questions: print the level.
                            LatexLine &= "\textit{[" & D("Level") & ": " & Format(T1Q.Level, "") & "]}" & vbCrLf &
                                         Space(Cols2Here + 4)
                        ElseIf (Not Test.IgnoreLevels And Test.AssessLevel) Or Test.NumberOfAnswers <= 0 Then
                            ' Points are the number of answers shown, multiplied by the level when
                            ' levels are assessed. For example, 4 answers at level 2 give 8
                            ' points.
                            Dim QPoints As Integer = TC.AnswersOrder(iQuestion).Count
                            'Add the number of points:
                            If Test.AssessLevel Then QPoints *= T1Q.Level
                            LatexLine &= "\textit{" & D("[### points]").Replace("###", Format(QPoints, "")) & "} "
                        End If
                        ' Question and answer text join after the read-time escape, so their
                        ' escaped percent signs must be hidden here as well to survive the
                        ' stripping.
                        LatexLine &= T1Q.Question.Replace("\%", "\RALMEVANPercent") & vbCrLf &
                                     Space(Cols2Here + 4) & "\begin{enumerate}"
                        If QnID = 0 And EditDB Then
                            LatexLine &= D("% The right answer must be the first one of the list. %")
                        End If
                        LatexLine &= vbCrLf
                        ' The bank export lists answers in stored order. In EditDB mode a comment
                        ' tells the editor where the right answer goes.
                        If QnID = 0 Then
                            'This is a database of questions: the answers are printed in the
                            'same order in which they appear in the database:
                            If EditDB Then
                                For Each QA In T1Q.Answers
                                    LatexLine &= Space(Cols2Here + 6) & "\item " & QA.Replace("\%", "\RALMEVANPercent") &
                                                 vbCrLf
                                Next QA
                            Else
                                For Each QA In T1Q.Answers
                                    LatexLine &= Space(Cols2Here + 6) & "\item " & QA.Replace("\%", "\RALMEVANPercent") &
                                                 vbCrLf
                                Next QA
                            End If
                        Else
                            'The order coming from the questionnaire database has to be taken into account:
                            For Each Ans In TC.AnswersOrder(iQuestion)
                                ' AnswersOrder holds lowercase letters that index the stored
                                ' answers, so "a" is 0 and "c" is 2. An order of "cab" prints
                                ' answers 2, 0 and 1.
                                LatexLine &= Space(Cols2Here + 6) & "\item " &
                                             T1Q.Answers(AscW(Ans) - AscW("a"c)).Replace("\%", "\RALMEVANPercent") & vbCrLf
                            Next Ans
                        End If
                        LatexLine &= Space(Cols2Here + 4) & "\end{enumerate}" & vbCrLf &
                                     Space(Cols2Here + 2) & "\RALMEVANEndQuestion" & vbCrLf
                    Next iQuestion
                    LatexLine &= Space(Cols2Here) & "\end{enumerate}"
                End If

                If LatexLine.Contains("\RALMEVAN{StudentsName}") Then
                    If QnID > 0 Then
                        ' Named tests print the family name in bold, then the given name. Unnamed
                        ' tests print a prompt to write the name.
                        If Test.UseNames Then _
                            LatexLine = LatexLine.Replace("\RALMEVAN{StudentsName}", "\textbf{" & TC.Student.FamilyName & "}, " &
                                                          TC.Student.GivenName) _
                        Else _
                            LatexLine = LatexLine.Replace("\RALMEVAN{StudentsName}", D("Given and \textbf{family} names:"))
                    Else
                        LatexLine = LatexLine.Replace("\RALMEVAN{StudentsName}", "RALMEVAN by Sample Author")
                    End If
                End If

                If LatexLine.Contains("\RALMEVAN{Subject}") Then
                    LatexLine = LatexLine.Replace("\RALMEVAN{Subject}", Options.Subject)
                End If

                If LatexLine.Contains("\RALMEVAN{TestTitle}") Then
                    If QnID > 0 Then
                        ' The bank export gets a fixed title string instead of the test title.
                        LatexLine = LatexLine.Replace("\RALMEVAN{TestTitle}", Test.Title)
                    Else
                        LatexLine = LatexLine.Replace("\RALMEVAN{TestTitle}", "RALMEVAN by Sample Author")
                    End If
                End If

                If LatexLine.Contains("\RALMEVAN{Version}") Then
                    LatexLine = LatexLine.Replace("\RALMEVAN{Version}", My.Application.Version)
                End If

                If LatexLine.Contains("\RALMEVAN{Year}") Then
                    LatexLine = LatexLine.Replace("\RALMEVAN{Year}", Test.Year)
                End If

                Cols2Here = (InStr(LatexLine, "\newlength{\RALMEVANMargin}\setlength{\RALMEVANMargin}{") - 1)
                If Cols2Here >= 0 Then
                    ' Uses the same 12.7 mm as the geometry option near the top, so changing one
                    ' means changing the other.
                    LatexLine = Space(Cols2Here) & "\newlength{\RALMEVANMargin}\setlength{\RALMEVANMargin}{" & Trim(Str(12.7)) &
                                "mm}"
                End If

                'Remove anything after a percent sign, if a questionnaire is created.
                Cols2Here = InStr(LatexLine, "%")
                ' Questionnaires lose everything from the first % sign. Escaped percent signs are
                ' hidden at this point, so only real LaTeX comments go. The bank export keeps its
                ' comments.
                If QnID > 0 AndAlso Cols2Here > 0 Then
                    LatexLine = Microsoft.VisualBasic.Left(LatexLine, Cols2Here - 1)
                End If

                ' Lines emptied by markers are dropped here. Front-matter lines are written only
                ' for a questionnaire with front matter enabled.
                If Strings.Len(LatexLine) > 0 And ((Test.AddFrontMatter And QnID > 0) Or Not IsInFrontMatter) Then

                    ' Restores blank lines and escaped percent signs from their placeholders.
                    Tout.WriteLine(LatexLine.Replace("RALMEVAN-EmptyLine", "").Replace("\RALMEVANPercent", "\%"))

                End If
            Loop

            ' Both files are closed before returning, so the caller can use the finished LaTeX
            ' file.
            Tin.Close()
            Tout.Close()

            Return "OK"

        Catch ex As Exception
            ' Any failure, such as a missing template or a bad answer index, closes both streams
            ' and returns the exception message. The partly written file stays in the temp folder.
            Beep()
            If Tin IsNot Nothing Then Tin.Close()
            If Tout IsNot Nothing Then Tout.Close()
            Return ex.Message
        End Try

    End Function


End Class
