' Holds a named group of recent-change entries. Clear, Add and AddRange change a private
' ObservableCollection, while consumers get a read-only wrapper over that same collection, so they
' see every change but cannot edit it.
Imports System.Collections.ObjectModel
Imports WikiHelper.ListProviders

Public Class RcEntriesList
    Private ReadOnly obscol As New ObservableCollection(Of IRecentChangeEntry)
    Private ReadOnly rocol As New ReadOnlyObservableCollection(Of IRecentChangeEntry)(obscol)
    Property GroupName As String
    Public ReadOnly Property EntriesCollection As ReadOnlyObservableCollection(Of IRecentChangeEntry)
        Get
            Return rocol
        End Get
    End Property
    Public Sub Clear()
        obscol.Clear()
    End Sub
    Public Sub Add(entry As IRecentChangeEntry)
        obscol.Add(entry)
    End Sub
    ''' <summary>
    ''' Adds entries one at a time, so observers get a separate change notification for each entry
    ''' instead of one batch.
    ''' </summary>
    Public Sub AddRange(entries As IEnumerable(Of IRecentChangeEntry))
        For Each entry In entries
            obscol.Add(entry)
        Next
    End Sub
End Class
