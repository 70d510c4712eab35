Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup


Partial Public Class MainWindow
	Inherits Window
	Implements IComponentConnector
	Implements IStyleConnector


End Class
