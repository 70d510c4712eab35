' Dialog that lets the user pick a subject, a year and a destination folder, then hands them back
' as a three-string tuple through a dependency property. When content first renders it sets
' translated captions, scans course subfolders for TestData.xml files and fills both combo boxes
' with distinct subjects and years. The folder label always ends with a "..." suffix, which the
' folder button and OK both remove by cutting the last three characters. OK sets the dialog result
' and the tuple before closing.
Imports System.Windows
Imports System.Windows.Forms
Imports Path = System.IO.Path
Imports Directory = System.IO.Directory
Imports File = System.IO.File

Public Class winRecords


    ''' <summary>
    ''' Defaults to three empty strings, so reading it after the dialog closes without OK gives
    ''' empty values.
    ''' </summary>
    Public Shared ReadOnly ResultTupleProperty As DependencyProperty = DependencyProperty.Register("ResultTuple", GetType(Tuple(Of String, String, String)), GetType(winRecords), New FrameworkPropertyMetadata(New Tuple(Of String, String, String)("", "", ""), FrameworkPropertyMetadataOptions.None))
    Public Property ResultTuple As Tuple(Of String, String, String)
        Get
            Return GetValue(ResultTupleProperty)
        End Get
        Set(value As Tuple(Of String, String, String))
            SetValue(ResultTupleProperty, value)
        End Set
    End Property

    Private Sub Translate()
        ' Line breaks in the translated text are replaced with spaces for the one-line title.
        Title = D("Save records" & vbCrLf & "of selected" & vbCrLf & "students").Replace(vbCrLf, " ") & " - RALMEVAN by John Smith"
        lblSubject.Content = D("Subject:")
        lblYear.Content = D("Year:")
        lblDestinationDirectory.Content = D("Destination folder:")
        lblOK.Content = D("_OK")
        lblCancel.Content = D("_Cancel")
    End Sub

    Private Sub winRecords_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered

        Translate()
        lblDirectory.Content = Options.PathCourse & "..."

        cboSubject.Items.Clear()
        cboYear.Items.Clear()

        Dim path As String
        ' Only subfolders matching the wildcard pattern are scanned, and those without
        ' TestData.xml are skipped.
        For Each path In IO.Directory.EnumerateDirectories(Options.PathCourse, "ESCVtest ?.??")
            ' Adds the trailing backslash so the file name joins the folder path correctly.
            If Not path.EndsWith("\") Then path += "\"
            Dim TDxml As String = path & "TestData.xml"
            If IO.File.Exists(TDxml) Then
                Dim TestData As TestData = LoadAndConvertTestData(TDxml, "OK")
                ' The Contains checks keep each subject and year listed once, even when several
                ' folders share them.
                If Not cboSubject.Items.Contains(TestData.Subject) Then cboSubject.Items.Add(TestData.Subject)
                If Not cboYear.Items.Contains(TestData.Year) Then cboYear.Items.Add(TestData.Year)
            End If
        Next

        If cboSubject.Items.Count > 0 Then cboSubject.SelectedIndex = 0

        If cboYear.Items.Count > 0 Then cboYear.SelectedIndex = 0

    End Sub

    Private Sub cmdDirectory_Click(sender As Object, e As RoutedEventArgs) Handles cmdDirectory.Click

        ' select a folder
        Using dlg As New FolderBrowserDialog
            dlg.Description = D("Save the records of the selected students in this folder:")
            ' Cuts the "..." suffix to recover the path; for example "C:\Course\..." gives
            ' "C:\Course\".
            dlg.SelectedPath = Strings.Left(lblDirectory.Content, Len(lblDirectory.Content) - 3)
            dlg.ShowNewFolderButton = True

            If dlg.ShowDialog() = Forms.DialogResult.OK Then
                Dim path As String = dlg.SelectedPath
                If Not String.IsNullOrEmpty(path) Then
                    ' The label changes only for an existing folder, so a cancelled or empty
                    ' choice keeps the previous path.
                    If IO.Directory.Exists(path) Then
                        If Not path.EndsWith("\") Then path += "\"
                        lblDirectory.Content = path & "..."
                    End If
                End If
            End If
        End Using

    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        Me.DialogResult = True
        ' The tuple holds subject, year and folder in that order, and the folder keeps its
        ' trailing backslash.
        ResultTuple = New Tuple(Of String, String, String)(cboSubject.Text, cboYear.Text, Strings.Left(lblDirectory.Content, Len(lblDirectory.Content) - 3))
        Me.Close()
    End Sub

    Private Sub cbo_TextChanged(sender As Object, e As RoutedEventArgs)
        ' OK is enabled only while both combo boxes contain text.
        cmdOK.IsEnabled = Not String.IsNullOrEmpty(cboSubject.Text) And Not String.IsNullOrEmpty(cboYear.Text)
    End Sub

End Class
