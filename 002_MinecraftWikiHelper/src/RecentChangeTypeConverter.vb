Imports System.Windows.Data

''' <summary>
''' True (the change created a page), 新页面; False, 编辑.
''' </summary>
Public Class RecentChangeTypeConverter
    Implements IValueConverter
    ''' <summary>
    ''' Value must convert to Boolean, and Nothing counts as False.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim isNewPage As Boolean = value
        Return If(isNewPage, "新页面", "编辑")
    End Function

    ''' <summary>
    ''' One-way bindings only; converting back throws.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
