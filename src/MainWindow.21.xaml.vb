Option Strict Off
Imports System.Printing
Imports System.Text.Json
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports DirectShowLib
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure
Imports Emgu.CV.Util
Imports Emgu.CV.XImgproc

Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
