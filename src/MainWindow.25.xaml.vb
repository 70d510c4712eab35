Imports System.IO.Compression
Imports System.Printing
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Partial Public Class MainWindow

    Inherits Window
    Implements IComponentConnector, IStyleConnector

End Class
