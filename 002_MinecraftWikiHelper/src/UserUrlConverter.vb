Imports System.Windows.Data

''' <summary>
''' A user name to the address of its user page on the wiki the app uses.
''' </summary>
Public Class UserUrlConverter
    Implements IValueConverter
    ''' <summary>
    ''' Value must be a String; spaces become underscores. Nothing gives Nothing.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim name As String = value
        If name Is Nothing Then Return Nothing
        Return New Uri("https://minecraft-zh.gamepedia.com/User:" & name.Replace(" "c, "_"c))
    End Function

    ''' <summary>
    ''' One-way bindings only; converting back throws.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
