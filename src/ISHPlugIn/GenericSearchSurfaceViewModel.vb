' Drives a search screen: it turns a search provider's parameters into editable view parameters,
' runs the provider search on a BackgroundWorker, and publishes the result rows, grid columns,
' count and the selected row's attached elements to WPF bindings. The flow is that a binding reads
' SearchParameter, then SearchCommand starts the worker, DoWork fills m_Result, and
' RunWorkerCompleted rebuilds the columns before raising the change for Result. Copy, save and
' filter commands read the same m_Result and m_ViewParameters. Element commands on attached items
' are routed back into SelectRKVElement or OpenExternalLink events.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Data
Imports DataSearch.Core.Parameter
Imports System.Data
Imports ISH
Imports ISH.Search
Imports ISH.XMLStructure
Imports System.Windows
Imports DOX.Framework.Core
Imports Microsoft.Practices.Unity


Namespace ISHPlugIn
	Public Class GenericSearchSurfaceViewModel
		Implements INotifyPropertyChanged

#Region "Private Fields"
		Private m_ds As ISHDataSource
		Private m_Container As Microsoft.Practices.Unity.IUnityContainer

		''' <summary>
		''' Supplies the parameters, the display name and the search target; every constructor sets
		''' it and nothing replaces it later.
		''' </summary>
		Private m_Provider As ISearchProvider

		Private m_SearchCommand As GenericCommand
		Private m_CopyCommand As GenericCommand
		Private m_SaveCommand As GenericCommand
		Private m_ShowFiltersCommand As GenericCommand

		Private m_SelectRKVElementCommand As SelectRKVElementCommand
		Private m_SelectExternalLinkElementCommand As SelectExternalLinkElementCommand

		''' <summary>
		''' Holds the view parameters built on the last read of SearchParameter; search and save
		''' convert these exact objects, so user edits live here.
		''' </summary>
		Private m_ViewParameters As New List(Of ParameterViewBase)
		Private m_Searching As Boolean = False
		''' <summary>
		''' Written on the worker thread in DoWork and read on the UI side after completion; it is
		''' Nothing before the first search and after a failed one.
		''' </summary>
		Private m_Result As ISearchResultList
		Private m_ResultCount As Integer
		Private m_ResultColumns As ObservableCollection(Of DataGridColumn)
		Private m_SelectedResult As DataRowView

		Private WithEvents m_SearchBgWorker As New BackgroundWorker

#End Region

