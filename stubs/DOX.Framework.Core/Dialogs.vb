' Stand-in for the host maker's dialog framework (DOX.Framework.Core): a small working replacement.
' FDialog is a window holding one DialogUIPart; the view model's OK event closes it with True, its
' cancel event and the view's close event with False.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Practices.Unity

Namespace DOX.Framework.Core

    Public Class DialogViewModel
        Implements INotifyPropertyChanged

        Protected m_ds As ISH.XMLStructure.ISHDataSource
        Protected m_Container As IUnityContainer
        Protected m_CloseOnOK As Boolean
        Protected m_DialogResult As Boolean

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Event OK As EventHandler
        Public Event Cancel As EventHandler

        Public Sub OnPropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

        Protected Sub RaiseOKEvent(sender As Object, e As EventArgs)
            RaiseEvent OK(sender, e)
        End Sub

        Protected Sub RaiseCancelEvent(sender As Object, e As EventArgs)
            RaiseEvent Cancel(sender, e)
        End Sub
    End Class

    Public Class DialogUIPart
        Inherits UserControl

        Public Event DialogClose As EventHandler

        ''' <summary>The view model becomes the view's DataContext.</summary>
        Public Property ViewModel As DialogViewModel
            Get
                Return TryCast(DataContext, DialogViewModel)
            End Get
            Set(value As DialogViewModel)
                DataContext = value
            End Set
        End Property

        Protected Sub RaiseDialogCloseEvent(sender As Object, e As EventArgs)
            RaiseEvent DialogClose(sender, e)
        End Sub
    End Class

    Public Class FDialog
        Inherits Window
        Implements IDisposable

        Private WithEvents m_ViewModel As DialogViewModel
        Public ReadOnly Property UIPart As DialogUIPart

        Private Sub New(part As DialogUIPart, title As String)
            UIPart = part
            Me.Title = title
            Content = part
            AddHandler part.DialogClose, Sub() CloseWith(False)
            AddHandler part.DataContextChanged, Sub() m_ViewModel = part.ViewModel
        End Sub

        Public Shared Function CreateDialog(Of T As {DialogUIPart, New})(title As String, container As IUnityContainer) As FDialog
            Return New FDialog(New T, title)
        End Function

        Private Sub CloseWith(result As Boolean)
            If IsVisible Then DialogResult = result
        End Sub

        Private Sub ViewModel_OK(sender As Object, e As EventArgs) Handles m_ViewModel.OK
            CloseWith(True)
        End Sub

        Private Sub ViewModel_Cancel(sender As Object, e As EventArgs) Handles m_ViewModel.Cancel
            CloseWith(False)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_ViewModel = Nothing
        End Sub
    End Class

    Public Class ApplicationSpace
        Public Property SecurityProvider As Secure.Interface.ISecurityProvider
    End Class

    Public Class Infrastructure
        Public Shared Property AppSpaces As New Dictionary(Of Object, ApplicationSpace)
    End Class
End Namespace
