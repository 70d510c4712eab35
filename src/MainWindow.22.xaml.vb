Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports Emgu.CV
Imports Microsoft.Win32
Imports RALMEVAN.MainWindow


Partial Public Class MainWindow
    Inherits Window
    Implements IComponentConnector, IStyleConnector

End Class
