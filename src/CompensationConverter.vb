' Multi-binding converter that shows the smaller of two numeric values, floored at zero, and
' displays zero as blank.
Imports System.Globalization
Imports System.Windows.Data

Public Class CompensationConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim myret As String = ""
        If IsNothing(values) Then Return myret
        If values.Count <> 2 Then Return myret
        If IsNothing(values(0)) OrElse IsNothing(values(1)) Then Return myret
        ' Both values must be resolved and non-empty; commas become points so Val reads either
        ' style, e.g. "7,5" and "6" give "6", while "-2" and "3" give 0 and thus "".
        If values(0).ToString <> "{DependencyProperty.UnsetValue}" AndAlso values(1).ToString <> "{DependencyProperty.UnsetValue}" AndAlso
                Not String.IsNullOrEmpty(values(0).ToString) AndAlso
                Not String.IsNullOrEmpty(values(1).ToString) Then
            myret = Format(Math.Max(0, Math.Min(Val(CType(values(0), String).Replace(",", ".")), Val(CType(values(1), String).Replace(",", ".")))), "")
        End If
        If myret = "0" Then myret = ""
        Return myret
    End Function

    ''' <summary>
    ''' Returns a single integer, rounded by CInt, e.g. "6,7" gives 7.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        If IsNothing(value) Then Return Nothing
        Return {CInt(Val(CType(value, String).Replace(",", ".")))}
    End Function

End Class
