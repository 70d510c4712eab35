' Multi-binding converter that formats the first value only when the second is resolved and
' non-empty; an optional third value can blank the result.
Imports System.Globalization
Imports System.Windows.Data

Public Class NumberMultiConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim myret As String = ""
        If IsNothing(values) Then Return Nothing
        If values.Count < 2 Or values.Count > 3 Then Return Nothing
        If values(0) IsNot Nothing AndAlso values(1) IsNot Nothing AndAlso
                values(0).ToString <> "{DependencyProperty.UnsetValue}" AndAlso values(1).ToString <> "{DependencyProperty.UnsetValue}" AndAlso
                Not String.IsNullOrEmpty(values(1).ToString) Then
            myret = Format(Val(CType(values(0), String).Replace(",", ".")), "")
        End If
        ' If the third binding is unresolved, only a zero result is blanked; if resolved, a null
        ' or zero third value blanks it, e.g. ("4", "x", "0") gives "".
        If values.Count = 3 Then
            If values(2) IsNot Nothing AndAlso values(2).ToString = "{DependencyProperty.UnsetValue}" Then
                If Val(myret.Replace(",", ".")) = 0 Then myret = ""
            Else
                If values(2) Is Nothing OrElse Val(CType(values(2), String).Replace(",", ".")) = 0 Then myret = ""
            End If
        End If
        Return myret
    End Function

    ''' <summary>
    ''' Returns one integer rounded by CInt.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        If IsNothing(value) Then Return Nothing
        Return {CInt(Val(CType(value, String).Replace(",", ".")))}
    End Function

End Class
