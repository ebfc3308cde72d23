' Models a search filter and binds search parameters to WPF views. spFilter holds a filter's
' display data, a dictionary of FilterValue conditions keyed by name, and sub-filters keyed by the
' string form of their Modus Guid. Each sub-filter can cache a search result list, and lookups by
' mode fall back to the sub-filter stored under the empty Guid. In the Parameter namespace,
' ParameterViewBase reads and writes every value through a wrapped ISearchParameter and converts
' values by data type. ParameterViewSelector picks a DataTemplate by matching an item's type name
' against configured patterns, so the subclasses differ only by their type name.
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Every property setter passes its own name to OnPropertyChanged so bound views refresh;
''' CachedSearch, SubFilters and DisplayText raise no notification of their own.
''' </summary>
Public Class spFilter
    Implements ComponentModel.INotifyPropertyChanged

    Private m_UID As String

    Property UID As String
        Get
            Return m_UID
        End Get
        Set(value As String)
            m_UID = value
            OnPropertyChanged("UID")
        End Set
    End Property

    Private m_DisplayName As String

    Property DisplayName As String
        Get
            Return m_DisplayName
        End Get
        Set(value As String)
            m_DisplayName = value
            OnPropertyChanged("DisplayName")
        End Set
    End Property

    Private m_Description As String

    Property Description As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            m_Description = value
            OnPropertyChanged("Description")
        End Set
    End Property

    ''' <summary>
    ''' Defaults to Guid.Empty, so a sub-filter whose Modus is never set is stored under the empty
    ''' Guid key, which is the key GetModusFilter falls back to.
    ''' </summary>
    Private m_Modus As Guid = Guid.Empty

    Property Modus As Guid
        Get
            Return m_Modus
        End Get
        Set(value As Guid)
            m_Modus = value
            OnPropertyChanged("Modus")
        End Set
    End Property

    Private m_Intend As Integer

    Property Intend As Integer
        Get
            Return m_Intend
        End Get
        Set(value As Integer)
            m_Intend = value
            OnPropertyChanged("Intend")
        End Set
    End Property

    Private m_Color As String

    Property Color As String
        Get
            ' A Nothing or empty colour is replaced by "#FFFFFF" and written back to the field, so
            ' a reader always gets a colour string; this replacement raises no PropertyChanged.
            If m_Color Is Nothing OrElse m_Color Is String.Empty OrElse m_Color = "" Then
                m_Color = "#FFFFFF"
            End If
            Return m_Color
        End Get
        Set(value As String)
            m_Color = value
            OnPropertyChanged("Color")
        End Set
    End Property

    Private m_ShowInCalender As Boolean = False

    ''' <summary>
    ''' The optional index lets a caller store a value without notifying bindings: for example,
    ''' ShowInCalender(False) = True updates the field but raises no event, while a plain assignment
    ''' does raise it.
    ''' </summary>
    Property ShowInCalender(Optional allowChange As Boolean = True) As Boolean
        Get
            Return m_ShowInCalender
        End Get
        Set(value As Boolean)
            m_ShowInCalender = value
            If allowChange Then
                OnPropertyChanged("ShowInCalender")
            End If
                
        End Set
    End Property

    Private m_UserID As Integer

    Public Property UserID As Integer
        Get
            Return m_UserID
        End Get
        Set(value As Integer)
            m_UserID = value
            OnPropertyChanged("UserID")
        End Set
    End Property

    Private m_ProviderName As String

    Public Property ProviderName As String
        Get
            Return m_ProviderName
        End Get
        Set(value As String)
            m_ProviderName = value
            OnPropertyChanged("ProviderName")
        End Set
    End Property

    Private m_ExactSearch As Boolean

    Public Property ExactSearch As Boolean
        Get
            Return m_ExactSearch
        End Get
        Set(value As Boolean)
            m_ExactSearch = value
            OnPropertyChanged("ExactSearch")
        End Set
    End Property

    Private m_Groups As List(Of Integer)

    Public Property Groups As List(Of Integer)
        Get
            Return m_Groups
        End Get
        Set(value As List(Of Integer))
            m_Groups = value
            OnPropertyChanged("Groups")
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing and is only created by AddValue or by assigning the property.
    ''' </summary>
    Private m_FilterValues As Dictionary(Of String, FilterValue)

    Public Property FilterValues As Dictionary(Of String, FilterValue)
        Get
            Return m_FilterValues
        End Get
        Set(value As Dictionary(Of String, FilterValue))
            m_FilterValues = value
            OnPropertyChanged("FilterValues")
        End Set
    End Property

    Private m_ResultCount As Integer

    Public Property ResultCount As Integer
        Get
            Return m_ResultCount
        End Get
        Set(value As Integer)
            m_ResultCount = value
            OnPropertyChanged("ResultCount")
        End Set
    End Property

    Private m_IsLoading As Boolean

    Public Property IsLoading As Boolean
        Get
            Return m_IsLoading
        End Get
        Set(value As Boolean)
            m_IsLoading = value
            OnPropertyChanged("IsLoading")
        End Set
    End Property

    Public Property CachedSearch As ISH.Search.ISearchResultList

    ''' <summary>
    ''' Keyed by Modus.ToString, which yields the lowercase hyphenated Guid form, so string lookups
    ''' must use that same form.
    ''' </summary>
    Public Property SubFilters As Dictionary(Of String, spFilter) = New Dictionary(Of String, spFilter)

    ReadOnly Property DisplayText As String
        Get
            Return DisplayName
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal displayText As String)
        Me.DisplayName = displayText
    End Sub

    ''' <summary>
    ''' Each overload calls the next shorter one and then sets one more property, so the properties
    ''' are assigned in the order name, exact search, description, colour.
    ''' </summary>
    Public Sub New(displayText As String, exactSearch As Boolean)
        Me.New(displayText)
        Me.ExactSearch = exactSearch
    End Sub

    Public Sub New(displayText As String, exactSearch As Boolean, description As String)
        Me.New(displayText, exactSearch)
        Me.Description = description
    End Sub

    Public Sub New(displayText As String, exactSearch As Boolean, description As String, color As String)
        Me.New(displayText, exactSearch, description)
        Me.Color = color
    End Sub

    ''' <summary>
    ''' The first value added under a name wins: a later call with the same name is ignored rather
    ''' than replacing it. Keys use the dictionary's default comparer, so "Name" and "name" are two
    ''' entries.
    ''' </summary>
    Public Sub AddValue(name As String, value As Object, inverted As Boolean, isOrConnected As Boolean)
        If Me.FilterValues Is Nothing Then
            Me.FilterValues = New Dictionary(Of String, FilterValue)
        End If
        If Not Me.FilterValues.ContainsKey(name) Then
            Me.FilterValues.Add(name, New FilterValue(name, value, inverted, isOrConnected))
        End If

    End Sub

    ''' <summary>
    ''' Returns True when the filter is stored and False when a sub-filter with the same Modus
    ''' already exists; in that case the existing one is kept. The dictionary is recreated if it was
    ''' set to Nothing.
    ''' </summary>
    Public Function AddFilter(filter As spFilter) As Boolean
        Dim result As Boolean
        If Me.SubFilters Is Nothing Then
            Me.SubFilters = New Dictionary(Of String, spFilter)
        End If
        If Not Me.SubFilters.ContainsKey(filter.Modus.ToString) Then
            Me.SubFilters.Add(filter.Modus.ToString, filter)
            result = True
        Else
            result = False
        End If
        Return result
    End Function

    Public Function GetFilter(modus As Guid) As spFilter
        Return GetFilter(modus.ToString)
    End Function

    ''' <summary>
    ''' Exact lookup only: returns Nothing for an unknown key. Because of the default comparer, an
    ''' uppercase Guid string does not match a key made by Guid.ToString.
    ''' </summary>
    Public Function GetFilter(modus As String) As spFilter
        If Me.SubFilters.ContainsKey(modus) Then
            Return Me.SubFilters(modus)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetModusFilter(modus As Guid) As spFilter
        Return GetModusFilter(modus.ToString)
    End Function

    ''' <summary>
    ''' Falls back to the default sub-filter. For example, if only Guid.Empty was added, asking for
    ''' any other mode returns that default; if neither exists, the result is Nothing.
    ''' </summary>
    Public Function GetModusFilter(modus As String) As spFilter
        Dim result As spFilter = GetFilter(modus)
        If result Is Nothing Then
            result = GetFilter(Guid.Empty.ToString)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing when no matching or default sub-filter exists, or when that filter has
    ''' nothing cached.
    ''' </summary>
    Function GetCachedSearch(modus As String) As ISH.Search.ISearchResultList
        Dim result As ISH.Search.ISearchResultList = Nothing
        Dim filter As spFilter = GetModusFilter(modus)
        If filter IsNot Nothing Then
            If filter.CachedSearch IsNot Nothing Then
                result = filter.CachedSearch
            End If
        End If
        Return result
    End Function

    Function SetCachedSearch(modus As String, search As ISH.Search.ISearchResultList) As Boolean
        Dim result As Boolean = False
        ' Because of the fallback, a search for an unknown mode is cached on the default
        ' sub-filter, where every other unknown mode will read it. If neither filter exists,
        ' the search is not stored and False is returned.
        Dim filter As spFilter = GetModusFilter(modus)
        If filter IsNot Nothing Then
            filter.CachedSearch = search
            result = True
        End If
        Return result
    End Function

