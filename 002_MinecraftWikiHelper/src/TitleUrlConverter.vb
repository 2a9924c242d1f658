Imports System.Windows.Data

''' <summary>
''' A page title to its address on the wiki the app uses.
''' </summary>
Public Class TitleUrlConverter
    Implements IValueConverter
    ''' <summary>
    ''' Value must be a String; spaces become underscores as in the wiki's own links, and the title
    ''' is escaped, so ?, &amp; and # stay part of it. Nothing gives Nothing.
    ''' </summary>
    Public Overridable Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim title As String = value
        If title Is Nothing Then Return Nothing
        Return New Uri("https://minecraft-zh.gamepedia.com/index.php?title=" & Uri.EscapeDataString(title.Replace(" "c, "_"c)))
    End Function

    ''' <summary>
    ''' One-way bindings only; converting back throws.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
