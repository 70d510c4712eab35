''' <summary>
''' 
''' </summary>
''' <remarks>
''' List specific for RALMEVAN
''' </remarks>
<Serializable()> Public Class StudentData
    Implements System.ComponentModel.INotifyPropertyChanged
    Implements System.IComparable

    Private CompensationValue As Integer = 0
    ''' <summary>
    ''' The names start as "" rather than Nothing, so CompareTo can call Trim on a fresh instance.
    ''' </summary>
    Private FamilyNameValue As String = ""
    Private GivenNameValue As String = ""
    Private StatusValue As Integer = 0
    Private UseAlternativeFontValue As Boolean = False
    Private WithdrawnValue As Boolean = False


    Public Property Compensation As Integer
        Get
            Return CompensationValue
        End Get
        Set(ByVal value As Integer)
            If CompensationValue <> value Then
                CompensationValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property FamilyName As String
        Get
            Return FamilyNameValue
        End Get
        Set(ByVal value As String)
            ' Visual Basic treats Nothing and "" as equal here. Assigning Nothing to a name that
            ' is still "" keeps the "" and raises nothing.
            If FamilyNameValue <> value Then
                FamilyNameValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property GivenName As String
        Get
            Return GivenNameValue
        End Get
        Set(ByVal value As String)
            If GivenNameValue <> value Then
                GivenNameValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property Status As Integer
        Get
            Return StatusValue
        End Get
        Set(ByVal value As Integer)
            If StatusValue <> value Then
                StatusValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property UseAlternativeFont As Boolean
        Get
            Return UseAlternativeFontValue
        End Get
        Set(ByVal value As Boolean)
            If UseAlternativeFontValue <> value Then
                UseAlternativeFontValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Property Withdrawn As Boolean
        Get
            Return WithdrawnValue
        End Get
        Set(ByVal value As Boolean)
            If WithdrawnValue <> value Then
                WithdrawnValue = value
                NotifyPropertyChanged()
            End If
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        ' Each property is assigned its own field's value, so the setter guards see no change and
        ' no PropertyChanged is raised.
        Compensation = CompensationValue
        FamilyName = FamilyNameValue
        GivenName = GivenNameValue
        Status = StatusValue
        UseAlternativeFont = UseAlternativeFontValue
        Withdrawn = WithdrawnValue
    End Sub

    Public Sub New(ByVal compensation As Integer, ByVal familyName As String, ByVal givenName As String, ByVal status As Integer, ByVal useAlternativeFont As Boolean, ByVal withdrawn As Boolean)
        MyBase.New()
        Me.Compensation = compensation
        Me.FamilyName = familyName
        Me.GivenName = givenName
        Me.Status = status
        Me.UseAlternativeFont = useAlternativeFont
        Me.Withdrawn = withdrawn
    End Sub

    Public Overrides Function toString() As String
        ' There is no trailing line break after Withdrawn. QuestionnaireContents.toString adds one
        ' after it.
        Return "Compensation: " & Compensation.ToString & vbCrLf & _
               "FamilyName: " & FamilyName & vbCrLf & _
               "GivenName: " & GivenName & vbCrLf & _
               "Status: " & Status.ToString & vbCrLf & _
               "UseAlternativeFont: " & UseAlternativeFont.ToString & vbCrLf & _
               "Withdrawn: " & Withdrawn.ToString
    End Function

    ''' <summary>
    ''' The sort keys are family name, then given name, both trimmed and lowercased with invariant
    ''' rules. Ties are broken by Compensation ascending, then UseAlternativeFont False before True,
    ''' then Withdrawn False before True. Status is never compared, so two students differing only
    ''' in Status return 0. Example: "  Smith"/"anna" against "smith"/"Bob" ties on family name,
    ''' then "anna" &lt; "bob" gives -1.
    ''' </summary>
    Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' obj must be a non-null StudentData, or CType throws an InvalidCastException. Both
        ' objects also need non-null names. The string < and > operators follow the project's
        ' Option Compare setting.
        If FamilyName.Trim.ToLowerInvariant < CType(obj, StudentData).FamilyName.Trim.ToLowerInvariant Then
            Return -1
        ElseIf FamilyName.Trim.ToLowerInvariant > CType(obj, StudentData).FamilyName.Trim.ToLowerInvariant Then
            Return 1
        ElseIf GivenName.Trim.ToLowerInvariant < CType(obj, StudentData).GivenName.Trim.ToLowerInvariant Then
            Return -1
        ElseIf GivenName.Trim.ToLowerInvariant > CType(obj, StudentData).GivenName.Trim.ToLowerInvariant Then
            Return 1
        ElseIf Compensation < CType(obj, StudentData).Compensation Then
            Return -1
        ElseIf Compensation > CType(obj, StudentData).Compensation Then
            Return 1
        ElseIf UseAlternativeFont = False And CType(obj, StudentData).UseAlternativeFont Then
            Return -1
        ElseIf UseAlternativeFont And CType(obj, StudentData).UseAlternativeFont = False Then
            Return 1
        ElseIf Withdrawn = False And CType(obj, StudentData).Withdrawn Then
            Return -1
        ElseIf Withdrawn And CType(obj, StudentData).Withdrawn = False Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Occurs when a property value changes.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Notifies the property changed.
    ''' </summary>
    ''' <param name="propertyName">Name of the property.</param>
    Private Sub NotifyPropertyChanged(Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

End Class
