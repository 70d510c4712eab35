Option Explicit On

Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure
Imports System.Text.Json
Imports System.Drawing.Imaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Xml.Serialization

Partial Public Class MainWindow
    Inherits Window
End Class
