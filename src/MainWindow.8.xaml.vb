' Partial window code that sets up a course's questionnaire, loads the course's student list, the
' question archive, averages and saved tests from disk, and turns test points into marks.
' LoadCourse drives the course start-up: it ensures a student CSV exists, calls
' InitialiseQuestionnaire, then loads Averages.xml. InitialiseQuestionnaire and LoadTestData both
' replace the shared Test object, rebind dgvCatTest to its categories and end by disabling
' mnuSaveTestData, so a freshly set-up or loaded test counts as unsaved-free. Test folders are
' found by the "ESCVtest ?.??" pattern, whose last four characters form T_Label.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class MainWindow
	Inherits System.Windows.Window

#Region " Questionnaire "

	''' <summary>
	''' Initialises the questionnaire: category tree and Test data.
	''' It takes care of the Test title, year and default marks.
	''' </summary>
	''' <param name="SetTermAndSubterm">If true, the Test label (year.subject) is set from the existing Tests.</param>
	Private Sub InitialiseQuestionnaire(SetTermAndSubterm As Boolean)

		' Offset in days for the default title date: tomorrow, or the day after if tomorrow is a
		' Sunday.
		Dim CurrentDaysCount As Integer = 1
		Test = New TestData() With {.Subject = Options.Subject}

		Me.dgvCatTest.ItemsSource = Test.CategoryList

		' Fresh TestData values are normalised here so that later code never sees a negative
		' question count.
		If Test.NumberOfQuestions < 0 Then Test.NumberOfQuestions = 0

		If String.IsNullOrEmpty(Test.Title) Then
			Test.Title = D("_Test", -1).Replace("_", "")
			If Not String.IsNullOrEmpty(Options.PathCourse) Then Test.Title &= " " & DirectoryName(Options.PathCourse)
			' Example: on a Saturday, tomorrow is Sunday, so the count becomes 2 and the title
			' carries Monday's date.
			If Now.AddDays(CurrentDaysCount).DayOfWeek = DayOfWeek.Sunday Then
				CurrentDaysCount += 1
			End If
			Test.Title &= " [" & Format(Now.AddDays(CurrentDaysCount), "yyyy-MM-dd") & "]"
		End If

		SetMainWindowTitle()

		Test.Students = LoadStudents(Options.PathCourse & DirectoryName(Options.PathCourse) & ".csv")

		' UseNames starts on only when CountActiveStudents reports students in the list just
		' loaded from the course CSV.
		Test.UseNames = (CountActiveStudents(False) > 0)
		mnuShowStudents.IsEnabled = Not String.IsNullOrEmpty(Options.PathCourse)

		' Without a course folder, questionnaires cannot be named after students, so at least one
		' anonymous questionnaire is requested.
		If String.IsNullOrEmpty(Options.PathCourse) Then
			Test.UseNames = False
			If Test.NumberOfQuestionnairesToBeCreated < 1 Then Test.NumberOfQuestionnairesToBeCreated = 1
		ElseIf Test.UseNames Then
			' With a student file present, the names handler runs as if the option had just been
			' toggled.
			If File.Exists(Options.PathCourse & DirectoryName(Options.PathCourse) & ".csv") Then
				TestNames_CheckedChanged(Me, Nothing)
			Else
				Test.Students = New List(Of StudentData)
				Test.NumberOfQuestionnairesToBeCreated = 0
				If String.IsNullOrEmpty(Options.PathCourse) Then
					SendStatusMessage(D("Please, set the course.", -1), True, True, False)
				Else
					' A missing student file is replaced by a header-only CSV, and no
					' questionnaires are requested until the user fills it in.
					SaveText(Options.PathCourse & DirectoryName(Options.PathCourse) & ".csv", Nothing, CSVHeader, False)
					SendStatusMessage(D("Please, populate file ""$$$"" with student's data.", -1).Replace("$$$", Options.PathCourse & DirectoryName(Options.PathCourse) & ".csv"), True, True, False)
				End If

			End If
		End If

		Me.txtNumberOfQuestionnairesToBeCreated.Text = Format(Test.NumberOfQuestionnairesToBeCreated)

		If SetTermAndSubterm Then
			If String.IsNullOrEmpty(Options.PathCourse) Then
				T_Label = "1.01"
			Else
				' Only the alphabetically last test folder is inspected, so the new label
				' continues from it. Example: with "ESCVtest 1.03" and "ESCVtest 2.05", the label
				' becomes "2.06".
				Dim AllTestPaths As New List(Of String)(Directory.EnumerateDirectories(Options.PathCourse, "ESCVtest ?.??"))
				Dim MaxSubjectLabel As Integer = 0
				Dim MaxYearLabel As Integer = 1
				Dim Label As String
				AllTestPaths.Sort()
				If AllTestPaths.Count > 0 Then
					Label = DirectoryName(AllTestPaths(AllTestPaths.Count - 1))
					' The name must be exactly "ESCVtest " plus one year digit, a dot at position
					' 11 and two subject digits at positions 12–13; anything else leaves the label
					' at "1.01".
					If Label.StartsWith("ESCVtest ") AndAlso Len(Label) = 13 AndAlso Mid(Label, 11, 1) = "." Then
						If CInt(Val(Mid(Label, 10, 1))) > MaxYearLabel Then MaxYearLabel = System.Math.Min(CInt(Val(Mid(Label, 10, 1))), 9)
						If CInt(Val(Mid(Label, 12, 2))) > MaxSubjectLabel Then MaxSubjectLabel = System.Math.Min(CInt(Val(Mid(Label, 12, 2))), 99)
					End If
				End If
				' The subject number is capped at 99, so after "1.99" the label stays "1.99"
				' instead of rolling over.
				T_Label = Format(MaxYearLabel) & "." & Format(System.Math.Min(MaxSubjectLabel + 1, 99), "00")
			End If
		End If


		If String.IsNullOrEmpty(Test.Year) Then
			' BeginningOfYear holds the month in X and the day in Y; dates before it belong to the
			' school year that began last calendar year. Example: start (9,1) and a date in March
			' 2024 give "2023".
			If (Now.Month < Options.BeginningOfYear.X) Or (Now.Month = Options.BeginningOfYear.X And Now.Day < Options.BeginningOfYear.Y) Then
				Test.Year = Format(Now.Year - 1)
			Else
				Test.Year = Format(Now.Year)
			End If

			' A start other than 1 January means the year spans two calendar years. Example:
			' "2023" becomes "2023--24", while "1999" becomes "1999--2000" because the two-digit
			' form would read "00".
			If Options.BeginningOfYear <> New System.Drawing.Point(1, 1) Then
				If CInt(Test.Year) Mod 100 = 99 Then
					Test.Year &= "--" & Format(CInt(Test.Year) + 1)
				Else
					Test.Year &= "--" & Format((CInt(Test.Year) + 1) Mod 100, "00")
				End If
			End If

		End If

		' DefaultMarks is read by position: minimum, empty-test mark, pass mark, maximum.
		Test.MarkMin = Options.DefaultMarks(0)
		Test.MarkEmpty = Options.DefaultMarks(1)
		Test.MarkPass = Options.DefaultMarks(2)
		Test.MarkMax = Options.DefaultMarks(3)
		Test.MarksStep = Options.DefaultMarksStep

		' These refreshes read the new Test, so they must run after all fields above are set.
		NumberOfTestQuestionsChanged()
		SetQuestionnairesCreated(False)
		RefreshAssessedQuestionnaires()
		RefreshTestBindings()

		Me.mnuSaveTestData.IsEnabled = False

	End Sub

	''' <summary>
	''' Imports data from "Averages.xml".
	''' </summary>
	Private Function LoadAvData() As String

		Try

			' The file is fully deserialised before T_AvData is cleared, so a parse error leaves
			' the previous averages untouched.
			Using SR As New StreamReader(Options.PathCourse & "Averages.xml")
				Dim X As New Xml.Serialization.XmlSerializer(GetType(List(Of AveragesDataRow)))
				Dim tAvData As List(Of AveragesDataRow) = CType(X.Deserialize(SR), List(Of AveragesDataRow))

				T_AvData.Clear()
				For Each AvDataRow In tAvData
					' Rows are keyed by IDForSerialisation; a duplicate ID makes Add throw, which
					' is caught below, leaving only the rows added before it.
					T_AvData.Add(AvDataRow.IDForSerialisation, AvDataRow)
				Next
			End Using

		Catch Ex As Exception

			SendStatusMessage(D("Error importing data from file ""$$$"": ", -1).Replace("$$$", Options.PathCourse & "Averages.xml") & Ex.Message, True, True, False)
			' Callers receive "OK" on success or the exception text; the error is also shown as a
			' status message.
			Return Ex.Message

		End Try

		Return "OK"

	End Function

	''' <summary>
	''' Loads the assessment program data for a course.
	''' </summary>
	Private Sub LoadCourse(OpenMainMenu As Boolean)

		SetMainWindowTitle()
		Me.mnuCourse.Header = D("Course", -1) & " [" & ShortenString(Options.PathCourse, 66) & "]..."

		' An empty student CSV with only the header is created for a course that lacks one, before
		' the questionnaire reads it.
		If Not File.Exists(Options.PathCourse & DirectoryName(Options.PathCourse) & ".csv") Then
			If Not String.IsNullOrEmpty(Options.PathCourse) Then
				SaveText(Options.PathCourse & DirectoryName(Options.PathCourse) & ".csv", Nothing, CSVHeader, False)
			End If
		End If

		InitialiseQuestionnaire(True)

		If File.Exists(Options.PathCourse & "Averages.xml") Then LoadAvData()

		' The main panel is opened only on request and only if it is not already shown.
		If OpenMainMenu And Not mnuOpenMain.IsChecked Then Open_Click(mnuOpenMain, Nothing)

	End Sub

#End Region

#Region " Database "

	''' <summary>
	''' Loads the Archive.
	''' </summary>
	''' <param name="AskForConfirmation">If true, it asks for confirmation before overwriting the current Archive.</param>
	''' <param name="ClearOnly">If true, the Archive will be cleared, but not loaded from any file.</param>
	''' <returns>"OK" if successful, otherwise an error message.</returns>
	Private Function LoadDB(AskForConfirmation As Boolean, Optional ClearOnly As Boolean = False) As String

		' The prompt appears only while mnuSaveDB is enabled, i.e. while the archive has unsaved
		' changes; choosing No discards them.
		If AskForConfirmation And mnuSaveDB.IsEnabled Then
			Select Case MsgBox(D("Save changes to archive before loading a new one?", -1), vbYesNoCancel + vbQuestion + vbDefaultButton3, Title)
				Case vbCancel : Return D("Cancelled by user.", -1)
				Case vbYes : SaveDB_Click(Me, Nothing)
			End Select
		End If

		' The archive is replaced before loading, so after a read error or with ClearOnly it is
		' left empty.
		ESCVbase = New Dictionary(Of String, QuestionData)
		Dim Result As String = "OK"

		If Not ClearOnly Then

			Try
				Using SR As StreamReader = New StreamReader(Options.PathAssets & "ESCVbase." & Options.Language & ".xml")
					Dim X As New Xml.Serialization.XmlSerializer(GetType(List(Of QuestionData)))
					Dim tESCVbase As List(Of QuestionData) = CType(X.Deserialize(SR), List(Of QuestionData))
					' When registration data is missing or the decrypted password does not match
					' the user name, archives of more than 100 questions are refused. The window
					' is then closed with Tag set and the function returns Nothing instead of a
					' message.
					If String.IsNullOrEmpty(Options.UserName) OrElse String.IsNullOrEmpty(Options.UserAddress) OrElse (Decrypt(Options.UserPassword, Options.UserAddress) <> Options.UserName) Then
						If tESCVbase.Count > 100 Then
							MsgBox(D("Sorry, the archive of this demo version of RALMEVAN may contain a maximum of ### questions: please, consider making a donation or actively contributing in the development of RALMEVAN if you are interested in the unrestricted version.", -1).Replace("###", Format(100)) & vbNewLine &
								   D("Otherwise, if you already have them, enter your registration data and restart RALMEVAN.", -1), vbExclamation, "RALMEVAN by Welvetia Welnoria")
							Register_Click(Me, Nothing)
							Me.Tag = True
							Me.Close()
							Return Nothing
						End If
					End If

					For Each Q In tESCVbase
						' Questions are keyed by IDForSerialisation; a duplicate ID throws and is
						' reported like any read error, keeping the questions already added.
						ESCVbase.Add(Q.IDForSerialisation, Q)
					Next
				End Using

			Catch Ex As Exception
				SendStatusMessage(D("Load archive: ", -1) & Ex.Message, True, True, False)
				Result = D("Load archive: ", -1) & Ex.Message
			End Try

		End If

		DB_SelQs.Clear()

		' The category tree, selection and menus are rebuilt even after a failure, so the UI
		' always matches the current, possibly empty, archive.
		DB_CatTree = CreateCategoryTree(ESCVbase, D("ESCVbase [EN]", -1))
		Me.mnuShowQInSubtree.IsEnabled = (ESCVbase.Count > 0)
		Me.mnuSearchCatDB.IsEnabled = (ESCVbase.Count > 0)
		Me.mnuLevelsFilter.IsEnabled = (ESCVbase.Count > 0)
		Me.trvCatListDB.ItemsSource = DB_CatTree

		SelectAndOpenAndSubject()

		' A freshly loaded or cleared archive counts as saved.
		Me.mnuSaveDB.IsEnabled = False

		Return Result

	End Function

	''' <summary>
	''' Reads one student per CSV line; any exception discards the whole list and returns an empty
	''' one.
	''' </summary>
	Private Function LoadStudents(ByRef CsvPath As String) As List(Of StudentData)

		If Not File.Exists(CsvPath) Then Return New List(Of StudentData)

		Dim StudentList As List(Of StudentData) = New List(Of StudentData)
		Dim NegativeCompensation As Boolean = False

		Try
			Using SR As New StreamReader(CsvPath)
				Dim azSplit() As String
				Dim ThisLine As String
				Dim S As StudentData
				While Not SR.EndOfStream
					' Quotes are stripped before splitting on both ";" and ",", so a field
					' containing either separator is split apart.
					ThisLine = SR.ReadLine.Replace("""", "")
					' Lines starting with the English or Italian "Withdrawn [X]" column title are
					' skipped as headers.
					If Not (ThisLine.StartsWith("Withdrawn [X]") Or ThisLine.StartsWith("Ritirato [X]")) Then
						azSplit = ThisLine.Split({";", ","}, StringSplitOptions.None)
						' A row needs at least three fields: withdrawn flag ("x",
						' case-insensitive), family name and given name; shorter rows are ignored.
						If Not IsNothing(azSplit) AndAlso azSplit.Count > 2 Then
							S = New StudentData With {.Withdrawn = (Trim(azSplit(0)).ToLowerInvariant = "x"), .FamilyName = Trim(azSplit(1)), .GivenName = Trim(azSplit(2)), .Status = 0}
							NegativeCompensation = False

							' Names longer than 128 characters are cut to 127 plus an ellipsis.
							If Len(S.FamilyName) > 128 Then S.FamilyName = Strings.Left(S.FamilyName, 127) & "…"
							If Len(S.GivenName) > 128 Then S.GivenName = Strings.Left(S.GivenName, 127) & "…"

							If azSplit.Count > 3 Then
								' The fourth field is a percentage, with an optional trailing "%",
								' clamped to 0–100. Example: "-10%" gives Compensation 0, but
								' records that a negative value was given.
								If Trim(azSplit(3)).EndsWith("%") Then azSplit(3) = Strings.Left(Trim(azSplit(3)), Len(Trim(azSplit(3))) - 1)
								S.Compensation = System.Math.Max(0, System.Math.Min(CInt(Val(Trim(azSplit(3)))), 100))
								NegativeCompensation = CInt(Val(Trim(azSplit(3)))) < 0
							End If
							If azSplit.Count > 4 Then
								' An explicit fifth field decides the alternative font; otherwise
								' any non-zero compensation, including a negative one, turns it
								' on.
								S.UseAlternativeFont = (Trim(azSplit(4).ToLowerInvariant) = "x")
							Else
								S.UseAlternativeFont = (S.Compensation > 0) Or NegativeCompensation
							End If

							StudentList.Add(S)
						End If
					End If
				End While
			End Using
		Catch Ex As Exception
			StudentList = New List(Of StudentData)
			SendStatusMessage(D("Load students: ", -1) & Ex.Message, True, True, False)
		End Try

		Return StudentList

	End Function

	''' <summary>
	''' Load test data from file.
	''' </summary>
	''' <param name="FileName">Test data file name.</param>
	''' <returns>"OK" if successful, otherwise an error message.</returns>
	Private Function LoadTestData(FileName As String) As String

		Dim Result As String = "OK"

		' Unsaved test data prompts first; Cancel aborts and Yes saves before the load continues.
		If Me.mnuSaveTestData.IsEnabled Then
			Select Case MsgBox(D("Save changes to current test data before loading a new one?", -1), vbYesNoCancel + vbQuestion + vbDefaultButton3, Title)
				Case vbCancel : Return D("Cancelled by user.", -1)
				Case vbYes : SaveTestData(False)
			End Select
		End If

		' Paths that do not end with "\TestData.xml", are shorter than 20 characters or do not
		' exist give a fresh questionnaire and still return "OK".
		If Not FileName.EndsWith("\TestData.xml") Or Len(FileName) < 20 Or Not File.Exists(FileName) Then
			InitialiseQuestionnaire(False)
			Return Result
		End If

		' LoadAndConvertTestData reports through Result: a Nothing test is a hard failure and
		' re-initialises, while a test with a non-"OK" result is kept and the message is shown as
		' a warning.
		Test = LoadAndConvertTestData(FileName, Result)
		If IsNothing(Test) Then
			SendStatusMessage(Result, True, True, False)
			InitialiseQuestionnaire(False)
		ElseIf Result <> "OK" Then
			SendStatusMessage(Result, False, True, False)
		End If

		T_Label = Mid(FileName, Len(FileName) - T_MaxArchivedStatusMessages, 4)

		Me.dgvCatTest.ItemsSource = Test.CategoryList

		' The global subject follows the loaded test so later new questionnaires reuse it.
		Options.Subject = Test.Subject

		SetQuestionnairesCreated(Test.QuestionnairesCreated)
		RefreshAssessedQuestionnaires()
		RefreshTestBindings()
		SetAvDataCurrentTestTitle()

		' Report and wrapper menus are enabled when either the PDF or the LaTeX source exists in
		' the test's folder.
		Me.mnuShowReport.IsEnabled = File.Exists(Options.PathCourse & "ESCVtest " & T_Label & "\Report.pdf") Or File.Exists(Options.PathCourse & "ESCVtest " & T_Label & "\Report" & Options.LaTeXExtension)
		Me.mnuShowWrapper.IsEnabled = File.Exists(Options.PathCourse & "ESCVtest " & T_Label & "\Wrapper.pdf") Or File.Exists(Options.PathCourse & "ESCVtest " & T_Label & "\Wrapper" & Options.LaTeXExtension)

		Me.mnuSaveTestData.IsEnabled = False

		Return Result

	End Function

