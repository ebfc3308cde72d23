' Code-behind for a search view whose DataContext is expected to be a
' GenericSearchSurfaceViewModel. Pressing Enter in either search box runs the view model's
' SearchCommand. Changing the cell selection in the result grid pushes the selected row back as
' SelectedResult. Each handler checks the DataContext type first and does nothing when it does not
' match.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Public Class GenericSearchSurface

#Region "Public Dependency Properties"

    Public Shared InSaveProperty As DependencyProperty = DependencyProperty.Register("InSave", GetType(System.Windows.Visibility), GetType(GenericSearchSurface))
    Public Property InSave As Visibility
        Get
            Return CType(GetValue(InSaveProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(InSaveProperty, value)
        End Set
    End Property

#End Region

    Private Sub txtSearchParam_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            If TypeOf DataContext Is ISHPlugIn.GenericSearchSurfaceViewModel Then
                DirectCast(DataContext, ISHPlugIn.GenericSearchSurfaceViewModel).SearchCommand.Execute(Nothing)
            End If
        End If
    End Sub

    Private Sub txtSearchBoxView_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Key.Enter Then
            If TypeOf DataContext Is ISHPlugIn.GenericSearchSurfaceViewModel Then
                ' The row being edited in dgParams is committed first, so a value still in an
                ' editing cell reaches its source before the search command runs.
                dgParams.CommitEdit(DataGridEditingUnit.Row, True)
                DirectCast(DataContext, ISHPlugIn.GenericSearchSurfaceViewModel).SearchCommand.Execute(Nothing)
            End If
        End If
    End Sub

    Public Sub SelectFirstEntry()
        Try
            ' With an empty result grid the selection is left as it is.
            If dgResult.Items.Count > 0 Then
                dgResult.SelectedItem = dgResult.Items(0)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub DgResult_SelectedCellsChanged(sender As Object, e As SelectedCellsChangedEventArgs)
        ' Several selected cells in one row share the same DataRowView, so the set keeps each row
        ' once. One of those rows becomes SelectedResult, or Nothing when no cell is selected.
        Dim lst As New HashSet(Of DataRowView)
        For Each dgItem As DataGridCellInfo In dgResult.SelectedCells
            If lst.Contains(dgItem.Item) = False Then
                lst.Add(dgItem.Item)
            End If
        Next
        If TypeOf DataContext Is ISHPlugIn.GenericSearchSurfaceViewModel Then
            DirectCast(DataContext, ISHPlugIn.GenericSearchSurfaceViewModel).SelectedResult = If(lst.Count > 0, lst(0), Nothing)
        End If
    End Sub

End Class
