' Holds two plain data types: a point tagged with an orientation flag and a double, and a
' serializable set of program settings with defaults. Both override ToString to build multi-line
' text, one "Name: value" pair per line joined with vbCrLf. The settings defaults are evaluated
' each time an instance is constructed. Some of them therefore depend on the current culture,
' working directory and desktop folder at that moment. The two types share no state.
Imports System.Drawing
Imports System.IO.Ports

Public Class HoughSpacePoint

	''' <summary>
	''' Assigns the three properties as given, with no checks on their values.
	''' </summary>
	Public Sub New(horizontal As Boolean, p As PointF, z As Double)
		Me.Horizontal = horizontal
		Me.P = p
		Me.Z = z
	End Sub
	Public Overrides Function ToString() As String
		' Z is rounded only in the text, to three decimals using the current culture's separator,
		' so a Z of 0.12345 shows as "0.123".
		Return "Horizontal: " & Me.Horizontal.ToString & vbCrLf & "P: " & Me.P.ToString & vbCrLf & "Z: " & Format(Me.Z, "0.000") & vbCrLf
	End Function
	Public Property Horizontal As Boolean
	Public Property P As PointF
	Public Property Z As Double
End Class
<Serializable>
Public Class ProgramOptions
	Public Property AskForSignature As Boolean = True
	Public Property AveragesFormat As String = "0.00"
	''' <summary>
	''' ToString reads X as a month and Y as a day, so the default (9, 15) prints as "Sep-15" in an
	''' English culture; an X outside 1–12 makes the DateTime constructor throw there.
	''' </summary>
	Public Property BeginningOfYear As New Point(9, 15)
	Public Property CameraFilterAutogamma As Boolean = False
	Public Property CameraFilterPowerHistogram As Double = 0
	Public Property CameraFilterStretchHistogram As Boolean = False
	Public Property ClearLogOnStartup As Boolean = True
	Public Property DefaultMarks As Double() = {1, 3, 6, 10}
	Public Property DefaultMarksStep As Double = 0.1
	Public Property FTPESCVPath As String = "ftp://"
	Public Property FTPPassword As String = ""
	Public Property FTPUsername As String = ""
	Public Property FTPVerified As Boolean = False
	Public Property HTMLindex As String = "index.html"
	Public Property ImagesSource As String = "LocalImages"
	''' <summary>
	''' Evaluated per instance: "IT" when the current culture's two-letter language is "it",
	''' otherwise "EN".
	''' </summary>
	Public Property Language As String = If(Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName = "it", "IT", "EN")
	Public Property LaTeXArguments As String = ""
	Public Property LaTeXCompilationCycles As Integer = 2
	Public Property LaTeXCompiler As String = "pdflatex.exe"
	Public Property LaTeXExtension As String = ".tex"
	Public Property LaTeXSaveSource As Boolean = False
	Public Property LaTeXShowCompilation As Boolean = False
	Public Property LevelsFilter As New List(Of Integer)
	Public Property ManagerColumnsWidthRatio As Double = 1.6
	Public Property MergingMode As Integer = 0
	''' <summary>
	''' Replace collapses the doubled backslash that appears when the working directory already ends
	''' in one, so a root of "C:\" gives "C:\Assets\" rather than "C:\\Assets\".
	''' </summary>
	Public Property PathAssets As String = (Environment.CurrentDirectory & "\Assets\").Replace("\\", "\")
	Public Property PathCourse As String = "DefaultCourse"
	Public Property PathHTMLEditor As String = "notepad.exe"
	''' <summary>
	''' Taken from the current user's desktop folder when the instance is created.
	''' </summary>
	Public Property PathScans As String = My.Computer.FileSystem.SpecialDirectories.Desktop
	Public Property PublishAssessedOnly As Boolean = True
	Public Property ReportUseColours As Boolean = True
	Public Property ShowAveragesIndexes As Boolean = True
	Public Property Subject As String = ""
	Public Property SuggestEquivalentDispensation As Boolean = False
	Public Property TCPClearLogOnStartup As Boolean = True
	Public Property TCPIPAddress As String = ""
	Public Property TCPPort As Integer = 60622
	Public Property TCPServerStarted As Boolean = False
	Public Property TCPStartServerOnStartup As Boolean = False
	Public Property TermsAverages As Boolean = True
	Public Property TermsAveragesOnly As Boolean = True
	Public Property TermsAveragesIncludeLast As Boolean = False
	Public Property TrashRawScans As Boolean = True
	Public Property UserAddress As String = ""
	Public Property UserPassword As String = ""
	Public Property UserName As String = ""

	Public Overrides Function ToString() As String

		Dim text As String = "AskForSignature: " & Me.AskForSignature.ToString & vbCrLf &
			"AveragesFormat: " & Me.AveragesFormat & vbCrLf &
			"BeginningOfYear: " & Format(New DateTime(1970, Me.BeginningOfYear.X, 11), "MMM") & "-" & Format(Me.BeginningOfYear.Y, "00") & vbCrLf &
			"CameraFilterAutogamma: " & Me.CameraFilterAutogamma.ToString & vbCrLf &
			"CameraFilterPowerHistogram: " & Format(Me.CameraFilterPowerHistogram, "0.##") & vbCrLf &
			"CameraFilterStretchHistogram: " & Me.CameraFilterStretchHistogram.ToString & vbCrLf &
			"ClearLogOnStartup: " & Me.ClearLogOnStartup.ToString & vbCrLf &
			"DefaultMarks:"
		' Joins the marks with " - ", skipping the separator after the last one; the defaults
		' print "1.000 - 3.000 - 6.000 - 10.000", and an empty array prints nothing after the
		' label.
		For i As Integer = 0 To Me.DefaultMarks.Count - 1
			text &= Format(Me.DefaultMarks(i), "0.000")
			If i < Me.DefaultMarks.Count - 1 Then text &= " - "
		Next
		text &= vbCrLf &
			"DefaultMarksStep: " & Format(Me.DefaultMarksStep, "0.000") & vbCrLf &
			"FTPESCVPath: " & Me.FTPESCVPath & vbCrLf &
			"FTPPassword: " & Me.FTPPassword & vbCrLf &
			"FTPUsername: " & Me.FTPUsername & vbCrLf &
			"FTPVerified: " & Me.FTPVerified.ToString & vbCrLf &
			"HTMLindex: " & Me.HTMLindex & vbCrLf &
			"ImagesSource: " & Me.ImagesSource & vbCrLf &
			"Language: " & Me.Language & vbCrLf &
			"LaTeXArguments: " & Me.LaTeXArguments & vbCrLf &
			 "LaTeXCompilationCycles: " & Me.LaTeXCompilationCycles.ToString & vbCrLf &
			"LaTeXCompiler: " & Me.LaTeXCompiler & vbCrLf &
			"LaTeXExtension: " & Me.LaTeXExtension & vbCrLf &
			"LaTeXSaveSource: " & Me.LaTeXSaveSource.ToString & vbCrLf &
			"LaTeXShowCompilation: " & Me.LaTeXShowCompilation.ToString & vbCrLf &
			"LevelsFilter: "

		' A list that is Nothing prints "*", while an empty list prints nothing after the label,
		' so the two cases stay distinguishable in the text.
		If IsNothing(Me.LevelsFilter) Then
			text &= "*"
		Else
			For Each lv As Integer In Me.LevelsFilter
				text = text & Format(lv, "") & ", "
			Next

			' Every level is appended with a trailing ", ", so the last one is cut off here; for
			' example, {1, 2} ends up as "1, 2".
			If text.EndsWith(", ") Then
				text = Left(text, Len(text) - 2)
			End If
		End If

		' The width ratio is shown with at most one decimal, so the default 1.6 prints as "1.6"
		' and a value of 1.65 would be rounded.
		text = text & vbCrLf & "ManagerColumnsWidthRatio:" & Format(Me.ManagerColumnsWidthRatio, "0.#") & vbCrLf &
			"MergingMode: " & Me.MergingMode.ToString & vbCrLf &
			"PathAssets: " & Me.PathAssets & vbCrLf &
			"PathCourse: " & Me.PathCourse & vbCrLf &
			"PathHTMLEditor: " & Me.PathHTMLEditor & vbCrLf &
			"PathScans: " & Me.PathScans & vbCrLf &
			"PublishAssessedOnly: " & Me.PublishAssessedOnly.ToString & vbCrLf &
			"ReportUseColours: " & Me.ReportUseColours.ToString & vbCrLf &
			"ShowAveragesIndexes: " & Me.ShowAveragesIndexes.ToString & vbCrLf &
			"Subject: " & Me.Subject & vbCrLf &
			"SuggestEquivalentDispensation: " & Me.SuggestEquivalentDispensation.ToString & vbCrLf &
			"TCPClearLogOnStartup: " & Me.TCPClearLogOnStartup.ToString & vbCrLf &
			"TCPIPAddress: " & Me.TCPIPAddress & vbCrLf &
			"TCPPort: " & Me.TCPPort & vbCrLf &
			"TCPServerStarted: " & Me.TCPServerStarted.ToString & vbCrLf &
			"TCPStartServerOnStartup: " & Me.TCPStartServerOnStartup.ToString & vbCrLf &
			"TermsAverages: " & Me.TermsAverages.ToString & vbCrLf &
			"TermsAveragesIncludeLast: " & Me.TermsAveragesIncludeLast.ToString & vbCrLf &
			"TermsAveragesOnly: " & Me.TermsAveragesOnly.ToString & vbCrLf &
			"TrashRawScans: " & Me.TrashRawScans.ToString & vbCrLf &
			"UserAddress: " & Me.UserAddress & vbCrLf &
			"UserPassword: " & Me.UserPassword & vbCrLf &
			"UserName: " & Me.UserName & vbCrLf

		' Unlike the ToString of the point type, which only formats values, this text covers every
		' property and ends with a vbCrLf after the last pair.
		Return text
	End Function
End Class
