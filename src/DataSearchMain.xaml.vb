' Hosts a search panel: a combo box lists the plug-in manager's search providers, and the chosen
' one gets a GenericSearchSurface with its own view model inside dpSearch. The view model's events
' come back here to find and open the drawing that holds an element, zoom to it and select it, or
' to open a linked file or document. When the clipboard checkbox is on, copied text picks the
' provider whose pattern matches it best, fills that provider's parameters and starts a search.
' LoadProviders and SetProvider share m_RejectEvents so that rebuilding the list does not rebuild
' the surface halfway.
Imports System.Windows.Controls
Imports ISH.XMLStructure.XMLProject
Imports System.Windows
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.ISH2DEngine.ISHGraphDocument
Imports ISH.PlugInLib
Imports ISH.XMLStructure.XMLDocument
Imports System.Windows.Forms.Application 'DoEvents()
Imports ISH.BLL.FMCommon
Imports ISH.BLL.FmsTreeNodes
Imports ISH.BLL.Documents
Imports ISH.BLL
Imports System.Windows.Input
Imports ISH.Search

''' <summary>
''' Interaktionslogik für DataSearchMain.xaml
''' </summary>
Public Class DataSearchMain
    ''' <summary>
    ''' The watcher is a shared singleton. The constructor switches its change event off, and only
    ''' cbWatchClipboard switches it back on, so copied text drives searches only after the user
    ''' checks that box.
    ''' </summary>
    Private WithEvents ClipboardWatcher As ISH.ClipboardWatcher = ISH.ClipboardWatcher.Singleton
    ''' <summary>
    ''' Set once in the constructor. It is handed to every new view model and to DocumentHelper when
    ''' a linked document is opened.
    ''' </summary>
    Dim m_ds As ISH.XMLStructure.ISHDataSource
    ''' <summary>
    ''' True only while LoadProviders swaps the combo's items, so the SelectionChanged events raised
    ''' by the swap return early in SetProvider.
    ''' </summary>
    Private m_RejectEvents As Boolean = False
    ''' <summary>
    ''' Key for both the security policy lookup and the caller name in plug-in queries.
    ''' </summary>
    Friend Const ProvidedName As String = "DataSearch"

    ''' <summary>
    ''' Gibt an ob die Anwendung in eine Speicherfunktion verwendet wird und daher die Eingabe blockieren muss
    ''' </summary>
    Public Property InSave() As Boolean
        Get
            Return _InSave
        End Get
        Set(ByVal Value As Boolean)
            _InSave = Value
        End Set
    End Property
    ''' <summary>
    ''' Read only when SetProvider builds a surface, so changing it does not affect a surface that
    ''' is already shown.
    ''' </summary>
    Private _InSave As Boolean


    ''' <summary>
    ''' Gets or sets the providers.
    ''' </summary>
    ''' <value>
    ''' The providers.
    ''' </value>
    Public Property Providers() As List(Of ISearchProvider)
        Get
            Return _Providers
        End Get
        Set(value As List(Of ISearchProvider))
            _Providers = value
        End Set
    End Property
    Private _Providers As List(Of ISearchProvider)
    ''' <summary>
    ''' Gets or sets the surface.
    ''' </summary>
    ''' <value>
    ''' The surface.
    ''' </value>
    Public Property Surface() As GenericSearchSurface
        Get
            Return _Surface
        End Get
        Set(value As GenericSearchSurface)
            _Surface = value
        End Set
    End Property
    Private _Surface As GenericSearchSurface
    ''' <summary>
    ''' LoadProviders uses its Provider to restore the selection after a reload, and SetProvider
    ''' uses it to tell whether the shown surface already belongs to the requested provider.
    ''' </summary>
    Public Property SurfaceVM() As ISHPlugIn.GenericSearchSurfaceViewModel
        Get
            Return _SurfaceVM
        End Get
        Set(ByVal Value As ISHPlugIn.GenericSearchSurfaceViewModel)
            _SurfaceVM = Value
        End Set
    End Property
    Private _SurfaceVM As ISHPlugIn.GenericSearchSurfaceViewModel

    ''' <summary>
    ''' Setting this selects the combo item, which already raises SelectionChanged and so
    ''' SetProvider. The explicit call after it then finds that provider shown and returns.
    ''' </summary>
    Public Property SelectedProvider() As ISearchProvider
        Get
            Return CType(Me.cmbProvider.SelectedItem, ISearchProvider)
        End Get
        Set(value As ISearchProvider)
            Me.cmbProvider.SelectedItem = value
            SetProvider(value)
        End Set
    End Property
    ''' <summary>
    ''' Providers are not loaded here but in the Loaded handler, after the permission check.
    ''' </summary>
    Public Sub New(ds As ISH.XMLStructure.ISHDataSource)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        m_ds = ds
        Me.ClipboardWatcher.RaiseChangeEvent = False

    End Sub

    Private Sub DataSearchMain_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Without read permission the whole control is disabled and the combo stays empty.
        If PlugInManager.Instance.SecurityProvider.GetInheritedSecPolicy(ProvidedName).AllowRead Then
            LoadProviders()
        Else
            Me.IsEnabled = False
        End If
    End Sub

    Private Sub cmbProvider_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbProvider.SelectionChanged
        SetProvider(CType(cmbProvider.SelectedItem, ISearchProvider))
    End Sub

    Private Sub cmdReload_Click(sender As Object, e As RoutedEventArgs) Handles cmdReload.Click
        LoadProviders()
    End Sub

    Public Sub SetProvider(provider As ISearchProvider)
        Try
            ' Swallows the selection changes that LoadProviders causes while it replaces the item
            ' list.
            If m_RejectEvents Then Return
            ' Reselecting the provider that is already shown keeps the existing surface and its
            ' results. After the panel was cleared, the same provider gets a new surface.
            If Me.SurfaceVM?.Provider Is provider AndAlso dpSearch.Children.Count > 0 Then Return
            ' Any other provider discards the old surface together with its results.
            dpSearch.Children.Clear()

            ' The placeholder leaves the panel empty, and SurfaceVM keeps pointing at the previous
            ' provider.
            If TypeOf provider Is ISHPlugIn.EmptyProvider Then Return

            Me.Surface = New GenericSearchSurface
            Me.SurfaceVM = New ISHPlugIn.GenericSearchSurfaceViewModel(Me.m_ds, provider, Me.Surface)


            ' Only a true InSave is passed on; otherwise the surface keeps its own default.
            If Me.InSave Then Me.Surface.InSave = Visibility.Collapsed
            Me.Surface.DataContext = Me.SurfaceVM
            ' Every new view model gets its own subscription, so element and link requests from
            ' the current surface arrive here.
            AddHandler Me.SurfaceVM.SelectRKVElement, AddressOf OnSelectRKVElement
            AddHandler Me.SurfaceVM.OpenExternalLink, AddressOf OnOpenExternalLink
            ' NaN means automatic size in WPF, so the surface fills the panel.
            Surface.Width = Double.NaN
            Surface.Height = Double.NaN
            Me.dpSearch.Children.Add(Me.Surface)
            ' Hidden rather than Collapsed keeps the boxes' layout space for providers without
            ' plan highlighting.
            cbShowOnlyFoundRooms.Visibility = If(provider.IsPlanHighlightEnabled, Visibility.Visible, Visibility.Hidden)
            cbShowRoomsWithDependents.Visibility = If(provider.IsPlanHighlightEnabled, Visibility.Visible, Visibility.Hidden)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(DataSearchMain), "Fehler " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the combo items and reselects the previous provider. Example: after picking the
    ''' empty entry, the combo holds the placeholder but SurfaceVM still holds the earlier provider.
    ''' A reload therefore selects that earlier provider, and because the panel is empty it gets a
    ''' fresh surface.
    ''' </summary>
    Private Sub LoadProviders()
        If ISH.PlugInLib.PlugInManager.Instance Is Nothing Then Return
        m_RejectEvents = True
        Dim sp As ISearchProvider = CType(Me.cmbProvider.SelectedItem, ISearchProvider)
        If SurfaceVM IsNot Nothing AndAlso Not sp Is SurfaceVM.Provider Then
            sp = SurfaceVM.Provider
        End If
        Dim newSP As List(Of ISearchProvider) = (From provider In PlugInManager.Instance.SearchProviders.Values).OrderBy(Function(provider) provider.DisplayName).ToList
        ' The placeholder always sits at index 0. A new instance is made on each reload, and it is
        ' the fallback when nothing was selected.
        newSP.Insert(0, New ISHPlugIn.EmptyProvider)

        Me.cmbProvider.ItemsSource = newSP
        ' Cleared before the selection is restored, so this last selection does reach SetProvider.
        m_RejectEvents = False
        If sp Is Nothing Then
            Me.cmbProvider.SelectedItem = newSP.Item(0)
        Else
            Me.cmbProvider.SelectedItem = sp
        End If

    End Sub

    ''' <summary>
    ''' Called when [select RVK element].
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <param name="e">The <see cref="EventArgs" /> instance containing the event data.</param>
    Private Sub OnSelectRKVElement(sender As Object, e As EventArgs)
        ' Finds a drawing path in three steps: the element's own DWFName, then a "rkvid:" query to
        ' "FMS Baum", then matching the names from GetDwfNames against the plan nodes. It then
        ' makes that drawing current and selects the element in it.
        Dim DWF As String

        Try

            ' A sender of any other type throws here, and the catch below reports the error.
            Dim element As IRKVElement = DirectCast(sender, IRKVElement)

            If element.DWFName <> String.Empty Then
                DWF = element.DWFName
            Else

                'Syntax: rkvid = RKV-ID
                'optionale Erweiterung (ReferencePoint) durch das 6. Zeichen der Raumnummer
                '=> RKV-ID (14 Stellen) + "." + OKZ (5 Stellen) + "." + opt. ReferencePoint (1 Stelle)
                Dim strRKVID As String = element.RkvId
                If strRKVID <> String.Empty Then
                    ' Per the syntax above, a 22-character "RKV-ID.OKZ.R" value (14+1+5+1+1) is
                    ' cut to its first 14 characters before the query.
                    If strRKVID.Length > 14 Then strRKVID = strRKVID.Substring(0, 14)
                End If

                DWF = PlugInManager.Instance.QueryInformation("rkvid:" & strRKVID, "FMS Baum", ProvidedName)
            End If

            'Wenn immer noch nicht gefunden => Suche über DWF-File-Name
            If DWF = String.Empty Then
                ' This fallback uses the project's default data source rather than m_ds, and the
                ' full RkvId.
                Dim dwfNames As String() = FMRKVLayer.GetDwfNames(ISH.XMLStructure.XMLProject.ActiveProject.DefaultDataSource, element.RkvId)
                If dwfNames.Length > 0 Then

                    Dim tree As Object = PlugInManager.Instance.QueryInformation("nodes", "FMS Baum", ProvidedName)
                    Dim nodes As ArrayList = Nothing
                    ' The query can return an Exception object instead of throwing; it is rethrown
                    ' so the catch below shows it.
                    If TypeOf (tree) Is Exception Then Throw CType(tree, Exception)
                    If TypeOf (tree) Is ArrayList Then nodes = CType(tree, ArrayList)
                    If nodes IsNot Nothing Then
                        For Each dwfName As String In dwfNames
                            For Each fmsNode As cFMSTreeNode In nodes
                                ' IterH walks every descendant of the root node. The plan path is
                                ' lower-cased and must end in a backslash followed by dwfName.
                                Dim plans = From node In IterH(Of System.Windows.Forms.TreeNode)(fmsNode.Nodes, Function(node) node.Nodes) Where TypeOf (node) Is cFMSTreeNode AndAlso node.DWFFile.ToLower Like "*\" & dwfName
                                If plans.Count > 0 Then
                                    DWF = plans(0).DWFFile
                                    Exit For
                                End If
                            Next
                            ' The names are tried in the order GetDwfNames returns them; the first
                            ' name with a matching plan ends both loops.
                            If DWF <> String.Empty Then Exit For
                        Next
                    End If
                End If
            End If
            If DWF <> String.Empty Then
                'Nachsehen ob das gefuden DWF bereits offen ist
                If GetDWFPath(XMLDoc.CurrentXMLDoc?.XMLPath) <> DWF Then
                    'Wenn nicht dann öffnen und warten
                    PlugInManager.Instance.OpenDrawingWaitForNew(DWF)
                    ' Busy-waits in 50 ms steps until the active document resolves to DWF, for at
                    ' most a minute. DoEvents keeps the message loop running so the drawing can
                    ' finish opening. A plan still not open then is reported as an error.
                    Dim waitUntil As Date = Now.AddMinutes(1)
                    While GetDWFPath(XMLDoc.CurrentXMLDoc?.XMLPath) <> DWF AndAlso Now < waitUntil
                        DoEvents()
                        System.Threading.Thread.Sleep(50)
                    End While
                    If GetDWFPath(XMLDoc.CurrentXMLDoc?.XMLPath) <> DWF Then Throw New Exception("Der Plan " & DWF & " konnte nicht geöffnet werden.")
                End If
                ' Runs against whichever drawing is now current. The loop below then selects only
                ' the first graph object whose non-empty RKVId equals the element's id, so an
                ' element with an empty id selects nothing.
                PlugInManager.Instance.ZoomOnElement(String.Empty, element.RkvId, String.Empty, String.Empty, 10, False)
                If XMLDoc.CurrentXMLDoc IsNot Nothing AndAlso XMLDoc.CurrentXMLDoc.GraphDoc IsNot Nothing Then
                    For Each obj As ISHGBase In XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                        If obj.RKVId <> String.Empty AndAlso obj.RKVId = element.RkvId Then
                            obj.SelectMe(False)
                            Exit For
                        End If
                    Next
                End If
            Else
                ' Reached only when all three lookups gave an empty path.
                MsgBox("Das gewählte Element konnte keinem Plan zugeordnet werden.", MsgBoxStyle.Exclamation, "Element anzeigen...")
            End If


            Exit Sub
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(DataSearchMain), "Fehler beim öffnen des RKV-Elementes.", ex)
        End Try
    End Sub

    Private Function GetDWFPath(Path As String) As String
        ' Strips these extensions anywhere in the path, then appends ".dwf". For example,
        ' "a.rkvv.gzip" becomes "a.dwf" and "a.dwf.xml" becomes "a.dwf". The result is compared
        ' with the DWF path of the drawing. Without an open document (Nothing) it is empty.
        If Path Is Nothing Then Return String.Empty
        Return Path.Replace(".rkvv", "").Replace(".gzip", "").Replace(".xml", "").Replace(".rzip", "").Replace(".dwf", "") & ".dwf"
    End Function

    ''' <summary>
    ''' Writes the box's state to the selected provider. Checking it unchecks the dependents box,
    ''' whose own handler then turns that option off on the provider, so the two options are never
    ''' both on.
    ''' </summary>
    Private Sub OnPlanHighlightingChanged(sender As CheckBox, e As EventArgs)
        Me.SelectedProvider.EnablePlanHighlighting = sender.IsChecked.Value
        If sender.IsChecked Then
            Me.cbShowRoomsWithDependents.IsChecked = False
        End If
    End Sub


    ''' <summary>
    ''' Mirror of the plan highlighting handler, which unchecks cbShowOnlyFoundRooms.
    ''' </summary>
    Private Sub OnShowRoomsWithDependentsChanged(sender As CheckBox, e As EventArgs)
        Me.SelectedProvider.PlanHighlightingIncludeDependentElements = sender.IsChecked.Value
        If sender.IsChecked Then
            Me.cbShowOnlyFoundRooms.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' An existing file path is started through the shell. Otherwise a non-null Tag is taken as an
    ''' integer document id and opened for editing, and this method then waits until that process
    ''' exits.
    ''' </summary>
    Private Sub OnOpenExternalLink(sender As Object, e As EventArgs)
        Try
            Dim elem As IExternalLink
            elem = CType(sender, IExternalLink)
            If System.IO.File.Exists(elem.ExternalLink) Then
                Process.Start(elem.ExternalLink)
            ElseIf elem.Tag IsNot Nothing Then
                ' A Tag that cannot convert to Integer throws, and the catch below shows the
                ' error.
                Dim p As Process = ISH.BLL.Documents.DocumentHelper.OpenDocumentForEdit(CType(elem.Tag, Integer), m_ds)
                If p IsNot Nothing Then
                    p.WaitForExit()
                End If
            Else
                MsgBox("Die Verknüpfung konnte leider nicht gefunden werden.", MsgBoxStyle.Exclamation, "Verknüpfung öffnen...")
                ' The unresolved link text is logged as well as shown to the user.
                ISH.LogHandler.LogWarn(GetType(DataSearchMain), "External link could not be found. (" & elem.ExternalLink & ")")
            End If
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(DataSearchMain), "Die Verknüpfung konnte leider nicht geöffnet werden." & vbCr & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each provider rates the trimmed text; the one that returns the most values wins. The code
    ''' then selects the placeholder first, fills the winner's parameters, selects the winner and
    ''' starts its search. Selecting the placeholder in between clears the panel, so even an already
    ''' selected winner gets a fresh surface and view model.
    ''' </summary>
    Private Sub ClipboardWatcher_Changed(sender As Object, text As String) Handles ClipboardWatcher.TextChanged
        Try

            If text = "" Then Return
            ' The trims run in order, space, then LF, then CR. For example "abc\r\n" becomes
            ' "abc", but "abc \r\n" keeps its trailing space and becomes "abc ".
            Dim cleantext As String = text.Trim(" ").Trim(vbLf).Trim(vbCr).Trim(vbCr)

            'Anwendung die die Info gibt feststellen suchbare Strings gelten
            Dim ali As System.Collections.IEnumerable = Me.cmbProvider.ItemsSource
            If ali IsNot Nothing Then
                Dim parval As KeyValuePair(Of String, String()) = Nothing
                Dim parprov As SearchProviderBase = Nothing
                For Each provider As SearchProviderBase In ali
                    Dim pval As KeyValuePair(Of String, String()) = provider.SearchStringMatchesSearchPattern(cleantext)
                    ' Starts as the first item, the placeholder, so when no pattern matches, the
                    ' placeholder check below skips the search.
                    If parprov Is Nothing Then parprov = provider

                    If pval.Value IsNot Nothing Then
                        If parval.Value Is Nothing Then
                            parval = pval
                            parprov = provider
                        Else
                            ' Example: a match with 3 values beats one with 2. On equal counts the
                            ' earlier provider in display-name order keeps the win.
                            If pval.Value.Count > parval.Value.Count Then
                                parval = pval
                                parprov = provider
                            End If
                        End If
                    End If
                Next
                If parprov IsNot Nothing AndAlso Not TypeOf parprov Is ISHPlugIn.EmptyProvider Then
                    ' Item 0 is the placeholder; this clears the panel before the parameters are
                    ' changed.
                    Me.cmbProvider.SelectedItem = Me.cmbProvider.Items(0)
                    DoEvents()
                    If parprov.Parameters IsNot Nothing Then
                        For Each sp As SearchParameter In parprov.Parameters
                            ' For a FULLNAME match, every parameter except VNAM and FNAM is
                            ' cleared and those two keep their current values. For any other key,
                            ' only the parameter with that exact name gets the text.
                            If parval.Key.ToLower = "FULLNAME".ToLower Then 'Alle - ist ein Problem
                                If sp.Name.ToLower <> "VNAM".ToLower And sp.Name.ToLower <> "FNAM".ToLower Then
                                    sp.Value = ""
                                End If
                            Else
                                If sp.Name = parval.Key Then
                                    sp.Value = cleantext
                                Else
                                    sp.Value = ""
                                End If
                            End If
                        Next
                    End If
                    DoEvents()
                    Me.cmbProvider.SelectedItem = parprov
                    DoEvents()
                    If Me.dpSearch.Children.Count > 0 Then
                        ' This is the new surface built for parprov when it was selected just
                        ' above.
                        CType(CType(Me.dpSearch.Children(0), GenericSearchSurface).DataContext, ISHPlugIn.GenericSearchSurfaceViewModel).OnSearch(Nothing)
                    End If
                    DoEvents()
                End If
            End If
            ' This sits outside the match block, so with the box checked it also acts on whatever
            ' surface is shown when nothing matched.
            If Me.cbSelectFistEntry.IsChecked AndAlso Me.dpSearch.Children.Count > 0 Then
                CType(Me.dpSearch.Children(0), GenericSearchSurface).SelectFirstEntry()
                CType(CType(Me.dpSearch.Children(0), GenericSearchSurface).DataContext, ISHPlugIn.GenericSearchSurfaceViewModel).ViewFirstResult()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The box's state becomes the watcher's switch; while unchecked, clipboard changes raise no
    ''' event.
    ''' </summary>
    Private Sub cbWatchClipboard_CheckedChanged(sender As Object, e As EventArgs) Handles cbWatchClipboard.Checked, cbWatchClipboard.Unchecked
        If Me.ClipboardWatcher Is Nothing Then Return
        Me.ClipboardWatcher.RaiseChangeEvent = Me.cbWatchClipboard.IsChecked.Value
    End Sub


    Private Sub cSelectFistEntry_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cbSelectFistEntry.Checked

    End Sub

    ''' <summary>
    ''' Deaktiviert den Provider
    ''' </summary>
    ''' <param name="disable"></param>
    Public Sub DisableProvider(disable As Boolean)
        ' Only the combo box is disabled. The current surface stays usable, and the clipboard
        ' handler can still change the selection in code.
        Me.cmbProvider.IsEnabled = Not disable

    End Sub

End Class