#Region "Public Events"

		Public Event SelectRKVElement As EventHandler(Of EventArgs)
		Public Event OpenExternalLink As EventHandler(Of EventArgs)
		Public Event OnSelectedResultChanged(ByVal selectedResult As DataRowView)
		''' <summary>
		''' Passed to ProviderSearch.Search and to the save dialog's view model.
		''' </summary>
		Public Property ExactSearch As Boolean
#End Region

#Region "Properties"

		Public Property Searching As Boolean
			Get
				Return m_Searching
			End Get
			Set(ByVal value As Boolean)
				m_Searching = value
				OnPropertyChanged("Searching")
			End Set
		End Property

		Public ReadOnly Property Title As String
			Get
				Return m_Provider.DisplayName
			End Get
		End Property

		''' <summary>
		''' Each read clears and rebuilds the list, so view objects handed out earlier are dropped.
		''' Search types other than the four listed get no view.
		''' </summary>
		Public ReadOnly Property SearchParameter As List(Of ParameterViewBase)
			Get
				m_ViewParameters.Clear()
				For Each param In m_Provider.Parameters
					Select Case param.SearchType
						Case SearchTypeEnum.String
							m_ViewParameters.Add(New ParameterViewText(param))
						Case SearchTypeEnum.AutoComplete, SearchTypeEnum.Selection
							m_ViewParameters.Add(New ParameterViewSelection(param))
						Case SearchTypeEnum.Boolean
							'CheckBox
							m_ViewParameters.Add(New ParameterViewCheckBox(param))
					End Select
				Next
				Return m_ViewParameters
			End Get
		End Property

		Public ReadOnly Property Provider As ISearchProvider
			Get
				Return m_Provider
			End Get
		End Property

		Public ReadOnly Property SearchCommand As GenericCommand
			Get
				Return m_SearchCommand
			End Get
		End Property

		Public ReadOnly Property CopyCommand As GenericCommand
			Get
				Return m_CopyCommand
			End Get
		End Property

		Public ReadOnly Property SaveCommand As GenericCommand
			Get
				Return m_SaveCommand
			End Get
		End Property

		Public ReadOnly Property ShowFiltersCommand As GenericCommand
			Get
				Return m_ShowFiltersCommand
			End Get
		End Property


		''' <summary>
		''' Before any search, an empty DataTable view is returned so grid bindings always receive
		''' an enumerable.
		''' </summary>
		Public ReadOnly Property Result As IEnumerable
			Get
				If m_Result IsNot Nothing Then
					Return m_Result.GetBindableView()
				Else
					Return New DataTable().DefaultView
				End If
			End Get
		End Property

		Public Property ResultCount As Integer
			Get
				Return m_ResultCount
			End Get
			Set(ByVal value As Integer)
				m_ResultCount = value
				OnPropertyChanged("ResultCount")
			End Set
		End Property

		Public Property ResultColumns As ObservableCollection(Of DataGridColumn)
			Get
				Return m_ResultColumns
			End Get
			Set(ByVal value As ObservableCollection(Of DataGridColumn))
				m_ResultColumns = value
			End Set
		End Property

		''' <summary>
		''' Raising the change for RKVElements makes bindings re-run its getter for the new row.
		''' </summary>
		Public Property SelectedResult As DataRowView
			Get
				Return m_SelectedResult
			End Get
			Set(ByVal value As DataRowView)
				m_SelectedResult = value
				RaiseEvent OnSelectedResultChanged(value)

				OnPropertyChanged("RKVElements")
			End Set
		End Property

		''' <summary>
		''' Expects the selected row to carry its ISearchResultEntry in the "ResultEntry" column.
		''' The getter wires each associated element's command by runtime type, then returns the
		''' same collection; elements of other types keep their command.
		''' </summary>
		Public Property RKVElements As IEnumerable(Of IAttachedBase)
			Get
				If m_SelectedResult IsNot Nothing Then
					Dim res As ISearchResultEntry = m_SelectedResult.Row("ResultEntry")
					For Each rkvelement In res.AssociatedElements
						If TypeOf rkvelement Is IRKVElement Then
							rkvelement.ElementCommand = m_SelectRKVElementCommand
						ElseIf TypeOf rkvelement Is IExternalLink Then
							rkvelement.ElementCommand = m_SelectExternalLinkElementCommand
						End If
					Next
					Return res.AssociatedElements
				Else
					Return Nothing
				End If
			End Get
			Set(ByVal value As IEnumerable(Of IAttachedBase))

			End Set
		End Property
#End Region

		''' <summary>
		''' When the surface is a GenericSearchSurface with a result grid, the grid's own Columns
		''' collection is used, so columns added later show up directly; otherwise a detached
		''' collection is made. Either way it is cleared. The Unity container holds the data source
		''' for the dialogs.
		''' </summary>
		Public Sub New(ds As ISHDataSource, provider As ISearchProvider, ByRef surface As System.Windows.FrameworkElement)
			m_Provider = provider
			m_SearchCommand = New GenericCommand(AddressOf OnSearch)
			m_CopyCommand = New GenericCommand(Sub(a) OnCopy())
			m_SaveCommand = New GenericCommand(Sub(a) OnSave())
			m_ShowFiltersCommand = New GenericCommand(Sub(a) OnShowFilters())

			m_SelectRKVElementCommand = New SelectRKVElementCommand(AddressOf OnSelectRKVElement)
			m_SelectExternalLinkElementCommand = New SelectExternalLinkElementCommand(AddressOf OnSelectRKVElement)
			m_ds = ds

			m_Container = New Microsoft.Practices.Unity.UnityContainer()
			m_Container.RegisterInstance(Of ISHDataSource)(ds)


			'User Control
			Dim rc As ObservableCollection(Of DataGridColumn) = Nothing
			If surface IsNot Nothing Then
				If TypeOf surface Is GenericSearchSurface Then
					With CType(surface, GenericSearchSurface)
						If .dgResult IsNot Nothing Then
							rc = .dgResult.Columns
						End If
					End With
				End If
			End If
			If rc Is Nothing Then rc = New ObservableCollection(Of DataGridColumn)
			m_ResultColumns = rc
			m_ResultColumns.Clear()
		End Sub

		''' <summary>
		''' Same setup as the other constructor, but takes the column collection directly, which
		''' must not be Nothing since it is cleared at once.
		''' </summary>
		Public Sub New(ds As ISHDataSource, provider As ISearchProvider, ByRef ResultColumns As ObservableCollection(Of DataGridColumn))
			m_Provider = provider
			m_SearchCommand = New GenericCommand(AddressOf OnSearch)
			m_CopyCommand = New GenericCommand(Sub(a) OnCopy())
			m_SaveCommand = New GenericCommand(Sub(a) OnSave())
			m_ShowFiltersCommand = New GenericCommand(Sub(a) OnShowFilters())
			m_SelectRKVElementCommand = New SelectRKVElementCommand(AddressOf OnSelectRKVElement)
			m_SelectExternalLinkElementCommand = New SelectExternalLinkElementCommand(AddressOf OnSelectRKVElement)

			m_ResultColumns = ResultColumns
			m_ResultColumns.Clear()
			m_ds = ds

			m_Container = New Microsoft.Practices.Unity.UnityContainer()
			m_Container.RegisterInstance(Of ISHDataSource)(ds)

		End Sub

		''' <summary>
		''' A click while the worker is busy is ignored rather than queued; the command argument is
		''' not used.
		''' </summary>
		Public Sub OnSearch(ByVal param As Object)
			'Create new Thread to search
			If m_SearchBgWorker Is Nothing Then m_SearchBgWorker = New BackgroundWorker

			If Not m_SearchBgWorker.IsBusy Then
				m_SearchBgWorker.WorkerSupportsCancellation = True
				m_SearchBgWorker.WorkerReportsProgress = True
				m_SearchBgWorker.RunWorkerAsync()
			End If
		End Sub

		''' <summary>
		''' Makes a new collection when none exists so the following Add calls always have a target.
		''' </summary>
		Private Sub ClearResultColumns()
			If m_ResultColumns Is Nothing Then
				m_ResultColumns = New ObservableCollection(Of DataGridColumn)
				Return
			End If

			m_ResultColumns.Clear()
		End Sub

		''' <summary>
		''' Builds one text column per visible result column, bound by name. For example a column
		''' named "Rkv_Id" with display name "RkvId" gives a header "RkvId" bound to the "Rkv_Id"
		''' field. An empty Format leaves the binding unformatted.
		''' </summary>
		Private Sub AddResultColumns()
			ClearResultColumns()

			If m_Result Is Nothing Then Return

			For Each col In m_Result.Columns
				If Not col.IsVisible Then Continue For

				Dim binding As New Binding(col.Name)
				If col.Format <> String.Empty Then binding.StringFormat = col.Format
				Dim dc = New DataGridTextColumn() With {.Header = col.DisplayName, .Binding = binding}

				m_ResultColumns.Add(dc)
			Next
		End Sub

		''' <summary>
		''' Both element commands land here; the element itself becomes the event sender.
		''' </summary>
		Private Sub OnSelectRKVElement(ByVal param As Object)
			If TypeOf param Is IRKVElement Then
				RaiseEvent SelectRKVElement(param, EventArgs.Empty)
			ElseIf TypeOf param Is IExternalLink Then
				RaiseEvent OpenExternalLink(param, EventArgs.Empty)
			End If
		End Sub

		''' <summary>
		''' Reading RKVElements also re-wires commands; only the first IRKVElement is raised,
		''' external links are passed over, and nothing happens without a selected row.
		''' </summary>
		Public Sub ViewFirstResult()
			If RKVElements IsNot Nothing Then
				For Each rkvElement As IAttachedBase In RKVElements
					If TypeOf rkvElement Is IRKVElement Then
						RaiseEvent SelectRKVElement(rkvElement, EventArgs.Empty)
						Return
					End If
				Next
			End If
		End Sub

		''' <summary>
		''' Writes tab-separated text with a header of every column, including ones hidden in the
		''' grid.
		''' </summary>
		Private Sub OnCopy()
			Try
				Dim sb As New Text.StringBuilder

				'Add Columns
				If m_Result IsNot Nothing Then
					For Each col In m_Result.Columns
						sb.Append(col.DisplayName).Append(ControlChars.Tab)
					Next

					sb.Append(ControlChars.NewLine)

					'Add Rows
					For Each Row In m_Result.Result

						For Each col In m_Result.Columns
							Dim v As String
							v = Row.GetValue(col).ToString()
							' Line breaks and tabs become spaces so each result row stays on one
							' line and one cell.
							v = v.Replace(ControlChars.NewLine, " ").Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ").Replace(ControlChars.Tab, " ")
							' Quotes are doubled and the value wrapped, e.g. He said "x" becomes
							' "He said ""x""".
							If v.Contains("""") Then v = """" & v.Replace("""", """""") & """"
							sb.Append(v).Append(ControlChars.Tab)
						Next

						sb.Append(ControlChars.NewLine)
					Next
				End If
				' Any exception, including a cell value that is Nothing, is caught below and shown
				' through LogHandler.
				Clipboard.SetText(sb.ToString, TextDataFormat.Text)

				MsgBox("Daten wurden erfolgreich in die Zwischenablage geschrieben.", MsgBoxStyle.Information, "Daten kopieren...")
			Catch ex As Exception
				LogHandler.ShowError(GetType(GenericSearchSurfaceViewModel), "Fehler beim Einfügen der Daten in die Zwischenablage.", ex)
			End Try

		End Sub

		Private Sub OnSave()
			Try
				' Uses the active project's first data source, not the one passed to the
				' constructor.
				Dim dsMain As ISHDataSource = CType(XMLProject.ActiveProject.DataSources(0), ISHDataSource)
				' Saves the parameters as last built by SearchParameter, together with the
				' ExactSearch flag.
				Dim provParams = ProviderSearch.ViewParametersToProviderParams(m_ViewParameters)

				Dim vm As New SaveSearchViewModel(dsMain, m_Provider, provParams, Me.ExactSearch)
				' The container lets the dialog resolve the registered ISHDataSource.
				Dim dlg = FDialog.CreateDialog(Of SaveSearch)("Speichern...", m_Container)
				dlg.UIPart.ViewModel = vm
				dlg.WindowStartupLocation = WindowStartupLocation.CenterScreen
				dlg.Width = 800
				dlg.Height = 800
				dlg.ShowDialog()
			Catch ex As Exception
				LogHandler.ShowError(GetType(GenericSearchSurfaceViewModel), "Fehler beim Speichern der Suche.", ex)
			End Try
		End Sub

		Private Sub OnShowFilters()
			Try
				Dim dsMain As ISHDataSource = CType(XMLProject.ActiveProject.DataSources(0), ISHDataSource)

				Dim vm As New ViewSavedSearchViewModel(dsMain)
				Dim dlg = FDialog.CreateDialog(Of ViewSavedSearch)("Filter...", m_Container)
				dlg.UIPart.ViewModel = vm
				dlg.WindowStartupLocation = WindowStartupLocation.CenterScreen
				dlg.ShowDialog()
			Catch ex As Exception
				LogHandler.ShowError(GetType(GenericSearchSurfaceViewModel), "Fehler beim Laden der Filter.", ex)
			End Try
		End Sub

		''' <summary>
		''' Runs on a pool thread. Failures are stored in e.Result rather than rethrown, so
		''' completion tells them apart by type and e.Error stays empty.
		''' </summary>
		Private Sub m_SearchBgWorker_DoWork(sender As Object, e As ComponentModel.DoWorkEventArgs) Handles m_SearchBgWorker.DoWork
			'Search
			Try
				Searching = True

				Dim provParams = ProviderSearch.ViewParametersToProviderParams(m_ViewParameters)
				' Clearing first means a failed search leaves m_Result as Nothing rather than the
				' previous result.
				m_Result = Nothing
				m_Result = ProviderSearch.Search(m_Provider, provParams, Me.ExactSearch)

				Searching = False
			Catch ex As Exception
				Searching = False
				e.Result = ex
			End Try

		End Sub


		Private Sub m_SearchBgWorker_ProgressChanged(sender As Object, e As ComponentModel.ProgressChangedEventArgs) Handles m_SearchBgWorker.ProgressChanged
			'Not implemented
		End Sub

		Private Sub m_SearchBgWorker_RunWorkerCompleted(sender As Object, e As ComponentModel.RunWorkerCompletedEventArgs) Handles m_SearchBgWorker.RunWorkerCompleted
			Try
				' On failure only the error is shown; columns, count and Result are not refreshed
				' here.
				If TypeOf (e.Result) Is Exception Then
					Dim ex As Exception = e.Result
					LogHandler.ShowError(GetType(GenericSearchSurfaceViewModel), "Fehler beim Suchen." & ControlChars.NewLine & ex.Message, ex)
				Else
					'Add Columns
					AddResultColumns()

					ResultCount = 0
					If m_Result IsNot Nothing Then
						ResultCount = m_Result.Count
					End If

					OnPropertyChanged("Result")
				End If
			Catch ex As Exception
				LogHandler.ShowError(GetType(GenericSearchSurfaceViewModel), "Fehler beim Anzeigen des Suchergebnis." & ControlChars.NewLine & ex.Message, ex)
			End Try
		End Sub


#Region "Notify"

		Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

		''' <summary>
		''' Exceptions thrown by handlers are swallowed, so a failing binding cannot break a search
		''' or a selection.
		''' </summary>
		Public Sub OnPropertyChanged(ByVal Name As String)
			Try
				RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
			Catch
			End Try
		End Sub
#End Region

	End Class
End Namespace
