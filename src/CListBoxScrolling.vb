''' <summary>
''' Scrolls the list box to the last newly added item whenever its items change, then hands the
''' change to the base ListBox.
''' </summary>
Public Class CListBoxScrolling
    Inherits CListBox

    Protected Overrides Sub OnItemsChanged(e As Specialized.NotifyCollectionChangedEventArgs)
        If e.NewItems Is Nothing = False Then
            Dim count = e.NewItems.Count
            If count > 0 Then
                Me.ScrollIntoView(e.NewItems(count - 1))
            End If
        End If
        MyBase.OnItemsChanged(e)
    End Sub
End Class
