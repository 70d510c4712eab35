' Publishes a course's test files over FTP, turns a LaTeX question block into a QuestionData, and
' refreshes the labels, menu headers and data bindings of the test and database tabs. It also
' keeps the averages dictionary T_AvData in step with the current test and writes it to
' Averages.xml. The FTP, HTML and save helpers return the string "OK" on success and an error text
' otherwise, and the callers here pass that text on instead of throwing. T_Ready is held False
' while bindings are rebuilt, and SaveAvData does nothing while it is False. Keys in T_AvData are
' told apart by length: two characters for a term such as "3.", four for a test such as "3.10",
' and longer for a student mark such as "3.10.A|B".
Imports System.Data
Imports System.Drawing
Imports System.Printing
Imports System.Windows.Media.Animation
Imports DirectShowLib
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure
Imports Microsoft.VisualBasic
Imports System.Drawing.Drawing2D
Imports System.Windows.Threading
Imports Emgu.CV.XFeatures2D
Imports System.IO
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Xml
Imports System.Xml.Serialization
Partial Public Class MainWindow
    ''' <summary>
    ''' Runs the publishing steps in a fixed order: remote directory, optional local HTML, index
    ''' page, access files, then the course .html. An HTML or index failure returns at once, while
    ''' access file failures are collected and the .html upload is still tried.
    ''' </summary>
    Private Function PublishTestContents(SendMessages As Boolean, Optional CreateHTML As Boolean = True) As String
        Dim res As String
        Dim AccessRes As String = "OK"

        'Creating the directory on the FTP:
        Try
            ' Any exception here is swallowed, so publishing continues whatever the outcome of the
            ' directory creation.
            FTPmkdir(Options.FTPESCVPath & DirectoryName(Options.PathCourse))
        Catch ex As Exception
        End Try

        ' With CreateHTML False, the .html file already at the local course path is uploaded as it
        ' is.
        If CreateHTML Then
            'Creating the Moodle files:
            res = SaveHTMLCourse()
            If res <> "OK" Then
                SendStatusMessage(D("Error creating file ""$$$"": ", -1).Replace("$$$", DirectoryName(Options.PathCourse) & ".html") & res, True, True, False)
                Return res
            End If
        End If

        'Top HTML zone:
        res = SaveHTMLindexAndPublish()
        If res <> "OK" Then
            SendStatusMessage(D("Error sending file ""$$$"": ", -1).Replace("$$$", GetHTMLindexPath() & Options.HTMLindex) & res, True, True, False)
            Return res
        End If

        ' Both access files must exist locally; if only one of them exists, neither is sent.
        If File.Exists(Options.PathCourse & DirectoryName(Options.PathCourse) & ".htaccess") AndAlso File.Exists(Options.PathCourse & DirectoryName(Options.PathCourse) & ".htpasswd") Then
            'Sending the access files:
            res = FTPput(Options.PathCourse & DirectoryName(Options.PathCourse) & ".htaccess", Options.FTPESCVPath & DirectoryName(Options.PathCourse) & "/.htaccess", True)
            If res <> "OK" Then AccessRes = res
            If SendMessages Then
                If res = "OK" Then
                    SendStatusMessage(D("File ""$$$"" correctly sent.", -1).Replace("$$$", DirectoryName(Options.PathCourse) & ".htaccess"), False, False, False)
                Else
                    SendStatusMessage(D("Error sending file ""$$$"": ", -1).Replace("$$$", DirectoryName(Options.PathCourse) & ".htaccess") & res, True, True, False)
                End If
            End If
            ' res is overwritten here, so an .htaccess failure is kept in AccessRes.
            res = FTPput(Options.PathCourse & DirectoryName(Options.PathCourse) & ".htpasswd", Options.FTPESCVPath & DirectoryName(Options.PathCourse) & "/.htpasswd", True)
            ' Keeps only the first access file failure, so an .htpasswd error does not hide an
            ' earlier .htaccess error.
            If res <> "OK" AndAlso AccessRes = "OK" Then AccessRes = res
            If SendMessages Then
                If res = "OK" Then
                    SendStatusMessage(D("File ""$$$"" correctly sent.", -1).Replace("$$$", DirectoryName(Options.PathCourse) & ".htpasswd"), False, False, False)
                Else
                    SendStatusMessage(D("Error sending file ""$$$"": ", -1).Replace("$$$", DirectoryName(Options.PathCourse) & ".htpasswd") & res, True, True, False)
                End If
            End If
        End If

        'Moodle file:
        res = FTPput(Options.PathCourse & DirectoryName(Options.PathCourse) & ".html", Options.FTPESCVPath & DirectoryName(Options.PathCourse) & "/" & DirectoryName(Options.PathCourse) & ".html", True)
        If SendMessages Then
            If res = "OK" Then
                SendStatusMessage(D("File ""$$$"" correctly sent.", -1).Replace("$$$", DirectoryName(Options.PathCourse) & ".html"), False, False, False)
            Else
                SendStatusMessage(D("Error sending file ""$$$"": ", -1).Replace("$$$", DirectoryName(Options.PathCourse) & ".html") & res, True, True, False)
            End If
        End If
        ' The result reflects the .html upload, then, when messages are off, any access file failure.
        If res = "OK" AndAlso AccessRes <> "OK" AndAlso Not SendMessages Then Return AccessRes
        Return res
    End Function

    ''' <summary>
    ''' Flattens the LaTeX to one line, takes the first QIDLength characters as the ID, reads the
    ''' level from the marker comment, takes the question text between "]}" and \begin{enumerate},
    ''' and splits the enumerate body on \item to get the answers.
    ''' </summary>
    Private Function QuestionDataFromLaTeX(LaTeX As String) As QuestionData
        Dim QD As New QuestionData
        Dim QuestionStart As Integer
        Dim QuestionStop As Integer
        Dim AnswersSplit() As String

        'Reduces multiple empty lines to a single one:
        Do While LaTeX.Contains(vbCrLf & vbCrLf & vbCrLf)
            ' Repeats because a single Replace does not catch every run. For example, four CR/LF
            ' pairs become three on the first pass and two on the second.
            LaTeX = LaTeX.Replace(vbCrLf & vbCrLf & vbCrLf, vbCrLf & vbCrLf)
        Loop
        'Replaces any empty line with "\newline{}" (to keep it inside the ID):
        LaTeX = LaTeX.Replace(vbCrLf & vbCrLf, "\newline{}")
        'Removes any CR/LF/TAB/double spaces:
        LaTeX = LaTeX.Replace(vbCrLf, " ")
        ' Tabs become spaces before the loop below, so they are merged with neighbouring spaces.
        LaTeX = LaTeX.Replace(vbTab, " ")
        ' A single pass turns three spaces into two, so the loop runs until no double space is
        ' left.
        Do While LaTeX.Contains("  ")
            LaTeX = LaTeX.Replace("  ", " ")
        Loop

        'Getting the ID:
        QD.IDForSerialisation = Strings.Left(LaTeX, QIDLength)

        'Getting the level of difficulty:
        QuestionStart = InStr(LaTeX.ToLowerInvariant, "% \ralmevanbeginquestion \textit{[" & D("Level", -1).ToLowerInvariant & ":")
        ' Math.Max keeps the start position at 1 or more when the marker is absent, because InStr
        ' does not accept a start of 0.
        QuestionStop = InStr(Math.Max(QuestionStart, 1), LaTeX, "]}")
        If QuestionStart > 0 Then
            ' The marker is searched in lower case but skipped using its mixed-case form; both
            ' have the same length, so QuestionStart lands just after the colon.
            QuestionStart += Len("% \RALMEVANBeginQuestion \textit{[" & D("Level", -1) & ":")
            If QuestionStop > 0 Then
                ' Val reads the leading number and ignores the rest, so " 3" gives 3 and a
                ' non-numeric level gives 0.
                QD.Level = CInt(Val(Mid(LaTeX, QuestionStart, QuestionStop - QuestionStart)))
            End If
        End If

        'Getting the question:
        QuestionStart = QuestionStop + 2
        QuestionStop = InStr(LaTeX, "\begin{enumerate}")
        ' Question text is kept only when \begin{enumerate} comes after the level marker's closing
        ' "]}".
        If QuestionStart > 0 And QuestionStop > QuestionStart Then
            QD.Question = Trim(Mid(LaTeX, QuestionStart, QuestionStop - QuestionStart))
        End If

        'Getting the answers:
        QuestionStart = InStr(LaTeX, "\end{enumerate}")
        ' Answers are parsed only when \end{enumerate} follows \begin{enumerate}.
        If QuestionStop > 0 And QuestionStart > QuestionStop Then
            ' 17 is the length of "\begin{enumerate}", so only the list body between the two tags
            ' is kept.
            LaTeX = Trim(Mid(LaTeX, QuestionStop + 17, (QuestionStart - QuestionStop) - 17))
            QuestionStart = InStr(LaTeX, "\item")
            If QuestionStart > 0 Then
                ' Skips text before the first \item and the 5 characters of "\item" itself.
                LaTeX = Trim(Mid(LaTeX, QuestionStart + 5))
                ' For example, "A \item B" splits into "A " and " B", which are trimmed to "A" and
                ' "B"; RemoveEmptyEntries drops the empty piece between two adjacent \item tags.
                AnswersSplit = LaTeX.Split(New String() {"\item"}, StringSplitOptions.RemoveEmptyEntries)
                If Not IsNothing(AnswersSplit) AndAlso AnswersSplit.Count > 0 Then
                    ' When no \item is found, Answers keeps the default from New QuestionData.
                    QD.Answers = New List(Of String)
                    For Each S In AnswersSplit
                        QD.Answers.Add(Trim(S))
                    Next
                End If
            End If
        End If

        Return QD
    End Function

    ''' <summary>
    ''' Walks the tree depth-first and appends every descendant accepted by CategoryFound to the
    ''' shared DB_ItemsThatMatch. The starting item itself is never tested, and the list is appended
    ''' to without being cleared here.
    ''' </summary>
    Private Shared Sub RecursiveSearch(ByRef TVitem As TreeViewItem)
        For Each TVitem_Child As TreeViewItem In TVitem.Items
            If CategoryFound(TVitem_Child) Then
                DB_ItemsThatMatch.Add(TVitem_Child)
            End If
            RecursiveSearch(TVitem_Child)
        Next
    End Sub

    ''' <summary>
    ''' Counts the questionnaires that are fully answered or marked by hand, collects the non-empty
    ''' marks, and shows the count against the number to be created, together with the mean,
    ''' standard deviation and median.
    ''' </summary>
    Public Sub RefreshAssessedQuestionnaires()
        Dim AssessedQuestionnaires As Integer = 0
        Dim Statistics() As Double
        Dim Marks As New List(Of Double)

        For Each TQC In Test.Contents
            ' A questionnaire counts as assessed when its answer string has one character per
            ' question, or when its mark was entered by hand.
            If Len(TQC.GivenAnswers) = Test.NumberOfQuestions Or TQC.ManualMark Then
                AssessedQuestionnaires += 1
            End If
            ' Val only accepts a dot as the decimal separator, so "7,5" is changed to "7.5" and
            ' read as 7.5.
            If Not String.IsNullOrEmpty(TQC.Mark) Then Marks.Add(Val(TQC.Mark.Replace(",", ".")))
        Next
        lblAssessedQuestionnaires.Content = D("Assessed questionnaires:", -1) & " " & Format(AssessedQuestionnaires) & "/" & Format(Test.NumberOfQuestionnairesToBeCreated) & "."
        Test.QuestionnairesAssessed = AssessedQuestionnaires > 0

        'Getting the Statistics:
        Statistics = GetStatistics(Marks)
        ' When GetStatistics returns Nothing, each figure is shown as "[?]"; otherwise elements 0,
        ' 1 and 2 fill the mean, deviation and median.
        If IsNothing(Statistics) Then
            lblStatistics.Content = D("Arithmetic mean: #A#. Standard deviation: #D#. Median: #M#.", -1) _
                .Replace("#A#", "[?]").Replace("#D#", "[?]").Replace("#M#", "[?]")
        Else
            lblStatistics.Content = D("Arithmetic mean: #A#. Standard deviation: #D#. Median: #M#.", -1) _
                .Replace("#A#", FormatMark(Statistics(0), Test.MarksStep, "0")).Replace("#D#", FormatMark(Statistics(1), Test.MarksStep, "0")).Replace("#M#", FormatMark(Statistics(2), Test.MarksStep, "0"))
        End If
    End Sub

    ''' <summary>
    ''' Shows the given and right answers of the questionnaire whose ID is stored in dgvAssess.Tag,
    ''' as coloured inlines. When no row is selected, it shows N/A.
    ''' </summary>
    Public Sub RefreshColouredGivenAnswers()
        Dim QC As QuestionnaireContents = Nothing
        Dim i As Integer
        Dim Inl As Inline

        If Not IsNothing(dgvAssess.Tag) Then
            ' The Tag holds a questionnaire ID, not a row index, so it is mapped to a position in
            ' Test.Contents.
            QC = Test.Contents(IndexOfQuestionnaireContent(CInt(dgvAssess.Tag), Test))
        End If

        If IsNothing(QC) Then
            lblSelectedRow.Content = D("Answers of the selected questionnaire", -1) & ":"
            txtGivenAnswers.Text = D("N/A", -1)
            txtRightAnswers.Text = D("N/A", -1)
            Exit Sub
        End If

        If Not IsNothing(QC.Student) Then
            lblSelectedRow.Content = D("Answers of the selected questionnaire", -1) & " [" & ActualFamilyName(QC.ID, Test, "→") & ", " & ActualGivenName(QC.ID, Test, D("N/A", -1)) & "]:"
        Else
            ' Without a student, the header shows the ID padded to three digits, so ID 7 shows as
            ' "007".
            lblSelectedRow.Content = D("Answers of the selected questionnaire", -1) & " [" & Format(QC.ID, "000") & "]:"
        End If

        If String.IsNullOrEmpty(QC.GivenAnswers) Then
            txtGivenAnswers.Text = D("N/A", -1)
        Else
            txtGivenAnswers.Inlines.Clear()
            ' The given answers are padded with spaces or cut to NumberOfQuestions before
            ' colouring. With 5 questions, "AB" becomes "AB   ", so every question gets an inline.
            For i = 0 To ColouredGivenAnswers(Strings.Left(QC.GivenAnswers & StrDup(Test.NumberOfQuestions, " "), Test.NumberOfQuestions), QC.AnswersOrder).Inlines.Count - 1
                Inl = ColouredGivenAnswers(Strings.Left(QC.GivenAnswers & StrDup(Test.NumberOfQuestions, " "), Test.NumberOfQuestions), QC.AnswersOrder).Inlines.ElementAtOrDefault(i)
                ' Each given-answer inline gets a light grey background, which sets it apart from
                ' the right answers below.
                Inl.Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 240, 240, 240))
                txtGivenAnswers.Inlines.Add(Inl)
            Next
            txtGivenAnswers.Inlines.Add(New Run(" [" & D("Given", -1) & "]") With {
            .FontFamily = lblSelectedRow.FontFamily,
            .FontSize = lblSelectedRow.FontSize,
            .FontWeight = lblSelectedRow.FontWeight})
        End If

        txtRightAnswers.Inlines.Clear()
        ' Right answers are coloured without an answers order, unlike the given answers above.
        For i = 0 To ColouredGivenAnswers(QC.RightAnswers, Nothing).Inlines.Count - 1
            txtRightAnswers.Inlines.Add(ColouredGivenAnswers(QC.RightAnswers, Nothing).Inlines.ElementAtOrDefault(i))
        Next
        txtRightAnswers.Inlines.Add(New Run(" [" & D("Right", -1) & "]") With {
        .FontFamily = lblSelectedRow.FontFamily,
        .FontSize = lblSelectedRow.FontSize,
        .FontWeight = lblSelectedRow.FontWeight})
    End Sub

    ''' <summary>
    ''' Needs a TreeViewItem to be selected in trvCatListDB, whose Tag holds the category's question
    ''' count. It rechecks each selected question against ESCVbase and shows either the full count
    ''' or selected/total in the column header.
    ''' </summary>
    Public Sub RefreshDBBindingsAndInfo()
        'Updates the indexes of the SelectedQs:
        Dim CategoryQsCount As Integer = CInt(Val(CType(trvCatListDB.SelectedItem, TreeViewItem).Tag))

        For Each SQ In DB_SelQs
            CheckQuestion(SQ, ESCVbase)
        Next

        ' Saving the database is offered only when ESCVbase has entries.
        mnuSaveDB.IsEnabled = ESCVbase.Count > 0

        If DB_SelQs.Count = CategoryQsCount Then
            clmQuestionDB.Header = D("Questions", -1) & " [" & Format(CategoryQsCount) & "]"
        Else
            clmQuestionDB.Header = D("Questions", -1) & " [" & Format(DB_SelQs.Count) & "/" & Format(CategoryQsCount) & "]"
        End If

    End Sub

    Private Sub RefreshFTPSettingsHeader()
        Dim x As String = Options.FTPESCVPath

        If x.ToLowerInvariant.StartsWith("ftp://") Then x = Mid(x, 7)
        If x.ToLowerInvariant.StartsWith("ftps://") Or x.ToLowerInvariant.StartsWith("http://") Then x = Mid(x, 8)
        If x.ToLowerInvariant.StartsWith("https://") Then x = Mid(x, 9)
        Dim i As Integer = InStr(x, "/")
        ' A slash in the first position, or no slash at all, gives the plain header without a
        ' host.
        If i > 1 Then
            mnuFTPSettings.Header = D("FTP settings", -1) & " [" & Strings.Left(x, i - 1) & "]..."
        Else
            mnuFTPSettings.Header = D("FTP settings", -1) & "..."
        End If
    End Sub

    ''' <summary>
    ''' Splits the header into a start label and an end label around icons. The start label shows
    ''' the compiler file name without ".exe", followed by "..." when arguments are set. The icons
    ''' show the cycle count and the save-source and show-compilation switches.
    ''' </summary>
    Private Sub RefreshLaTeXSettingsHeader()
        Dim s As String = ""

        If Not String.IsNullOrEmpty(Options.LaTeXArguments) Then
            s = "..."
        End If
        lblLaTeXSettingsStart.Content = D("LaTeX settings", -1) & " [" & Path.GetFileName(Options.LaTeXCompiler).Replace(".exe", "") & s

        imgLaTeX1.Visibility = Visibility.Collapsed
        imgLaTeX2.Visibility = Visibility.Collapsed
        imgLaTeX3.Visibility = Visibility.Collapsed
        ' Only cycle counts of 1, 2 and 3 have an icon; any other value leaves all three hidden.
        Select Case Options.LaTeXCompilationCycles
            Case 1
                imgLaTeX1.Visibility = Visibility.Visible
            Case 2
                imgLaTeX2.Visibility = Visibility.Visible
            Case 3
                imgLaTeX3.Visibility = Visibility.Visible
        End Select

        If Options.LaTeXSaveSource Then
            imgLaTeXSaveSource.Visibility = Visibility.Visible
            imgLaTeXNoSaveSource.Visibility = Visibility.Collapsed
        Else
            imgLaTeXSaveSource.Visibility = Visibility.Collapsed
            imgLaTeXNoSaveSource.Visibility = Visibility.Visible
        End If

        If Options.LaTeXShowCompilation Then
            imgLaTeXShowCompilation.Visibility = Visibility.Visible
            imgLaTeXNoShowCompilation.Visibility = Visibility.Collapsed
        Else
            imgLaTeXShowCompilation.Visibility = Visibility.Collapsed
            imgLaTeXNoShowCompilation.Visibility = Visibility.Visible
        End If

        lblLaTeXSettingsEnd.Content = Options.LaTeXExtension & "]... "
    End Sub

    ''' <summary>
    ''' With an address set, the header shows address:port followed by ON or OFF inside brackets.
    ''' Without an address, "[ON]" is added only while the server runs, and nothing is shown when it
    ''' is stopped.
    ''' </summary>
    Private Sub RefreshTCPSettingsHeader()
        Dim HeaderText As String = D("TCP server settings", -1)

        If Options.TCPIPAddress <> "" Then
            HeaderText &= " [" & Options.TCPIPAddress & ":" & Options.TCPPort.ToString & " "
            If Options.TCPServerStarted Then
                HeaderText &= "ON"
            Else
                HeaderText &= "OFF"
            End If
            HeaderText &= "]..."
        Else
            If Options.TCPServerStarted Then
                HeaderText &= " [ON]"
            End If
            HeaderText &= "..."
        End If
        mnuTCPSettings.Header = HeaderText
    End Sub

    ''' <summary>
    ''' Points every test-tab control at Test or Options as its DataContext.
    ''' </summary>
    Private Sub RefreshTestBindings() 'RALMEVAN Tab
        ' Restores the previous T_Ready value instead of setting True, so calling this before the
        ' window is ready does not mark it ready.
        Dim WasReady As Boolean = T_Ready

        T_Ready = False

        mnuPrintQuestionnaires.DataContext = Test

        'Updating the total questions, with the hack proposed here:
        'http://www.codeproject.com/Questions/594263/how-to-set-textbox-data-bind-values-in-wpf
        txtTestTotalQs.DataContext = Nothing
        txtTestTotalQs.DataContext = Test

        'Binding Test Title/Year:
        txtTestTitle.DataContext = Test
        txtTestYear.DataContext = Test
        'Binding Test Subject:
        cboSubject.DataContext = Options
        'Binding the autograde panel stuff:
        lblTestNumberOfQuestionnairesToBeCreated.DataContext = Nothing
        ' Clearing and then setting the DataContext forces the binding to be read again, even when
        ' Test is the same object.
        lblTestNumberOfQuestionnairesToBeCreated.DataContext = Test
        'Binding Test UseNames:
        chkTestNames.DataContext = Test
        'Binding Test FrontMatter:
        chkTestFrontMatter.DataContext = Test
        'Binding Test AutomaticGrid:
        chkTestAutomaticGrid.DataContext = Test
        'Binding Test AssessLevel:
        chkTestAssessLevel.DataContext = Test
        'Binding Test KeepCategoriesSeparate:
        chkTestKeepCategoriesSeparate.DataContext = Test
        'Binding Test SameQsForEveryone:
        chkTestSameQsForEveryone.DataContext = Test
        'Binding Test import answers:
        mnuImportAnswers.DataContext = Test
        'Binding the rotating / flipping settings:
        mnuCameraFilters.DataContext = Options
        mnuTrashRawScans.DataContext = Options
        'Binding the color settings:
        mnuColours.DataContext = Options

        'Binding the selected questionnaires Grid:
        dgvAssess.ItemsSource = Test.Contents

        'Binding Test PointsEmpty/Pass/Max:
        txtPointsEmpty.DataContext = Test.Contents
        txtPointsPass.DataContext = Test.Contents
        txtPointsMax.DataContext = Test.Contents

        'Binding Test MarkMin/Empty/Pass/Max:
        txtMarkMin.DataContext = Test
        txtMarkEmpty.DataContext = Test
        txtMarkPass.DataContext = Test
        txtMarkMax.DataContext = Test
        cboMarksStep.DataContext = Test
        cboMarksDistributionColumnsSpan.DataContext = Test

        'Binding the publish option:
        mnuPublishTest.DataContext = Test
        mnuPublishAssessedOnly.DataContext = Options

        'Binding the clear log on startup option:
        mnuClearLogOnStartup.DataContext = Options

        ' Fills in the test values that are not covered by the bindings above.
        ShowNotBindedTestData()

        T_Ready = WasReady
    End Sub

    ''' <summary>
    ''' Rewrites the current test's marks in T_AvData. It runs only when the test is assessed, uses
    ''' names, has contents, and its label gives a five-character key such as "3.10.".
    ''' </summary>
    Public Sub RefreshTestInAvData()
        Dim AvMark As String
        Dim header As String
        Dim tID As String = T_Label & "."

        If Test.QuestionnairesAssessed AndAlso Test.UseNames AndAlso Not IsNothing(Test.Contents) AndAlso Test.Contents.Count <> 0 Then
            If TestLabelOK() AndAlso Len(tID) = 5 Then
                'Updating marks first by removing the existing marks for the current label:
                RemoveTestMarksFromAvData(tID)
                'Set the current Test title:
                SetAvDataCurrentTestTitle()
                'Add the marks of the LV data:
                For Each TQC In Test.Contents
                    ' Each student's key is the test label plus family and given names, such as
                    ' "3.10.A|B". An existing row gets the new mark, and a new row is created with
                    ' a NaN average.
                    If TQC.UseAsID < 0 Then 'TQC.UseAsID=-1: real student.
                        AvMark = ActualMark(TQC.ID, Test)
                        ' Old marks were removed above, so a student whose ActualMark is now empty
                        ' no longer has an entry.
                        If Not String.IsNullOrEmpty(AvMark) Then
                            header = tID & TQC.Student.FamilyName & "|" & TQC.Student.GivenName
                            If T_AvData.ContainsKey(header) Then
                                T_AvData.Item(header).AvString = AvMark
                            Else
                                T_AvData.Add(header, New AveragesDataRow(Double.NaN, AvMark, header))
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' qIndex -1 means no row is selected. The row's UseAsID is an ID that is mapped to an index in
    ''' order to find the student's names.
    ''' </summary>
    Private Sub RefreshUseAsIDHeader(qIndex As Integer)
        Dim IDpart As String = ""
        Dim StudentIndex As Integer = -1

        'Getting the student index:
        If qIndex >= 0 Then StudentIndex = IndexOfQuestionnaireContent(Test.Contents(qIndex).UseAsID, Test)

        'Creating the ID name:
        If StudentIndex >= 0 Then
            If Not IsNothing(Test.Contents(StudentIndex).Student) Then
                ' Names are shown only when both the family and given names are non-empty.
                If Test.Contents(StudentIndex).Student.FamilyName <> "" AndAlso Test.Contents(StudentIndex).Student.GivenName <> "" Then
                    IDpart = " (" & Test.Contents(StudentIndex).Student.FamilyName & ", " & Test.Contents(StudentIndex).Student.GivenName & ")"
                End If
            End If
        End If

        'Writing the complete header:
        If qIndex >= 0 AndAlso Test.Contents(qIndex).UseAsID > 0 Then
            ' The ID is shown only when UseAsID is positive; zero and negative values give the
            ' plain header.
            mnuUseAsID.Header = D("Used by", -1) & " " & D("ID:", -1) & Test.Contents(qIndex).UseAsID.ToString & IDpart & "..."
        Else
            mnuUseAsID.Header = D("Used by", -1) & "..."
        End If
    End Sub

    ''' <summary>
    ''' Removes a test's marks and its four-character entry, such as "3.10" for Term 3 and Subterm
    ''' 10. The two-character term entry "3." is also removed once TestOrTermInAvData finds no other
    ''' test left in that term.
    ''' </summary>
    Private Sub RemoveTestAndTermFromAvData(Term As Integer, Subterm As Integer)
        Dim tID As String = Format(Term) & "." & Format(Subterm, "00")

        ' Out-of-range terms or subterms beep and change nothing.
        If Term < 1 Or Term > 9 Or Subterm < 1 Or Subterm > 99 Or Not Len(tID) = 4 Then Beep() : Exit Sub

        'Updating marks first by removing the existing marks for the current label:
        RemoveTestMarksFromAvData(tID)

        'Now removing the single term entry:
        If T_AvData.ContainsKey(tID) Then
            T_AvData.Remove(tID)
        End If

        'Removing the term & specific test entry, if no more test is present:
        tID = Strings.Left(tID, 2)
        If Not TestOrTermInAvData(tID) Then
            If T_AvData.ContainsKey(tID) Then
                T_AvData.Remove(tID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes every mark key that starts with the test label.
    ''' </summary>
    Private Sub RemoveTestMarksFromAvData(tID As String)
        Dim KeyList As New List(Of String)

        'Note: in the AvData, the tID is = to Term(1):Subterm(2):Separator(3): so if the Label is=3.10., the tID is 3.10.
        'Or Term+Subterm = 3.10 (tID without the separator).

        If Not tID.EndsWith(".") Then tID &= "."
        ' Only the single-digit term form "T.SS." is accepted; any other length or separator
        ' position makes the call do nothing.
        If Len(tID) <> 5 Or Not Mid(tID, 2, 1) = "." Then Exit Sub

        'Getting a list of all the keys starting with tID:
        For Each k In T_AvData
            ' Keys of five characters or fewer, which are the term and test entries, are left in
            ' place.
            If Len(k.Key) > 5 AndAlso k.Key.StartsWith(tID) Then
                KeyList.Add(k.Key)
            End If
        Next

        'Removing from AvData all the marks of the actual term and subterm:
        For Each k In KeyList
            T_AvData.Remove(k)
        Next
    End Sub

    ''' <summary>
    ''' Replaces each character that Windows forbids in file names with ReplaceChar, so "a/b:c"
    ''' becomes "a-b-c". The Mid statement edits the local ByVal copy of Line.
    ''' </summary>
    Private Function ReplaceForbiddenChars(Line As String, Optional ReplaceChar As Char = "-"c) As String
        Dim Nc As Integer

        For Nc = 1 To Len(Line)
            ' The doubled quote in the literal is a single quote character, which is also in the
            ' forbidden set.
            If InStr("\/:*?""<>|", Mid(Line, Nc, 1)) > 0 Then
                Mid(Line, Nc, 1) = ReplaceChar
            End If
        Next

        Return Line
    End Function

    Private Sub ResizeTimerTick(sender As Object, e As EventArgs)
        'Here I draw again the zones after the size has stabilised.
        'Otherwise, if I try to redraw them on SizeChanged each time a millimetre changes, all the application gets slow.
        T_ResizeTimer.Stop()
        ' Stopping the timer first makes the redraw run once per restart; calling the selection
        ' handler redraws the zones.
        MarksDistributionColumnsSpan_SelectionChanged(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Returns "OK" without writing while T_Ready is False. Otherwise it refreshes the current
    ''' test's marks and serialises T_AvData as a list of AveragesDataRow.
    ''' </summary>
    Private Function SaveAvData() As String
        Dim AvList As New List(Of AveragesDataRow)

        If Not T_Ready Then Return "OK"

        'Updating the marks of the current test:
        RefreshTestInAvData()

        'Creating the object to save:
        For Each k In T_AvData
            Select Case Len(k.Key)
                Case 2 'Term information
                    ' Term rows keep only their average, with negative values raised to 0 and no
                    ' text.
                    AvList.Add(New AveragesDataRow(Math.Max(0, k.Value.AvDouble), "", k.Key))
                Case 4 'Test information
                    AvList.Add(New AveragesDataRow(k.Value.AvDouble, k.Value.AvString, k.Key))
                Case Else 'Marks (e.g. "3.10.A|B"), or rubbish:
                    ' Mark rows with no mark text are left out of the saved list.
                    If Not String.IsNullOrEmpty(k.Value.AvString) Then
                        AvList.Add(New AveragesDataRow(Double.NaN, k.Value.AvString, k.Key))
                    End If
            End Select
        Next

        Try
            ' Any existing Averages.xml in the course folder is overwritten.
            Using StreamWriter As New StreamWriter(Options.PathCourse & "Averages.xml")
                Dim tmpSerializer As New XmlSerializer(AvList.GetType)
                tmpSerializer.Serialize(StreamWriter, AvList)
            End Using
        Catch ex As Exception
            SendStatusMessage(D("Error creating file ""$$$"": ", -1).Replace("$$$", Options.PathCourse & "Averages.xml") & ex.Message, True, True, False)
            ' On failure, the error is reported and its message is returned instead of "OK".
            Return ex.Message
        End Try

        Return "OK"
    End Function

End Class
