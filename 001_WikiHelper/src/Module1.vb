' Shared helpers for building MediaWiki API requests. They wrap parameter dictionaries read-only,
' join values with the pipe separator the API uses for lists, format dates as UTC timestamps and
' hash parameter sets so a caller can tell whether they changed.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Text

Module Module1
    <Runtime.CompilerServices.Extension>
    Public Function ToReadOnlyDictionary(dict As Dictionary(Of String, String)) As ReadOnlyDictionary(Of String, String)
        ' Wraps the dictionary rather than copying it, so later changes to it show through.
        Return New ReadOnlyDictionary(Of String, String)(dict)
    End Function
    ''' <summary>
    ''' Joins the values that are not blank with a pipe: A, a blank and B give A|B. No values, or
    ''' only blanks, give an empty string.
    ''' </summary>
    Public Function CombineValue(ParamArray values As String()) As String
        If values Is Nothing OrElse values.Length = 0 Then
            Return ""
        End If
        Dim builder As New StringBuilder
        For Each value As String In values
            If Not String.IsNullOrWhiteSpace(value) Then
                builder.Append(value + "|")
            End If
        Next
        If builder.Length > 0 Then
            ' Removes the trailing pipe left by the last append.
            builder.Remove(builder.Length - 1, 1)
        End If
        Return builder.ToString()
    End Function
    ''' <summary>
    ''' Keeps every integer and writes it in the invariant culture: 3 and 7 give 3|7.
    ''' </summary>
    Public Function CombineValue(ParamArray values As Integer()) As String
        If values Is Nothing OrElse values.Length = 0 Then
            Return ""
        End If
        Dim builder As New StringBuilder
        For Each value As Integer In values
            builder.Append(value.ToString(CultureInfo.InvariantCulture) + "|")
        Next
        builder.Remove(builder.Length - 1, 1)
        Return builder.ToString()
    End Function
    ''' <summary>
    ''' The ISO 8601 timestamp in UTC that MediaWiki takes, such as "2026-12-16T01:20:26Z".
    ''' </summary>
    Public Function ToIsoTimestamp(value As Date) As String
        ' ToUniversalTime treats a Date of Unspecified kind as local time.
        Return value.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture)
    End Function
    Public Function ComputeHashForParams(baseValue As Integer, mulValue As Integer, ParamArray obj As Object()) As Double
        ' Each non-null value is folded in as result*mul + hash. For the integers 1 and 2 with the
        ' defaults: 13*27+1 = 352, then 352*27+2 = 9506. Nulls are skipped without a multiply, so
        ' (Nothing, 1) hashes the same as (1). The Double grows instead of overflowing.
        Dim result As Double = baseValue
        For Each value In obj
            If value IsNot Nothing Then
                result = result * mulValue + value.GetHashCode()
            End If
        Next
        Return result
    End Function
    Public Function ComputeHashForParams(ParamArray obj As Object()) As Double
        Return ComputeHashForParams(13, 27, obj)
    End Function
End Module
