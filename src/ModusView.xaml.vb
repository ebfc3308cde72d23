' Dialog view for modes. Its close button raises the dialog-close event, and once the filter grid
' loads it makes the view model's Edit and Delete commands re-evaluate whether they can run.
Imports DOX.Framework.Core
Imports System.Windows

Public Class ModusView
    Inherits DialogUIPart


    Private Sub Close_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        RaiseDialogCloseEvent(Me, EventArgs.Empty)
    End Sub

    Private Sub dgFilter_Loaded(sender As Object, e As RoutedEventArgs) Handles dgFilter.Loaded
        If Me.DataContext IsNot Nothing AndAlso TypeOf Me.DataContext Is ModusViewViewModel Then
            DirectCast(Me.DataContext, ModusViewViewModel).EditCommand.RaiseCanExecuteChanged()
            DirectCast(Me.DataContext, ModusViewViewModel).DeleteCommand.RaiseCanExecuteChanged()
        End If
    End Sub
End Class
