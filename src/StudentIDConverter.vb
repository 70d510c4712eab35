' A WPF binding converter that returns a student ID unchanged when its leading number rounds into
' 1 to 999, and an empty string otherwise, in both directions.
Option Explicit On
Option Strict On
Imports System.Globalization
Imports System.Windows.Data

Public Class StudentIDConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        If IsNothing(value) Then
            Return Nothing
        Else
            ' Val reads only the leading number, so "42abc" is kept, while "abc" (0), "0.4"
            ' (rounds to 0) and "1000" all become "".
            If CInt(Val(CStr(value))) <= 0 Or CInt(Val(CStr(value))) > 999 Then
                Return ""
            Else
                Return CStr(value)
            End If
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If IsNothing(value) Then
            Return Nothing
        Else
            ' Math.Round rounds halves to even, as CInt does, so 0.5 is blanked and 1.5 is kept.
            If Math.Round(Val(CStr(value))) <= 0 Or Math.Round(Val(CStr(value))) > 999 Then
                Return ""
            Else
                Return CStr(value)
            End If
        End If
    End Function

End Class
