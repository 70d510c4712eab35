' Writes the course's output files: averages as a semicolon-separated CSV, a question database as
' XML, HTML pages built from template files, an index page that is uploaded, and the current
' test's data. The HTML methods share one pattern. Each reads a template from Options.PathAssets
' into memory and walks it line by line, replacing "RALMEVAN" marker comments with course values.
' Lines that end up empty are dropped. Every method reports back with "OK" or an error message
' string instead of throwing. SaveHTMLCourse links Averages.html only if that file already exists,
' so SaveHTMLAverages has to run first for the link to appear.
Imports DirectShowLib
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure
Imports Emgu.CV.Util
Imports System.IO
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Threading

''' <summary>
''' The <c>Main</c> window: the core of this application
''' </summary>
Partial Public Class MainWindow
    Inherits Window

#Region "Save files"

    ''' <summary>
    ''' Save averages to file "Averages.csv" and update Averages datagrid
    ''' </summary>
    ''' <returns>
    ''' "OK" if OK, error message otherwise
    ''' </returns>
    Private Function SaveCSVAverages() As String
        ' With no averages, an old Averages.csv is sent to the recycle bin so no stale file
        ' remains. The method returns "OK" whether or not a file was there.
        If Averages.Count = 0 Then
            If File.Exists(Options.PathCourse & "Averages.csv") Then
                Try
                    ' With UICancelOption.DoNothing a user cancel does not throw, so only real
                    ' failures reach the Catch and return their message.
                    FileIO.FileSystem.DeleteFile(Options.PathCourse & "Averages.csv",
                        FileIO.UIOption.OnlyErrorDialogs,
                        FileIO.RecycleOption.SendToRecycleBin,
                        FileIO.UICancelOption.DoNothing)
                Catch ex As Exception
                    SendStatusMessage(D("Error deleting file ""$$$"": ").Replace("$$$", Options.PathCourse & "Averages.csv") & ex.Message, True, True)
                    Return ex.Message
                End Try
            End If
            Return "OK"
        End If

        ' The wait cursor is reset to the arrow on both the success path and the Catch path below.
        Me.Cursor = Cursors.Wait
        Try
            Dim SW As StreamWriter = File.CreateText(Options.PathCourse & "Averages.csv")

            ' Write colum headers
            For Each ColumnHeader As DataGridColumn In dgvAverages.Columns
                ' Headers are quoted and joined by semicolons, with no separator before the first
                ' one. A comma inside a header becomes a period.
                If dgvAverages.Columns.IndexOf(ColumnHeader) = 0 Then
                    SW.Write("""" & ColumnHeader.Header.ToString.Replace(",", ".") & """")
                Else
                    SW.Write(";""" & ColumnHeader.Header.ToString.Replace(",", ".") & """")
                End If
            Next
            SW.Write(vbNewLine)

            ' Write rows
            Dim Order As String
            ' The key is the row's order number and goes into the first, unquoted field.
            For Each av As KeyValuePair(Of Integer, AveragesTableRow) In Averages
                ' Keys outside 1–999 leave the first field empty. For example, key 0 or key 1000
                ' gives a row starting with ";" followed by the quoted family name.
                If av.Key <= 0 Or av.Key > 999 Then
                    Order = ""
                Else
                    Order = Format(av.Key, "")
                End If
                ' Names are quoted, but marks are written as they stand, each preceded by a
                ' semicolon.
                SW.Write(Order & ";""" & av.Value.FamilyName & """;""" & av.Value.GivenName & """")
                For Each Mark As String In av.Value.Marks
                    SW.Write(";" & Mark)
                Next
                SW.Write(vbNewLine)
            Next

            SW.Close()
            ' The menu entry for showing the CSV is enabled only after the file has been written
            ' and closed.
            mnuShowAveragesCSV.IsEnabled = True
            Me.Cursor = Cursors.Arrow
            Return "OK"
        Catch ex As Exception
            SendStatusMessage(D("Error creating file ""$$$"": ").Replace("$$$", Options.PathCourse & "Averages.csv") & ex.Message, True, True)
            Me.Cursor = Cursors.Arrow
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Save database to XML file
    ''' </summary>
    ''' <param name="DB">
    ''' Database to save
    ''' </param>
    ''' <param name="FileName">
    ''' File to save the database to
    ''' </param>
    ''' <returns>
    ''' "OK" if OK, error message otherwise
    ''' </returns>
    Private Function SaveDB(ByRef DB As Dictionary(Of String, QuestionData), FileName As String) As String
        ' XmlSerializer cannot write a Dictionary directly. Each key is therefore copied into
        ' IDForSerialisation, and the values are written as a list so that every item still
        ' carries its ID.
        Dim DBList As New List(Of QuestionData)
        For Each Item As KeyValuePair(Of String, QuestionData) In DB
            Item.Value.IDForSerialisation = Item.Key
            DBList.Add(Item.Value)
        Next
        Try
            ' The StreamWriter overwrites any existing file. Using closes it even when Serialize
            ' throws, and the Catch then returns the message.
            Using SW As StreamWriter = New StreamWriter(FileName)
                Dim Writer As XmlSerializer = New XmlSerializer(GetType(List(Of QuestionData)))
                Writer.Serialize(SW, DBList)
            End Using
        Catch ex As Exception
            SendStatusMessage(D("Save archive") & ": " & ex.Message, True, True)
            Return ex.Message
        End Try
        Return "OK"
    End Function

    ''' <summary>
    ''' Save averages to HTML file(s)
    ''' </summary>
    ''' <returns>
    ''' "OK" if OK, error message otherwise
    ''' </returns>
    Private Function SaveHTMLAverages() As String
        Dim HTMLdata As String = ""
        Dim LineOut As String
        Dim Pos As Integer

        ' The current state of the terms-averages menu item is kept so it can be restored after
        ' both tables have been built.
        Dim TermsAveragesMenuItemIsChecked = mnuTermsAverages.IsChecked

        If String.IsNullOrEmpty(Options.PathCourse) Then
            SendStatusMessage(D("Please, set the course."), True, True)
            Return D("Course not set.")
        End If

        If Not File.Exists(Options.PathAssets & "Template.Averages.html") Then
            SendStatusMessage(D("File ""$$$"" not found.").Replace("$$$", Options.PathAssets & "Template.Averages.html"), True, True)
            Return D("File ""$$$"" not found.").Replace("$$$", Options.PathAssets & "Template.Averages.html")
        End If

        Try
            Dim SR As StreamReader = File.OpenText(Options.PathAssets & "Template.Averages.html")
            Dim Template As String = SR.ReadToEnd
            SR.Close()
            ' The whole template is read first and then replayed from memory. Each line passes
            ' through every marker check in the order below before it is kept or dropped.
            Dim S As StreamReader = New StreamReader(New MemoryStream(Encoding.UTF8.GetBytes(Template)))

            While Not S.EndOfStream
                LineOut = S.ReadLine

                If LineOut.Contains("<!-- RALMEVAN Course -->") Then
                    LineOut = LineOut.Replace("<!-- RALMEVAN Course -->", DirectoryName(Options.PathCourse))
                End If

                ' InStr is 1-based. After the decrement, Pos is the number of characters before
                ' the marker and serves as the indentation of the generated tables. The rest of
                ' the marker line is replaced, not kept.
                Pos = InStr(LineOut, "<!-- RALMEVAN Course Averages -->")
                If Pos > 0 Then
                    Pos -= 1
                    ' T_Ready stays False while the menu state is switched and ShowAverages
                    ' refreshes. First the checked table is built, then the unchecked one. The
                    ' original state is restored only if it differs. Example: starting checked,
                    ' the first branch is skipped, the item is unchecked for the second table,
                    ' then checked again with one more refresh.
                    T_Ready = False
                    If Not mnuTermsAverages.IsChecked Then
                        mnuTermsAverages.IsChecked = True
                        ShowAverages(True)
                    End If
                    LineOut = CreateAveragesTable(True, Pos) & vbNewLine
                    mnuTermsAverages.IsChecked = False
                    ShowAverages(True)
                    LineOut &= CreateAveragesTable(False, Pos)
                    If mnuTermsAverages.IsChecked <> TermsAveragesMenuItemIsChecked Then
                        mnuTermsAverages.IsChecked = TermsAveragesMenuItemIsChecked
                        ShowAverages(True)
                    End If
                    T_Ready = True
                End If

                ' A line carrying the EN marker is kept, with the marker removed, only when L
                ' equals en. Otherwise it is blanked and then dropped by the empty check below.
                ' The IT marker works the same way with it.
                If LineOut.Contains("<!-- RALMEVAN EN -->") Then
                    If L = en Then
                        LineOut = LineOut.Replace("<!-- RALMEVAN EN -->", "")
                    Else
                        LineOut = ""
                    End If
                End If
                If LineOut.Contains("<!-- RALMEVAN Index Name -->") Then
                    LineOut = LineOut.Replace("<!-- RALMEVAN Index Name -->", Options.HTMLindex)
                End If
                If LineOut.Contains("<!-- RALMEVAN IT -->") Then
                    If L = it Then
                        LineOut = LineOut.Replace("<!-- RALMEVAN IT -->", "")
                    Else
                        LineOut = ""
                    End If
                End If
                If LineOut.Contains("<!-- RALMEVAN Version -->") Then
                    LineOut = LineOut.Replace("<!-- RALMEVAN Version -->", My.Application.Version)
                End If
                If LineOut.Contains("<!-- RALMEVAN Year -->") Then
                    ' "--" in the year becomes an en dash entity, e.g. "A--B" becomes "A&ndash;B".
                    LineOut = LineOut.Replace("<!-- RALMEVAN Year -->", Test.Year.Replace("--", "&ndash;"))
                End If
                ' Any empty line is omitted, including blank lines already present in the
                ' template.
                If Not String.IsNullOrEmpty(LineOut) Then
                    HTMLdata &= LineOut & vbNewLine
                End If
            End While
            ' File.CreateText overwrites Averages.html in the course folder.
            Dim SW As StreamWriter = File.CreateText(Options.PathCourse & "Averages.html")
            SW.Write(HTMLdata)
            SW.Flush()
            SW.Close()
            SendStatusMessage(D("HTML file of the averages correctly created."))
            Return "OK"
        Catch ex As Exception
            SendStatusMessage(D("Error creating HTML file of the averages: ") & ex.Message, True, True)
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Save the Course HTML page(s) from the Template.Course.html file
    ''' </summary>
    ''' <returns>
    ''' "OK" if OK, error message otherwise
    ''' </returns>
    Private Function SaveHTMLCourse() As String
        Dim HTMLdata As String = ""
        Dim LineOut As String
        Dim Pos As Integer

        If String.IsNullOrEmpty(Options.PathCourse) Then
            SendStatusMessage(D("Please, set the course."), True, True)
            Return D("Course not set.")
        End If

        If Not File.Exists(Options.PathAssets & "Template.Course.html") Then
            SendStatusMessage(D("File ""$$$"" not found.").Replace("$$$", Options.PathAssets & "Template.Course.html"), True, True)
            Return D("File ""$$$"" not found.").Replace("$$$", Options.PathAssets & "Template.Course.html")
        End If

        Try
            Dim SR As StreamReader = File.OpenText(Options.PathAssets & "Template.Course.html")
            Dim Template As String = SR.ReadToEnd
            SR.Close()
            Dim S As StreamReader = New StreamReader(New MemoryStream(Encoding.UTF8.GetBytes(Template)))
            While Not S.EndOfStream
                LineOut = S.ReadLine

                If LineOut.Contains("<!-- RALMEVAN Course -->") Then
                    LineOut = LineOut.Replace("<!-- RALMEVAN Course -->", DirectoryName(Options.PathCourse))
                End If

                Dim HTMLCourseContents As String
                ' As in the averages page, Pos becomes the indentation of the generated block, and
                ' the whole marker line is replaced by it.
                Pos = InStr(LineOut, "<!-- RALMEVAN Course Contents -->")
                If Pos > 0 Then
                    Pos -= 1
                    HTMLCourseContents = ""
                    ' The averages link appears only if Averages.html already exists in the course
                    ' folder.
                    If File.Exists(Options.PathCourse & "Averages.html") Then
                        HTMLCourseContents &= Space(Pos) & "<h2><a href=""Averages.html"">[" & D("_Averages").Replace("_", "") & "]</a></h2>" & vbNewLine
                    End If
                    ' Only subfolders matching "ESCVtest ?.??" are listed, in the reverse of the
                    ' enumeration order. A folder without TestData.xml is skipped.
                    For Each sDirectory As String In Directory.EnumerateDirectories(Options.PathCourse, "ESCVtest ?.??").Reverse
                        ' The trailing backslash lets file names be appended directly and fixes
                        ' the positions used by the Mid calls below.
                        If Not sDirectory.EndsWith("\") Then sDirectory &= "\"
                        If File.Exists(sDirectory & "TestData.xml") Then
                            Dim T As TestData = LoadAndConvertTestData(sDirectory & "TestData.xml", "OK")
                            HTMLCourseContents &= Space(Pos) & "<details>" & vbNewLine
                            HTMLCourseContents &= Space(Pos + 2) & "<summary>" & vbNewLine
                            ' For a folder ending "ESCVtest 1.02\", Mid starts four characters
                            ' before the final backslash and takes four, which gives "1.02".
                            HTMLCourseContents &= Space(Pos + 4) & Mid(sDirectory, Len(sDirectory) - 4, 4) & ": " & T.Title & vbNewLine
                            HTMLCourseContents &= Space(Pos + 2) & "</summary>" & vbNewLine
                            HTMLCourseContents &= Space(Pos + 2) & "<div>" & vbNewLine
                            For Each TestFile As String In {"Report.pdf", "Wrapper.pdf"}
                                HTMLCourseContents &= Space(Pos + 4) & "<p style=""text-align:center;"">"
                                If File.Exists(sDirectory & TestFile) Then
                                    ' Mid takes the 13 characters before the final backslash, for
                                    ' example "ESCVtest 1.02". The link is therefore relative to
                                    ' the course page.
                                    HTMLCourseContents &= "<a href=""" & Mid(sDirectory, Len(sDirectory) - 13, 13) & "/" & TestFile & """>[" & TestFile & "]</a></p>" & vbNewLine
                                Else
                                    ' A missing file is shown as its name inside reversed
                                    ' brackets, with no link.
                                    HTMLCourseContents &= "]" & TestFile & "[</p>" & vbNewLine
                                End If
                            Next
                            HTMLCourseContents &= Space(Pos + 4) & "<hr>" & vbNewLine

                            Dim HasAnswersImage As Boolean
                            Dim sDescKey As String
                            Dim NumQuestionnaires As Integer
                            ' With names there is one questionnaire per student. Otherwise the
                            ' count comes from the number of questionnaires to be created.
                            If T.UseNames Then
                                NumQuestionnaires = T.Students.Count
                            Else
                                NumQuestionnaires = T.NumberOfQuestionnairesToBeCreated
                            End If
                            For i As Integer = 1 To NumQuestionnaires
                                Dim indx As Integer = IndexOfQuestionnaireContent(i, T)
                                ' A questionnaire is listed only if it has contents and its
                                ' IDnnn.pdf exists. With PublishAssessedOnly set, it must also be
                                ' assessed: either a GivenAnswers string as long as the question
                                ' count, for example 20 characters for 20 questions, or a manual
                                ' mark. The check indx >= 0 comes first, so Contents is never
                                ' indexed with -1.
                                If indx >= 0 AndAlso (Not Options.PublishAssessedOnly _
                                                      Or Len(T.Contents(indx).GivenAnswers) = T.NumberOfQuestions _
                                                      Or T.Contents(indx).ManualMark) _
                                        AndAlso File.Exists(sDirectory & "ID###.pdf".Replace("###", Format(i, "000"))) Then
                                    HTMLCourseContents &= Space(Pos + 4) & "<p>&nbsp;"
                                    HasAnswersImage = False
                                    ' The PDF is the questions. Every image found adds its own
                                    ' "Answers" link, so a PNG and a JPG together give two links.
                                    For Each TestFile As String In {"ID###.pdf", "ID###.png", "ID###.jpg", "ID###.jpeg"}
                                        TestFile = TestFile.Replace("###", Format(i, "000"))
                                        If TestFile.EndsWith(".pdf") Then
                                            sDescKey = D("Questions")
                                        Else
                                            sDescKey = D("Answers")
                                        End If
                                        If File.Exists(sDirectory & TestFile) Then
                                            HTMLCourseContents &= "<a href=""" & Mid(sDirectory, Len(sDirectory) - 13, 13) & "/" & TestFile & """>[" & sDescKey & "]</a>"
                                            If Not TestFile.EndsWith(".pdf") Then HasAnswersImage = True
                                        Else
                                            If TestFile.EndsWith(".pdf") Then HTMLCourseContents &= "]" & sDescKey & "["
                                        End If
                                        If TestFile.EndsWith(".pdf") Then
                                            HTMLCourseContents &= " "
                                        End If
                                    Next
                                    ' A single reversed-bracket "Answers" placeholder is added
                                    ' only when no image file was found.
                                    If Not HasAnswersImage Then
                                        HTMLCourseContents &= "]" & D("Answers") & "["
                                    End If
                                    If T.UseNames Then
                                        HTMLCourseContents &= " : <strong>" & ActualFamilyName(i, T, "&rarr;") & "</strong>, " & ActualGivenName(i, T, D("N/A"))
                                    Else
                                        HTMLCourseContents &= " : <strong>" & Format(i, "000") & "</strong>"
                                    End If
                                    HTMLCourseContents &= "</p>" & vbNewLine
                                End If
                            Next
                            HTMLCourseContents &= Space(Pos + 4) & "<hr>" & vbNewLine
                            HTMLCourseContents &= Space(Pos + 2) & "</div>" & vbNewLine
                            HTMLCourseContents &= Space(Pos) & "</details>" & vbNewLine
                        End If
                    Next
                    ' Each generated line ends with a newline, and the caller adds another. The
                    ' last one is trimmed. An empty block leaves LineOut empty, so the line is
                    ' dropped.
                    If HTMLCourseContents.EndsWith(vbNewLine) Then HTMLCourseContents = Strings.Left(HTMLCourseContents, Len(HTMLCourseContents) - Len(vbNewLine))
                    LineOut = HTMLCourseContents
                End If
                If LineOut.Contains("<!-- RALMEVAN EN -->") Then
                    If L = en Then
                        LineOut = LineOut.Replace("<!-- RALMEVAN EN -->", "")
                    Else
                        LineOut = ""
                    End If
                End If
                If LineOut.Contains("<!-- RALMEVAN Index Name -->") Then
                    LineOut = LineOut.Replace("<!-- RALMEVAN Index Name -->", Options.HTMLindex)
                End If
                If LineOut.Contains("<!-- RALMEVAN IT -->") Then
                    If L = it Then
                        LineOut = LineOut.Replace("<!-- RALMEVAN IT -->", "")
                    Else
                        LineOut = ""
                    End If
                End If
                If LineOut.Contains("<!-- RALMEVAN Version -->") Then
                    LineOut = LineOut.Replace("<!-- RALMEVAN Version -->", My.Application.Version)
                End If
                If LineOut.Contains("<!-- RALMEVAN Year -->") Then
                    LineOut = LineOut.Replace("<!-- RALMEVAN Year -->", Test.Year.Replace("--", "&ndash;"))
                End If
                If Not String.IsNullOrEmpty(LineOut) Then
                    HTMLdata &= LineOut & vbNewLine
                End If
            End While
            ' The page is named from DirectoryName(Options.PathCourse) plus ".html" and written
            ' inside the course folder, overwriting any earlier copy.
            Dim SW As StreamWriter = File.CreateText(Options.PathCourse & DirectoryName(Options.PathCourse) & ".html")
            SW.Write(HTMLdata)
            SW.Flush()
            SW.Close()
            Return "OK"
        Catch ex As Exception
            ' The debugger breaks only when one is attached. Unlike the other savers, no status
            ' message is sent and only the message is returned.
            If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Save both the index HTML file and the copy in the HTML data root directory (path ../index.html)
    ''' </summary>
    ''' <returns>
    ''' "OK" if OK, error message otherwise
    ''' </returns>
    Private Function SaveHTMLindexAndPublish() As String
        Dim Courses As New List(Of String)
        Dim Line As String
        Dim ListOfCourseTemplate As String = ""
        Dim Found As Boolean = False
        Dim indexHTMLdata As String
        ' The local index file is this path plus Options.HTMLindex. The same name is used for
        ' reading the old index, writing the new one and uploading it.
        Dim FullIndexHTMLpath As String = GetHTMLindexPath()
        Dim Pos As Integer
        Dim CoursesStartProcessing As Integer = -1
        Dim IndexNameStart As Integer
        Dim IndexNameEnd As Integer
        Dim OldIndexHTML As String = ""
        Dim NewIndexHTML As String = ""

        If String.IsNullOrEmpty(Options.PathCourse) Then
            SendStatusMessage(D("Please, set the course."), True, True)
            Return D("Course not set.")
        End If

        If Not File.Exists(Options.PathAssets & "Template.index.html") Then
            SendStatusMessage(D("File ""$$$"" not found.").Replace("$$$", Options.PathAssets & "Template.index.html"), True, True)
            Return D("File ""$$$"" not found.").Replace("$$$", Options.PathAssets & "Template.index.html")
        End If

        Try
            ' Without an existing index, OldIndexHTML stays empty and the course list starts with
            ' no entries.
            If File.Exists(FullIndexHTMLpath & Options.HTMLindex) Then
                Dim z As StreamReader = File.OpenText(FullIndexHTMLpath & Options.HTMLindex)
                OldIndexHTML = z.ReadToEnd()
                z.Close()
            End If
            Dim SR As StreamReader = File.OpenText(Options.PathAssets & "Template.index.html")
            indexHTMLdata = SR.ReadToEnd
            SR.Close()
            Dim S As StreamReader = New StreamReader(New MemoryStream(Encoding.UTF8.GetBytes(indexHTMLdata)))
            ' First pass over the template: find the course line template, trimmed and with its
            ' marker removed. If several lines carry the marker, the last one wins.
            While Not S.EndOfStream
                Line = S.ReadLine
                If Line.Contains("<!-- RALMEVAN List of Courses LineTemplate -->") Then
                    ListOfCourseTemplate = Trim(Line.Replace("<!-- RALMEVAN List of Courses LineTemplate -->", ""))
                End If
            End While
            ' Second pass over the old index collects the trimmed lines strictly between the Begin
            ' and End markers. The End test runs before the add and the Begin test after it, so
            ' neither marker line is collected.
            S = New StreamReader(New MemoryStream(Encoding.UTF8.GetBytes(OldIndexHTML)))
            While Not S.EndOfStream
                Line = S.ReadLine
                If Line.Contains("<!-- RALMEVAN End List of Courses -->") Then
                    CoursesStartProcessing = -1
                End If
                If CoursesStartProcessing = 1 Then
                    Courses.Add(Trim(Line))
                End If
                If Line.Contains("<!-- RALMEVAN Begin List of Courses -->") Then
                    CoursesStartProcessing = 1
                End If
            End While
            ' The current course is found by substring match against the template after its course
            ' and year markers are filled in. It is added only if no existing line contains it, so
            ' a repeat publish adds no duplicate.
            For Each rCourse In Courses
                If rCourse.Contains(ListOfCourseTemplate.Replace("<!-- RALMEVAN Course -->", DirectoryName(Options.PathCourse)).Replace("<!-- RALMEVAN Year -->", Test.Year.Replace("--", "&ndash;"))) Then Found = True
            Next
            If Not Found Then
                Courses.Add(ListOfCourseTemplate.Replace("<!-- RALMEVAN Course -->", DirectoryName(Options.PathCourse)).Replace("<!-- RALMEVAN Year -->", Test.Year.Replace("--", "&ndash;")))
            End If
            ' Sorting and then reversing gives descending order under the default string
            ' comparison.
            Courses.Sort()
            Courses.Reverse()
            CoursesStartProcessing = -1
            ' Third pass: the template is rebuilt into the new index, with language, version and
            ' year markers handled as in the course page.
            S = New StreamReader(New MemoryStream(Encoding.UTF8.GetBytes(indexHTMLdata)))
            While Not S.EndOfStream
                Line = S.ReadLine
                If Line.Contains("<!-- RALMEVAN Begin List of Courses -->") Then
                    CoursesStartProcessing = 0
                End If
                If Line.Contains("<!-- RALMEVAN EN -->") Then
                    If L = en Then
                        Line = Line.Replace("<!-- RALMEVAN EN -->", "")
                    Else
                        Line = ""
                    End If
                End If
                ' At the End marker, each course is prepended in turn, indented by Pos. Prepending
                ' reverses the list. Example: descending [B, A] gives B, then A in front of it, so
                ' the output reads A, B, then the End marker line.
                Pos = InStr(Line, "<!-- RALMEVAN End List of Courses -->")
                If Pos > 0 Then
                    Pos -= 1
                    CoursesStartProcessing = 0
                    For Each rCourse In Courses
                        Line = Space(Pos) & rCourse & vbNewLine & Line
                    Next
                End If
                IndexNameStart = InStr(Line, "<!-- RALMEVAN Index Name [")
                If IndexNameStart > 0 Then
                    IndexNameEnd = InStr(Line, "] -->")
                    If IndexNameEnd > IndexNameStart + 26 Then
                        ' The marker prefix is 26 characters long, so the name starts right after
                        ' "[". For "<!-- RALMEVAN Index Name [index.html] -->" at column 1, the name
                        ' starts at 27 and "] -->" is at 37, giving a length of 37 - 1 - 26 = 10.
                        ' An empty name leaves the option unchanged, and the marker line is
                        ' dropped either way.
                        Options.HTMLindex = Mid(Line, IndexNameStart + 26, IndexNameEnd - IndexNameStart - 26)
                    End If
                    Line = ""
                End If
                If Line.Contains("<!-- RALMEVAN IT -->") Then
                    If L = it Then
                        Line = Line.Replace("<!-- RALMEVAN IT -->", "")
                    Else
                        Line = ""
                    End If
                End If
                ' The line template is used only to build entries, so it never appears in the
                ' output.
                If Line.Contains("<!-- RALMEVAN List of Courses LineTemplate -->") Then
                    Line = ""
                End If
                If Line.Contains("<!-- RALMEVAN Version -->") Then
                    Line = Line.Replace("<!-- RALMEVAN Version -->", My.Application.Version)
                End If
                If Line.Contains("<!-- RALMEVAN Year -->") Then
                    Line = Line.Replace("<!-- RALMEVAN Year -->", Test.Year.Replace("--", "&ndash;"))
                End If
                If Not String.IsNullOrEmpty(Line) And CoursesStartProcessing <= 0 Then
                    NewIndexHTML &= Line & vbNewLine
                End If
            End While
            ' If the Index Name marker changed Options.HTMLindex during the pass above, the new
            ' file is written and uploaded under the new name, not the one read at the start.
            Dim SW As StreamWriter = File.CreateText(FullIndexHTMLpath & Options.HTMLindex)
            SW.Write(NewIndexHTML)
            SW.Flush()
            SW.Close()
            ' The local file is written first, then the result of FTPput is returned as the
            ' method's result.
            Return FTPput(FullIndexHTMLpath & Options.HTMLindex, Options.FTPESCVPath & Options.HTMLindex, True)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Save the test data to a file
    ''' </summary>
    ''' <param name="AskConfirmation">
    ''' Ask for confirmation if file <c>TestData.xml</c> already exists
    ''' </param>
    ''' <returns>
    ''' "OK" if the file is correctly saved, error message otherwise
    ''' </returns>
    Private Function SaveTestData(AskConfirmation As Boolean) As String
        Dim FileName As String
        Dim FileNameJSON As String
        Dim StudentListBackup As New List(Of StudentData)
        ' Both files go into the "ESCVtest " folder for T_Label under the course path.
        FileName = Options.PathCourse & "ESCVtest " & T_Label & "\" & "TestData.xml"
        FileNameJSON = Options.PathCourse & "ESCVtest " & T_Label & "\" & "TestData.json"
        Test.Subject = Options.Subject
        ' The test counts as assessed if at least one questionnaire has a full answer string or a
        ' manual mark.
        Test.QuestionnairesAssessed = False
        For Each Contents As QuestionnaireContents In Test.Contents
            If Len(Contents.GivenAnswers) = Test.NumberOfQuestions _
                Or Contents.ManualMark Then
                Test.QuestionnairesAssessed = True
            End If
        Next
        Try
            ' A missing folder is created without asking. Confirmation is asked only when the
            ' folder already exists and AskConfirmation is set, with No as the default button.
            If Not Directory.Exists(Path.GetDirectoryName(FileName)) Then
                Directory.CreateDirectory(Path.GetDirectoryName(FileName))
            ElseIf AskConfirmation Then
                If MsgBox(D("Test #.## already exists. Overwrite it?").Replace("#.##", Right(DirectoryName(Path.GetDirectoryName(FileName)), 4)),
                      MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2,
                      D("Save" & vbNewLine & "test data").Replace(vbNewLine, " ") & " - " & Title) = MsgBoxResult.No Then
                    Return D("Cancelled by user.")
                End If
            End If

            ' In case we use autosuggestion, the suggestion list should not be serialised
            If Not Test.UseNames Then
                ' Without names, the student list is copied aside and cleared so it is not written
                ' to the XML. It is put back right after serialisation.
                StudentListBackup = New List(Of StudentData)(Test.Students)
                Test.Students.Clear()
            End If

            Using SW As StreamWriter = New StreamWriter(FileName)
                Dim Writer As XmlSerializer = New XmlSerializer(GetType(TestData))
                Writer.Serialize(SW, Test)
            End Using

            ' Then put list of students back to the Test object
            If Not Test.UseNames Then
                Test.Students = New List(Of StudentData)(StudentListBackup)
            End If

            ' After the XML, SaveAvData runs. The JSON file is written only when the automatic
            ' grid is used; otherwise an old JSON file is sent to the recycle bin.
            SaveAvData()
            If Test.UseAutomaticGrid Then
                SaveTestDataJson(FileNameJSON)
            Else
                If File.Exists(FileNameJSON) Then
                    FileIO.FileSystem.DeleteFile(FileNameJSON,
                        FileIO.UIOption.OnlyErrorDialogs,
                        FileIO.RecycleOption.SendToRecycleBin,
                        FileIO.UICancelOption.DoNothing)
                End If
            End If
        Catch ex As Exception
            SendStatusMessage(D("Save" & vbNewLine & "test data").Replace(vbNewLine, " ") & ": " & ex.Message, True, True)
            ' On failure the save menu item stays enabled so the user can try again.
            mnuSaveTestData.IsEnabled = True
            Return ex.Message
        End Try
        ' These steps run only after a successful save. The save menu item is disabled once the
        ' test list has been refreshed.
        SetAvDataCurrentTestTitle()
        PopulateTestList()
        mnuSaveTestData.IsEnabled = False
        Return "OK"
    End Function
#End Region

End Class
