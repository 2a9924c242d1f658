' Maps a bound value to a WPF Visibility. Nothing is always Collapsed. Otherwise the blankness of
' the value's text decides, and any non-null converter parameter inverts the mapping so non-blank
' text shows. ConvertBack returns Nothing.
Imports System.Globalization
Imports System.Windows

Public Class NullValueConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements Windows.Data.IValueConverter.Convert
        If value Is Nothing Then
            Return Visibility.Collapsed
        End If

        ' With no parameter, "" gives Visible and "abc" gives Collapsed. With a parameter, the
        ' results swap.
        Dim str As String = CStr(value)

        If parameter IsNot Nothing Then
            Return If(String.IsNullOrWhiteSpace(str), Visibility.Collapsed, Visibility.Visible)
        End If

        Return If(String.IsNullOrWhiteSpace(str), Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements Windows.Data.IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
