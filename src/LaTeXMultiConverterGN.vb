Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Same inputs and checks as LaTeXMultiConverterFN, but a positive integer blanks the text instead
''' of pointing to an ID.
''' </summary>
Public Class LaTeXMultiConverterGN
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If IsNothing(values) OrElse values.Count <> 2 Then Return Nothing
        Dim myret As String
        ' A null second value converts to 0 and shows the text, e.g. ("Anna", 0) gives "Anna" and
        ' ("Anna", 2) gives "".
        If values(0)?.ToString <> "{DependencyProperty.UnsetValue}" AndAlso values(1)?.ToString <> "{DependencyProperty.UnsetValue}" Then
            If CInt(values(1)) > 0 Then
                myret = ""
            Else
                myret = CType(values(0), String)
            End If
        Else
            Return Nothing
        End If
        Return myret
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        If IsNothing(value) Then Return Nothing
        Return {CType(value, String)}
    End Function
End Class
