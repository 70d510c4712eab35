' Keeps a question's activation flag, category, conflict count, ID and text in a WPF UIElement so
' that Activated can be a dependency property that bindings update in both directions by default.
' The other four values are plain fields, and the constructor sets all five.
Option Explicit On
Option Strict On
Imports System.Windows


Public Class QuestionMerger
    Inherits UIElement

    ''' <summary> Activated AS Boolean </summary>
    Public Shared ReadOnly ActivatedProperty As DependencyProperty = _
    DependencyProperty.Register( _
        "Activated", _
        GetType(Boolean), _
        GetType(QuestionMerger), _
        New FrameworkPropertyMetadata( _
            True, _
            FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' Activated goes through SetValue, which puts a local value for this instance in place of the
    ''' registered default of True.
    ''' </summary>
    Public Sub New(activated As Boolean, category As String, conflicts As Integer, iD As String, question As String)
        Me.Activated = activated
        Me.Category = category
        Me.Conflicts = conflicts
        Me.ID = iD
        Me.Question = question
    End Sub

    Public Overrides Function ToString() As String
        Return _
            "Activated: " & Activated.ToString & vbCrLf _
            & "Category: " & Category & vbCrLf _
            & "Conflicts: " & Conflicts.ToString & vbCrLf _
            & "ID: " & ID & vbCrLf _
            & "Question: " & Question & vbCrLf
    End Function

    ''' <summary>
    ''' Stored in the dependency property rather than in a field, so a binding with no explicit Mode
    ''' updates it both ways; CBool unboxes the stored Object, as Option Strict requires.
    ''' </summary>
    Public Property Activated As Boolean
        Get
            Return CBool(GetValue(ActivatedProperty))
        End Get
        Set(value As Boolean)
            SetValue(ActivatedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Plain fields like this one report no change to bindings, unlike Activated.
    ''' </summary>
    Private _Category As String
    Public Property Category As String
        Get
            Return _Category
        End Get
        Set(value As String)
            _Category = value
        End Set
    End Property

    Private _Conflicts As Integer
    Public Property Conflicts As Integer
        Get
            Return _Conflicts
        End Get
        Set(value As Integer)
            _Conflicts = value
        End Set
    End Property

    Private _ID As String
    Public Property ID As String
        Get
            Return _ID
        End Get
        Set(value As String)
            _ID = value
        End Set
    End Property

    Private _Question As String
    Public Property Question As String
        Get
            Return _Question
        End Get
        Set(value As String)
            _Question = value
        End Set
    End Property

End Class
