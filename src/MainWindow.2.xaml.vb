' Helper state and routines for the main window: they validate questions and test settings, mark
' answered questionnaires, merge several marks for one questionnaire, keep the status-message
' history and build category paths. AssessPointsAndMark turns a content row's given answers into
' counts, points, a mark and a pass band, then refreshes the assessed questionnaires.
' CheckTestOptions runs CheckQuestion over every test question and appends every problem found
' into one message, returning "OK" only when nothing was added. Most routines read the shared Test
' and Options objects rather than taking them as arguments.
Imports System.Collections.ObjectModel
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Declarations"
    ''' <summary>
    ''' Paired by index with T_MaxAutomaticQuestions. A test of up to 20 questions may have up to 21
    ''' answers, up to 40 questions up to 9 answers, and so on down to 2 answers for 100 questions.
    ''' </summary>
    Private ReadOnly T_MaxAutomaticAnswers() As Integer = {21, 9, 5, 3, 2}
    Private ReadOnly T_MaxAutomaticQuestions() As Integer = {20, 40, 60, 80, 100}
    Public DB_CatTree As New List(Of TreeViewItem)
    Private DB_QCopied As New ObservableCollection(Of KeyValuePair(Of String, QuestionData))
    ''' <summary>
    ''' Shared because the shared CategoryFound appends to it. A Nothing entry is added for each
    ''' selected item it tests.
    ''' </summary>
    Public Shared DB_ItemsThatMatch As New List(Of TreeViewItem)
    Private DB_QChangingCat As New List(Of String)
    Private DB_SearchQSorted As New List(Of String)
    Private DB_SelCatsSubtree As New List(Of String)
    Private DB_SelQs As New ObservableCollection(Of KeyValuePair(Of String, QuestionData))
    Private ReadOnly DB_Timer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(42)}
    Private DB_WasEnabled As Boolean = False
    Private LastSectionWithMouse As Integer = 0
    Private ReadOnly StatusTimer As New DispatcherTimer
    Private T_AskLabel As Boolean = True
    Private T_AvData As New Dictionary(Of String, AveragesDataRow)
    Private T_Label As String = "?.??"
    Private ReadOnly T_MDCSTimer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(4)}
    Private T_QsInCatsCopied As New List(Of QsInCatsCopied)
    Private T_Ready As Boolean = False
    Private ReadOnly T_ResizeTimer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(149)}
    Private T_SelQs As New List(Of QuestionData)
#End Region
    Public Sub New()
        InitializeComponent()
    End Sub
