' Stand-in for the host's search framework (ISH.Search): a small working replacement that the
' plug-in's providers build on. Only the members the plug-in calls.
Imports System.Data.Common

Namespace ISH
    Public Enum SearchTypeEnum
        [String]
        AutoComplete
        Selection
        [Boolean]
        Result
    End Enum
End Namespace

Namespace ISH.Search

    Public Interface ISearchParameter
        Enum Dataxs
            None
            Patient
            Benutzer
            Erstellungsdatum
            Geburtsdatum
            Aenderungsdatum
        End Enum
        Enum Operand
            [LIKE]
            IstKleinGleich
            BETWEEN
        End Enum
        ReadOnly Property Name As String
        ReadOnly Property DisplayName As String
        ReadOnly Property Description As String
        ReadOnly Property DataType As Type
        ReadOnly Property SearchType As SearchTypeEnum
        ReadOnly Property ColumnName As String
        ReadOnly Property IsInvertible As Boolean
        ReadOnly Property LookupValues As List(Of KeyValuePair(Of Object, Object))
        Property Value As Object
        Property DefaultValue As Object
        Property IsInverted As Boolean
        Property IsOrConnected As Boolean
        Property CaseSensitive As Boolean
        Property Datax As Dataxs
        Property SQLOperand As Operand
        Property MinValue As Object
        Property MaxValue As Object
        Function Copy() As ISearchParameter
    End Interface

    Public Class SearchParameter
        Implements ISearchParameter

        Public Sub New(name As String, displayName As String, dataType As Type)
            Me.Name = name
            Me.DisplayName = displayName
            Me.Description = displayName
            Me.DataType = dataType
            SearchType = If(dataType Is GetType(Boolean), SearchTypeEnum.Boolean, SearchTypeEnum.String)
        End Sub

        Public Sub New(name As String, displayName As String, dataType As Type, isInvertible As Boolean)
            Me.New(name, displayName, dataType)
            Me.IsInvertible = isInvertible
        End Sub

        Public Sub New(name As String, displayName As String, dataType As Type, searchType As SearchTypeEnum)
            Me.New(name, displayName, dataType)
            Me.SearchType = searchType
        End Sub

        Public Sub New(name As String, displayName As String, dataType As Type, defaultValue As Object, isInvertible As Boolean, columnName As String)
            Me.New(name, displayName, dataType, isInvertible)
            Me.DefaultValue = defaultValue
            Me.ColumnName = columnName
        End Sub

        Public Property Name As String Implements ISearchParameter.Name
        Public Property DisplayName As String Implements ISearchParameter.DisplayName
        Public Property Description As String Implements ISearchParameter.Description
        Public Property DataType As Type Implements ISearchParameter.DataType
        Public Property SearchType As SearchTypeEnum Implements ISearchParameter.SearchType
        Public Property ColumnName As String Implements ISearchParameter.ColumnName
        Public Property IsInvertible As Boolean Implements ISearchParameter.IsInvertible
        Public Property LookupValues As New List(Of KeyValuePair(Of Object, Object)) Implements ISearchParameter.LookupValues
        Public Property Value As Object Implements ISearchParameter.Value
        Public Property DefaultValue As Object Implements ISearchParameter.DefaultValue
        Public Property IsInverted As Boolean Implements ISearchParameter.IsInverted
        Public Property IsOrConnected As Boolean Implements ISearchParameter.IsOrConnected
        Public Property CaseSensitive As Boolean Implements ISearchParameter.CaseSensitive
        Public Property Datax As ISearchParameter.Dataxs Implements ISearchParameter.Datax
        Public Property SQLOperand As ISearchParameter.Operand Implements ISearchParameter.SQLOperand
        Public Property MinValue As Object Implements ISearchParameter.MinValue
        Public Property MaxValue As Object Implements ISearchParameter.MaxValue

        Public Function Copy() As ISearchParameter Implements ISearchParameter.Copy
            Return DirectCast(MemberwiseClone(), ISearchParameter)
        End Function
    End Class

    Public Class SearchResultColumn
        Public Sub New(name As String, displayName As String, dataType As Type, Optional isVisible As Boolean = True)
            Me.Name = name
            Me.DisplayName = displayName
            Me.IsVisible = isVisible
        End Sub
        Public Property Name As String
        Public Property DisplayName As String
        Public Property IsVisible As Boolean
        Public Property Format As String = String.Empty
    End Class

    Public Interface IAttachedBase
        Property Name As String
        Property ElementCommand As System.Windows.Input.ICommand
    End Interface

    Public Interface IRKVElement
        Inherits IAttachedBase
        Property RkvId As String
        Property DWFName As String
    End Interface

    Public Interface IExternalLink
        Inherits IAttachedBase
        Property ExternalLink As String
        Property Tag As Object
    End Interface

    Public Class RKVElement
        Implements IRKVElement
        Public Sub New(name As String, rkvId As String, elementType As Object)
            Me.Name = name
            Me.RkvId = rkvId
        End Sub
        Public Property Name As String Implements IAttachedBase.Name
        Public Property ElementCommand As System.Windows.Input.ICommand Implements IAttachedBase.ElementCommand
        Public Property RkvId As String Implements IRKVElement.RkvId
        Public Property DWFName As String = String.Empty Implements IRKVElement.DWFName
    End Class

    Public Class ExternalLink
        Implements IExternalLink
        Public Property Name As String Implements IAttachedBase.Name
        Public Property ElementCommand As System.Windows.Input.ICommand Implements IAttachedBase.ElementCommand
        Public Property ExternalLink As String Implements IExternalLink.ExternalLink
        Public Property Tag As Object Implements IExternalLink.Tag
    End Class

    Public Interface ISearchResultEntry
        ReadOnly Property AssociatedElements As List(Of IAttachedBase)
        Function GetValue(column As SearchResultColumn) As Object
    End Interface

    ''' <summary>A result entry that reads its values from a data row by column name.</summary>
    Public Class SearchResultEntryForDataRow
        Implements ISearchResultEntry
        Private ReadOnly m_Row As DataRow
        Public Sub New(row As DataRow, ParamArray elements As IAttachedBase())
            m_Row = row
            AssociatedElements = elements.Where(Function(e) e IsNot Nothing).ToList
        End Sub
        Public ReadOnly Property Row As DataRow
            Get
                Return m_Row
            End Get
        End Property
        Public ReadOnly Property AssociatedElements As List(Of IAttachedBase) Implements ISearchResultEntry.AssociatedElements
        Public Function GetValue(column As SearchResultColumn) As Object Implements ISearchResultEntry.GetValue
            If m_Row.Table.Columns.Contains(column.Name) Then Return m_Row(column.Name)
            Return DBNull.Value
        End Function
    End Class

    Public Interface ISearchResultList
        ReadOnly Property Columns As List(Of SearchResultColumn)
        ReadOnly Property Result As List(Of ISearchResultEntry)
        ReadOnly Property Count As Integer
        Function GetBindableView() As DataView
    End Interface

    Public Class SearchResult
        Implements ISearchResultList
        Public ReadOnly Property Columns As New List(Of SearchResultColumn) Implements ISearchResultList.Columns
        Public ReadOnly Property Result As New List(Of ISearchResultEntry) Implements ISearchResultList.Result
        Public ReadOnly Property Count As Integer Implements ISearchResultList.Count
            Get
                Return Result.Count
            End Get
        End Property
        Public Sub AddResultEntry(entry As ISearchResultEntry)
            Result.Add(entry)
        End Sub
        ''' <summary>One column per result column plus ResultEntry, which holds the entry itself.</summary>
        Public Function GetBindableView() As DataView Implements ISearchResultList.GetBindableView
            Dim dt As New DataTable
            For Each col In Columns
                dt.Columns.Add(col.Name, GetType(Object))
            Next
            dt.Columns.Add("ResultEntry", GetType(Object))
            For Each entry In Result
                dt.Rows.Add(Columns.Select(Function(c) entry.GetValue(c)).Concat({entry}).ToArray)
            Next
            Return dt.DefaultView
        End Function
    End Class

    Public Interface ISearchProvider
        ReadOnly Property Name As String
        ReadOnly Property DisplayName As String
        ReadOnly Property Parameters As List(Of ISearchParameter)
        ReadOnly Property IsPlanHighlightEnabled As Boolean
        Property EnablePlanHighlighting As Boolean
        ReadOnly Property IsPlanHighlightingIncludeDependentElementsEnabled As Boolean
        Property PlanHighlightingIncludeDependentElements As Boolean
        Function Search(parameter As List(Of ISearchParameter)) As ISearchResultList
        Function SearchStringMatchesSearchPattern(searchString As String) As KeyValuePair(Of String, String())
        Function GetValueCount(paramName As String, value As String, parameter As List(Of ISearchParameter)) As Integer
    End Interface

    Public MustInherit Class SearchProviderBase
        Implements ISearchProvider

        Protected m_Id As Guid
        Protected m_Name As String
        Protected m_DisplayName As String
        Protected m_Description As String
        Protected m_Parameters As List(Of ISearchParameter)
        Protected m_PluginName As String
        Protected m_PluginIcon As Object
        Protected m_SortDateColumn As String
        Protected m_ItemIDColumn As String
        Protected m_ItemTitleColumn As String

        Public ReadOnly Property Name As String Implements ISearchProvider.Name
            Get
                Return m_Name
            End Get
        End Property
        Public ReadOnly Property DisplayName As String Implements ISearchProvider.DisplayName
            Get
                Return m_DisplayName
            End Get
        End Property
        Public ReadOnly Property Parameters As List(Of ISearchParameter) Implements ISearchProvider.Parameters
            Get
                Return m_Parameters
            End Get
        End Property
        Public Overridable ReadOnly Property IsPlanHighlightEnabled As Boolean Implements ISearchProvider.IsPlanHighlightEnabled
        Public Overridable Property EnablePlanHighlighting As Boolean Implements ISearchProvider.EnablePlanHighlighting
        Public Overridable ReadOnly Property IsPlanHighlightingIncludeDependentElementsEnabled As Boolean Implements ISearchProvider.IsPlanHighlightingIncludeDependentElementsEnabled
        Public Overridable Property PlanHighlightingIncludeDependentElements As Boolean Implements ISearchProvider.PlanHighlightingIncludeDependentElements

        Public MustOverride Function Search(parameter As List(Of ISearchParameter)) As ISearchResultList Implements ISearchProvider.Search

        ''' <summary>By default no search string matches.</summary>
        Public Overridable Function SearchStringMatchesSearchPattern(searchString As String) As KeyValuePair(Of String, String()) Implements ISearchProvider.SearchStringMatchesSearchPattern
            Return New KeyValuePair(Of String, String())
        End Function

        Public Overridable Function GetValueCount(paramName As String, value As String, parameter As List(Of ISearchParameter)) As Integer Implements ISearchProvider.GetValueCount
            Return 0
        End Function

        Protected Sub AddResultColumn(result As SearchResult, name As String, displayName As String, dataType As Type, isVisible As Boolean)
            result.Columns.Add(New SearchResultColumn(name, displayName, dataType, isVisible))
        End Sub

        ''' <summary>
        ''' Builds " and (...)" from the parameters that have a column name and a value: one bound
        ''' parameter each, negated when inverted, joined with OR when OR-connected, else AND.
        ''' </summary>
        Protected Function GetSQLWhere(parameter As List(Of ISearchParameter), withoutPrefix As Boolean, createParam As Func(Of String, Object, DbParameter)) As Tuple(Of String, List(Of DbParameter))
            Dim sql As String = ""
            Dim params As New List(Of DbParameter)
            For Each p In parameter
                If String.IsNullOrEmpty(p.ColumnName) OrElse p.Value Is Nothing OrElse p.Value.ToString = "" Then Continue For
                Dim pname = "@p" & params.Count
                Dim cond As String
                Select Case p.SQLOperand
                    Case ISearchParameter.Operand.BETWEEN
                        params.Add(createParam(pname, p.MinValue))
                        params.Add(createParam(pname & "b", p.MaxValue))
                        cond = $"{p.ColumnName} between {pname} and {pname}b"
                    Case ISearchParameter.Operand.IstKleinGleich
                        params.Add(createParam(pname, p.Value))
                        cond = $"{p.ColumnName} <= {pname}"
                    Case Else
                        params.Add(createParam(pname, p.Value.ToString.Replace("*", "%")))
                        cond = $"{p.ColumnName} like {pname}"
                End Select
                If p.IsInverted Then cond = $"not ({cond})"
                sql &= If(sql = "", "", If(p.IsOrConnected, " or ", " and ")) & cond
            Next
            If sql <> "" Then sql = If(withoutPrefix, "", " and ") & "(" & sql & ")"
            Return Tuple.Create(sql, params)
        End Function
    End Class

    ''' <summary>A menu entry that hands one search provider to the host.</summary>
    Public Class SearchPlugin
        Public Sub New(provider As ISearchProvider)
            Me.Provider = provider
        End Sub
        Public ReadOnly Property Provider As ISearchProvider
    End Class
End Namespace
