' WPF page whose always-enabled tile command navigates the hosting NavigationService to the
' relative RecentChangesPage.xaml.
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class MainPage
    Inherits Page

    Private Sub RcTileClicked_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    Private Sub RcTileClicked_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        NavigationService.Navigate(New Uri("RecentChangesPage.xaml", UriKind.Relative))
    End Sub
End Class
