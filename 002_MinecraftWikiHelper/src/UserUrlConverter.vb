''' <summary>
''' A user name to the address of its user page on the wiki the app uses.
''' </summary>
Public Class UserUrlConverter
    Inherits TitleUrlConverter
    ''' <summary>
    ''' Value must be a String, the page being User:name. Nothing gives Nothing.
    ''' </summary>
    Public Overrides Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object
        If value Is Nothing Then Return Nothing
        Return MyBase.Convert("User:" & CStr(value), targetType, parameter, culture)
    End Function
End Class
