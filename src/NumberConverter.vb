' Normalises numeric text, letting a lone "-" through in both directions; commas count as decimal
' points, and zero displays blank but converts back as "0".
Imports System.Globalization
Imports System.Windows.Data

Public Class NumberConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If IsNothing(value) Then Return Nothing
        If Trim(CType(value, String)) = "-" Then Return "-"
        ' Val stops at the first non-numeric character, so "3,5kg" formats 3.5 while "abc" reads 0
        ' and shows "".
        If Val(CType(value, String).Replace(",", ".")) <> 0 Then
            Return Format(Val(CType(value, String).Replace(",", ".")), "")
        Else
            Return ""
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If IsNothing(value) Then Return Nothing
        If Trim(CType(value, String)) = "-" Then Return "-"
        Return Format(Val(CType(value, String).Replace(",", ".")), "")
    End Function

End Class
