' Helpers for the main window: they build LaTeX report text from the loaded test and the options,
' merge answers exported from an Android device into the test's questionnaires, and compute
' statistics and weighted term averages. They also lock and unlock the menus and grids, and remove
' working files. All of them read shared window state rather than taking it as arguments: Options
' for paths and formatting, Test for questionnaires, T_AvData for averages, and L and T_Label.
' CreateTestStatistics relies on FormatCategory to split long category labels across table rows.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Text.Json
Imports FileIO = Microsoft.VisualBasic.FileIO

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Builds a LaTeX tabular with one row group per question category, giving the share of right,
    ''' unanswered and wrong answers and the question count. Questions are grouped by their
    ''' serialised category, and the SortedDictionary orders the rows alphabetically by that key.
    ''' Every key is created together with its first count, so StatsSum is at least 1 when the
    ''' percentages are divided.
    ''' </summary>
    Private Function CreateTestStatistics(ByRef TC As QuestionnaireContents, Indentation As Integer, ByRef T As TestData) As String
        Dim c As Char
        Dim S As String
        Dim Q As String
        Dim TS As TestStatistics

        Dim QD As New SortedDictionary(Of String, TestStatistics)

        Dim i As Integer

        For i = 0 To TC.QuestionsID.Count - 1
            ' Looks up the question definition by ID so that questions are grouped by category,
            ' not by their position in this questionnaire.
            Q = CategoryListSerialise(T.Questions(IndexOfQInListOfQD(TC.QuestionsID(i), T.Questions)).Category)

            If Not QD.ContainsKey(Q) Then
                QD.Add(Q, New TestStatistics)
            End If

            ' The counts are changed on TS and then stored back under the same key, so the entry
            ' stays current whether TestStatistics is a class or a structure.
            TS = QD(Q)
            With TS
                ' A given-answers string shorter than the question list counts the missing
                ' positions as unanswered.
                If i < Len(TC.GivenAnswers) Then
                    c = CChar(Mid(TC.GivenAnswers, i + 1, 1))
                Else
                    c = "?"c
                End If
                ' Both "_" and "?" count as empty. Any other character is compared with the right
                ' answer at the same position. For example, given "AB_" against right "ACB" counts
                ' one OK, one No and one Empty.
                If (c = "_") Or (c = "?") Then
                    .Empty += 1
                ElseIf c = CChar(Mid(TC.RightAnswers, i + 1, 1)) Then
                    .OK += 1
                Else
                    .No += 1
                End If

            End With
            QD(Q) = TS
        Next i

        Dim StatsSum As Integer

        Dim Cat As List(Of String)

        ' Layout: a left-aligned category column, three centred percentage columns and a
        ' right-aligned count column.
        S = Space(Indentation) & "\begin{tabular}{|l||c|c|c|r|}" + vbCrLf
        S &= Space(Indentation + 2) & "\hline" & vbCrLf
        S &= Space(Indentation + 2) & D("Category") & "&"
        If Options.ReportUseColours Then
            S &= "\textcolor{green}{"
        End If
        S &= "\checkmark"
        If Options.ReportUseColours Then
            S &= "}"
        End If

        S &= "&$\emptyset$&"

        If Options.ReportUseColours Then
            S &= "\textcolor{red}{"
        End If
        S &= "$\pmb{\times}$"
        If Options.ReportUseColours Then
            S &= "}"
        End If
        S &= "&" & D("Questions") & "\\" & vbCrLf

        S &= Space(Indentation + 2) & "\hline" & vbCrLf
        S &= Space(Indentation + 2) & "\hline" & vbCrLf
        For Each kvp In QD
            StatsSum = kvp.Value.OK + kvp.Value.Empty + kvp.Value.No
            ' Long category labels are split into lines of at most 58 characters. Every line but
            ' the last gets a row with empty cells, and continuation lines are indented by half an
            ' inch.
            Cat = FormatCategory(kvp.Key, 58)
            For i = 0 To Cat.Count - 2
                S &= Space(Indentation + 2)
                If i > 0 Then
                    S &= "\hspace{0.5in}"
                End If
                S &= Cat(i) & "&&&&\\" & vbCrLf
            Next i
            S &= Space(Indentation + 2)
            If Cat.Count > 1 Then
                S &= "\hspace{0.5in}"
            End If
            S &= Cat(Cat.Count - 1) & "&"
            If Options.ReportUseColours Then
                S &= "\textcolor{green}{"
            End If
            ' Each share is rounded to a whole percent on its own, so a row may not add up to 100.
            ' One of each outcome gives 33, 33 and 33. A bare % would start a LaTeX comment, so
            ' the \RALMEVANPercent command is written instead.
            S &= Format(100 * kvp.Value.OK / StatsSum, "0") & "\RALMEVANPercent"
            If Options.ReportUseColours Then
                S &= "}"
            End If
            S &= "&" & Format(100 * kvp.Value.Empty / StatsSum, "0") & "\RALMEVANPercent&"
            If Options.ReportUseColours Then
                S &= "\textcolor{red}{"
            End If
            S &= Format(100 * kvp.Value.No / StatsSum, "0") & "\RALMEVANPercent"
            If Options.ReportUseColours Then
                S &= "}"
            End If
            S &= "&" & Format(StatsSum) &
                "\\" & vbCrLf

            S &= Space(Indentation + 2) & "\hline" & vbCrLf

        Next kvp
        S &= Space(Indentation) & "\end{tabular}" & vbCrLf

        Return S

    End Function

    ''' <summary>
    ''' Copies the LaTeX wrapper template into a temporary file line by line, substituting
    ''' placeholders and stripping comments. It returns "OK" on success or the exception message on
    ''' failure, so callers must compare the result with "OK" rather than expect an exception.
    ''' </summary>
    Private Function CreateWrapper() As String
        Try
            Const PathAssetsCommand As String = "\newcommand{\RALMEVANPathAssets}"
            Const PathAssetsCommandOpen As String = "\newcommand{\RALMEVANPathAssets}{"
            Const PathAssetsCommandClose As String = "}"
            Const Subject As String = "\RALMEVAN{Subject}"
            Const MarksList As String = "\RALMEVAN{MarksList"
            Const Version As String = "\RALMEVAN{Version}"
            Const MarksListWithAbsentees As String = "\RALMEVAN{MarksListWithAbsentees}"
            Const Year As String = "\RALMEVAN{Year}"
            Const RALMEVAN_Absentees As String = "\RALMEVAN{Absentees}"
            Const RALMEVAN_CourseName As String = "\RALMEVAN{Course}"
            Const IT As String = "\RALMEVAN{IT"
            Const EN As String = "\RALMEVAN{EN"
            Const TestTitle As String = "\RALMEVAN{TestTitle}"
            Dim i As Integer
            Dim CS As String
            Const PercentLike As String = "\RALMEVANPercent"
            ' The template path is made by plain concatenation, so Options.PathAssets must already
            ' end with a separator. The output file in the temp folder is overwritten on every
            ' call.
            Using SR As New StreamReader(Options.PathAssets & "Template.Wrapper.LaTeX")
                Using SW As StreamWriter = File.CreateText(Path.GetTempPath() & "ESCVwrapper" & Options.LaTeXExtension)
                    While Not SR.EndOfStream
                        ' Escaped percent signs are parked as \RALMEVANPercent so the comment stripping
                        ' further down cannot cut at them; "%RALMEVAN" is turned into "\RALMEVAN" so placeholders
                        ' hidden behind a LaTeX comment sign still get substituted.
                        CS = SR.ReadLine.Replace("\%", PercentLike).Replace("%RALMEVAN", "\RALMEVAN")

                        ' Blank lines are marked so that they pass the non-empty check before
                        ' writing, and the marker is removed on output. This keeps the template's
                        ' blank lines, which LaTeX reads as paragraph breaks.
                        If String.IsNullOrEmpty(CS) Then
                            CS = "RALMEVAN-EmptyLine"
                        End If
                        If CS.Contains("\newcommand{\RALMEVAN}") Then
                            ' An emptied line is never written, so this drops the template's own
                            ' definition of \RALMEVAN.
                            CS = ""
                        End If
                        ' InStr is 1-based, so subtracting 1 gives the number of spaces that keep
                        ' the placeholder's indentation. The whole line is rebuilt with the path
                        ' in forward-slash form and no trailing slash. For example, "C:\Assets\"
                        ' becomes "{C:/Assets}".
                        i = InStr(CS, PathAssetsCommand) - 1
                        If i >= 0 Then
                            CS = Space(i) & PathAssetsCommandOpen & Options.PathAssets.Replace("\", "/")

                            If CS.EndsWith("/") Then
                                CS = Strings.Left(CS, Len(CS) - 1)
                            End If
                            CS &= PathAssetsCommandClose
                        End If
                        ' A line tagged EN is kept, without its tag, only when L is 0, and a line
                        ' tagged IT only when L is 1. Otherwise the line is emptied and therefore
                        ' never written.
                        If CS.Contains(EN & "}") Then
                            If L = 0 Then
                                CS = CS.Replace(EN & "}", "")
                            Else
                                CS = ""
                            End If
                        End If
                        If CS.Contains(IT & "}") Then
                            If L = 1 Then
                                CS = CS.Replace(IT & "}", "")
                            Else
                                CS = ""
                            End If
                        End If
                        If CS.Contains(RALMEVAN_Absentees) Then
                            CS = CS.Replace(RALMEVAN_Absentees, CreateAbsenteesList())
                        End If
                        If CS.Contains(RALMEVAN_CourseName) Then
                            CS = CS.Replace(RALMEVAN_CourseName, DirectoryName(Options.PathCourse))
                        End If

                        i = InStr(CS, MarksList) - 1
                        If i >= 0 Then
                            ' The whole line is replaced. The flag is true when the first MarksList
                            ' placeholder is the WithAbsentees one, because "\RALMEVAN{MarksList" is a prefix
                            ' of it.
                            CS = CreateMarksList(i = InStr(CS, MarksListWithAbsentees) - 1, 6, 35, i)
                        End If

                        If CS.Contains(Subject) Then
                            CS = CS.Replace(Subject, Options.Subject)
                        End If
                        If CS.Contains(TestTitle) Then
                            CS = CS.Replace(TestTitle, Test.Title)
                        End If
                        If CS.Contains(Version) Then
                            CS = CS.Replace(Version, My.Application.Version)
                        End If
                        If CS.Contains(Year) Then
                            CS = CS.Replace(Year, Test.Year)
                        End If
                        ' Everything from the first remaining % onwards is cut, because escaped
                        ' percent signs were parked earlier. A line that was only a comment
                        ' becomes empty and is skipped.
                        i = InStr(CS, "%")
                        If i > 0 Then
                            CS = Strings.Left(CS, i - 1)
                        End If
                        If Not String.IsNullOrEmpty(CS) Then
                            ' The blank-line marker is removed and parked percent signs are turned
                            ' back into escaped ones only at write time, after all the
                            ' substitution and truncation steps above.
                            SW.WriteLine(CS.Replace("RALMEVAN-EmptyLine", "").Replace(PercentLike, "\%"))
                        End If


                    End While
                End Using
            End Using
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        End Try


    End Function

    ''' <summary>
    ''' Enables or disables every top-level menu and the main grids together, and shows the wait
    ''' cursor while they are disabled. Call it with False before long work and with True
    ''' afterwards, or the window stays locked.
    ''' </summary>
    Private Sub EnablerDisabler(Enable As Boolean)
        mnuFile.IsEnabled = Enable
        mnuESCVbase.IsEnabled = Enable
        mnuTest.IsEnabled = Enable
        mnuAssessment.IsEnabled = Enable
        mnuAverages.IsEnabled = Enable
        mnuOptions.IsEnabled = Enable
        mnuHelp.IsEnabled = Enable
        grdMain.IsEnabled = Enable
        grdManager.IsEnabled = Enable
        grdAssessment.IsEnabled = Enable
        grdAverages.IsEnabled = Enable
        If Enable Then
            Cursor = Cursors.Arrow
        Else
            Cursor = Cursors.Wait
        End If
    End Sub

    ''' <summary>
    ''' Returns {mean, standard deviation, median}, or Nothing for an empty list. The deviation
    ''' divides by the count, not by the count minus one. The caller's list is sorted in place. For
    ''' example, {1,2,3,4} gives mean 2.5, deviation sqrt(7.5 - 6.25) ≈ 1.118 and median (2+3)/2 =
    ''' 2.5.
    ''' </summary>
    Private Function GetStatistics(ByRef Values As List(Of Double)) As Double()

        Dim Avg_StdDev_Median(2) As Double


        If Values.Count = 0 Then
            Return Nothing
        End If

        Avg_StdDev_Median(0) = 0
        Avg_StdDev_Median(1) = 0
        Dim Value As Double
        For Each Value In Values
            Avg_StdDev_Median(0) += Value
            Avg_StdDev_Median(1) += Value * Value
        Next Value

        Avg_StdDev_Median(0) /= Values.Count
        Avg_StdDev_Median(1) = Math.Sqrt(Avg_StdDev_Median(1) / Values.Count - Avg_StdDev_Median(0) * Avg_StdDev_Median(0))
        Values.Sort()
        ' With an even count the median is the mean of the two middle values. With an odd count it
        ' is the single middle value.
        If (Values.Count Mod 2) = 0 Then
            Avg_StdDev_Median(2) = (Values(Values.Count \ 2) + Values(Values.Count \ 2 - 1)) / 2
        Else
            Avg_StdDev_Median(2) = Values(Values.Count \ 2)
        End If

        Return Avg_StdDev_Median
    End Function

    ''' <summary>
    ''' Extracts an ID from a weight-item caption. The term-label text, with its colon replaced by a
    ''' space, followed by exactly two characters ending in "." yields those two characters. A
    ''' caption with "." as its 2nd character and a space as its 5th yields its first four
    ''' characters, so "1.02 Homework" yields "1.02". Anything else yields "".
    ''' </summary>
    Private Function GetWeightItemID(WeightItem As String) As String

        If WeightItem.StartsWith(D("Term:").Replace(":", " ")) And Len(WeightItem) = Len(D("Term:").Replace(":", " ")) + 2 And WeightItem.EndsWith(".") Then

            Return Right(WeightItem, 2)
        ElseIf ((Len(WeightItem) > 4) And (Mid(WeightItem, 2, 1) = ".") And (Mid(WeightItem, 5, 1) = " ")) Then
            Return Strings.Left(WeightItem, 4)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Merges answers from the test folder's Android JSON file into Test and returns {message,
    ''' imported count as text}. A first pass over entries with status 2 or 3 counts conflicts,
    ''' meaning stored answers that are non-empty and differ from the file. The user then chooses:
    ''' Cancel aborts, No fills only empty answers, and Yes overwrites every differing answer.
    ''' </summary>
    Public Function ImportAnswersFromAndroid(TestID As String) As String()
        Dim Index As Integer
        Dim Imported As Integer = 0
        Dim LastMsg As String = ""
        Dim Msg As String = D("Warning: data from Android device contains answers for questionnaires that have been already assessed. Do you want to overwrite preexisting answers with the new ones?") & vbCrLf
        Dim Conflicts As Integer = 0
        Dim TD As New TestDataJson
        Dim Answer As MsgBoxResult

        If Not File.Exists(Options.PathCourse & "ESCVtest " & TestID & "\TestData.Android.json") Then
            Return {D("No data from Android device found."), "0"}
        End If

        Using TR As TextReader = File.OpenText(Options.PathCourse & "ESCVtest " & TestID & "\TestData.Android.json")
            Try
                TD = JsonSerializer.Deserialize(Of TestDataJson)(TR.ReadToEnd())
            Catch ex As Exception
                Return {D("Error importing data from file ""$$$"": ").Replace("$$$", Options.PathCourse & "ESCVtest " & TestID & "\TestData.Android.json") & ex.Message, "0"}
            End Try
        End Using

        If IsNothing(TD) OrElse IsNothing(TD.contents) OrElse TD.contents.Count = 0 Then
            Return {D("No data from Android device found."), "0"}
        End If

        For Each QC As QuestionnaireContentsJson In TD.contents
            If QC.status = 2 Or QC.status = 3 Then
                Index = IndexOfQuestionnaireContent(QC.qID, Test)
                If Not String.IsNullOrEmpty(Test.Contents(Index).GivenAnswers) AndAlso Test.Contents(Index).GivenAnswers <> QC.givenAnswers Then
                    Conflicts += 1
                    ' Conflicts up to one below the limit are listed straight away. The conflict
                    ' exactly at the limit is kept in LastMsg and shown only if it turns out to be
                    ' the last one. Beyond that, a count of the remaining conflicts is appended
                    ' instead.
                    If Conflicts < T_MaxArchivedStatusMessages Then
                        Msg &= vbCrLf & D("ID:") & Format(QC.qID, "000")
                        If Not String.IsNullOrEmpty(QC.studentFamilyName) Then
                            Msg &= " (" & QC.studentFamilyName
                            If Not String.IsNullOrEmpty(QC.studentGivenName) Then
                                Msg &= ", " & QC.studentGivenName
                            End If
                            Msg &= ")"
                        End If
                        Msg &= " """ & GAPublicConverter(Test.Contents(Index).GivenAnswers, Test.Contents(Index).AnswersOrder) & """ -> """ & GAPublicConverter(QC.givenAnswers, Test.Contents(Index).AnswersOrder) & """"
                    End If
                    If Conflicts = T_MaxArchivedStatusMessages Then
                        LastMsg = vbCrLf & D("ID:") & Format(QC.qID, "000")
                        If Not String.IsNullOrEmpty(QC.studentFamilyName) Then
                            LastMsg &= " (" & QC.studentFamilyName
                            If Not String.IsNullOrEmpty(QC.studentGivenName) Then
                                LastMsg &= ", " & QC.studentGivenName
                            End If
                            LastMsg &= ")"
                        End If
                        LastMsg &= " """ & GAPublicConverter(Test.Contents(Index).GivenAnswers, Test.Contents(Index).AnswersOrder) & """ -> """ & GAPublicConverter(QC.givenAnswers, Test.Contents(Index).AnswersOrder) & """"
                    End If
                End If
            End If
        Next QC

        If Conflicts = T_MaxArchivedStatusMessages Then
            Msg &= LastMsg
        End If
        If Conflicts > T_MaxArchivedStatusMessages Then
            Msg &= D("[### more questionnaires...]").Replace("###", Format(Conflicts - 15))
        End If
        If Conflicts > 0 Then
            Answer = MsgBox(Msg, MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton3,
                            D("Import answers" & vbCrLf & "[from Android" & vbCrLf & "device]").Replace(vbCrLf, " ").Replace("[", "").Replace("]", "") & " - " & Title)
            If Answer = MsgBoxResult.Cancel Then
                Return {D("Import answers" & vbCrLf & "[from Android" & vbCrLf & "device]").Replace(vbCrLf, " ").Replace("[", "").Replace("]", "") & ": " & D("Cancelled by user."), "0"}
            ElseIf Answer = MsgBoxResult.No Then
                ' Resetting Conflicts to 0 makes the second pass update only questionnaires whose
                ' stored answers are empty.
                Conflicts = 0
            End If
        End If

        For Each QC As QuestionnaireContentsJson In TD.contents
            If QC.status = 2 Or QC.status = 3 Then
                Index = IndexOfQuestionnaireContent(QC.qID, Test)
                ' An entry is applied only when it differs from the stored answers, and the stored
                ' answers are either empty or the user agreed to overwrite them.
                If Test.Contents(Index).GivenAnswers <> QC.givenAnswers And (String.IsNullOrEmpty(Test.Contents(Index).GivenAnswers) Or Conflicts > 0) Then
                    Test.Contents(Index).GivenAnswers = QC.givenAnswers
                    Imported += 1
                End If
            End If
        Next QC

        ' The summary compares the imported count with all entries in the file, including those
        ' whose status was not 2 or 3.
        If MsgBox(D("Answers' sheets imported: #I#/#F#.").Replace("#I#", Format(Imported)).Replace("#F#", TD.contents.Count.ToString()) & vbCrLf &
                  D("Delete the file containing the data imported from Android device?"),
                  MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2,
                  D("Import answers" & vbCrLf & "[from Android" & vbCrLf & "device]").Replace(vbCrLf, " ").Replace("[", "").Replace("]", "") & " - " & Title) = MsgBoxResult.Yes Then
            ' The file goes to the recycle bin and the test list is refreshed, so the removed
            ' Android data is no longer reflected.
            FileIO.FileSystem.DeleteFile(Options.PathCourse & "ESCVtest " & TestID & "\TestData.Android.json",
                                         FileIO.UIOption.OnlyErrorDialogs,
                                         FileIO.RecycleOption.SendToRecycleBin,
                                         FileIO.UICancelOption.DoNothing)
            PopulateTestList()
        End If

        Return {D("Answers' sheets imported: #I#/#F#.").Replace("#I#", Format(Imported)).Replace("#F#", TD.contents.Count.ToString()), Format(Imported)}
    End Function

    ''' <summary>
    ''' Weighted average of one student's averages over the items of a term. The keys considered are
    ''' longer than five characters, start with tID and end with sID. Each value is weighted by the
    ''' AvDouble of the entry keyed by the key's first four characters, which must exist. Weights 2
    ''' and 1 with values "6,5" and "8" give (13 + 8) / 3 = 7. The result is "" when the weights sum
    ''' to zero.
    ''' </summary>
    Private Function EvaluateTermAverage(tID As String, sID As String) As String
        Dim Num As Double
        Dim Den As Double

        For Each kvp As KeyValuePair(Of String, AveragesDataRow) In T_AvData

            If Len(kvp.Key) > 5 AndAlso kvp.Key.EndsWith(sID) AndAlso kvp.Key.StartsWith(tID) Then

                Den += T_AvData(Strings.Left(kvp.Key, 4)).AvDouble
                ' Commas become periods because Val reads only a period as the decimal separator.
                Num += T_AvData(Strings.Left(kvp.Key, 4)).AvDouble * Val(kvp.Value.AvString.Replace(",", "."))
            End If

        Next

        If Den <> 0 Then
            Return Format(Num / Den, Options.AveragesFormat)
        Else
            Return ""
        End If


    End Function

    ''' <summary>
    ''' Splits a category path such as "A / B / C" at " / " and packs the segments into lines of at
    ''' most MaxLength characters. Every line that continues ends with " /". With MaxLength 10,
    ''' "Alpha / Beta / Gamma" gives "Alpha /", "Beta /" and "Gamma". A MaxLength below 5 returns
    ''' the text whole, because the chunk size MaxLength - 4 would not be positive.
    ''' </summary>
    Private Function FormatCategory(f As String, MaxLength As Integer) As List(Of String)
        Dim i As Integer
        Dim Q As String
        Dim S As String

        Dim FS As String
        Dim GS() As String
        Dim Cat As List(Of String)

        Cat = New List(Of String)

        S = ""

        If (Len(f) <= MaxLength) Or (MaxLength < 5) Then
            FormatCategory = New List(Of String) From {
                f
            }
        Else
            GS = f.Split(New String() {" / "}, StringSplitOptions.RemoveEmptyEntries)
            For Each FS In GS
                If (Len(S) + 3 + Len(FS)) <= MaxLength Then
                    If Not String.IsNullOrEmpty(S) Then
                        S = S & " / "
                    End If
                    S = S & FS
                Else
                    ' Only a single over-long segment can reach this point. It is cut into chunks
                    ' of MaxLength - 4 characters, where each chunk ends with "..." and every
                    ' chunk after the first also starts with "...". The tail is then joined with
                    ' the next segment.
                    If Len(S) > MaxLength Then
                        For i = 0 To (Len(S) - 1) \ (MaxLength - 4) - 1
                            If i > 0 Then
                                Q = "..."
                            Else
                                Q = ""
                            End If
                            Q = Q & Mid(S, 1 + i * (MaxLength - 4), MaxLength - 4) & "..."
                            Cat.Add(Q)
                        Next i
                        S = ("..." & Mid(S, 1 + ((Len(S) - 1) \ (MaxLength - 4)) * (MaxLength - 4))) & " / " & FS

                    Else
                        If Not String.IsNullOrEmpty(S) Then Cat.Add(S & " /")
                        S = FS
                    End If
                End If
            Next FS

            If Not String.IsNullOrEmpty(S) Then

                If Len(S) > MaxLength Then
                    ' With MaxLength 10 (chunk size 6), a 14-character S gives "abcdef...", then
                    ' "...ghijkl..." and finally "...mn".
                    For i = 0 To (Len(S) - 1) \ (MaxLength - 4) - 1
                        If i > 0 Then
                            Q = "..."
                        Else
                            Q = ""
                        End If
                        Q = Q & Mid(S, 1 + i * (MaxLength - 4), MaxLength - 4) & "..."
                        Cat.Add(Q)
                    Next i
                    Cat.Add("..." & Mid(S, 1 + ((Len(S) - 1) \ (MaxLength - 4)) * (MaxLength - 4)))
                Else
                    Cat.Add(S)
                End If
            End If
            ' The last line has nothing after it, so its trailing " /" is removed.
            If Cat.Item(Cat.Count - 1).EndsWith(" /") Then
                Cat.Item(Cat.Count - 1) = Strings.Left(Cat.Item(Cat.Count - 1), Len(Cat.Item(Cat.Count - 1)) - 2)
            End If
            FormatCategory = Cat
        End If
        Return FormatCategory
    End Function

    ''' <summary>
    ''' Builds the "ID:" caption with the ID padded to three digits, adding names only when
    ''' Test.UseNames is set. A negative index, an index past the end or missing contents gives the
    ''' N/A caption instead of throwing.
    ''' </summary>
    Private Function FormatIDnNames(qIndex As Integer) As String
        If IsNothing(Test.Contents) OrElse qIndex < 0 OrElse Test.Contents.Count <= qIndex Then
            Return D("ID:") & D("N/A")
        Else
            Dim CS As String
            CS = D("ID:") & Format(Test.Contents(qIndex).ID, "000")
            If Test.UseNames Then
                CS &= " (" & ActualFamilyName(Test.Contents(qIndex).ID, Test, "→")
                If Not String.IsNullOrEmpty(ActualGivenName(Test.Contents(qIndex).ID, Test, "")) Then
                    CS &= ", " & ActualGivenName(Test.Contents(qIndex).ID, Test, "")
                End If
                CS &= ")"
            End If
            Return CS

        End If

    End Function

    ''' <summary>
    ''' Sends the files in DirPath that match the wildcard pattern to the recycle bin, and removes
    ''' the folder too when asked. Empty arguments or a missing folder do nothing, and any failure
    ''' only beeps.
    ''' </summary>
    Private Sub FileCleaner(DirPath As String, FileNames As String, Optional RemoveDir As Boolean = False)

        If String.IsNullOrEmpty(DirPath) Or String.IsNullOrEmpty(FileNames) Then
            Exit Sub
        ElseIf Not Directory.Exists(DirPath) Then
            Exit Sub
        End If
        Try
            Dim CurrentFile As String
            For Each CurrentFile In Directory.EnumerateFiles(DirPath, FileNames)
                FileIO.FileSystem.DeleteFile(CurrentFile,
                                             FileIO.UIOption.OnlyErrorDialogs,
                                             FileIO.RecycleOption.SendToRecycleBin,
                                             FileIO.UICancelOption.DoNothing)
            Next CurrentFile

            If RemoveDir Then
                FileIO.FileSystem.DeleteDirectory(DirPath,
                                                  FileIO.UIOption.OnlyErrorDialogs,
                                                  FileIO.RecycleOption.SendToRecycleBin,
                                                  FileIO.UICancelOption.DoNothing)
            End If
        Catch ex As Exception
            Beep()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the ID of the first questionnaire, in Test.Contents order, that has an image in the
    ''' current test folder, or -1 if none has one. For example, ID 7 with ext ".jpg" looks for
    ''' "ID007.jpg".
    ''' </summary>
    Private Function FirstAnswersImage(ext As String) As Integer

        For Each Q In Test.Contents

            If File.Exists(Options.PathCourse & "ESCVtest " & T_Label & "\ID" & Format(Q.ID, "000") & ext) Then
                Return Q.ID
            End If
        Next Q

        Return -1
    End Function

    ''' <summary>
    ''' One-shot handler: it stops the timer so that it fires only once, then restores the save menu
    ''' item to the enabled state stored in DB_WasEnabled.
    ''' </summary>
    Private Sub DBTimerTick(sender As Object, e As EventArgs)
        DB_Timer.Stop()
        mnuSaveDB.IsEnabled = DB_WasEnabled
    End Sub

End Class
