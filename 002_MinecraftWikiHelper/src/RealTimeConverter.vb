Imports System.Windows.Data

''' <summary>
''' A DateTimeOffset to this computer's local date and time, such as 2026年12月16日 09:20:26.
''' </summary>
Public Class RealTimeConverter
    Implements IValueConverter
    ''' <summary>
    ''' Value must be a DateTimeOffset.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim time As DateTimeOffset = value
        Return time.LocalDateTime.ToString("yyyy年M月d日 HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' One-way bindings only; converting back throws.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
