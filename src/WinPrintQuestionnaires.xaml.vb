' Builds a dialog that lists the questionnaires in Test.Contents with a checkbox each, then prints
' the checked PDF files through a Sumatra executable or merges them into one PDF with pdftk. The
' Loaded handler fills the Questionnaires list that backs the grid and looks for both executables.
' The activation buttons and the grid selection feed PrintQuestionnaires_Changed, which recounts
' rows to enable buttons and relabel them. The print and merge handlers read activation through
' IsQuestionnaireActive, build each file path from the course path, the window's Tag and the
' zero-padded ID, put an outcome message in ResultString and close the window.
Imports System.Diagnostics
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class WinPrintQuestionnaires
    ' Dialogo STAMPA QUESTIONARI

    Private PD As New PrintDialog With {.UserPageRangeEnabled = False}
    ''' <summary>
    ''' Backs ResultString with an empty-string default; the print and merge handlers overwrite it
    ''' with a success or error message before closing.
    ''' </summary>
    Public Shared ReadOnly ResultStringProperty As DependencyProperty = DependencyProperty.Register(NameOf(ResultString), GetType(String), GetType(WinPrintQuestionnaires), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.None))
    Private PDFtk As String = ""
    Private Questionnaires As New List(Of QuestionnairesToPrint)
    ''' <summary>
    ''' Stays False until Loaded runs, so PrintQuestionnaires_Changed ignores calls that arrive
    ''' before the grid has its rows.
    ''' </summary>
    Private Ready As Boolean = False
    Private SumatraPDF As String = ""

    Public Property ResultString() As String
        Get
            Return GetValue(ResultStringProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ResultStringProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Linear scan of the grid rows, matched on Index; an ID with no row counts as inactive.
    ''' </summary>
    Private Function IsQuestionnaireActive(ByVal QuestionnaireIndex As Integer) As Boolean
        ' Restituisce se il questionario specificato è attivo

        For Each Questionnaire In Questionnaires
            If Questionnaire.Index = QuestionnaireIndex AndAlso Questionnaire.Activated Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Counts page objects in the raw text after checking the first four characters are "%PDF"; a
    ''' missing file or another header gives False.
    ''' </summary>
    Private Function PDFPagesOdd(ByVal PDFfile As String) As Boolean
        ' Restituisce se il documento PDF indicato ha un numero dispari di facciate

        If File.Exists(PDFfile) Then
            Using FS As New FileStream(PDFfile, FileMode.Open, FileAccess.Read)
                Using SR As New StreamReader(FS)
                    Dim Header As Char() = "0000".ToArray
                    SR.Read(Header, 0, 4)
                    If New String(Header) = "%PDF" Then
                        Dim Body As String = SR.ReadToEnd
                        ' "[^s]" skips "/Type /Pages" tree nodes so only single pages count.
                        Dim ER As New Text.RegularExpressions.Regex("/Type\s*/Page[^s]")
                        Dim ERMatch As Text.RegularExpressions.MatchCollection = ER.Matches(Body)
                        ' Odd when halving the count leaves a fraction: 3 matches gives 1.5
                        ' against 1, so True; 4 gives 2 against 2, so False.
                        Return Not (ERMatch.Count / 2) = Int(ERMatch.Count / 2)
                    End If
                End Using
            End Using
        End If
        Return False
    End Function

    Private Sub Translate()
        ' The line break becomes a space and the ellipsis is dropped, so a button caption also
        ' serves as the window title.
        Me.Title = D("Print" & vbCrLf & "questionnaires...", -1).Replace(vbCrLf, " ").Replace("...", "") & " - RALMEVAN by Welvetia Welnoria"

        clmEnabled.Header = ""
        clmQuestionnaire.Header = D("Questionnaire", -1)

        ' Refreshes the button captions in the new language; it runs once here with the list still
        ' empty and again after Loaded fills it.
        PrintQuestionnaires_Changed(Me, Nothing)

        lblCancel.Content = D("_Cancel", -1)
    End Sub

    Private Sub PrintQuestionnaires_Loaded(sender As Object, e As EventArgs) Handles Me.Loaded
        ' Set before Translate so the caption refresh it triggers is not skipped.
        Ready = True
        Translate()

        For Each Questionnaire As QuestionnaireContents In Test.Contents
            Dim Rank As String = ""
            Dim QuestionnaireName As String
            ' With names on and a family name present the row reads "Family, Given", or just the
            ' family name; otherwise it shows the ID padded to three digits, such as "007".
            If Test.UseNames AndAlso Not String.IsNullOrEmpty(Questionnaire.Student.FamilyName) Then
                QuestionnaireName = Questionnaire.Student.FamilyName
                If Not String.IsNullOrEmpty(Questionnaire.Student.GivenName) Then
                    QuestionnaireName &= ", " & Questionnaire.Student.GivenName
                End If
            Else
                QuestionnaireName = Format(Questionnaire.ID, "000")
            End If
            ' Without names, the last UnnamedCompensatedQuestionnaires IDs are marked: with 25
            ' created and 3 compensated, IDs 23 to 25 become "[PLP+Af]". With names, each mark
            ' follows that student's compensation and font setting.
            If (Not Test.UseNames And Questionnaire.ID > Test.NumberOfQuestionnairesToBeCreated - Test.UnnamedCompensatedQuestionnaires) OrElse (Test.UseNames AndAlso Questionnaire.Student.Compensation > 0) Then
                Rank = D("PLP", -1)
            End If
            If (Not Test.UseNames And Questionnaire.ID > Test.NumberOfQuestionnairesToBeCreated - Test.UnnamedCompensatedQuestionnaires) OrElse (Test.UseNames AndAlso Questionnaire.Student.UseAlternativeFont) Then
                If Not Rank = "" Then Rank &= "+"
                Rank &= D("Af", -1)
            End If
            If Not Rank = "" Then QuestionnaireName &= " [" & Rank & "]"
            ' Every row starts activated.
            Questionnaires.Add(New QuestionnairesToPrint(True, QuestionnaireName, Questionnaire.ID))
        Next
        dgvPrintQuestionnaires.ItemsSource = Questionnaires
        PrintQuestionnaires_Changed(Me, Nothing)

        Dim Envir As IDictionaryEnumerator = Environment.GetEnvironmentVariables.GetEnumerator
        While Envir.MoveNext
            Dim EnvirDM As DictionaryEntry = Envir.Current
            ' The PATH variable is matched case-insensitively because its key can differ in case.
            If EnvirDM.Key.ToString.ToLowerInvariant = "path" Then
                For Each DirPath As String In EnvirDM.Value.ToString.Split(";")
                    ' Only existing PATH folders whose name contains "pdftk" are searched, and one
                    ' holding exactly one pdftk.exe sets PDFtk, so the last such folder wins.
                    If DirPath.ToLowerInvariant.Contains("pdftk") AndAlso Directory.Exists(DirPath) Then
                        Dim PDFtkFiles As Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(DirPath, FileIO.SearchOption.SearchTopLevelOnly, "pdftk.exe")
                        If PDFtkFiles.Count = 1 Then PDFtk = PDFtkFiles.First
                    End If
                Next
            End If
        End While

        ' Exactly one Sumatra*.exe in the assets folder is required; none or several leave
        ' SumatraPDF empty, and printing then shows the install message.
        Dim SumatraFiles As Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(Options.PathAssets, FileIO.SearchOption.SearchTopLevelOnly, "Sumatra*.exe")
        If SumatraFiles.Count = 1 Then SumatraPDF = SumatraFiles.First

        cmdCancel.Focus()
    End Sub

    Private Sub Activate_Changed(sender As Object, e As RoutedEventArgs) Handles cmdActivateNone.Click,
        cmdInvertActivation.Click, cmdActivateAll.Click
        ' Attivazione questionari

        Dim NewActivateState As Boolean = True
        If sender.Equals(cmdActivateNone) Then NewActivateState = False

        ' With fewer than two rows selected every row is changed; otherwise only the selected
        ' ones, matching the counts shown in the button captions.
        For index = 0 To dgvPrintQuestionnaires.Items.Count - 1
            If dgvPrintQuestionnaires.SelectedItems.Count < 2 Or dgvPrintQuestionnaires.SelectedItems.Contains(dgvPrintQuestionnaires.Items(index)) Then
                ' Invert reads each row's own state, whereas the other two buttons apply one value
                ' to all rows in scope.
                If sender.Equals(cmdInvertActivation) Then NewActivateState = Not CType(dgvPrintQuestionnaires.Items(index), QuestionnairesToPrint).Activated
                CType(dgvPrintQuestionnaires.Items(index), QuestionnairesToPrint).Activated = NewActivateState
            End If
        Next
    End Sub

    Private Sub MergeQuestionnaires_Click(sender As Object, e As RoutedEventArgs) Handles cmdMergeQuestionnaires.Click
        ' Unione questionari

        Dim BlankPageNeeded As Boolean = False, PathsToMerge As String = ""
        Dim PDFFile As String, StartTime As Date = Now, MergedCount As Integer = 0

        If PDFtk = "" OrElse Not File.Exists(PDFtk) Then
            MsgBox(D("""PDFtk"" not found." & vbCrLf & "Please, download ""PDFtk Server"" from www.pdflabs.com and install it, making sure not to rename its destination location and to check the option ""Add application directory to your environmental path"". Then restart RALMEVAN.", -1), MsgBoxStyle.Information, "RALMEVAN by Welvetia Welnoria")
            Return
        End If

        ' The window is disabled while pdftk runs because DoEvents below keeps handling input.
        Cursor = Cursors.Wait
        IsEnabled = False

        For Each Contents In Test.Contents
            If IsQuestionnaireActive(Contents.ID) Then
                PDFFile = Options.PathCourse & "ESCVtest " & Tag & "\ID" & Format(Contents.ID, "000") & ".pdf"
                ' A blank page goes in after each file with an odd page count, before the next
                ' file, so each questionnaire starts on an odd page. Files of 3 and 2 pages become
                ' 3, blank, 2. No blank follows the last file.
                If BlankPageNeeded Then PathsToMerge &= " """ & Options.PathAssets & "Images\EmptyPage.pdf"""
                PathsToMerge &= " """ & PDFFile & """"
                BlankPageNeeded = PDFPagesOdd(PDFFile)
                MergedCount += 1
            End If
        Next

        Try
            Using Proc As New Process()
                Proc.StartInfo.FileName = PDFtk
                Proc.StartInfo.Arguments = Trim(PathsToMerge) & " cat output """ & Options.PathCourse & "ESCVtest " & Tag & "\" &
                DirectoryName(Options.PathCourse) & " - Test " & Tag & ".pdf"" dont_ask"
                Proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                Proc.Start()
                ' Allows 5 seconds plus a third of a second per merged file, so 12 files get 9
                ' seconds. It polls every 149 ms and pumps messages in between.
                Do While DateDiff(DateInterval.Second, StartTime, Now) < 5 + MergedCount / 3 And Not Proc.HasExited
                    System.Threading.Thread.Sleep(149)
                    Try
                        System.Windows.Forms.Application.DoEvents()
                    Catch ex As Exception
                        ' Do nothing
                    End Try
                Loop
                ' On time-out the process is killed and Exit Try skips the success message and the
                ' opening of the output file. The window still closes below.
                If Not Proc.HasExited Then
                    Proc.Kill()
                    ResultString = D("Error merging questionnaires: ", -1) & D("time-out.", -1)
                    Exit Try
                End If
            End Using

            ' Reports the count and the same output path given to pdftk after "cat output";
            ' "dont_ask" lets pdftk overwrite an existing file without asking.
            ResultString = D("### questionnaires merged into the file ""$$$"".", -1).
                            Replace("###", Format(MergedCount, "")).
                            Replace("$$$", Options.PathCourse & "ESCVtest " & Tag & "\" & DirectoryName(Options.PathCourse) & " - Test " & Tag & ".pdf")
            Process.Start(Options.PathCourse & "ESCVtest " & Tag & "\" & DirectoryName(Options.PathCourse) & " - Test " & Tag & ".pdf")
        Catch MyException As Exception
            ResultString = D("Error merging questionnaires: ", -1) & MyException.Message
        End Try

        ' Reached on success, time-out and exception alike, so the caller always receives a
        ' result.
        DialogResult = True
        IsEnabled = True
        Cursor = Cursors.Arrow
        Close()
    End Sub

    Private Sub PrintQuestionnaires_Changed(sender As Object, e As Object) Handles dgvPrintQuestionnaires.SelectionChanged
        ' Aggiornamento stato pulsanti
        Dim index As Integer, ActivatedCount As Integer = 0, SelectedCount As Integer = 0

        If Ready Then
            For index = 0 To dgvPrintQuestionnaires.Items.Count - 1
                ' The first pass counts rows in the same scope as Activate_Changed, to decide
                ' whether "Deactivate all" and "Activate all" would change anything.
                If dgvPrintQuestionnaires.SelectedItems.Count < 2 Or dgvPrintQuestionnaires.SelectedItems.Contains(dgvPrintQuestionnaires.Items(index)) Then
                    If CType(dgvPrintQuestionnaires.Items(index), QuestionnairesToPrint).Activated Then ActivatedCount += 1
                    SelectedCount += 1
                End If
            Next

            ' Disattivazione totale
            cmdActivateNone.IsEnabled = ActivatedCount > 0
            If cmdActivateNone.IsEnabled Then
                lblActivateNone.Content = D("Deactivate all", -1) & " [" & Format(SelectedCount, "") & "]"
            Else
                lblActivateNone.Content = D("Deactivate all", -1)
            End If

            ' Inversione
            lblInvertActivation.Content = D("Invert", -1) & " [" & Format(SelectedCount, "") & "]"

            ' Attivazione totale
            cmdActivateAll.IsEnabled = ActivatedCount < SelectedCount
            If cmdActivateAll.IsEnabled Then
                lblActivateAll.Content = D("Activate all", -1) & " [" & Format(SelectedCount, "") & "]"
            Else
                lblActivateAll.Content = D("Activate all", -1)
            End If

            ' The second pass counts activated rows across the whole grid, whatever is selected,
            ' because printing and merging use every activated row.
            ActivatedCount = 0
            For index = 0 To dgvPrintQuestionnaires.Items.Count - 1
                If CType(dgvPrintQuestionnaires.Items(index), QuestionnairesToPrint).Activated Then ActivatedCount += 1
            Next

            cmdPrintQuestionnaires.IsEnabled = ActivatedCount > 0
            ' Merging needs at least two activated files.
            cmdMergeQuestionnaires.IsEnabled = ActivatedCount > 1
            If ActivatedCount = 1 Then
                lblPrintQuestionnaires.Content = D("Print one questionnaire", -1)
            Else
                lblPrintQuestionnaires.Content = D("Print ### questionnaires", -1).Replace("###", Format(ActivatedCount, ""))
            End If

            If ActivatedCount > 1 Then
                LBLMergeQuestionnaires.Content = D("Merge ### questionnaires", -1).Replace("###", Format(ActivatedCount, ""))
            Else
                ' With fewer than two, the number placeholder and its space are removed from the
                ' caption.
                LBLMergeQuestionnaires.Content = D("Merge ### questionnaires", -1).Replace("### ", "")
            End If
        End If
    End Sub

    Private Sub PrintQuestionnaires_Click(sender As Object, e As RoutedEventArgs) Handles cmdPrintQuestionnaires.Click
        ' Stampa questionari
        Dim CommandLine As String = "-print-to """, PrintedQuestionnaires As Integer

        If SumatraPDF = "" OrElse Not File.Exists(SumatraPDF) Then
            MsgBox(D("""Sumatra PDF"" not found." & vbCrLf & "Please, download the Portable version from www.sumatrapdfreader.org and unzip its contents into the Assets folder of RALMEVAN ($$$). Then reopen this window.", -1).Replace("$$$", Options.PathAssets), MsgBoxStyle.Information, "RALMEVAN by Welvetia Welnoria")
            Return
        End If

        ' Cancelling the printer dialog leaves the window open and ResultString unchanged.
        If PD.ShowDialog Then
            CommandLine &= PD.PrintQueue.Name & """"
            ' Copies are made by repeating the whole file list, so the sets come out collated: 2
            ' copies of 3 active questionnaires send 6 files, and the count reports 6.
            For CopyID As Integer = 1 To PD.PrintTicket.CopyCount
                For Each Questionnaire In Test.Contents
                    If IsQuestionnaireActive(Questionnaire.ID) Then
                        CommandLine &= " """ & Options.PathCourse & "ESCVtest " & Tag & "\ID" & Format(Questionnaire.ID, "000") & ".pdf"""
                        PrintedQuestionnaires += 1
                    End If
                Next
            Next
            Try
                ' Process.Start returns once the printer process launches, so the success message
                ' reports files sent, not finished printing.
                Process.Start("""" & SumatraPDF & """", CommandLine)
                ResultString = D("Questionnaires printed: ###.", -1).Replace("###", Format(PrintedQuestionnaires, ""))
            Catch MyException As Exception
                ResultString = D("Error printing questionnaires: ", -1) & MyException.Message
            End Try

            DialogResult = True
            Close()
        End If
    End Sub
End Class
