' Code-behind for a WPF list view of drawing references that hands user actions to a
' DrawingRefMangelViewModel taken from its DataContext. Selection changes, double clicks and the
' per-row quick-open buttons all go to the view model, and the buttons pass their row item,
' optionally with "COLOR". Clicking a column header sorts the list's default collection view by
' the property bound to that column. Two fields keep the last header and direction so that
' repeated clicks toggle the order, and ResetSort clears them.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class DrawingRefMangel

    ''' <summary>
    ''' These hold the previous sort, so a second click on the same header can reverse the order.
    ''' </summary>
    Dim m_LastHeaderClicked As System.Windows.Controls.GridViewColumnHeader = Nothing
    Dim m_LastDirection As ListSortDirection = ListSortDirection.Ascending


    ''' <summary>
    ''' Returns Nothing when the DataContext is of another type, so every handler checks for it
    ''' first.
    ''' </summary>
    Private ReadOnly Property ViewModel As DrawingRefMangelViewModel
        Get
            If TypeOf DataContext Is DrawingRefMangelViewModel Then
                Return CType(DataContext, DrawingRefMangelViewModel)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private Sub lstRefs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstRefs.SelectionChanged
        If ViewModel Is Nothing Then Return
        If lstRefs.SelectedItems.Count > 0 Then
            ' Hands over the live SelectedItems collection, while an empty selection becomes
            ' Nothing.
            ViewModel.SelectedDrawingRefs = lstRefs.SelectedItems
        Else
            ViewModel.SelectedDrawingRefs = Nothing
        End If
    End Sub


    Private Sub lstRefs_MouseDoubleClick_1(sender As Object, e As Input.MouseButtonEventArgs)
        If ViewModel IsNot Nothing Then
            ' Passes no parameter, unlike the quick-open buttons below, which pass their row item.
            ViewModel.OpenDrawingRefCommand.Execute(Nothing)
        End If
    End Sub


    Private Sub cmdQuickOpen_Click(sender As Object, e As RoutedEventArgs)
        If ViewModel IsNot Nothing Then
            ' sender is typed Object, so DataContext is resolved late-bound and then wrapped in a
            ' one-element array.
            ViewModel.OpenDrawingRefCommand.Execute({sender.DataContext})
        End If
    End Sub
    Private Sub cmdQuickOpenColor_Click(sender As Object, e As RoutedEventArgs)
        If ViewModel IsNot Nothing Then
            ViewModel.OpenDrawingRefCommand.Execute({sender.DataContext, "COLOR"})
        End If
    End Sub


#Region "Sortierung"
    ''' <summary>
    ''' After this, the next header click sorts ascending.
    ''' </summary>
    Public Sub ResetSort()
        m_LastDirection = ListSortDirection.Ascending
        m_LastHeaderClicked = Nothing
    End Sub

    Private Sub lstRefsColumnHeaderClicked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Try
            ' Retrieve the column that was clicked.
            Dim headerClicked As System.Windows.Controls.GridViewColumnHeader = TryCast(e.OriginalSource, System.Windows.Controls.GridViewColumnHeader)

            If headerClicked IsNot Nothing Then

                ' The Padding header fills the space to the right of the last column and has no
                ' column to sort by.
                If headerClicked.Role <> System.Windows.Controls.GridViewColumnHeaderRole.Padding Then
                    Dim direction As System.ComponentModel.ListSortDirection
                    ' For example, clicking header A three times gives Ascending, Descending,
                    ' Ascending, and switching to header B starts at Ascending.
                    If (headerClicked IsNot m_LastHeaderClicked) OrElse (m_LastDirection = ListSortDirection.Descending) Then
                        direction = ListSortDirection.Ascending
                    Else
                        direction = ListSortDirection.Descending
                    End If


                    ' Get the header name that is bound to the column.
                    Dim header As String = CType(headerClicked.Column.DisplayMemberBinding, System.Windows.Data.Binding)?.Path?.Path

                    ' Sort the contents of the column header by the bound property.
                    Sort(header, direction)

                    ' The state is saved only after Sort returns, so a sort that throws leaves the
                    ' previous state in place.
                    m_LastHeaderClicked = headerClicked
                    m_LastDirection = direction
                End If
            End If

        Catch ex As Exception
        End Try

        ' Set even when an exception was swallowed, so the click never bubbles further.
        e.Handled = True
    End Sub

    Private Sub Sort(sortBy As String, ByVal direction As System.ComponentModel.ListSortDirection)

        Dim view As System.ComponentModel.ICollectionView = CollectionViewSource.GetDefaultView(lstRefs.ItemsSource)


        ' Clearing first keeps a single sort key, so a new column replaces the old one instead of
        ' adding to it.
        view.SortDescriptions.Clear()
        Dim sd As New SortDescription(sortBy, direction)
        view.SortDescriptions.Add(sd)

        view.Refresh()

    End Sub
#End Region

End Class
