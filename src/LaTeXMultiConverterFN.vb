' Multi-binding converter taking a text and an integer: a positive integer yields an arrow, the
' result of D("ID:", -1) and the number, otherwise the text itself is shown.
Imports System.Globalization
Imports System.Windows.Data

Public Class LaTeXMultiConverterFN
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If IsNothing(values) OrElse values.Count <> 2 Then Return Nothing
        Dim myret As String
        ' Unresolved bindings give Nothing; a null value passes this test, and a null integer
        ' converts to 0, selecting the text, e.g. ("Rossi", 3) shows the arrow and 3.
        If values(0)?.ToString <> "{DependencyProperty.UnsetValue}" AndAlso values(1)?.ToString <> "{DependencyProperty.UnsetValue}" Then
            If CInt(values(1)) > 0 Then
                myret = "  → " & D("ID:", -1) & CInt(values(1)).ToString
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
