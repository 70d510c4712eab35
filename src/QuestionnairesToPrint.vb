' Pairs a questionnaire's ID or name and an index with an Activated flag, held in a WPF UIElement
' so that Activated is a dependency property that binds two-way by default. The constructor sets
' all three values.
Option Explicit On
Option Strict On
Imports System.Windows


Public Class QuestionnairesToPrint
    Inherits UIElement

    ''' <summary> Activated AS Boolean </summary>
    Public Shared ReadOnly ActivatedProperty As DependencyProperty = _
    DependencyProperty.Register( _
        "Activated", _
        GetType(Boolean), _
        GetType(QuestionnairesToPrint), _
        New FrameworkPropertyMetadata( _
            True, _
            FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Sub New(activated As Boolean, iDOrName As String, index As Integer)
        Me.Activated = activated
        Me.IDOrName = iDOrName
        Me.Index = index
    End Sub

    Public Overrides Function ToString() As String
        Return _
            "Activated: " & Activated.ToString & vbCrLf _
            & "IDOrName: " & IDOrName & vbCrLf _
            & "Index: " & Index.ToString & vbCrLf
    End Function

    ''' <summary>
    ''' Reads and writes both go through the registered ActivatedProperty, so a two-way binding and
    ''' this property see the same stored value.
    ''' </summary>
    Public Property Activated As Boolean
        Get
            Return CBool(GetValue(ActivatedProperty))
        End Get
        Set(value As Boolean)
            SetValue(ActivatedProperty, value)
        End Set
    End Property

    Private _IDOrName As String
    Public Property IDOrName As String
        Get
            Return _IDOrName
        End Get
        Set(value As String)
            _IDOrName = value
        End Set
    End Property

    Private _Index As Integer
    Public Property Index As Integer
        Get
            Return _Index
        End Get
        Set(value As Integer)
            _Index = value
        End Set
    End Property

End Class
