' Shows the start-page modes in a bindable view and lets the user add, edit, delete and reload
' them. The constructor stores the data source, reads the security policy, and registers the data
' source in a Unity container that edit dialogs are created with, then loads the list. Add and
' edit open a modal ModusEdit dialog and reload the whole list once it closes. Delete removes the
' mode in the backend first, then drops its row from the view. Every load re-raises
' CanExecuteChanged on edit and delete, because whether those commands are enabled depends on the
' rows.
Imports ISH
Imports ISH.XMLStructure
Imports Microsoft.Practices.Prism.Commands
Imports Microsoft.Practices.Unity
Imports System.Data
Imports ISH.XMLStructure.SearchExpressions


Public Class ModusViewViewModel
    Inherits DOX.Framework.Core.DialogViewModel

    Private m_SecPolicy As Global.ISHPlugIn.LROOESecurityPolicy

    Sub New(ds As ISHDataSource)
        Me.m_ds = ds
        ' The policy is read once, so a later change to the user's group level takes effect only
        ' in a new instance.
        Me.m_SecPolicy = Global.ISHPlugIn.LROOESecurityProvider.GetInheritedSecPolicy("StartSeite")
        Me.m_Container = New Microsoft.Practices.Unity.UnityContainer()
        Me.m_Container.RegisterInstance(Of ISHDataSource)(ds)
        ' Must stay after the data source is stored, because LoadModi reads it. The command fields
        ' are already set here, because VB runs field initializers before the constructor body.
        LoadModi()
    End Sub


Private m_ModiView As DataView
Public Property ModiView() As DataView
    Get
        Return Me.m_ModiView
    End Get
    Set(ByVal value As DataView)
        Me.m_ModiView = value
        OnPropertyChanged("ModiView")
    End Set
End Property

Private m_SelectedModus As DataRowView
Public Property SelectedModus() As DataRowView
    Get
        Return Me.m_SelectedModus
    End Get
    Set(ByVal value As DataRowView)
        Me.m_SelectedModus = value
        OnPropertyChanged("SelectedModus")
    End Set
End Property

Public Sub LoadModi()
        ' The view is cleared first, so a null table leaves an empty list instead of stale rows.
        Me.ModiView = Nothing
        Dim tbl As DataTable = BLL.FMStartPage.GetStartPageModi(Me.m_ds)
        If tbl IsNot Nothing Then
            Me.ModiView = tbl.DefaultView
        End If
        ' Edit and delete depend on each row, so bound buttons must re-check whether they are
        ' enabled after a reload.
        Me.EditCommand.RaiseCanExecuteChanged()
        Me.DeleteCommand.RaiseCanExecuteChanged()
    End Sub

#Region "Public Command"
'editieren
Private m_EditCommand As New DelegateCommand(Of Object)(AddressOf OnEdit, AddressOf OnCanEdit)
Public ReadOnly Property EditCommand() As DelegateCommand(Of Object)
    Get
        Return Me.m_EditCommand
    End Get
End Property
Private Sub OnEdit(param As Object)
    Try
        ' The row's edit button passes its row; that row is the one edited.
        If param IsNot Nothing Then Me.SelectedModus = param
        If Me.SelectedModus IsNot Nothing Then
            ' The UID is passed on as the column's raw value, while the name is turned into a
            ' string.
            Dim cdUID = Me.SelectedModus("UID")
            Dim sModName As String = Me.SelectedModus("Name").ToString
            Dim vm As New ModusEditViewModel(Me.m_ds, cdUID, sModName)
            Dim dialog As DOX.Framework.Core.FDialog = DOX.Framework.Core.FDialog.CreateDialog(Of ModusEdit)("Modus bearbeiten", Me.m_Container)
            dialog.UIPart.ViewModel = vm
            dialog.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
            dialog.ShowDialog()
            'refresh the data
            OnRefresh(Nothing)
        Else
            MsgBox("Es wurde kein Modus ausgewählt!Bitte wählen Sie einen Modus aus.", MsgBoxStyle.Information, "Modus bearbeiten...")
        End If
        
    Catch ex As Exception
        LogHandler.ShowError(GetType(SaveSearchViewModel), "Fehler beim Bearbeiten.", ex)
    End Try
