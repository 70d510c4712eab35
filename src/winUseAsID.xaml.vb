' Lets the user choose whose questionnaire ID the questionnaire at the index given in Tag is used
' as. On load, the list gets a default entry first, then a "Family, Given" entry for each other
' questionnaire with both names filled in. The current UseAsID is preselected, or else the
' default. OK writes the choice back to UseAsID, where the default is stored as -1. OK is enabled
' only while the choice differs from the stored value.
Partial Public Class winUseAsID

    ''' <summary>
    ''' This is an index into Test.Contents, taken from Tag in Loaded before Translate reads it.
    ''' </summary>
    Private qIndex As Integer = -1

    Private Sub Translate()

        Title = modRALMEVAN.D("Used by", -1) & " - RALMEVAN by Alex Example"
        lblUseAsID.Content = modRALMEVAN.D("Questionnaire ID:### (originally for $F$, $G$) was used by:", -1).Replace("###", modRALMEVAN.Test.Contents(qIndex).ID.ToString()).Replace("$F$", modRALMEVAN.Test.Contents(qIndex).Student.FamilyName).Replace("$G$", modRALMEVAN.Test.Contents(qIndex).Student.GivenName)
        lblOK.Content = modRALMEVAN.D("_OK", -1)
        lblCancel.Content = modRALMEVAN.D("_Cancel", -1)

    End Sub

    Private Function UseAs() As Integer

        UseAs = -1
        If IsNothing(cboUseAsID.SelectedItem) = False Then
            For Each qC As QuestionnaireContents In modRALMEVAN.Test.Contents
                ' Matching is by display text, so when two students share a name the later entry
                ' in Contents wins.
                If IsNothing(qC.Student) = False AndAlso cboUseAsID.SelectedItem.ToString() = qC.Student.FamilyName & ", " & qC.Student.GivenName Then
                    UseAs = qC.ID
                End If
            Next
        End If

    End Function

    Private Sub winUseAsID_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Dim qIndex2 As Integer, PreselectIndex As Integer = -1

        qIndex = CType(Me.Tag, Integer)
        Translate()
        cboUseAsID.Items.Add(modRALMEVAN.D("Default ($F$, $G$)", -1).Replace("$F$", modRALMEVAN.Test.Contents(qIndex).Student.FamilyName).Replace("$G$", modRALMEVAN.Test.Contents(qIndex).Student.GivenName))
        For qIndex2 = 0 To modRALMEVAN.Test.Contents.Count - 1
            ' Skips the questionnaire itself, compared by ID, and any entry without both names.
            If modRALMEVAN.Test.Contents(qIndex2).ID <> modRALMEVAN.Test.Contents(qIndex).ID AndAlso IsNothing(modRALMEVAN.Test.Contents(qIndex2).Student) = False _
             AndAlso modRALMEVAN.Test.Contents(qIndex2).Student.FamilyName <> "" AndAlso modRALMEVAN.Test.Contents(qIndex2).Student.GivenName <> "" Then
                cboUseAsID.Items.Add(modRALMEVAN.Test.Contents(qIndex2).Student.FamilyName & ", " & modRALMEVAN.Test.Contents(qIndex2).Student.GivenName)
                ' The item just added sits at Count - 1, so this records its position.
                If modRALMEVAN.Test.Contents(qIndex2).ID = modRALMEVAN.Test.Contents(qIndex).UseAsID Then PreselectIndex = cboUseAsID.Items.Count - 1
            End If
        Next
        ' The default entry is always added first, so this falls back to index 0.
        If PreselectIndex < 0 AndAlso cboUseAsID.Items.Count > 0 Then PreselectIndex = 0
        If PreselectIndex >= 0 Then cboUseAsID.SelectedIndex = PreselectIndex
        cmdCancel.Focus()

    End Sub

    Private Sub OK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdOK.Click

        modRALMEVAN.Test.Contents(qIndex).UseAsID = UseAs()
        Me.DialogResult = True
        Me.Close()

    End Sub

    Private Sub UseAsID_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboUseAsID.SelectionChanged

        ' For example, a stored -1 with the default entry selected leaves OK disabled.
        cmdOK.IsEnabled = (UseAs() <> modRALMEVAN.Test.Contents(qIndex).UseAsID)

    End Sub

End Class
