Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports Emgu.CV
Imports Emgu.CV.CvEnum

Partial Public Class MainWindow
Inherits System.Windows.Window

#Region "Declarations"
    'Database

    'Manager
    ''' <summary>
    ''' A Const is substituted at compile time wherever it is used, so changing it needs a rebuild
    ''' of every place that reads it.
    ''' </summary>
    Private Const T_FirstCamera As Integer = 5
    ''' <summary>
    ''' Compile-time constant, substituted wherever it is used.
    ''' </summary>
    Private Const T_MaxManualQuestions As Integer = 400

#End Region

End Class