End Sub
Private Function OnCanEdit(param As Object) As Boolean
    'a modus is selected and the user level allows editing
    If param IsNot Nothing AndAlso Me.m_SecPolicy.GroupLevel <= 100 Then
        Return True
    Else
        Return False
    End If
End Function

'löschen
Private m_DeleteCommand As New DelegateCommand(Of Object)(AddressOf OnDelete, AddressOf OnCanDelete)
Public ReadOnly Property DeleteCommand() As DelegateCommand(Of Object)
    Get
        Return Me.m_DeleteCommand
    End Get
End Property
Private Sub OnDelete(param As Object)
    Try
        If MsgBox("Wollen Sie diesen Modus wirklich löschen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "löschen...") = MsgBoxResult.Yes Then
            ' The backend delete runs before the local row is removed. If it throws, the catch
            ' shows the error and the row stays in the list.
            BLL.FMStartPage.DeleteModus(Me.m_ds, param("UID").ToString)
            ' The row is removed from the view locally, so the grid updates without a full reload.
            CType(param, DataRowView).Delete()
        End If
    Catch ex As Exception
        LogHandler.ShowError(GetType(SaveSearchViewModel), "Fehler beim Löschen des Modus.", ex)
    End Try
End Sub
Private Function OnCanDelete(param As Object) As Boolean
    'a modus is selected and the user level allows editing
    'and the modus is not in use
    If param IsNot Nothing AndAlso Me.m_SecPolicy.GroupLevel <= 100 AndAlso Not BLL.FMStartPage.IsModusUsed(Me.m_ds, param("UID").ToString) Then
        Return True
    Else
        Return False
    End If
End Function

    'add
    Private m_AddCommand As New DelegateCommand(Of Object)(AddressOf OnAdd, AddressOf OnCanAdd)
    Public ReadOnly Property AddCommand() As DelegateCommand(Of Object)
        Get
            Return Me.m_AddCommand
        End Get
    End Property
    Private Sub OnAdd(param As Object)
        Try
            ' Building the edit view model from the data source alone, with no UID or name, opens
            ' the dialog for a new mode.
            Dim vm As New ModusEditViewModel(Me.m_ds)
            Dim dialog As DOX.Framework.Core.FDialog = DOX.Framework.Core.FDialog.CreateDialog(Of ModusEdit)("Modus hinzufügen", Me.m_Container)
            dialog.UIPart.ViewModel = vm
            dialog.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
            dialog.ShowDialog()
            'refresh the data
            OnRefresh(Nothing)
        Catch ex As Exception
            LogHandler.ShowError(GetType(ViewSavedSearchViewModel), "Fehler beim Hinzufügen eines Modus.", ex)
        End Try
    End Sub
    Private Function OnCanAdd(param As Object) As Boolean
        Return True
    End Function

    'refresh
    Private m_RefreshCommand As New DelegateCommand(Of Object)(AddressOf OnRefresh, AddressOf OnCanRefresh)
    Public ReadOnly Property RefreshCommand() As DelegateCommand(Of Object)
        Get
            Return Me.m_RefreshCommand
        End Get
    End Property
    Private Sub OnRefresh(param As Object)
        Try
            ' Any exception from loading is caught here, so both the refresh button and the
            ' reloads after add or edit show an error instead of failing.
            LoadModi()
        Catch ex As Exception
            LogHandler.ShowError(GetType(ViewSavedSearchViewModel), "Fehler beim Neuladen.", ex)
        End Try
    End Sub
    Private Function OnCanRefresh(param As Object) As Boolean
        Return True
    End Function
#End Region

End Class