#End Region

#Region " Test "

	''' <summary>
	''' One-shot timer: it is stopped before the span handler runs, and its Tag then decides the
	''' final state of the save menu, whatever the handler set.
	''' </summary>
	Private Sub MarksDistributionColumnsSpanTimerTick(sender As Object, e As EventArgs)

		T_MDCSTimer.Stop()
		MarksDistributionColumnsSpan_SelectionChanged(Me, Nothing)
		Me.mnuSaveTestData.IsEnabled = CBool(T_MDCSTimer.Tag)

	End Sub

	''' <summary>
	''' Converts points to mark.
	''' </summary>
	''' <param name="Pts">Integer points.</param>
	''' <param name="T">Test data object.</param>
	''' <param name="TC">Questionnaire contents object.</param>
	''' <returns>Mark value.</returns>
	Private Function MarkFromPoints(Pts As Integer, ByRef T As TestData, ByRef TC As QuestionnaireContents) As Double

		' Piecewise linear interpolation through (0, MarkMin), (PointsEmpty, MarkEmpty),
		' (PointsPass, MarkPass) and (PointsMax, MarkMax). Example: Empty 10, Pass 20, Max 40
		' points with marks 1, 2, 6, 10 give 15 points → 4 and 30 points → 8.
		Select Case Pts
			Case Is < TC.PointsEmpty
				MarkFromPoints = ((T.MarkEmpty * Pts + T.MarkMin * (TC.PointsEmpty - Pts)) / TC.PointsEmpty)
			Case TC.PointsEmpty To TC.PointsPass - 1
				MarkFromPoints = ((T.MarkPass * (Pts - TC.PointsEmpty) + T.MarkEmpty * (TC.PointsPass - Pts)) / (TC.PointsPass - TC.PointsEmpty))
			Case Is >= TC.PointsPass
				MarkFromPoints = ((T.MarkMax * (Pts - TC.PointsPass) + T.MarkPass * (TC.PointsMax - Pts)) / (TC.PointsMax - TC.PointsPass))
		End Select

		' Int floors the raw mark to a multiple of MarksStep, then it is clamped to the
		' MarkMin–MarkMax range. Example: 7.9 with step 0.25 becomes 7.75.
		Return System.Math.Max(T.MarkMin, System.Math.Min((Int(MarkFromPoints / T.MarksStep) * T.MarksStep), T.MarkMax))

	End Function

	''' <summary>
	''' Returns a String describing the merging mode used for multiple marks attributed by different teachers to the same evaluation item.
	''' </summary>
	''' <param name="MM">Merging mode.</param>
	''' <returns>A String describing the merging mode.</returns>
	Private Function MultipleMarksMergingMode(MM As Integer) As String

		' -1 and 1 select the minimum and maximum; every other value, including 0, means the
		' average.
		Select Case MM
			Case -1 : Return D("min", -1)
			Case 1 : Return D("Max", -1).ToLowerInvariant
			Case Else : Return D("Average", -1).ToLowerInvariant
		End Select

	End Function

	''' <summary>
	''' Changes the number of questions in the test.
	''' </summary>
	Private Sub NumberOfTestQuestionsChanged()

		' With no questions these sentinels stay crossed (MinAns > MaxAns), which leaves the
		' answer list empty and skips the warning.
		Dim MinAns As Integer = Integer.MaxValue, MaxAns As Integer = Integer.MinValue

		' The current choice is saved before the list is rebuilt so it can be restored if still
		' offered.
		Dim ChosenItem As String = CStr(Me.cboTestAnswers.SelectedItem)

		For Each Q In Test.Questions
			If Q.Answers.Count < MinAns Then MinAns = Q.Answers.Count
			If Q.Answers.Count > MaxAns Then MaxAns = Q.Answers.Count
		Next

		If MinAns < 2 Then SendStatusMessage(D("Warning: each question must contain one right answer and at least one wrong answer.", -1), True, True, False)

		If Test.Questions.Count = 0 Then
			Me.lblTestTotalQs.Content = D("Questions", -1) & ":"
		Else
			Me.lblTestTotalQs.Content = D("Questions", -1) & " [" & Format(Test.Questions.Count) & "]:"
		End If

		Me.cboTestAnswers.Items.Clear()

		' Items list fixed counts from the smallest answer count down to 2, then the all-answers
		' and "up to" options. Example: counts 3 to 5 give "3", "2", "All available answers", "Up
		' to 4"; Tag keeps 5.
		If MinAns <= MaxAns Then
			For i = MinAns To 2 Step -1
				Me.cboTestAnswers.Items.Add(Format(i))
			Next
			If MinAns < MaxAns Then Me.cboTestAnswers.Items.Add(D("All available answers", -1))
			For i = MinAns + 1 To MaxAns - 1
				Me.cboTestAnswers.Items.Add(D("Up to ###", -1).Replace("###", Format(i)))
			Next
			Me.cboTestAnswers.Tag = MaxAns
		Else
			Me.cboTestAnswers.Tag = Nothing
		End If

		If String.IsNullOrEmpty(ChosenItem) Then
			Me.cboTestAnswers.SelectedIndex = 0
		ElseIf Me.cboTestAnswers.Items.Contains(ChosenItem) Then
			Me.cboTestAnswers.SelectedItem = ChosenItem
		Else
			Me.cboTestAnswers.SelectedIndex = 0
		End If

		' The category grid's end-of-edit handler is reused to recompute the dependent totals.
		CatTest_CellEditEnding(Me, Nothing)

	End Sub

#End Region

#Region " CatDB "

	Private Function OptionsLevelsFilter_ToString(Optional Complete As Boolean = False) As String

		Dim i, n As Integer
		Dim s As String = ""

		' Only the first five levels are listed unless Complete is set. Example: {1,2,3,4,5,6}
		' gives "1, 2, 3, 4, 5..."; an empty filter gives "*".
		If Complete Then n = Options.LevelsFilter.Count - 1 Else n = System.Math.Min(Options.LevelsFilter.Count - 1, 4)

		For i = 0 To n
			s &= Format(Options.LevelsFilter(i)) & ", "
		Next

		If s.EndsWith(", ") Then s = Strings.Left(s, Len(s) - 2)
		If Not Complete And Options.LevelsFilter.Count > 5 Then s &= "..."
		If String.IsNullOrEmpty(s) Then s = "*"

		Return s

	End Function

	''' <summary>
	''' Moves CTitem down to its child headed Cat, creating that child if absent; repeated calls
	''' with successive category names build or walk one path of the tree.
	''' </summary>
	Private Sub PopulateCategoryTree(ByRef CTitem As TreeViewItem, Cat As String)

		For i As Integer = 0 To CTitem.Items.Count - 1
			If CStr(CType(CTitem.Items(i), TreeViewItem).Header) = Cat Then
				CTitem = CType(CTitem.Items(i), TreeViewItem)
				Exit Sub
			End If
		Next
		CTitem.Items.Add(New TreeViewItem With {.Header = Cat})
		CTitem = CType(CTitem.Items(CTitem.Items.Count - 1), TreeViewItem)

	End Sub

#End Region

	''' <summary>
	''' List of currently open assessment: refreshes the Open Assessment sub-menu and the list shown in the main menu.
	''' </summary>
	Private Sub PopulateTestList()

		Dim i As Integer
		Dim IsAssessed As Boolean
		Dim Average As Boolean = False

		Me.mnuOpenAssessment.Items.Clear()
		Me.lstOpenAssessment.Items.Clear()

		' Only test folders whose TestData.xml says questionnaires were created are listed.
		If Directory.Exists(Options.PathCourse) AndAlso Directory.EnumerateDirectories(Options.PathCourse, "ESCVtest ?.??").Count > 0 Then

			Dim tmpString As String, TestLabel As String
			Dim OpenMenuItem As MenuItem

			For Each TestFolder As String In Directory.EnumerateDirectories(Options.PathCourse, "ESCVtest ?.??")

				If Not TestFolder.EndsWith("\") Then TestFolder &= "\"
				If File.Exists(TestFolder & "TestData.xml") Then
					' The XML is scanned as text with ExtractField, without deserialising it into
					' a TestData.
					Dim SR As StreamReader = File.OpenText(TestFolder & "TestData.xml")
					tmpString = SR.ReadToEnd
					SR.Close()
					If ExtractField("QuestionnairesCreated", tmpString) = "true" Then
						' The averages menu becomes available if at least one assessed test used
						' student names.
						IsAssessed = (ExtractField("QuestionnairesAssessed", tmpString) = "true") : If IsAssessed Then Average = Average Or (ExtractField("UseNames", tmpString) = "true")
						' TestFolder ends with "\", so the four characters before it are the
						' label. Example: "...\ESCVtest 2.05\" gives "2.05".
						TestLabel = Trim(Mid(TestFolder, Len(TestFolder) - 4, 4) & " " & ExtractField("Title", tmpString))
						OpenMenuItem = New MenuItem With {.Header = ShortenString(TestLabel, 66), .IsChecked = Not IsAssessed, .IsEnabled = True}
						' Inserting at index 0 lists the folders in reverse enumeration order; a
						' checked menu entry marks a test not yet assessed.
						mnuOpenAssessment.Items.Insert(0, OpenMenuItem)
						' List colours: with an Android JSON file, assessed tests get a light
						' yellow background and open ones light orange; without it, open tests are
						' light red and assessed ones keep the default style.
						If File.Exists(TestFolder & "TestData.Android.json") Then
							If IsAssessed Then
								lstOpenAssessment.Items.Insert(0, New ListBoxItem With {.Background = New SolidColorBrush(Color.FromArgb(255, 255, 255, 160)), .Content = ShortenString(TestLabel, 66), .Foreground = Brushes.Black})
							Else
								lstOpenAssessment.Items.Insert(0, New ListBoxItem With {.Background = New SolidColorBrush(Color.FromArgb(255, 255, 208, 160)), .Content = ShortenString(TestLabel, 66), .Foreground = Brushes.Black})
							End If
						Else
							If IsAssessed Then
								lstOpenAssessment.Items.Insert(0, New ListBoxItem With {.Content = ShortenString(TestLabel, 66)})
							Else
								lstOpenAssessment.Items.Insert(0, New ListBoxItem With {.Background = New SolidColorBrush(Color.FromArgb(255, 255, 160, 160)), .Content = ShortenString(TestLabel, 66), .Foreground = Brushes.Black})
							End If
						End If
					End If
				End If

			Next

		End If

		Me.mnuOpenAverages.Tag = Average
		' While the averages view is open, its menu is left enabled whatever was found.
		If Not Me.mnuOpenAverages.IsChecked Then Me.mnuOpenAverages.IsEnabled = Average

		For i = 0 To System.Math.Min(Me.mnuOpenAssessment.Items.Count - 1, 9)
			' The first ten entries get shortcut labels Ctrl+1 to Ctrl+9 and then Ctrl+0, since (i
			' + 1) Mod 10 wraps 10 to 0.
			CType(Me.mnuOpenAssessment.Items(i), MenuItem).InputGestureText = D("Ctrl+", -1) & ChrW(48 + ((i + 1) Mod 10))
		Next

	End Sub

End Class