#Region "Property Changed Implementation..........................................................."
    ''' <summary>
    ''' Property changed event
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) _
        Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Fires the property changed event.
    ''' </summary>
    ''' <param name="Name">Name of the property.</param>
    Public Sub OnPropertyChanged(ByVal Name As String)
        ' Exceptions raised by event handlers are discarded here, so a setter always finishes
        ' after its field has been stored.
        Try
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Name))
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class

''' <summary>
''' Holds one named condition value with two flags; each longer constructor chains to the shorter
''' one and sets one more property.
''' </summary>
Public Class FilterValue

    Public Property Name As String

    Public Property Value As Object

    Public Property Inverted As Boolean

    Public Property IsOrConnected As Boolean

    Public Sub New()

    End Sub

    Public Sub New(name As String)
        Me.New()
        Me.Name = name
    End Sub

    Public Sub New(name As String, value As Object)
        Me.New(name)
        Me.Value = value
    End Sub

    Public Sub New(name As String, value As Object, inverted As Boolean)
        Me.New(name, value)
        Me.Inverted = inverted
    End Sub

    Public Sub New(name As String, value As Object, inverted As Boolean, isOrConnected As Boolean)
        Me.New(name, value, inverted)
        Me.IsOrConnected = isOrConnected
    End Sub
End Class

