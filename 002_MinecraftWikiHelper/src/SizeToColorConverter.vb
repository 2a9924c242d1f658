' Turns an integer bound value into a brush chosen by its sign. A new brush is created on every
' call.
Imports System.Windows.Data
Imports System.Windows.Media

''' <summary>
''' Less than 0, return DarkRed; equals 0, Gray; Greater than 0, DarkGreen.
''' </summary>
Public Class SizeToColorConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' The Object is converted to Integer implicitly: Nothing becomes 0 and so gives gray,
        ' while a non-numeric value throws.
        Dim size As Integer = value
        If size < 0 Then
            Return New SolidColorBrush(Color.FromRgb(&H8B, &H0, &H0))
        ElseIf size = 0 Then
            Return New SolidColorBrush(Colors.Gray)
        Else
            Return New SolidColorBrush(Color.FromRgb(&H0, &H64, &H0))
        End If
    End Function

    ''' <summary>
    ''' Only one-way bindings are supported, and a two-way binding through this converter throws.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
