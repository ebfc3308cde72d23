' Backs a dialog that lists the current user's saved start-page search filters and lets them be
' added, edited, deleted, reloaded or used as the base of a modus filter. Filter rows come from
' ISH.BLL.FMStartPage and are exposed through FiltersView, a DataView. Edit and delete act on the
' row passed as the command parameter, while AddModus acts on SelectedFilter. For edit and modus
' creation the full spFilter is rebuilt with its values, copied into the matching search
' provider's parameters and shown in a SaveSearch dialog through a SaveSearchViewModel. The
' security policy read at construction decides which rows may be edited or deleted.
Imports System.Data

Imports DOX.Framework.Core

Imports ISH.XMLStructure
Imports ISH.PlugInLib

Imports ISHPlugIn

Public Class ViewSavedSearchViewModel
    Inherits DialogViewModel

    ''' <summary>
    ''' Policy resolved once per instance. Its GroupLevel both limits which filters LoadFilters
    ''' fetches and drives the edit and delete permission checks.
    ''' </summary>
    Private m_SecPolicy As LROOESecurityPolicy
    Private m_FiltersView As DataView
    Private m_SelectedFilter As DataRowView

    Public Sub New()
        ' The parameterless constructor only resolves the policy. It does not set m_ds or load
        ' filters, so LoadFilters would run without a data source if called from an instance built
        ' this way.
        m_SecPolicy = LROOESecurityProvider.GetInheritedSecPolicy("StartSeite")
    End Sub

    Public Sub New(ByVal ds As ISHDataSource)
        ' Me.New() must run first so that m_SecPolicy exists before LoadFilters reads its
        ' GroupLevel.
        Me.New()

        m_ds = ds
        ' Each view model gets its own Unity container holding the data source. That container is
        ' what the SaveSearch dialogs are created with.
        m_Container = New Microsoft.Practices.Unity.UnityContainer()
        m_Container.RegisterInstance(ds)

        LoadFilters()
    End Sub

    Public Sub LoadFilters()
        ' Fetches the filter list for the current user, restricted by the policy's group level,
        ' and replaces the whole view. Going through the FiltersView setter raises PropertyChanged
        ' so bound lists rebind.
        Dim dt As DataTable = ISH.BLL.FMStartPage.GetStartPageFilter(m_ds, PlugInManager.Instance.SecurityProvider.CurrentUser.ID, Nothing, Nothing, m_SecPolicy.GroupLevel)
        If Not dt Is Nothing Then
            FiltersView = dt.DefaultView
        Else
            ' A missing table clears the list instead of keeping stale rows.
            FiltersView = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Builds one spFilter from a query that returns one row per stored value, with the filter's
    ''' own columns repeated on every row. The first row for a UID creates the spFilter, and every
    ''' row with a ValueName adds one value to it. For example, two rows for the same UID with
    ''' ValueName "A" and "B" give a single filter with two values. Returns Nothing when no rows
    ''' come back.
    ''' </summary>
    Public Shared Function GetStartPageFilterWithValues(ByVal filterUid As String, ByVal ds As ISHDataSource) As spFilter
        Dim filter As spFilter = Nothing
        Dim dict As New Dictionary(Of Guid, spFilter)

        ' Passes a fixed 9999 where LoadFilters passes the policy's group level, so this lookup
        ' does not depend on any instance's policy.
        Dim dt As DataTable = ISH.BLL.FMStartPage.GetStartPageFilterWithValues(ds, PlugInManager.Instance.SecurityProvider.CurrentUser.ID, Nothing, filterUid, 9999)
        If Not dt Is Nothing Then
            For Each row As DataRow In dt.Rows
                If Not dict.ContainsKey(row("UID")) Then
                    ' A null DisplayName falls back to the text "keine Eingabe", and null
                    ' Description or Groups fall back to empty strings.
                    Dim displayName As String = If(IsDBNull(row("DisplayName")), "keine Eingabe", row("DisplayName"))
                    Dim description As String = If(IsDBNull(row("Description")), "", row("Description"))
                    Dim groups As String = If(IsDBNull(row("Groups")), "", row("Groups"))

                    Dim spNewFilter As New spFilter(displayName, row("ExactSearch"), description)
                    spNewFilter.UID = row("UID").ToString
                    spNewFilter.ProviderName = row("Provider")
                    spNewFilter.Intend = 0
                    spNewFilter.Color = row("Color").ToString
                    ' A null ModiUid becomes Guid.Empty. Later code treats Guid.Empty as "not a
                    ' modus filter".
                    spNewFilter.Modus = If(IsDBNull(row("ModiUid")), Guid.Empty, New Guid(row("ModiUid").ToString))

                    spNewFilter.Groups = New List(Of Integer)
                    ' Groups is a comma-separated list, such as "1,5", which becomes [1, 5]. A
                    ' non-numeric entry makes Integer.Parse throw, and the exception propagates to
                    ' the caller.
                    If Not groups = String.Empty Then spNewFilter.Groups = groups.Split(","c).Select(Function(x) Integer.Parse(x)).ToList

                    dict.Add(row("UID"), spNewFilter)
                End If

                ' A row can describe a filter with no values at all; the ValueName check skips
                ' adding one in that case. A null Value is passed on as Nothing.
                If Not IsDBNull(row("ValueName")) Then
                    Dim val As Object = Nothing
                    If Not IsDBNull(row("Value")) Then val = row("Value")
                    dict(row("UID")).AddValue(row("ValueName"), val, row("Inverted"), row("OrConnected"))
                End If
            Next
        End If

        If dict.Count > 0 Then
            ' If rows for more than one UID come back, only the first dictionary entry is
            ' returned.
            filter = dict.ElementAt(0).Value
        End If

        Return filter
    End Function

    ''' <summary>
    ''' Opens the save dialog preloaded with an existing filter. Passing New Guid(filterUid) to
    ''' SaveSearchViewModel ties the dialog to that filter. filterUid must be a valid Guid string,
    ''' or the constructor throws.
    ''' </summary>
    Public Shared Sub EditFilter(ByVal filterUid As String, ByVal ds As ISHDataSource, ByVal container As Microsoft.Practices.Unity.IUnityContainer)
        Dim filter As spFilter = GetStartPageFilterWithValues(filterUid, ds)
        If Not filter Is Nothing Then

            Dim provider As ISH.Search.ISearchProvider = ISH.BLL.FMStartPage.GetProviderByName(filter.ProviderName)
            If Not provider Is Nothing Then
                'setting filter values if available
                If Not filter.FilterValues Is Nothing Then
                    If Not provider.Parameters Is Nothing Then
                        For Each para As ISH.Search.ISearchParameter In provider.Parameters
                            ' Every parameter is reset first. Parameters the filter has no stored
                            ' value for then end up empty instead of keeping whatever the provider
                            ' object already held.
                            para.Value = Nothing
                            para.IsInverted = False
                            para.IsOrConnected = False
                            If filter.FilterValues.ContainsKey(para.Name) Then
                                para.Value = filter.FilterValues(para.Name).Value
                                para.IsInverted = filter.FilterValues(para.Name).Inverted
                                para.IsOrConnected = filter.FilterValues(para.Name).IsOrConnected
                            End If
                        Next
                    End If
                End If

                Dim f As FDialog = FDialog.CreateDialog(Of SaveSearch)("Speichern...", container)
                Dim vm As New SaveSearchViewModel(ds, provider, provider.Parameters, filter.ExactSearch, New Guid(filterUid))

                'setting save-data
                vm.DisplayName = filter.DisplayName
                vm.Description = filter.Description

                'setting group access
                vm.Groups = filter.Groups
                vm.Color = filter.Color

                'setting modus
                vm.SelectedModus = filter.Modus
                ' Only a non-empty modus Guid marks a modus filter. For one, IsModus is set and
                ' the provider choice is locked in the dialog.
                If filter.Modus <> Nothing AndAlso filter.Modus <> Guid.Empty Then
                    vm.IsModus = True
                    vm.GenSearch.DisableProvider(True)
                End If

                f.UIPart.ViewModel = vm
                f.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
                f.ShowDialog()
                ' ShowDialog blocks until the dialog closes, so the dialog is disposed only after
                ' the user has finished.
                f.Dispose()
            Else
                ' Reached when no loaded provider matches the stored ProviderName. A missing
                ' filter, by contrast, returns silently.
                MsgBox("Der Suchprovider konnte nicht gefunden werden!" & _
                        "Stellen Sie sicher das das entsprächende Modul geladen ist.", MsgBoxStyle.Information, "Bearbeiten...")
            End If
        End If
    End Sub

