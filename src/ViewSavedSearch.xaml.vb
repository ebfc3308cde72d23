' Code-behind for a dialog part that holds the saved-search data grid. It exposes the grid, closes
' the dialog through the framework's close event, and when the grid loads it re-evaluates the view
' model's edit and delete commands.
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Commands
Imports System.Windows.Controls
Imports ISH.XMLStructure.SearchExpressions


''' <summary>
''' sohe gespeichert
''' </summary>
Public Partial Class ViewSavedSearch
    Inherits DOX.Framework.Core.DialogUIPart

    Public Sub New()
        InitializeComponent()
    End Sub

Public ReadOnly Property DataGridFilter() As DataGrid
    Get
        Return Me.dgFilter
    End Get
End Property

Private Sub Close_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        RaiseDialogCloseEvent(Me, EventArgs.Empty)
    End Sub

    Private Sub ViewSavedSearch_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

End Sub

    ''' <summary>
    ''' The DataContext may be set only after construction, so the command states are refreshed once
    ''' the grid exists. Any DataContext that is not a ViewSavedSearchViewModel is ignored.
    ''' </summary>
    Private Sub dgFilter_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles dgFilter.Loaded
        If Me.DataContext IsNot Nothing Then
            If TypeOf Me.DataContext Is ViewSavedSearchViewModel Then
                CType(Me.DataContext, ViewSavedSearchViewModel).EditCommand.RaiseCanExecuteChanged()
                CType(Me.DataContext, ViewSavedSearchViewModel).DeleteCommand.RaiseCanExecuteChanged()
            End If
        End If
    End Sub

End Class
