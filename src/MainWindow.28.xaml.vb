' Declares, inside the main window class, a private structure of three integer counters named
' Empty, OK and No, which can be grouped into one statistics value.
Imports System.Drawing.Printing
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization.Metadata
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup


Partial Public Class MainWindow
    Inherits Window


    Private Structure TestStatistics
        Dim Empty As Integer
        Dim OK As Integer
        Dim No As Integer
    End Structure
End Class
