' Pass-through converter: in both directions a string value bound to a String target comes back
' unchanged, while a non-string value or another target type yields Nothing.
Imports System.Globalization
Imports System.Windows.Data

Public Class LaTeXConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(String) Or IsNothing(TryCast(value, String)) Then Return Nothing
        Return CType(value, String)
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If targetType IsNot GetType(String) Or IsNothing(TryCast(value, String)) Then Return Nothing
        Return CType(value, String)
    End Function
End Class