Namespace Parameter
    ''' <summary>
    ''' All members read and write through m_SearchParameter. It must be set before any property is
    ''' used, either through the constructor taking a parameter or by a subclass constructor. Only
    ''' ParamValue, IsInverted and IsOrConnected raise PropertyChanged.
    ''' </summary>
    Public Class ParameterViewBase
        Implements ComponentModel.INotifyPropertyChanged

        Protected m_SearchParameter As ISH.Search.ISearchParameter

        Public ReadOnly Property ParamName As String
            Get
                Return Me.m_SearchParameter.DisplayName
            End Get
        End Property

        Public Property ParamValue As Object
            Get
                Dim result = Me.m_SearchParameter.Value

                ' The switch compares the short type name of the parameter's DataType, for example
                ' "String" or "Boolean", so types from different namespaces that share a name take
                ' the same branch.
                Select Case Me.m_SearchParameter.DataType.Name
                    Case GetType(String).Name
                        ' An empty or missing string takes the default; concatenating with ""
                        ' turns a Nothing default into an empty string.
                        If result Is Nothing OrElse result.ToString = String.Empty Then
                            result = Me.m_SearchParameter.DefaultValue & ""
                        End If
                    Case GetType(Boolean).Name
                        ' Stored Booleans may be the 1/0 form written by the setter, so both 1 and
                        ' True read back as True and anything else as False; Nothing is returned
                        ' unchanged.
                        If result IsNot Nothing Then
                            If result = 1 OrElse result = True Then
                                result = True
                            Else
                                result = False
                            End If
                        End If
                    Case Else
                        ' Other types fall back to DefaultValue only when no value is set, so a
                        ' zero or other stored value is kept.
                        If result Is Nothing Then
                            result = Me.m_SearchParameter.DefaultValue
                        End If

                End Select

                Return result
            End Get
            Set(value As Object)
                ' Values are stored as strings, except for non-Nothing values of Boolean
                ' parameters. These go through CBool and are stored as Integer 1 or 0: True
                ' becomes 1 and "False" becomes 0, which the getter maps back to Booleans.
                Dim result = CStr(value)
                If Me.m_SearchParameter.DataType.Name = GetType(Boolean).Name AndAlso value IsNot Nothing Then
                    If CBool(value) Then
                        result = 1
                    Else
                        result = 0
                    End If
                End If
                Me.m_SearchParameter.Value = result
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("ParamValue"))

            End Set
        End Property

        Public ReadOnly Property ParamDescription As String
            Get
                Return Me.m_SearchParameter.Description
            End Get
        End Property

        Public ReadOnly Property LookupValues As List(Of KeyValuePair(Of Object, Object))
            Get
                Return Me.m_SearchParameter.LookupValues
            End Get
        End Property

        Public ReadOnly Property IsEditable As Boolean
            Get
                ' Parameters whose SearchType is Result are shown read-only; every other search
                ' type is editable.
                Return Me.m_SearchParameter.SearchType <> ISH.SearchTypeEnum.Result
            End Get
        End Property

        Public ReadOnly Property IsInvertible As Boolean
            Get
                Return Me.m_SearchParameter.IsInvertible
            End Get
        End Property



        Public Property IsInverted As Boolean
            Get
                Return Me.m_SearchParameter.IsInverted
            End Get
            Set(value As Boolean)
                Me.m_SearchParameter.IsInverted = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsInverted"))
            End Set
        End Property

        Public Property IsOrConnected As Boolean
            Get
                Return Me.m_SearchParameter.IsOrConnected
            End Get
            Set(value As Boolean)
                Me.m_SearchParameter.IsOrConnected = value
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("IsOrConnected"))
            End Set
        End Property

        Public ReadOnly Property Parameter As ISH.Search.ISearchParameter
            Get
                Return Me.m_SearchParameter
            End Get
        End Property

        Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) _
            Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Public Sub New()
        End Sub

        Public Sub New(searchParam As ISH.Search.ISearchParameter)
            Me.m_SearchParameter = searchParam
        End Sub

    End Class

    ''' <summary>
    ''' The constructor sets the field directly; the implicit base New() runs first and leaves it
    ''' unset. The class exists so the selector can match its type name to a template.
    ''' </summary>
    Public Class ParameterViewCheckBox
        Inherits ParameterViewBase

        Public Sub New(searchParam As ISH.Search.ISearchParameter)
            Me.m_SearchParameter = searchParam
        End Sub

    End Class
    Public Class ParameterViewSelection
        Inherits ParameterViewBase

        Public Sub New(searchParam As ISH.Search.ISearchParameter)
            Me.m_SearchParameter = searchParam
        End Sub

    End Class
    ''' <summary>
    ''' Chooses a template per item from Templates, which is created empty and can be filled, for
    ''' example from XAML.
    ''' </summary>
    Public Class ParameterViewSelector
        Inherits DataTemplateSelector

        Private m_Templates As List(Of DataTemplateSelectorItem)
        Public Property Templates() As List(Of DataTemplateSelectorItem)
            Get
                Return m_Templates
            End Get

            Set(value As List(Of DataTemplateSelectorItem))
                m_Templates = value
            End Set
        End Property
        Public Sub New()
            Me.m_Templates = New List(Of DataTemplateSelectorItem)
        End Sub

        Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
            ' A Nothing item has no type name to match, so the base selector decides.
            If item Is Nothing Then
                Return MyBase.SelectTemplate(item, container)
            End If
            ' Matching uses the Like operator on lowercased names, so a Type entry can be a
            ' wildcard pattern. For example, "parameterviewtext" Like "parameterview*" is True.
            ' Entries are checked in list order and the first match wins, so specific patterns
            ' must come before broad ones.
            Dim itemType As String = item.GetType.Name
            For Each t In Me.m_Templates
                If itemType.ToLower Like t.Type.ToLower Then
                    Return t.Template
                End If
            Next
            ' If no pattern matches, the base DataTemplateSelector implementation is used.
            Return MyBase.SelectTemplate(item, container)
        End Function
    End Class

    ''' <summary>
    ''' Pairs a type-name pattern, compared with Like and without regard to case, with the template
    ''' used for items whose type name matches.
    ''' </summary>
    Public Class DataTemplateSelectorItem
        Public Sub New()

        End Sub
        Public Property Type As String
        Public Property Template As DataTemplate
    End Class
    Public Class ParameterViewText
        Inherits ParameterViewBase

        Public Sub New(searchParam As ISH.Search.ISearchParameter)
            Me.m_SearchParameter = searchParam
        End Sub

    End Class
End Namespace