#Region " Properties "

    Public Property FiltersView As DataView
        Get
            Return m_FiltersView
        End Get
        Set(ByVal value As DataView)
            m_FiltersView = value
            OnPropertyChanged("FiltersView")
        End Set
    End Property

    ''' <summary>
    ''' The row currently selected in the list. OnAddModus reads it instead of its command
    ''' parameter.
    ''' </summary>
    Public Property SelectedFilter As DataRowView
        Get
            Return m_SelectedFilter
        End Get
        Set(ByVal value As DataRowView)
            m_SelectedFilter = value
            OnPropertyChanged("SelectedFilter")
        End Set
    End Property

#End Region

#Region " Commands "

#Region " EditCommand "

    Dim m_EditCommand As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnEdit, AddressOf OnCanEdit)
    Public ReadOnly Property EditCommand() As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_EditCommand
        End Get
    End Property

    Private Sub OnEdit(ByVal param As Object)
        Try
            ' The parameter is expected to be a row exposing a UID column, such as a DataRowView
            ' from FiltersView. After the dialog closes the list is reloaded to show any changes.
            EditFilter(param("UID").ToString, m_ds, m_Container)
            OnRefresh(Nothing)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(SaveSearchViewModel), "Fehler beim Bearbeiten.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Levels up to 100 may edit any filter. Levels 101 to 500 may edit only filters whose CRUID
    ''' equals the current user's ID. Higher levels, or a null parameter, get False. For example, a
    ''' level of 300 on another user's filter returns False.
    ''' </summary>
    Private Function OnCanEdit(ByVal param As Object) As Boolean
        If Not param Is Nothing Then
            Select Case m_SecPolicy.GroupLevel
                Case Is <= 100
                    Return True
                Case Is <= 500
                    If param("CRUID") = PlugInManager.Instance.SecurityProvider.CurrentUser.ID Then Return True
            End Select
        End If
        Return False
    End Function

#End Region

#Region " DeleteCommand "

    Dim m_DeleteCommand As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnDelete, AddressOf OnCanDelete)
    Public ReadOnly Property DeleteCommand() As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_DeleteCommand
        End Get
    End Property

    Private Sub OnDelete(ByVal param As Object)
        Try
            If MsgBox("Wollen Sie diesen Filter wirklich löschen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "löschen...") = MsgBoxResult.Yes Then
                ' The database delete runs first, and the row is then removed from the view in
                ' place instead of reloading. If DeleteFilter throws, the row stays in the list
                ' and the error is shown.
                ISH.BLL.FMStartPage.DeleteFilter(m_ds, param("UID").ToString)
                DirectCast(param, DataRowView).Delete()
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(SaveSearchViewModel), "Fehler beim Löschen des Filters.", ex)
        End Try
    End Sub

    Private Function OnCanDelete(ByVal param As Object) As Boolean
        If Not param Is Nothing Then
            'a filter without modus can't be deleted while a modus filter of the same name exists
            If IsDBNull(param("ModiUid")) OrElse param("ModiUid") = Nothing OrElse param("ModiUid") = Guid.Empty Then
                ' A plain filter whose display name is also used by a modus filter is blocked from
                ' deletion before the permission levels are checked, whatever the user's level.
                If ISH.BLL.FMStartPage.ExistsModusFilter(m_ds, param("DisplayName").ToString) Then
                    Return False
                End If
            End If

            ' Same level rules as OnCanEdit: up to 100 allows any filter, up to 500 only the
            ' user's own, above that none.
            Select Case m_SecPolicy.GroupLevel
                Case Is <= 100
                    Return True
                Case Is <= 500
                    If param("CRUID") = PlugInManager.Instance.SecurityProvider.CurrentUser.ID Then Return True
            End Select
        End If
        Return False
    End Function

#End Region

#Region " AddCommand "

    Dim m_AddCommand As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnAdd, AddressOf OnCanAdd)
    Public ReadOnly Property AddCommand() As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_AddCommand
        End Get
    End Property

    Private Sub OnAdd(ByVal param As Object)
        Try
            ' Built with only the data source, so the dialog starts without a provider or preset
            ' values.
            Dim vmSaveSearch As New SaveSearchViewModel(m_ds)
            Dim f As FDialog = FDialog.CreateDialog(Of SaveSearch)("Speichern...", m_Container)
            f.UIPart.ViewModel = vmSaveSearch

            f.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
            f.Width = 800
            f.Height = 800

            f.ShowDialog()
            f.Dispose()
            ' The list is reloaded after the dialog closes, whether or not anything was saved.
            OnRefresh(Nothing)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ViewSavedSearchViewModel), "Fehler beim Hinzufügen eines Filters.", ex)
        End Try
    End Sub

    Private Function OnCanAdd(ByVal param As Object) As Boolean
        Return True
    End Function

#End Region

#Region " AddModusCommand "

    Dim m_AddModusCommand As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnAddModus, AddressOf OnCanAddModus)
    Public ReadOnly Property AddModusCommand() As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_AddModusCommand
        End Get
    End Property

    Private Sub OnAddModus(ByVal param As Object)
        Try
            If Not SelectedFilter Is Nothing Then
                ' Works from the selected list row, not the command parameter, and reloads the
                ' same stored filter that EditFilter would.
                Dim filter As spFilter = GetStartPageFilterWithValues(SelectedFilter("UID").ToString, m_ds)
                If Not filter Is Nothing Then

                    Dim provider As ISH.Search.ISearchProvider = ISH.BLL.FMStartPage.GetProviderByName(filter.ProviderName)
                    If Not provider Is Nothing Then
                        'setting filter values if available
                        If Not filter.FilterValues Is Nothing Then
                            If Not provider.Parameters Is Nothing Then
                                For Each para As ISH.Search.ISearchParameter In provider.Parameters
                                    ' Parameters are cleared as in EditFilter, so only values and
                                    ' flags stored in the selected filter are carried over.
                                    para.Value = Nothing
                                    para.IsInverted = False
                                    para.IsOrConnected = False
                                    If filter.FilterValues.ContainsKey(para.Name) Then
                                        para.Value = filter.FilterValues(para.Name).Value
                                        para.IsInverted = filter.FilterValues(para.Name).Inverted
                                        para.IsOrConnected = filter.FilterValues(para.Name).IsOrConnected
                                    End If
                                Next
                            End If
                        End If

                        Dim f As FDialog = FDialog.CreateDialog(Of SaveSearch)("Speichern...", m_Container)
                        ' Unlike EditFilter, the filter's Guid is not passed here, so the dialog
                        ' is not tied to the selected filter's UID.
                        Dim vm As New SaveSearchViewModel(m_ds, provider, provider.Parameters, filter.ExactSearch)
                        vm.IsModus = True 'setting isModus = true for let use the displayname of the filter as modus-name

                        'setting save-data
                        vm.DisplayName = filter.DisplayName
                        vm.Description = filter.Description

                        'setting group access
                        vm.Groups = filter.Groups
                        vm.Color = filter.Color

                        'setting modus
                        vm.SelectedModus = filter.Modus

                        f.UIPart.ViewModel = vm
                        f.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
                        ' Provider setup happens after the view model is attached to the dialog
                        ' and before the dialog is shown. The provider is then fixed so the modus
                        ' filter keeps the source filter's provider.
                        vm.GenSearch.SetProvider(provider)
                        vm.GenSearch.DisableProvider(True)
                        f.ShowDialog()
                        f.Dispose()
                    Else
                        MsgBox("Der Suchprovider konnte nicht gefunden werden!" & _
                                "Stellen Sie sicher das das entsprächende Modul geladen ist.", MsgBoxStyle.Information, "Filter mit Modus...")
                    End If
                End If
                ' Runs whenever a filter was selected, even when the filter or its provider could
                ' not be found.
                OnRefresh(Nothing)
            Else
                MsgBox("Bitte wählen Sie einen Filter, von dem Sie einen Modus erstellen möchten, aus der Liste!", MsgBoxStyle.Information, "Filter mit Modus...")
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ViewSavedSearchViewModel), "Fehler beim Hinzufügen eines Filters.", ex)
        End Try
    End Sub

    Private Function OnCanAddModus(ByVal param As Object) As Boolean
        Return True
    End Function

#End Region

#Region " RefreshCommand "

    Dim m_RefreshCommand As New Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)(AddressOf OnRefresh, AddressOf OnCanRefresh)
    Public ReadOnly Property RefreshCommand() As Microsoft.Practices.Prism.Commands.DelegateCommand(Of Object)
        Get
            Return m_RefreshCommand
        End Get
    End Property

    Private Sub OnRefresh(ByVal param As Object)
        Try
            ' Errors while reloading are reported in a dialog instead of being propagated. Edit,
            ' Add and AddModus rely on this when they refresh after their dialogs close.
            LoadFilters()
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ViewSavedSearchViewModel), "Fehler beim Neuladen.", ex)
        End Try
    End Sub

    Private Function OnCanRefresh(ByVal param As Object) As Boolean
        Return True
    End Function

#End Region

#End Region

End Class
