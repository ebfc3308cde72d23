' Dialog view whose close button raises the dialog-close event.
Imports DOX.Framework.Core

Public Class ModusEdit
    Inherits DialogUIPart

    Private Sub Close_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        RaiseDialogCloseEvent(Me, EventArgs.Empty)
    End Sub


End Class
