Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Variables of 'Questions Database Panel'"

#End Region

End Class
