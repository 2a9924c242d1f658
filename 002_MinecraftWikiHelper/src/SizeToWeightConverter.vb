' Turns an integer bound value into a font weight by its magnitude, so large gains and large
' losses both stand out.
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Greater or less than 500, using Bold.
''' </summary>
Public Class SizeToWeightConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim size As Integer = value
        ' The bound is inclusive: 500 and -500 give Bold, while 499 gives Normal. Integer.MinValue
        ' makes Math.Abs throw OverflowException.
        If Math.Abs(size) >= 500 Then
            Return FontWeights.Bold
        Else
            Return FontWeights.Normal
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
