Option Explicit On
Option Strict On
Option Infer Off

Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits Window

End Class
