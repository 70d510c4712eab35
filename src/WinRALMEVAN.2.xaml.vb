' Loads the window's XAML markup at most once, using a loaded flag.
Imports Emgu.CV

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private _contentLoaded As Boolean


    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/RALMEVAN;component/winescv.xaml", System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub


End Class
