' Clamps numeric text to a whole percentage from 0 to 100 in both directions and returns it as a
' string, with null giving "0"; e.g. "45,6" gives 46, "150" gives 100, "-3" gives 0.
Imports System.Globalization
Imports System.Windows.Data

Public Class PercentageConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If IsNothing(value) Then Return "0"
        Return Math.Max(0, Math.Min(CInt(Val(CType(value, String).Replace(",", "."))), 100)).ToString
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If IsNothing(value) Then Return "0"
        Return Math.Max(0, Math.Min(CInt(Val(CType(value, String).Replace(",", "."))), 100)).ToString
    End Function

End Class
