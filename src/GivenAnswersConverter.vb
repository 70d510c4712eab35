' Value converter for answer text: display goes through GAPublicConverter, and either direction
' returns Nothing unless a string value meets a String target.
Imports System.Globalization
Imports System.Windows.Data

Public Class GivenAnswersConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType IsNot GetType(String) Or IsNothing(TryCast(value, String)) Then Return Nothing
        Return GAPublicConverter(CType(value, String), Nothing)
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If targetType IsNot GetType(String) Or IsNothing(TryCast(value, String)) Then Return Nothing
        ' Editing back strips "|", turns "×" into "0" and spaces and backslashes into "_", e.g.
        ' "a|b ×" becomes "ab_0".
        Return CType(value, String).Replace("|", "").Replace("×", "0").Replace(" ", "_").Replace("\", "_")
    End Function
End Class
