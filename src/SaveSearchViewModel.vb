' Backs the save-search dialog. It hosts a DataSearchMain editor and collects a name, description,
' color, groups and mode, then writes them through ISH.BLL.FMDataSearch. Every constructor chains
' to the one that takes only the data source. That constructor creates the search editor, the
' commands, a Unity container holding the data source, and the mode list, so the other overloads
' can then preload a provider, parameter values, ExactSearch or a FilterUID. SelectGroups and
' OnEditModis open child dialogs through that container and feed their results back into Groups
' and FilterModis. OnSave validates the input, writes the filter, replaces its stored values and
' raises the OK event.
Imports Microsoft.Practices.Prism.Commands
Imports DataSearch.Core.ISHPlugIn
Imports ISH.XMLStructure
Imports Microsoft.Practices.Unity
Imports DOX.Framework.Core
Imports System.ComponentModel
Imports System.Windows


Public Class SaveSearchViewModel
    Inherits DialogViewModel

#Region "Instance Vars"
    ''' <summary>
    ''' Starts as Guid.Empty unless a constructor supplies one. OnSave passes it to AllowFilterEdit
    ''' and SaveFilter, then overwrites it with the id that SaveFilter returns.
    ''' </summary>
    Private m_FilterUID As Guid
    Private m_DisplayName, m_Description, m_Color As String
    Private m_Groups As List(Of Integer)
    Private m_GroupsStr As String
    Private m_Parameters As List(Of ISH.Search.ISearchParameter)
    Private m_Search As DataSearchMain
    Private m_FilterModis As DataView
    ''' <summary>
    ''' Stays Guid.Empty until a mode is picked, and is passed unchanged to both the duplicate check
    ''' and SaveFilter.
    ''' </summary>
    Private m_SelectedModus As Guid = Guid.Empty
    Private m_SecPolicy As Global.ISHPlugIn.LROOESecurityPolicy
    Private m_IsModus As Boolean
    Private m_SelectGroupsCommand As GenericCommand
    ''' <summary>
    ''' Created in the field initializer with OnCanEditModis as its can-execute check, so whether it
    ''' is available depends on the security policy and IsModus.
    ''' </summary>
    Private m_EditModisCommand As New DelegateCommand(Of Object)(AddressOf OnEditModis, AddressOf OnCanEditModis)
    Private m_SaveCommand As GenericCommand
#End Region

