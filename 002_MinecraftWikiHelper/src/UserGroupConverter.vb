' Formats a collection of group names as one display string. Known names map to fixed labels and
' are joined with the 、 separator.
Imports System.Collections.ObjectModel
Imports System.Windows.Data

''' <summary>
''' patrol, sysop, bureaucrat, autoconfirmed..., or user.
''' </summary>
Public Class UserGroupConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim groups As ReadOnlyCollection(Of String) = value
        ' Nothing or an empty list gives an empty string. Any other value must cast to
        ' ReadOnlyCollection(Of String).
        If groups Is Nothing OrElse groups.Count = 0 Then Return ""
        Dim returnStringBuilder As New Text.StringBuilder
        For Each group In groups
            ' VB cases do not fall through, so "*" and "user" add nothing. Unknown names are shown
            ' as they stand.
            Select Case group
                Case "*"
                Case "user"
                Case "autoconfirmed"
                    returnStringBuilder.Append("自动确认用户、")
                Case "sysop"
                    returnStringBuilder.Append("管理员、")
                Case "bureaucrat"
                    returnStringBuilder.Append("行政员、")
                Case "patrol"
                    returnStringBuilder.Append("巡查员、")
                Case "autopatrol"
                    returnStringBuilder.Append("巡查豁免者、")
                Case Else
                    returnStringBuilder.Append(group & "、")
            End Select
        Next
        ' Every appended entry ends in 、, so dropping the last character removes the trailing
        ' separator. For example, sysop and user together give the sysop label alone.
        If returnStringBuilder.Length > 1 Then
            returnStringBuilder.Remove(returnStringBuilder.Length - 1, 1)
        End If
        Return returnStringBuilder.ToString
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