#Region "Methods"
    ''' <summary>
    ''' Collects the mark of every content row whose ID or UseAsID equals qID, clamping each to
    ''' MarkMin..MarkMax, and merges them according to Options.MergingMode. ByRef T is only read.
    ''' Returns "" when no row has a mark.
    ''' </summary>
    Private Function ActualMark(qID As Integer, ByRef T As TestData) As String
        Dim M As New List(Of Double)
        For Each TC In T.Contents
            If TC.ID = qID OrElse TC.UseAsID = qID Then
                ' Commas become dots so Val can read decimal-comma marks. Text that Val cannot
                ' read gives 0, which the clamp then raises to MarkMin.
                If Not String.IsNullOrEmpty(TC.Mark) Then M.Add(Math.Max(T.MarkMin, Math.Min(Val(TC.Mark.Replace(",", ".")), T.MarkMax)))
            End If
        Next
        If M.Count = 0 Then Return ""
        Dim x As Double
        Select Case Options.MergingMode
            Case MergingModes.LowestMark : x = Double.MaxValue
                For Each xM In M : If xM < x Then x = xM
                Next : Return FormatMark(x, T.MarksStep, "0")
            Case MergingModes.HighestMark : x = Double.MinValue
                For Each xM In M : If xM > x Then x = xM
                Next : Return FormatMark(x, T.MarksStep, "0")
            ' Any mode other than lowest or highest takes the arithmetic mean. With marks "6,5"
            ' and "8" in a 1..10 range, x = 14.5 and 14.5 / 2 = 7.25, which is then passed to
            ' FormatMark with MarksStep.
            Case Else : x = 0
                For Each xM In M : x += xM
                Next : Return FormatMark(x / M.Count, T.MarksStep, "0")
        End Select
    End Function
    ''' <summary>
    ''' Inserts the D("Lvl:", -1) text before a trailing numeric segment. "Math / Algebra / 3"
    ''' becomes "Math / Algebra / " &amp; D(...) &amp; "3". Text without " / ", or whose last
    ''' segment does not start with a positive number, is returned unchanged.
    ''' </summary>
    Private Function AddLvl(CatWithoutLvl As String) As String
        ' InStrRev gives the 1-based position of the last separator. Left(LoR + 2) keeps the text
        ' through the separator, and Mid(LoR + 3) is what follows it.
        Dim LoR As Integer = InStrRev(CatWithoutLvl, " / ")
        If LoR > 0 AndAlso Val(Mid(CatWithoutLvl, LoR + 3)) > 0 Then
            Return Strings.Left(CatWithoutLvl, LoR + 2) & D("Lvl:", -1) & Mid(CatWithoutLvl, LoR + 3)
        Else
            Return CatWithoutLvl
        End If
    End Function
    ''' <summary>
    ''' The current status message is added to the array of archived messages (<see cref="mnuStatus"/>) and the previous messages are shifted.
    ''' </summary>
    Public Sub ArchiveStatusMessage()
        Dim I As Integer
        Dim Msg As String = mnuStatus.Header.ToString
        ' The empty placeholder "  [  ] " set at the end of this method is exactly 7 characters
        ' long, so Len > 7 stops empty headers from being archived.
        If Msg.StartsWith("  [ ") And Msg.EndsWith(" ] ") And Len(Msg) > 7 Then
            ' The history grows until T_MaxArchivedStatusMessages items. After that, the item
            ' before the last gets the log entry's header and the main menu's colours, so the
            ' shift below moves it to the last slot and drops the message that was there.
            If mnuStatus.Items.Count < T_MaxArchivedStatusMessages Then
                mnuStatus.Items.Add(New MenuItem With {.IsEnabled = True})
            Else
                CType(mnuStatus.Items(T_MaxArchivedStatusMessages - 2), MenuItem).Background = mnuMain.Background
                CType(mnuStatus.Items(T_MaxArchivedStatusMessages - 2), MenuItem).Foreground = mnuMain.Foreground
                CType(mnuStatus.Items(T_MaxArchivedStatusMessages - 2), MenuItem).Header = D("Show complete warnings' log", -1)
            End If
            ' Copies run from the end toward the top, so each item takes its predecessor's values
            ' before that predecessor is overwritten.
            For I = mnuStatus.Items.Count - 1 To 1 Step -1
                CType(mnuStatus.Items(I), MenuItem).Background = CType(mnuStatus.Items(I - 1), MenuItem).Background
                CType(mnuStatus.Items(I), MenuItem).Foreground = CType(mnuStatus.Items(I - 1), MenuItem).Foreground
                CType(mnuStatus.Items(I), MenuItem).Header = CType(mnuStatus.Items(I - 1), MenuItem).Header
            Next
            ' The newest message goes to the top with the status bar's own colours. The status bar
            ' then reverts to the main menu's colours and an empty bracket header.
            CType(mnuStatus.Items(0), MenuItem).Background = mnuStatus.Background
            CType(mnuStatus.Items(0), MenuItem).Foreground = mnuStatus.Foreground
            CType(mnuStatus.Items(0), MenuItem).Header = Trim(mnuStatus.Header)
            mnuStatus.Background = mnuMain.Background
            mnuStatus.Foreground = mnuMain.Foreground
            mnuStatus.Header = "  [  ] "
        End If
    End Sub
    ''' <summary>
    ''' A question counts as assessed if it has given answers or a manual mark. This is checked on
    ''' the row with that ID and a negative UseAsID, or on any row whose UseAsID points to qID; that
    ''' row's data is looked up again by its own ID. IDs of 0 or below are never assessed.
    ''' </summary>
    Private Function Assessed(qID As Integer) As Boolean
        If qID <= 0 Then Return False
        For Each Q In Test.Contents
            Dim Qi As Integer
            If Q.ID = qID AndAlso Q.UseAsID < 0 Then
                If Not String.IsNullOrEmpty(Q.GivenAnswers) OrElse Q.ManualMark Then Return True
            End If
            If Q.UseAsID = qID Then
                Qi = IndexOfQuestionnaireContent(Q.ID, Test)
                If Qi >= 0 Then
                    If Not String.IsNullOrEmpty(Test.Contents(Qi).GivenAnswers) OrElse Test.Contents(Qi).ManualMark Then Return True
                End If
            End If
        Next
        Return False
    End Function
    Private Sub AssessPointsAndMark(ByRef TC As QuestionnaireContents)
        Dim Marks As Double
        Dim EmptyA As Integer = 0
        Dim OK As Integer = 0
        Dim NO As Integer = 0
        Dim GAq As Char
        ' The column span comes from the combo box text. The comma is swapped for a dot, and the
        ' value is rounded to 3 decimals away from zero.
        Dim span As Double = Math.Round(Val(cboMarksDistributionColumnsSpan.Text.Replace(",", ".")), 3, MidpointRounding.AwayFromZero)
        Dim q, WAC As Integer
        WAC = 0
        ' Given answers are padded with spaces or cut to NumberOfQuestions before
        ' GAPublicConverter reorders them, so 4 questions with "AB" go in as "AB  ". Afterwards
        ' "|" is removed, "×" becomes "0" and each remaining space becomes "_", the empty-answer
        ' marker. An empty string skips this and the loop below.
        If Not String.IsNullOrEmpty(TC.GivenAnswers) Then _
            TC.GivenAnswers = GAPublicConverter(Strings.Left(TC.GivenAnswers & StrDup(Test.NumberOfQuestions, " "), Test.NumberOfQuestions), TC.AnswersOrder).Replace("|", "").Replace("×", "0").Replace(" ", "_")
        For q = 0 To Len(TC.GivenAnswers) - 1
            GAq = Mid(TC.GivenAnswers, q + 1, 1)
            ' WAC is a weighted score. An empty answer adds the question level, or 1 when levels
            ' are not assessed. A right answer adds the number of options times the level, or just
            ' the number of options. A wrong answer adds nothing. So with level 2 and 4 options, a
            ' right answer adds 8 and an empty one adds 2.
            If GAq = "_" Then  'Answer empty
                EmptyA += 1
                If Not Test.IgnoreLevels And Test.AssessLevel Then
                    WAC += Test.Questions(IndexOfQInListOfQD(TC.QuestionsID(q), Test.Questions)).Level
                Else
                    WAC += 1
                End If
            Else
                If GAq = CChar(Mid(TC.RightAnswers, q + 1, 1)) Then  'Answer right
                    OK += 1
                    If Not Test.IgnoreLevels And Test.AssessLevel Then
                        WAC += Test.Questions(IndexOfQInListOfQD(TC.QuestionsID(q), Test.Questions)).Level * Len(TC.AnswersOrder(q))
                    Else
                        WAC += Len(TC.AnswersOrder(q))
                    End If
                Else
                    NO += 1
                End If
            End If
        Next
        TC.NumberOfAnswersOK = OK  'To be set before calculating the final mark
        TC.NumberOfAnswersEmpty = EmptyA  'To be set before calculating the final mark
        TC.NumberOfAnswersNO = NO
        ' Compensation is clamped to 0..PointsMax-1 so the divisor in the next line stays
        ' positive.
        TC.ActualCompensation = Math.Max(0, Math.Min(TC.ActualCompensation, TC.PointsMax - 1))
        ' Rescales WAC with CInt rounding and clamps it to 0..PointsMax. With PointsMax 100,
        ' compensation 20, PointsEmpty 40 and WAC 60: (6000 - 800) / 80 = 65.
        If TC.ActualCompensation > 0 Then WAC = Math.Min(Math.Max(0, CInt((WAC * TC.PointsMax - TC.ActualCompensation * TC.PointsEmpty) / (TC.PointsMax - TC.ActualCompensation))), TC.PointsMax)
        ' The penalty, which may be negative, is added before the final clamp to 0..PointsMax.
        TC.Points = Math.Min(Math.Max(0, WAC + TC.Penalty), TC.PointsMax)
        ' A manual mark is kept as it is; only the counts and Points above change.
        If Not TC.ManualMark Then
            If String.IsNullOrEmpty(TC.GivenAnswers) Then
                TC.Mark = ""
                TC.Assessment = 0
            Else
                Marks = MarkFromPoints(TC.Points, Test, TC)
                TC.Mark = FormatMark(Marks, Test.MarksStep, "0")
                ' Bands: below MarkPass - span gives -2, below MarkPass gives -1, otherwise 1.
                ' With pass 6 and span 0.5, 5.4 gives -2, 5.7 gives -1 and 6 gives 1.
                If Marks < Test.MarkPass - span Then
                    TC.Assessment = -2
                ElseIf Marks < Test.MarkPass Then
                    TC.Assessment = -1
                Else
                    TC.Assessment = 1
                End If
                ' The span is validated after the band has been stored. An invalid span posts a
                ' status message and returns without reaching RefreshAssessedQuestionnaires.
                If span <= 0 Or span > Test.MarkMax Then
                    SendStatusMessage(D("Column span must be a positive number not greater than ###.", -1).Replace("###", Format(Test.MarkMax, "")), True, True, False)
                    Exit Sub
                End If
            End If
        End If
        RefreshAssessedQuestionnaires()
    End Sub
    ''' <summary>
    ''' Matching follows the shared SearchCatOpt settings. In substring mode an empty search text
    ''' matches every header, because Contains("") is true.
    ''' </summary>
    Private Shared Function CategoryFound(TVI As TreeViewItem) As Boolean
        Dim SoughtText As String = SearchCatOpt.Text
        Dim TVIHeader = TVI.Header.ToString
        ' A selected item adds a Nothing entry to DB_ItemsThatMatch whether or not it matches.
        If TVI.IsSelected Then DB_ItemsThatMatch.Add(Nothing)
        ' Case-insensitive search lowercases both strings with the invariant culture instead of
        ' using a comparer.
        If Not SearchCatOpt.MatchCase Then
            SoughtText = SoughtText.ToLowerInvariant
            TVIHeader = TVIHeader.ToLowerInvariant
        End If
        If SearchCatOpt.WholeText Then
            If TVIHeader = SoughtText Then Return True Else Return False
        Else
            If TVIHeader.Contains(SoughtText) Then Return True Else Return False
        End If
    End Function
    ''' <summary>
    ''' Returns the index of the first occurence of Cat in CatList.
    ''' </summary>
    ''' <param name="CatList">The list of categories where to search, it MUST contain no duplicates, either in the category or in the level information.</param>
    Private Function CategoryListIndexOf(Cat As String, ByRef CatList As ObservableCollection(Of QuestionsInCategory)) As Integer
        Dim i As Integer
        For i = 0 To CatList.Count - 1
            If CatList(i).CategoryWithLevel = Cat Then Return i
        Next
        Return -1
    End Function
    Private Function CategoryListSerialise(ByRef CatList As List(Of String)) As String
        Return CategoryListSerialiseLVI(CatList).Content
    End Function
    ''' <summary>
    ''' Joins the path with " / " and drops the trailing separator, so {"Math", "Algebra"} gives
    ''' "Math / Algebra". An empty list gives "/".
    ''' </summary>
    Private Function CategoryListSerialiseLVI(ByRef CatList As List(Of String)) As ListViewItem
        Dim CatString As String = ""
        For Each cat In CatList : CatString &= cat & " / "
        Next
        If CatString.EndsWith(" / ") Then CatString = Strings.Left(CatString, Len(CatString) - 3)
        If String.IsNullOrEmpty(CatString) Then CatString = "/"
        Return New ListViewItem With {.Content = CatString}
    End Function
    ''' <summary>
    ''' Checks whether all distribution files exist.
    ''' </summary>
    ''' <returns>System.String; if all files exist, "OK".</returns>
    Private Function CheckDistribution() As String
        Dim DistributionFiles As String() = {
            "Assets\Images\BlankSquare.png",
            "Assets\Images\EmptyPage.pdf",
            "Assets\Images\ESCViconHQ.png",
            "Assets\ESCVbase.EN.xml",
            "Assets\ESCVbase.IT.xml",
            "Assets\Template.Averages.html",
            "Assets\Template.Course.html",
            "Assets\Template.index.html",
            "Assets\Template.Questionnaire.LaTeX",
            "Assets\Template.Records.LaTeX",
            "Assets\Template.Report.LaTeX",
            "Assets\Template.Wrapper.LaTeX",
            "¡Donate!.url",
            "DirectShowLib-2005.dll",
            "Emgu.CV.World.dll",
            "Emgu.CV.World.xml",
            "Emgu.CV.Licence.txt",
            "RALMEVAN.exe.config",
            "Microsoft.Bcl.AsyncInterfaces.dll",
            "Microsoft.Bcl.AsyncInterfaces.xml",
            "OpenCV.Licence.txt",
            "ReadMe.EN.pdf",
            "ReadMe.IT.pdf",
            "System.Buffers.dll",
            "System.Buffers.xml",
            "System.IO.Pipelines.dll",
            "System.IO.Pipelines.xml",
            "System.Memory.dll",
            "System.Memory.xml",
            "System.Numerics.Vectors.dll",
            "System.Numerics.Vectors.xml",
            "System.Runtime.CompilerServices.Unsafe.dll",
            "System.Runtime.CompilerServices.Unsafe.xml",
            "System.Text.Encodings.Web.dll",
            "System.Text.Encodings.Web.xml",
            "System.Text.Json.dll",
            "System.Text.Json.xml",
            "System.Threading.Tasks.Extensions.dll",
            "System.Threading.Tasks.Extensions.xml",
            "System.ValueTuple.dll",
            "System.ValueTuple.xml",
            "x64\concrt140.dll",
            "x64\cvextern.dll",
            "x64\cvextern.lib",
            "x64\msvcp140.dll",
            "x64\opencv_videoio_ffmpeg411_64.dll",
            "x64\vcruntime140.dll",
            "x86\concrt140.dll",
            "x86\cvextern.dll",
            "x86\msvcp140.dll",
            "x86\opencv_videoio_ffmpeg411.dll",
            "x86\vcruntime140.dll"
        }
        ' Names starting with "Assets\" are resolved by replacing that prefix with
        ' Options.PathAssets, which must therefore end with a separator. All other names are
        ' appended to the application home path. Missing names are returned one per line.
        Dim File As String
        Dim ErrMsg As String = ""
        For Each DistFile In DistributionFiles
            If DistFile.StartsWith("Assets\") Then
                File = DistFile.Replace("Assets\", Options.PathAssets)
            Else
                File = My.Application.HomePath & DistFile
            End If
            If Not IO.File.Exists(File) Then ErrMsg &= DistFile & vbNewLine
        Next
        If String.IsNullOrEmpty(ErrMsg) Then Return "OK" Else Return ErrMsg
    End Function
    ''' <summary>
    ''' Q.Value is compared by reference below, so changes to its fields, such as IDForSerialisation
    ''' and HasErrors, reach the dictionary entry. The key is copied into IDForSerialisation so the
    ''' two always agree after a check.
    ''' </summary>
    Private Function CheckQuestion(ByRef Q As KeyValuePair(Of String, QuestionData), ByRef QList As Dictionary(Of String, QuestionData)) As String
        Dim I, J As Integer
        Dim Categories As New List(Of String)
        Dim QuestionErrMsg As String = ""
        If Q.Value.IDForSerialisation <> Q.Key Then Q.Value.IDForSerialisation = Q.Key
        If Q.Value.Answers.Count < 2 Then QuestionErrMsg &= D("Question ""$$$"" has less than 2 answers.", -1).Replace("$$$", Q.Value.Question) & vbNewLine
        If Q.Value.Answers.Count > Len(AnswerChars) Then QuestionErrMsg &= D("Question ""$$$"" has more than ### answers.", -1).Replace("$$$", Q.Value.Question).Replace("###", Format(Len(AnswerChars), "")) & vbNewLine
        ' Compares every pair of answers once. The duplicate message is added only the first time,
        ' however many pairs are equal.
        For I = 0 To Q.Value.Answers.Count - 1
            For J = I + 1 To Q.Value.Answers.Count - 1
                If Q.Value.Answers(I) = Q.Value.Answers(J) Then
                    If Not QuestionErrMsg.Contains(D("Question ""$$$"" has duplicate answers.", -1).Replace("$$$", Q.Value.Question)) Then QuestionErrMsg &= D("Question ""$$$"" has duplicate answers.", -1).Replace("$$$", Q.Value.Question) & vbNewLine
                End If
            Next
        Next
        ' Counts dictionary entries holding this very object, not equal copies. When one instance
        ' sits under several keys, each entry's category path is listed.
        For Each kv In QList
            If Q.Value Is kv.Value Then
                Categories.Add(CategoryListSerialise(kv.Value.Category))
            End If
        Next
        If Categories.Count > 1 Then
            If Not QuestionErrMsg.Contains(D("Question ""$$$"" appears more than once:", -1).Replace("$$$", Q.Value.Question)) Then
                QuestionErrMsg &= D("Question ""$$$"" appears more than once:", -1).Replace("$$$", Q.Value.Question) & vbNewLine
                For Each cat In Categories : QuestionErrMsg &= Space(4) & cat & ";" & vbNewLine
                Next
                ' The ";" of the last listed category is replaced by ".", so "    Math / Algebra;"
                ' closes the list as "    Math / Algebra.".
                If QuestionErrMsg.EndsWith(";" & vbNewLine) Or QuestionErrMsg.EndsWith(":" & vbNewLine) Then QuestionErrMsg = Strings.Left(QuestionErrMsg, Len(QuestionErrMsg) - 1 - Len(vbNewLine)) & "." & vbNewLine
            End If
        End If
        Q.Value.HasErrors = Not String.IsNullOrEmpty(QuestionErrMsg)
        Return QuestionErrMsg
    End Function
    ''' <summary>
    ''' Same checks as the dictionary overload, applied to list entries. Each repeated entry's
    ''' category path also gets its level, formatted with GetLevelFormat of Test.Questions, unless
    ''' levels are ignored.
    ''' </summary>
    Private Function CheckQuestion(ByRef Q As QuestionData, ByRef QList As List(Of QuestionData)) As String
        Dim I, J As Integer
        Dim Lvlformat As String = GetLevelFormat(Test.Questions)
        Dim Category As String
        Dim Categories As New List(Of String)
        Dim QuestionErrMsg As String = ""
        If Q.Answers.Count < 2 Then QuestionErrMsg &= D("Question ""$$$"" has less than 2 answers.", -1).Replace("$$$", Q.Question) & vbNewLine
        If Q.Answers.Count > Len(AnswerChars) Then QuestionErrMsg &= D("Question ""$$$"" has more than ### answers.", -1).Replace("$$$", Q.Question).Replace("###", Format(Len(AnswerChars), "")) & vbNewLine
        For I = 0 To Q.Answers.Count - 1
            For J = I + 1 To Q.Answers.Count - 1
                If Q.Answers(I) = Q.Answers(J) Then
                    If Not QuestionErrMsg.Contains(D("Question ""$$$"" has duplicate answers.", -1).Replace("$$$", Q.Question)) Then QuestionErrMsg &= D("Question ""$$$"" has duplicate answers.", -1).Replace("$$$", Q.Question) & vbNewLine
                End If
            Next
        Next
        For Each EQD In QList
            If Q Is EQD Then
                Category = CategoryListSerialise(EQD.Category)
                If Not Test.IgnoreLevels Then Category &= " / " & Format(EQD.Level, Lvlformat)
                Categories.Add(Category)
            End If
        Next
        If Categories.Count > 1 Then
            If Not QuestionErrMsg.Contains(D("Question ""$$$"" appears more than once:", -1).Replace("$$$", Q.Question)) Then
                QuestionErrMsg &= D("Question ""$$$"" appears more than once:", -1).Replace("$$$", Q.Question) & vbNewLine
                For Each cat In Categories : QuestionErrMsg &= Space(4) & cat & ";" & vbNewLine
                Next
                If QuestionErrMsg.EndsWith(";" & vbNewLine) Or QuestionErrMsg.EndsWith(":" & vbNewLine) Then QuestionErrMsg = Strings.Left(QuestionErrMsg, Len(QuestionErrMsg) - 1 - Len(vbNewLine)) & "." & vbNewLine
            End If
        End If
        Q.HasErrors = Not String.IsNullOrEmpty(QuestionErrMsg)
        Return QuestionErrMsg
    End Function
    Private Function CheckTestOptions() As String
        Dim I As Integer
        Dim ErrMsg As String = ""
        If Not IO.Directory.Exists(Options.PathCourse) Then ErrMsg &= D("Please, set the course.", -1) & vbNewLine
        If Not IO.File.Exists(Options.PathAssets & "Template.Questionnaire.LaTeX") Then ErrMsg &= D("File ""$$$"" not found.", -1).Replace("$$$", Options.PathAssets & "Template.Questionnaire.LaTeX") & vbNewLine
        For Each Q In Test.Questions
            ErrMsg &= CheckQuestion(Q, Test.Questions)
        Next
        If Test.NumberOfQuestions < 2 Then ErrMsg &= D("Add at least two questions to the questionnaire.", -1) & vbNewLine
        If Test.UseAutomaticGrid Then
            I = 0 : While I < T_MaxAutomaticQuestions.Count AndAlso Test.NumberOfQuestions > T_MaxAutomaticQuestions(I) : I += 1 : End While
            If I >= T_MaxAutomaticQuestions.Count Or Test.MaxNumberOfAnswers > T_MaxAutomaticAnswers(Math.Min(I, T_MaxAutomaticQuestions.Count - 1)) _
                Then ErrMsg &= D("An automatically corrected test with up to #A# answers may contain #Q# questions at most. Please, either reduce the number of questions or the number of answers.", -1).Replace("#A#", Format(T_MaxAutomaticAnswers(Math.Min(I, T_MaxAutomaticAnswers.Count - 1)), "")).Replace("#Q#", Format(T_MaxAutomaticQuestions(Math.Min(I, T_MaxAutomaticQuestions.Count - 1)), "")) & vbNewLine
        Else
            If Test.NumberOfQuestions > T_MaxManualQuestions Then ErrMsg &= D("A manually corrected test must contain ### questions at most.", -1).Replace("###", Format(T_MaxManualQuestions, "")) & vbNewLine
        End If
        ' Integer.MinValue in NumberOfAnswers marks the count as not chosen yet.
        If Test.NumberOfAnswers = Integer.MinValue Or Test.MaxNumberOfAnswers < 0 Then ErrMsg &= D("Please, select the number of answers that each question must contain.", -1) & vbNewLine
        If String.IsNullOrEmpty(Test.Title) Then ErrMsg &= D("Please, set the title.", -1) & vbNewLine
        If String.IsNullOrEmpty(Test.Year) Then ErrMsg &= D("Please, set the year.", -1) & vbNewLine
        If String.IsNullOrEmpty(Options.Subject) Then ErrMsg &= D("Please, set the subject.", -1) & vbNewLine
        If Test.UseNames AndAlso CountActiveStudents(False) < 1 Then ErrMsg &= D("Create at least one questionnaire.", -1) & vbNewLine
        If Test.NumberOfQuestionnairesToBeCreated > 999 Then ErrMsg &= D("The maximum number of questionnaires that may be created is ###.", -1).Replace("###", Format(999, "")) & vbNewLine
        If String.IsNullOrEmpty(ErrMsg) Then Return "OK" Else Return ErrMsg
    End Function
    ''' <summary>
    ''' Reads the clipboard text as a JSON list of QsInCatsCopied and is true when at least one ID
    ''' is a key of ESCVbase. Non-JSON text, or JSON "null" (which makes the For Each fail), ends in
    ''' the Catch and gives False.
    ''' </summary>
    Private Function ClipboardContainsQs() As Boolean
        Try
            Dim N As Integer = 0
            If Clipboard.ContainsText Then
                For Each QICCC In JsonSerializer.Deserialize(Of List(Of QsInCatsCopied))(Clipboard.GetText)
                    If ESCVbase.ContainsKey(QICCC.ID) Then N += 1
                Next
            End If
            Return N > 0
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region
End Class