#Region "Properties"
    ''' <summary>
    ''' Die zu speichernden Parameters.
    ''' </summary>
    Public Property Parameters As List(Of ISH.Search.ISearchParameter)
        Get
            Return m_Parameters
        End Get
        Set(value As List(Of ISH.Search.ISearchParameter))
            m_Parameters = value
        End Set
    End Property

    ''' <summary>
    ''' Der Anzeigename des zu speichernden Filters.
    ''' </summary>
    Public Property DisplayName As String
        Get
            Return m_DisplayName
        End Get
        Set(value As String)
            m_DisplayName = value
            OnPropertyChanged("DisplayName")
        End Set
    End Property

    ''' <summary>
    ''' Die Beschreibung des zu speichernden Filters.
    ''' </summary>
    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            m_Description = value
            OnPropertyChanged("Description")
        End Set
    End Property

    ''' <summary>
    ''' Die Farbe des zu speichernden Filters.
    ''' </summary>
    Public Property Color As String
        Get
            Return m_Color
        End Get
        Set(value As String)
            m_Color = value
            OnPropertyChanged("Color")
        End Set
    End Property

    ''' <summary>
    ''' Gruppenliste des Filters (mit Vorzeichen entsprechend der erlaubten Modifikation).
    ''' </summary>
    Public Property Groups As List(Of Integer)
        Get
            Return m_Groups
        End Get
        Set(value As List(Of Integer))
            m_Groups = value
            OnPropertyChanged("Groups")
            ' Rebuilds GroupsStr with each sign dropped. For example, {-3, 5} first gives "3, 5,
            ' ", and the trim below turns it into "3, 5"; a Nothing or empty list gives an empty
            ' string.
            Dim str As String = String.Empty
            If m_Groups?.Count > 0 Then
                For Each group As Integer In m_Groups
                    str += Math.Abs(group) & ", "
                Next
            End If
            ' TrimEnd with these characters strips every trailing comma and space, not just one
            ' separator.
            GroupsStr = str.TrimEnd(", ".ToCharArray)
        End Set
    End Property

    ''' <summary>
    ''' Gruppenliste des Filters (als String).
    ''' </summary>
    Public Property GroupsStr As String
        Get
            Return m_GroupsStr
        End Get
        Set(value As String)
            m_GroupsStr = value
            OnPropertyChanged("GroupsStr")
        End Set
    End Property

    Public Property FilterUID As Guid
        Get
            Return m_FilterUID
        End Get
        Set(value As Guid)
            m_FilterUID = value
        End Set
    End Property

    Public Property GenSearch As DataSearchMain
        Get
            Return m_Search
        End Get
        Set(value As DataSearchMain)
            m_Search = value
            OnPropertyChanged("GenSearch")
        End Set
    End Property

    Public Property SelectedModus As Guid
        Get
            Return m_SelectedModus
        End Get
        Set(value As Guid)
            m_SelectedModus = value
            OnPropertyChanged("SelectedModus")
        End Set
    End Property

    ''' <summary>
    ''' Modis für die ComboBox auswahl.
    ''' </summary>
    Public Property FilterModis As DataView
        Get
            Return m_FilterModis
        End Get
        Set(value As DataView)
            m_FilterModis = value
            OnPropertyChanged("FilterModis")
        End Set
    End Property

    ''' <summary>
    ''' Bestimmt ob es sich beim Speichernen des Filters um einen Modus handelt.
    ''' </summary>
    Public Property IsModus As Boolean
        Get
            Return m_IsModus
        End Get
        Set(value As Boolean)
            m_IsModus = value
            OnPropertyChanged("IsModus")
        End Set
    End Property
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Defaultkonstruktor.
    ''' </summary>
    Sub New(ds As ISHDataSource)
        MyBase.New()
        m_ds = ds
        ' Fetched once here and kept for the dialog's lifetime; OnCanEditModis compares its
        ' GroupLevel.
        m_SecPolicy = Global.ISHPlugIn.LROOESecurityProvider.GetInheritedSecPolicy("StartSeite")
        m_SaveCommand = New GenericCommand(AddressOf OnSave)
        m_SelectGroupsCommand = New GenericCommand(AddressOf SelectGroups)
        ' The container holds the data source so the group and mode dialogs created in
        ' SelectGroups and OnEditModis can resolve it.
        m_Container = New UnityContainer
        m_Container.RegisterInstance(ds)
        ' GenSearch has to exist here because the chained constructors later set SelectedProvider
        ' and SurfaceVM.ExactSearch on it.
        GenSearch = New DataSearchMain(ds)
        GenSearch.InSave = True
        GenSearch.VerticalAlignment = VerticalAlignment.Stretch
        GenSearch.HorizontalAlignment = HorizontalAlignment.Stretch
        'ComboBox Auswahl laden.
        LoadModi()
    End Sub

    ''' <summary>
    ''' Konstruktor mit Modus Indikator.
    ''' </summary>
    ''' <param name="isModus">Modusindikator.</param>
    Sub New(ds As ISHDataSource, isModus As Boolean)
        Me.New(ds)
        ' Runs after the base constructor has loaded the modes; IsModus also gates
        ' EditModisCommand through OnCanEditModis.
        Me.IsModus = isModus
    End Sub

    ''' <summary>
    ''' Konstruktor mit bestehendem Filter.
    ''' </summary>
    ''' <param name="filterUid">Filter Id.</param>
    Sub New(ds As ISHDataSource, filterUid As Guid)
        Me.New(ds)
        Me.FilterUID = filterUid
    End Sub

    ''' <summary>
    ''' Konstruktor mit direkt übergabe der relevanten Parameters.
    ''' </summary>
    ''' <param name="provider">Zu speichernder Provider.</param>
    ''' <param name="params">Paramerternliste des zu speichernden Providers.</param>
    Sub New(ds As ISHDataSource, provider As ISH.Search.ISearchProvider, params As List(Of ISH.Search.ISearchParameter))
        Me.New(ds)
        Me.Parameters = params
        ' Copies each supplied value onto the provider parameter with the same name, compared
        ' case-insensitively, so a supplied "NAME" fills the provider's "Name". The first match in
        ' params wins, and provider parameters without a match keep their value. If params is
        ' Nothing, the provider is used as it is.
        If params IsNot Nothing Then
            For Each parameter As ISH.Search.ISearchParameter In provider.Parameters
                For Each param As ISH.Search.ISearchParameter In params
                    If parameter.Name.ToLower = param.Name.ToLower Then
                        parameter.Value = param.Value
                        Exit For
                    End If
                Next
            Next
        End If
        ' The provider is assigned only after its parameters already carry the supplied values.
        Me.GenSearch.SelectedProvider = provider
    End Sub

    ''' <summary>
    ''' Konstruktor mit direkt übergabe der relevanten Parameters.
    ''' </summary>
    ''' <param name="provider">Zu speichernder Provider.</param>
    ''' <param name="params">Paramerternliste des zu speichernden Providers.</param>
    ''' <param name="filterUid">Filter Id.</param>
    Sub New(ds As ISHDataSource, provider As ISH.Search.ISearchProvider, params As List(Of ISH.Search.ISearchParameter), filterUid As Guid)
        Me.New(ds, provider, params)
        Me.FilterUID = filterUid
    End Sub

    ''' <summary>
    ''' Konstruktor mit direkt übergabe der relevanten Parameters.
    ''' </summary>
    ''' <param name="provider">Zu speichernder Provider.</param>
    ''' <param name="params">Paramerternliste des zu speichernden Providers.</param>
    ''' <param name="exactSearch">Bestimmt ob nur Filter aktiviert (flase) sein sollen (also nicht die man direkt aufrufen kann) oder alle aktiviert (true).</param>
    Sub New(ds As ISHDataSource, provider As ISH.Search.ISearchProvider, params As List(Of ISH.Search.ISearchParameter), exactSearch As Boolean)
        Me.New(ds, provider, params)
        ' Set after the chained constructor has assigned the provider, so it applies to the search
        ' surface GenSearch holds at that point.
        Me.GenSearch.SurfaceVM.ExactSearch = exactSearch
    End Sub

    ''' <summary>
    ''' Konstruktor mit direkt übergabe der relevanten Parameters.
    ''' </summary>
    ''' <param name="provider">Zu speichernder Provider.</param>
    ''' <param name="params">Paramerternliste des zu speichernden Providers.</param>
    ''' <param name="exactSearch">Bestimmt ob nur Filter aktiviert (flase) sein sollen (also nicht die man direkt aufrufen kann) oder alle aktiviert (true).</param>
    ''' <param name="filterUid">Filter Id.</param>
    Sub New(ds As ISHDataSource, provider As ISH.Search.ISearchProvider, params As List(Of ISH.Search.ISearchParameter), exactSearch As Boolean, filterUid As Guid)
        Me.New(ds, provider, params, exactSearch)
        Me.FilterUID = filterUid
    End Sub
#End Region

#Region "Methods"
    Private Sub LoadModi()
        ' Replaces FilterModis with a fresh DataView; this runs at construction and again after
        ' modes are edited.
        FilterModis = ISH.BLL.FMDataSearch.SelectFilterModis(m_ds)
    End Sub
#End Region

#Region "Commands and CommandHandlers"
    Public ReadOnly Property SelectGroupsCommand As GenericCommand
        Get
            Return m_SelectGroupsCommand
        End Get
    End Property

    Private Sub SelectGroups()
        Try
            ' The child view model starts from the current Groups. Its selection is copied back
            ' only when the dialog returns True, and it goes through the Groups setter so
            ' GroupsStr is rebuilt. Otherwise Groups is left as it was.
            Dim groupListVM As New GroupListViewModel(m_ds, Groups)
            Dim groupListFD As FDialog = FDialog.CreateDialog(Of GroupList)("Gruppen wählen...", m_Container)
            groupListFD.UIPart.ViewModel = groupListVM
            groupListFD.WindowStartupLocation = WindowStartupLocation.CenterScreen
            If groupListFD.ShowDialog Then
                Me.Groups = groupListVM.SelectedGroups
            End If
        Catch ex As Exception
            ' Any failure while building or showing the group dialog is reported through
            ' LogHandler instead of propagating.
            ISH.LogHandler.ShowError(GetType(SaveSearchViewModel), "Fehler beim Laden der Gruppen.", ex)
        End Try
    End Sub

    Public ReadOnly Property EditModisCommand As DelegateCommand(Of Object)
        Get
            Return m_EditModisCommand
        End Get
    End Property

    Private Sub OnEditModis(param As Object)
        Try
            Dim modusVM As New ModusViewViewModel(m_ds)
            Dim modusView As FDialog = FDialog.CreateDialog(Of ModusView)("Modi verwalten", m_Container)
            modusView.UIPart.ViewModel = modusVM
            modusView.WindowStartupLocation = WindowStartupLocation.CenterScreen
            ' The dialog result is ignored, so the modes are reloaded however the dialog was
            ' closed.
            modusView.ShowDialog()
            LoadModi()
            ' LoadModi replaced the combo's DataView, so SelectedModus is announced again for the
            ' view to match it against the new rows.
            OnPropertyChanged("SelectedModus")
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(SaveSearchViewModel), "Fehler beim Laden der Modi.", ex)
        End Try
    End Sub

    Private Function OnCanEditModis(param As Object) As Boolean
        ' True only when GroupLevel is at or below SecLevels.ChefFacharzt and IsModus is set; any
        ' other case disables the command.
        If m_SecPolicy.GroupLevel <= SecLevels.ChefFacharzt AndAlso IsModus Then Return True
        Return False
    End Function

    Public ReadOnly Property SaveCommand As GenericCommand
        Get
            Return m_SaveCommand
        End Get
    End Property

    Private Sub OnSave()
        ' The checks run in order (name, search surface, then the name-and-mode duplicate check),
        ' and each one returns with a message before anything is written.
        Try
            'Name prüfen.
            If DisplayName Is Nothing OrElse Me.DisplayName Is String.Empty Then
                MsgBox("Es wurde kein Name eingegeben." + vbCrLf + "Geben Sie zuerste einen Namen ein.", vbExclamation, "Suche speichern...")
                Return
            End If
            'Prüfen ob suche vorhanden.
            If GenSearch.SurfaceVM Is Nothing Then
                MsgBox("Es wurde keine Suche angegeben." + vbCrLf + "Geben Sie zuerste eine Suche an.", vbExclamation, "Suche speichern...")
                Return
            End If
            'Prüfung auf bestehende Filter - ohne Suche möglich.
            If Not ISH.BLL.FMDataSearch.AllowFilterEdit(m_ds, Me.FilterUID, Me.DisplayName, Me.SelectedModus) Then
                MsgBox("Es existiert bereits ein Filter mit dem selben Namen und Modus!.", vbExclamation, "Suche speichern...")
                Return
            End If
            'Beschreibung prüfen.
            If Me.Description Is Nothing OrElse Me.Description Is String.Empty Then
                ' An empty description falls back to the display name.
                Me.Description = Me.DisplayName
            End If
            'Color Check.
            If Me.Color IsNot Nothing AndAlso Me.Color IsNot String.Empty AndAlso Not Me.Color.StartsWith("#") Then
                ' Adds a leading "#" only when a color is given without one. For example, "FF8800"
                ' becomes "#FF8800", while "#FF8800" and an empty value stay unchanged.
                Me.Color = "#" + Me.Color
            End If
            'Filter speichern.
            Me.FilterUID = ISH.BLL.FMDataSearch.SaveFilter(m_ds, Me.FilterUID, GenSearch.SurfaceVM.Provider.Name, Me.DisplayName, Me.Description, GenSearch.SurfaceVM.ExactSearch, Me.Groups, Me.Color, Me.SelectedModus)
            'Filterwerte löschen.
            ISH.BLL.FMDataSearch.DeleteFilterValue(m_ds, Me.FilterUID)
            ' The values for this FilterUID are deleted just above and then rewritten from the
            ' editor. Values cleared in the editor therefore get no new row, and if
            ' SearchParameter is Nothing, no values are written.
            If GenSearch.SurfaceVM.SearchParameter IsNot Nothing Then
                Dim lstParams As List(Of ISH.Search.ISearchParameter)
                ' Converts the editor's view parameters into the ISearchParameter list whose name,
                ' value, inversion and OR flag are stored.
                lstParams = ISHPlugIn.ProviderSearch.ViewParametersToProviderParams(GenSearch.SurfaceVM.SearchParameter)
                'Neue Filterwerte speichern.
                For Each param As ISH.Search.ISearchParameter In lstParams
                    ' Skips Nothing, DBNull and values whose text is empty, so a blank field
                    ' produces no stored value.
                    If param.Value IsNot Nothing AndAlso Not IsDBNull(param.Value) AndAlso param.Value IsNot String.Empty AndAlso Not param.Value.ToString = "" Then
                        ISH.BLL.FMDataSearch.SaveFilterValue(m_ds, Me.FilterUID, param.Name, param.Value, param.IsInverted, param.IsOrConnected)
                    End If
                Next
            End If
            MsgBox("Daten wurden erfolgreich gespeichert.", vbInformation, "Suche speichern...")
            ' Both flags are set before RaiseOKEvent so they are in place when the OK event is
            ' handled.
            Me.m_CloseOnOK = True
            Me.m_DialogResult = True
            MyBase.RaiseOKEvent(Me, EventArgs.Empty)
        Catch ex As Exception
            ' Any exception from validation, saving or the value loop is shown through LogHandler,
            ' and the OK event is then not raised.
            ISH.LogHandler.ShowError(GetType(SaveSearchViewModel), "Fehler beim Speichern der Suche.", ex)
        End Try
    End Sub
#End Region
End Class
