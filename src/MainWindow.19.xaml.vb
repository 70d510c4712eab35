' Handles the main window's menu, popup and button clicks for renaming archive categories, saving
' the archive and test data, collecting per-student records, opening or moving search windows, and
' setting several options. The option handlers share one pattern: take a screen position from a
' control plus the window offset, ask for a value, check or clamp it, store it in Options, and
' refresh the menu header. Owned tool windows are found by Name in OwnedWindows, so repeated
' clicks reuse one instance. The IsEnabled state of the save and search-next menu items acts as a
' flag for unsaved changes or for a search that can continue.
Imports System.Drawing.Printing
Imports System.Linq.Expressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Xps.Serialization
Imports System.Xml

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Renames the selected tree node and the matching category level in every archive question
    ''' whose category path starts with DB_LastSelectedCatList. The result is only consistent if
    ''' that list holds the path of the selected node.
    ''' </summary>
    Private Sub RenameCatDB_Click(sender As Object, e As RoutedEventArgs) Handles mnuRenameCatDB.Click, popRenameCatDB.Click
        Dim NewName As String, OldName As String, Depth As Integer, Coord As Point
        ' TranslatePoint with Nothing gives a point relative to the window's root. In Normal
        ' state, Left and Top are added to turn it into screen coordinates. When the window is
        ' maximized, its origin is used as the screen origin.
        Coord = lstAnswersDB.TranslatePoint(New Point(0, 0), Nothing)
        If Not IsNothing(trvCatListDB.SelectedItem) Then
            OldName = DirectCast(trvCatListDB.SelectedItem, TreeViewItem).Header.ToString
            If WindowState = WindowState.Normal Then
                Coord.X += Left
                Coord.Y += Top
            End If
            ' Any "/" typed in the name is stored as "|", so the saved name never contains "/".
            ' The prompt is placed at the position worked out above.
            NewName = InputBox(D("New name (maximum ### characters):", -1).Replace("###", Format$(MaxCategoryLength, "")),
                            D("Rename selected category", -1) & " - RALMEVAN by Welvetia Welnoria", OldName,
                            Coord.X, Coord.Y).Replace("/", "|")
            ' InputBox returns an empty string on Cancel, so Cancel and an unchanged name both
            ' leave without enabling save.
            If String.IsNullOrEmpty(NewName) Or NewName = OldName Then Exit Sub
            ' The length is checked after the "/" replacement. For example, if the maximum were
            ' 40, a 45-character name reports 45 against 40, and neither the tree nor the data
            ' changes.
            If Len(NewName) > MaxCategoryLength Then
                SendStatusMessage(D("Category name too long: ### characters (maximum is #M#).", -1).Replace("###", Format$(Len(NewName), "")).Replace("#M#", Format$(MaxCategoryLength, "")), True, True, False)
                Exit Sub
            End If
            DirectCast(trvCatListDB.SelectedItem, TreeViewItem).Header = NewName
            For Each Q In ESCVbase
                ' A question with fewer category levels than the selection cannot lie under it.
                ' Depth = -1 makes sure the full-match test below fails.
                If Q.Value.Category.Count >= DB_LastSelectedCatList.Count Then
                    For Depth = 0 To DB_LastSelectedCatList.Count - 1
                        ' Exit For leaves Depth at the first level that differs, which is always
                        ' less than Count.
                        If Q.Value.Category(Depth) <> DB_LastSelectedCatList(Depth) Then Exit For
                    Next
                Else : Depth = -1
                End If
                ' When the inner loop finishes without Exit For, VB leaves Depth equal to Count, so
                ' this marks a full prefix match. Only the category level that was selected is
                ' renamed. For example, with selection ["Math","Algebra"], the question
                ' ["Math","Algebra","Linear"] becomes ["Math", NewName, "Linear"].
                If Depth = DB_LastSelectedCatList.Count Then Q.Value.Category(DB_LastSelectedCatList.Count - 1) = NewName
            Next
            ' Enabling the save item marks the archive as modified. SaveDB_Click saves only while
            ' it is enabled.
            mnuSaveDB.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Saves only while mnuSaveDB is enabled, so the button does nothing when there are no changes.
    ''' The file name joins PathAssets, "ESCVbase.", the language code and ".xml"; language "en"
    ''' gives ESCVbase.en.xml. The item stays enabled unless SaveDB returns exactly "OK", so a
    ''' failed save can be tried again.
    ''' </summary>
    Private Sub SaveDB_Click(sender As Object, e As RoutedEventArgs) Handles mnuSaveDB.Click, cmdSaveDB.Click
        If mnuSaveDB.IsEnabled Then
            mnuSaveDB.IsEnabled = (SaveDB(ESCVbase, Options.PathAssets & "ESCVbase." & Options.Language & ".xml") <> "OK")
        End If
    End Sub

    ''' <summary>
    ''' Builds a student list from the selected averages rows, asks for record options in
    ''' winRecords, then handles each student in turn: create the records, compile them, move the
    ''' output into a per-student folder, and copy that student's answer-sheet PDFs from every test
    ''' folder.
    ''' </summary>
    Private Sub SaveRecords_Click(sender As Object, e As RoutedEventArgs) Handles mnuSaveRecords.Click, cmdSaveRecords.Click
        Dim ZR As String, Zcomp As Integer, ZTestFolder As String,
            ZFolder As String, ZRecordsChoices As Tuple(Of String, String, String),
            ZS As Integer = 0
        Dim ListOfStudents As New List(Of StudentData)
        ' The course student list is the CSV named by DirectoryName of the course path, inside
        ' that path. It supplies the compensation values.
        Dim StListO As List(Of StudentData) = LoadStudents(Options.PathCourse & DirectoryName(Options.PathCourse) & ".csv")

        For Each StRow As KeyValuePair(Of Integer, AveragesTableRow) In dgvAverages.SelectedItems
            ' Rows with an empty family name are skipped and never become students.
            If Not String.IsNullOrEmpty(StRow.Value.FamilyName) Then
                Zcomp = 0
                For Each Stu In StListO
                    ' Compensation is clamped to 0..100, so 120 becomes 100 and -5 becomes 0. A
                    ' student with no match keeps 0; when several rows share a name, the last one
                    ' wins.
                    If Stu.FamilyName = StRow.Value.FamilyName AndAlso Stu.GivenName = StRow.Value.GivenName Then Zcomp = Math.Max(0, Math.Min(Stu.Compensation, 100))
                Next
                ListOfStudents.Add(New StudentData(Zcomp, StRow.Value.FamilyName, StRow.Value.GivenName, 0, False, False))
            End If
        Next
        If ListOfStudents.Count = 0 Then
            SendStatusMessage(D("No students selected.", -1), False, True, False)
            Exit Sub
        End If

        Dim WR As New winRecords With {.Owner = Me}
        ' ShowDialog returns a nullable Boolean, and If treats both False and Nothing as a cancel,
        ' so nothing is collected.
        If WR.ShowDialog Then
            ' Item1 and Item2 go to CreateRecords. Item3 is the destination root and is used as a
            ' plain prefix, so it has to end with a path separator.
            ZRecordsChoices = WR.ResultTuple
            For Each Stu In ListOfStudents
                ZS += 1
                SendStatusMessage(D("Collecting records (###/#T#: $$$)...", -1).Replace("$$$", Stu.FamilyName & ", " & Stu.GivenName).Replace("###", Format$(ZS, "")).Replace("#T#", Format$(ListOfStudents.Count, "")), False, False, False)
                ZR = CreateRecords(Stu, ZRecordsChoices.Item1, ZRecordsChoices.Item2)
                ' ZFolder is reset for each student, so the cleanup after a failure only touches
                ' the folder built for this student.
                ZFolder = ""
                If ZR = "OK" Then
                    EnablerDisabler(False)
                    ZR = Compile("ESCVrecords", 15)
                    EnablerDisabler(True)
                    If ZR = "OK" Then
                        ' From here on, ZR only gathers messages from moving files, and an empty
                        ' ZR means success.
                        ZR = ""
                        ' The folder name is the localized "Records of Family, Given" with
                        ' forbidden characters replaced by "-", followed by a backslash so file
                        ' names can be appended.
                        ZFolder = ZRecordsChoices.Item3 & ReplaceForbiddenChars(D("Records of $$$", -1).Replace("$$$", Stu.FamilyName & ", " & Stu.GivenName), "-"c) & "\"
                        If Not IO.Directory.Exists(ZFolder) Then IO.Directory.CreateDirectory(ZFolder)
                        ' File.Move throws if the target already exists, so the folder is passed
                        ' to FileCleaner before the new output is moved in.
                        FileCleaner(ZFolder, "*.*", False)
                        Try
                            System.IO.File.Move(IO.Path.GetTempPath() & "ESCVrecords.pdf", ZFolder & D("Assessments.pdf", -1))
                        Catch ex As Exception
                            ' A failed move is recorded rather than stopping the run. The second
                            ' Catch adds its message on a new line, so both failures are reported.
                            ZR = ex.Message
                        End Try
                        Try
                            If Options.LaTeXSaveSource Then
                                ' The source file gets the same base name as the PDF, with ".pdf"
                                ' replaced by LaTeXExtension. For example, ".tex" turns
                                ' Assessments.pdf into Assessments.tex.
                                System.IO.File.Move(IO.Path.GetTempPath() & "ESCVrecords" & Options.LaTeXExtension, ZFolder & D("Assessments.pdf", -1).Replace(".pdf", Options.LaTeXExtension))
                            End If
                        Catch ex As Exception
                            If Not String.IsNullOrEmpty(ZR) Then ZR &= vbCrLf
                            ZR &= ex.Message
                        End Try
                        ' The temporary ESCVrecords.* files are passed to FileCleaner after each
                        ' student, before the next compile.
                        FileCleaner(IO.Path.GetTempPath(), "ESCVrecords.*", False)
                        ' The pattern matches test folders named like "ESCVtest 1.05".
                        For Each ZTestFolder In IO.Directory.EnumerateDirectories(Options.PathCourse, "ESCVtest ?.??")
                            ' Enumerated paths have no trailing separator, and the concatenations
                            ' below need one.
                            If Not ZTestFolder.EndsWith("\") Then ZTestFolder &= "\"
                            If IO.File.Exists(ZTestFolder & "TestData.xml") Then
                                Dim LoadedTestData As TestData = LoadAndConvertTestData(ZTestFolder & "TestData.xml", "OK")
                                For Each Q In LoadedTestData.Contents
                                    ' A sheet is attached only if the test uses names, the sheet's
                                    ' resolved names equal the student's, and either every
                                    ' question has an answer or the sheet was marked by hand. For
                                    ' example, a 20-question test whose GivenAnswers is 18
                                    ' characters long and not ManualMark is skipped.
                                    If LoadedTestData.UseNames AndAlso
                                        ActualFamilyName(Q.ID, LoadedTestData, "") = Stu.FamilyName AndAlso
                                        ActualGivenName(Q.ID, LoadedTestData, "") = Stu.GivenName AndAlso
                                        (Len(Q.GivenAnswers) = LoadedTestData.NumberOfQuestions Or Q.ManualMark) Then
                                        ' Scanned sheets are named with a three-digit ID, so ID 7
                                        ' is ID007.pdf.
                                        If IO.File.Exists(ZTestFolder & "ID" & Format$(Q.ID, "000") & ".pdf") Then
                                            Dim tr As String = ""
                                            ' When UseAsID is positive, a suffix such as "-ID007"
                                            ' (the label without its colon) is added to the
                                            ' attachment name.
                                            If Q.UseAsID > 0 Then tr = "-" & D("ID:", -1).Replace(":", "") & Format$(Q.ID, "000")
                                            Try
                                                ' Mid$ takes the four characters before the trailing
                                                ' backslash, so "...\ESCVtest 1.05\" yields "1.05"
                                                ' in place of "#.##". A failed copy is only reported
                                                ' and does not fail the student.
                                                System.IO.File.Copy(ZTestFolder & "ID" & Format$(Q.ID, "000") & ".pdf", ZFolder & D("Attachment #.##.pdf", -1).Replace("#.##", Mid$(ZTestFolder, Len(ZTestFolder) - 4, 4) & tr))
                                            Catch ex As Exception
                                                SendStatusMessage(ex.Message, True, True, False)
                                            End Try
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                End If
                ' ZR here holds either a failed CreateRecords or Compile result or the move
                ' errors. In each of these cases the student's folder is passed to FileCleaner
                ' with True.
                If Not (String.IsNullOrEmpty(ZR) Or ZR = "OK") Then
                    SendStatusMessage(D("$F$, $G$: it is not possible to collect the records. ", -1).Replace("$F$", Stu.FamilyName).Replace("$G$", Stu.GivenName) & ZR, True, True, False)
                    If Not String.IsNullOrEmpty(ZFolder) Then FileCleaner(ZFolder, "*.*", True)
                End If
                ' This check runs for every student, so a failed student also gets a "not found"
                ' message.
                If IO.File.Exists(ZFolder & D("Assessments.pdf", -1)) Then
                    Process.Start(ZFolder & D("Assessments.pdf", -1))
                Else : SendStatusMessage(D("File ""$$$"" not found.", -1).Replace("$$$", ZFolder & D("Assessments.pdf", -1)), True, True, False)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Four controls share this handler. Saving happens only while mnuSaveTestData is enabled,
    ''' which marks unsaved test data.
    ''' </summary>
    Private Sub SaveTestData_Click(sender As Object, e As RoutedEventArgs) Handles mnuSaveTestData.Click, mnuSaveTestDataAss.Click, cmdSaveTestData.Click, cmdSaveTestDataAss.Click
        If mnuSaveTestData.IsEnabled Then SaveTestData(False)
    End Sub

    Private Sub Search_Click(sender As Object, e As RoutedEventArgs) Handles mnuSearchCatDB.Click, mnuSearchQDB.Click, mnuSearchQTest.Click, popSearchCatDB.Click, popSearchQDB.Click, popSearchQTest.Click, popSearchQTestQs.Click
        ' The event handler handles Open Next commands and Search commands: the different action is in the "Name" property of the child window.
        Dim ZIdx As Integer = -1, ZPos As Point = Me.PointToScreen(New Point(0, 0)), ZName As String = "winSearchCat"
        ' True only for the archive question search; the category and test searches set it to
        ' False.
        SearchQInDB = sender.Equals(mnuSearchQDB) Or sender.Equals(popSearchQDB)
        If sender.Equals(mnuSearchQDB) Or sender.Equals(popSearchQDB) Then ZName = "winSearchQDB"
        If sender.Equals(mnuSearchQTest) Or sender.Equals(popSearchQTest) Or sender.Equals(popSearchQTestQs) Then ZName = "winSearchQTest"
        ' An existing window with the wanted Name is reused, so at most one window per kind is
        ' created here.
        For n = 0 To OwnedWindows.Count - 1
            If OwnedWindows(n).Name = ZName Then ZIdx = n
        Next
        ' A new window is placed 2 px left of and 24 px above cmdGoToQuestionInDB. It is clamped
        ' with fixed sizes (444 by 166, or 137 high for categories) because ActualWidth and
        ' ActualHeight stay 0 until a window has been shown.
        If ZIdx < 0 Then
            If sender.Equals(mnuSearchQDB) Or sender.Equals(popSearchQDB) Then
                Dim swin As New winSearchQ With {.Name = "winSearchQDB", .Owner = Me,
                    .Left = CInt(ZPos.X + cmdGoToQuestionInDB.TranslatePoint(New Point(-2.0, 0), Nothing).X),
                    .Top = CInt(ZPos.Y + cmdGoToQuestionInDB.TranslatePoint(New Point(0, -24.0), Nothing).Y)}
                With swin
                    If .Left > SystemParameters.PrimaryScreenWidth - 444 Then .Left = SystemParameters.PrimaryScreenWidth - 444
                    If .Left < 0 Then .Left = 0
                    If .Top > SystemParameters.PrimaryScreenHeight - 166 Then .Top = SystemParameters.PrimaryScreenHeight - 166
                    If .Top < 0 Then .Top = 0
                End With
                swin.Show()
            Else
                If sender.Equals(mnuSearchQTest) Or sender.Equals(popSearchQTest) Or sender.Equals(popSearchQTestQs) Then
                    ' The test search window is shifted by the button width minus 443, which lines
                    ' its right side up with the button. A 100 px button moves it 343 px left.
                    Dim swin As New winSearchQ With {.Name = "winSearchQTest", .Owner = Me,
                        .Left = CInt(ZPos.X + cmdGoToQuestionInDB.TranslatePoint(New Point(-2.0, 0), Nothing).X + cmdGoToQuestionInDB.ActualWidth - 443),
                        .Top = CInt(ZPos.Y + cmdGoToQuestionInDB.TranslatePoint(New Point(0, -24.0), Nothing).Y)}
                    With swin
                        If .Left > SystemParameters.PrimaryScreenWidth - 444 Then .Left = SystemParameters.PrimaryScreenWidth - 444
                        If .Left < 0 Then .Left = 0
                        If .Top > SystemParameters.PrimaryScreenHeight - 166 Then .Top = SystemParameters.PrimaryScreenHeight - 166
                        If .Top < 0 Then .Top = 0
                    End With
                    swin.Show()
                Else
                    Dim swin As New winSearchCat With {.Owner = Me,
                        .Left = CInt(ZPos.X + cmdGoToQuestionInDB.TranslatePoint(New Point(-2.0, 0), Nothing).X),
                        .Top = CInt(ZPos.Y + cmdGoToQuestionInDB.TranslatePoint(New Point(0, -24.0), Nothing).Y)}
                    With swin
                        If .Left > SystemParameters.PrimaryScreenWidth - 444 Then .Left = SystemParameters.PrimaryScreenWidth - 444
                        If .Left < 0 Then .Left = 0
                        If .Top > SystemParameters.PrimaryScreenHeight - 137 Then .Top = SystemParameters.PrimaryScreenHeight - 137
                        If .Top < 0 Then .Top = 0
                    End With
                    swin.Show()
                End If
            End If
            Exit Sub
        End If
        ' A reused window gets the same placement but is clamped with its real ActualWidth and
        ' ActualHeight, which are known once it has been laid out.
        OwnedWindows(ZIdx).Left = CInt(ZPos.X + cmdGoToQuestionInDB.TranslatePoint(New Point(-2.0, 0), Nothing).X)
        If sender.Equals(mnuSearchQTest) Or sender.Equals(popSearchQTest) Or sender.Equals(popSearchQTestQs) Then
            With OwnedWindows(ZIdx)
                .Left += cmdGoToQuestionInDB.ActualWidth - 443
            End With
        End If
        OwnedWindows(ZIdx).Top = CInt(ZPos.Y + cmdGoToQuestionInDB.TranslatePoint(New Point(0, -24.0), Nothing).Y)
        If OwnedWindows(ZIdx).Left > SystemParameters.PrimaryScreenWidth - OwnedWindows(ZIdx).ActualWidth Then
            OwnedWindows(ZIdx).Left = SystemParameters.PrimaryScreenWidth - OwnedWindows(ZIdx).ActualWidth
        End If
        If OwnedWindows(ZIdx).Left < 0 Then OwnedWindows(ZIdx).Left = 0
        If OwnedWindows(ZIdx).Top > SystemParameters.PrimaryScreenHeight - OwnedWindows(ZIdx).ActualHeight Then
            OwnedWindows(ZIdx).Top = SystemParameters.PrimaryScreenHeight - OwnedWindows(ZIdx).ActualHeight
        End If
        If OwnedWindows(ZIdx).Top < 0 Then OwnedWindows(ZIdx).Top = 0
        OwnedWindows(ZIdx).Show()
    End Sub

    Private Sub SearchNextCatDB_Click(sender As Object, e As RoutedEventArgs) Handles mnuSearchNextCatDB.Click, popSearchNextCatDB.Click
        ' Unlike the two question searches, this calls SearchCat directly and has no fallback to
        ' opening the window.
        SearchCat()
    End Sub

    Private Sub SearchNextQDB_Click(sender As Object, e As RoutedEventArgs) Handles mnuSearchNextQDB.Click, popSearchNextQDB.Click
        ' An enabled menu item means a previous archive search exists to continue. Otherwise the
        ' search window opens.
        If mnuSearchNextQDB.IsEnabled Then SearchQDB(False) Else Search_Click(mnuSearchQDB, Nothing)
    End Sub

    Private Sub SearchNextQTest_Click(sender As Object, e As RoutedEventArgs) Handles mnuSearchNextQTest.Click, popSearchNextQTest.Click, popSearchNextQTestQs.Click
        If mnuSearchNextQTest.IsEnabled Then
            ' A search that can continue is resumed. Otherwise mnuSearchQTest is passed as the
            ' sender so that Search_Click opens the test search window.
            SearchQTest(False)
        Else
            Search_Click(mnuSearchQTest, Nothing)
        End If
    End Sub

    Private Sub SearchQuestionInQuestionnaires_Click(sender As Object, e As RoutedEventArgs) Handles mnuSearchQuestionInQuestionnaires.Click, cmdSearchQuestionInQuestionnaires.Click
        Dim ZIdx As Integer = -1
        ' The point is clamped to a 320 by 180 area before the lookup, so a new window and a
        ' reused one get the same position.
        Dim ZPos As Point = Me.PointToScreen(lblAssessedQuestionnaires.TranslatePoint(New Point(0, -1), Nothing))
        If ZPos.X > SystemParameters.PrimaryScreenWidth - 320 Then ZPos.X = SystemParameters.PrimaryScreenWidth - 320
        If ZPos.X < 0 Then ZPos.X = 0
        If ZPos.Y > SystemParameters.PrimaryScreenHeight - 180 Then ZPos.Y = SystemParameters.PrimaryScreenHeight - 180
        If ZPos.Y < 0 Then ZPos.Y = 0
        For n = 0 To OwnedWindows.Count - 1
            If OwnedWindows(n).Name = "winQInQuestionnaires" Then ZIdx = n
        Next
        If ZIdx < 0 Then
            Dim swin As New winQInQuestionnaires With {.Name = "winQInQuestionnaires", .Owner = Me, .Left = ZPos.X, .Top = ZPos.Y}
            swin.Show()
        Else
            OwnedWindows(ZIdx).Left = ZPos.X : OwnedWindows(ZIdx).Top = ZPos.Y : OwnedWindows(ZIdx).Show()
        End If
    End Sub

    Private Sub SendDonation_Click(sender As Object, e As RoutedEventArgs) Handles mnuSendDonation.Click
        BrowserAndClipboard("https://www.paypal.com/cgi-bin/webscr?cmd=_donations&business=DONATION_ACCOUNT_ID&currency_code=EUR&source=url")
    End Sub

    Private Sub SendEmail_Click(sender As Object, e As RoutedEventArgs) Handles mnuSendEmail.Click
        BrowserAndClipboard("welvetia@welnoria.example")
    End Sub

    Private Sub SetAveragesFormat_Click(sender As Object, e As RoutedEventArgs) Handles mnuSetAveragesFormat.Click, popSetAveragesFormat.Click
        Dim Coord As Point = mnuAverages.TranslatePoint(New Point(0, 0), Nothing)
        Dim ZN As Integer = 0
        If WindowState = WindowState.Normal Then
            Coord.X += Left : Coord.Y += Top
        End If
        ' The current number of decimals is read back from the format string. "0.00" has "." at
        ' position 2 and length 4, which gives 2.
        If InStr(Options.AveragesFormat, ".") > 0 Then ZN = Len(Options.AveragesFormat) - InStr(Options.AveragesFormat, ".")
        Dim ZR As String = InputBox(D("Enter the number of decimal digits [0-9]:", -1),
                                    D("Set numerical format of averages", -1) & " - RALMEVAN by Welvetia Welnoria",
                                    Format$(ZN, ""), Coord.X, Coord.Y)
        If Not String.IsNullOrEmpty(ZR) Then
            ' Val reads the leading number and ignores the rest, so "abc" gives 0. CInt rounds, so
            ' "3.7" gives 4.
            ZN = CInt(Val(ZR))
            ' Zero counts only when "0" was typed, so text that is not a number is rejected
            ' instead of being read as 0. For example, 3 gives "0.000", and 12 is rejected.
            If (ZN = 0 And Trim(ZR) = "0") Or (ZN > 0 And ZN <= 9) Then
                Options.AveragesFormat = "0"
                If ZN > 0 Then Options.AveragesFormat &= "." & StrDup(ZN, "0")
                mnuSetAveragesFormat.Header = D("Set numerical format of averages", -1) & " [" & Options.AveragesFormat & "]..."
                ' The averages handler is called here so the display picks up the new format.
                TermsAverages_CheckedChanged(Me, Nothing)
            Else
                SendStatusMessage(D("The number of decimal digits for the averages must be between 0 and 9.", -1), True, True, False)
            End If
        End If
    End Sub

    Private Sub SetBeginningOfYear_Click(sender As Object, e As RoutedEventArgs) Handles mnuSetBeginningOfYear.Click
        Dim swin As New winSetBeginningOfYear With {.Owner = Me}
        ' The fixed date only carries Options.BeginningOfYear.X as a month to format as an
        ' abbreviated name, so X must be between 1 and 12. With X = 9 and Y = 1 the header ends
        ' "[Sep-01]" in an English culture.
        If swin.ShowDialog Then mnuSetBeginningOfYear.Header = D("Set beginning of school/academic year", -1) & " [" & Format$(New DateTime(1970, Options.BeginningOfYear.X, 11), "MMM") & "-" & Format$(Options.BeginningOfYear.Y, "00") & "]..."
    End Sub

    Private Sub SetImagesSource_Click(sender As Object, e As RoutedEventArgs) Handles mnuSetImagesSource.Click
        ' Click bubbles up from the submenu item, so e.Source is the item that was clicked. Its
        ' Tag is "CameraNN", "LocalImages" or "AndroidData", and an item without a Tag changes
        ' nothing.
        Dim Tag As String = CStr(CType(e.Source, MenuItem).Tag), Cam As Integer
        If Not IsNothing(Tag) Then
            ' TryCast skips entries that are not MenuItems, such as separators, while every check
            ' mark is cleared.
            For Each itm In mnuSetImagesSource.Items
                If Not IsNothing(TryCast(itm, MenuItem)) Then CType(itm, MenuItem).IsChecked = False
            Next
            If Len(Tag) = 8 And Tag.StartsWith("Camera") Then
                ' "Camera03" gives 3, checks the item at T_FirstCamera + 3 and sets T_ImagesSource
                ' to 3. Local images use -2 and Android uses -1, so negative values mark the
                ' sources that are not cameras.
                Cam = CInt(Val(Right$(Tag, 2)))
                CType(mnuSetImagesSource.Items(T_FirstCamera + Cam), MenuItem).IsChecked = True
                Options.ImagesSource = CStr(CType(e.Source, MenuItem).Header)
                ' While the camera is running, the import label offers to stop it instead of
                ' importing.
                If T_CameraStatus = CameraStatus.SwitchedOff Then
                    mnuImportAnswers.Header = D("Import answers" & vbCrLf & "[from camera]", -1).Replace(vbCrLf, " ")
                    lblImportAnswers.Content = D("Import answers" & vbCrLf & "[from camera]", -1)
                Else
                    mnuImportAnswers.Header = D("Stop" & vbCrLf & "camera", -1).Replace(vbCrLf, " ")
                    lblImportAnswers.Content = D("Stop" & vbCrLf & "camera", -1)
                End If
                T_ImagesSource = Cam
            Else
                If Tag = "LocalImages" Then
                    mnuImportFromLocalImages.IsChecked = True
                    Options.ImagesSource = "LocalImages"
                    mnuImportAnswers.Header = D("Import answers" & vbCrLf & "[from local" & vbCrLf & "images]", -1).Replace(vbCrLf, " ")
                    lblImportAnswers.Content = D("Import answers" & vbCrLf & "[from local" & vbCrLf & "images]", -1)
                    T_ImagesSource = -2
                Else
                    If Tag = "AndroidData" Then
                        mnuImportFromAndroid.IsChecked = True
                        Options.ImagesSource = "AndroidData"
                        mnuImportAnswers.Header = D("Import answers" & vbCrLf & "[from Android" & vbCrLf & "device]", -1).Replace(vbCrLf, " ")
                        lblImportAnswers.Content = D("Import answers" & vbCrLf & "[from Android" & vbCrLf & "device]", -1)
                        T_ImagesSource = -1
                    End If
                End If
            End If
            ' The two fixed sources are shown by their localized names; a camera shows its menu
            ' header text.
            mnuSetImagesSource.Header = D("Set data source [$$$]", -1).Replace("$$$", Options.ImagesSource.Replace("LocalImages", D("Local images", -1)).Replace("AndroidData", D("Android device", -1)))
            ' The parent menu takes the icon of the clicked item, so both icons are expected to be
            ' Image elements.
            CType(mnuSetImagesSource.Icon, Image).Source = CType(CType(e.Source, MenuItem).Icon, Image).Source
        End If
    End Sub

    Private Sub SetManagerColumnsWidthRatio_Click(sender As Object, e As RoutedEventArgs) Handles mnuSetManagerColumnsWidthRatio.Click
        Dim Coord As Point = mnuOptions.TranslatePoint(New Point(0, 0), Nothing)
        Dim ZR As String
        If WindowState = WindowState.Normal Then
            Coord.X += Left : Coord.Y += Top
        End If
        ZR = InputBox(D("Enter width ratio between archive and test sections (between 1 and 8, 1 is neutral):", -1),
                      D("Set archive and test width ratio [###]...", -1).Replace(" [###]...", "") & " - RALMEVAN by Welvetia Welnoria",
                      Format$(Options.ManagerColumnsWidthRatio, "0.#"), Coord.X, Coord.Y).Replace(",", ".")
        If Not String.IsNullOrEmpty(ZR) Then
            ' The value is clamped to 1..8 and rounded to one decimal. "2,35" becomes 2.4, "12"
            ' becomes 8, and "abc" gives 0, which becomes 1.
            Options.ManagerColumnsWidthRatio = Math.Round(Math.Max(1, Math.Min(Val(ZR), 8)), 1, MidpointRounding.AwayFromZero)
            mnuSetManagerColumnsWidthRatio.Header = D("Set archive and test width ratio [###]...", -1).Replace("###", Format$(Options.ManagerColumnsWidthRatio, "0.#"))
            SetManagerColumnsWidth()
        End If
    End Sub

    Private Sub SetWeight_Click(sender As Object, e As RoutedEventArgs) Handles mnuSetWeight.Click, cmdSetWeight.Click, lblViewTestWeight.MouseDown, lblTextSetWeight.MouseDown, lblSetWeight.MouseDown
        ' Clicking the labels or pressing Enter also goes through this gate, so nothing happens
        ' without a selection or while the button is disabled.
        If cboViewTestWeight.SelectedIndex < 0 Or Not cmdSetWeight.IsEnabled Then Exit Sub
        Dim ID As String = GetWeightItemID(cboViewTestWeight.Items(cboViewTestWeight.SelectedIndex).ToString)
        ' Only IDs of length 2 or 4 that already exist in T_AvData are accepted.
        If Not String.IsNullOrEmpty(ID) AndAlso (Len(ID) = 2 Or Len(ID) = 4) AndAlso T_AvData.ContainsKey(ID) Then
            Dim ZW As Double
            Try
                ' Val does not throw on plain text, and negatives are clamped: "-2" gives 0 and
                ' "1,5" gives 1.5.
                ZW = Math.Max(0.0, Val(txtSetWeight.Text.Replace(",", ".")))
            Catch ex As Exception
                ZW = 1.0
                SendStatusMessage(D("Unacceptable weight value.", -1), True, True, False)
            End Try
            ' The Tag keeps the weight that was applied. Averages are then recalculated and the
            ' weights saved.
            T_AvData(ID).AvDouble = ZW : txtSetWeight.Tag = ZW : cmdSetWeight.IsEnabled = False
            ShowAverages(False, False) : SaveAvData()
        Else
            SendStatusMessage(D("No test or term selected.", -1), True, True, False)
        End If
    End Sub

    Private Sub SetWeight_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSetWeight.KeyDown
        ' Passes Nothing as e, which SetWeight_Click never reads.
        If e.Key = Key.Enter Then SetWeight_Click(Me, Nothing)
    End Sub

End Class
