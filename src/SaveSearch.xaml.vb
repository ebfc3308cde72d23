' Close button handler that raises the DialogUIPart close event.
Imports DOX.Framework.Core
Imports System.Windows

Public Class SaveSearch
    Inherits DialogUIPart

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Me.RaiseDialogCloseEvent(Me, EventArgs.Empty)
    End Sub
End Class
