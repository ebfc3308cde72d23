' Stand-in for the host's business layer (ISH.BLL). FMStartPage and FMDataSearch are a working
' replacement: saved filters, their values, modes and groups live in tables of the data source's
' DataSet. The tree walk is real; the plan, tree and document lookups are plain.
Imports ISH.XMLStructure

Namespace ISH.BLL
    Public Class FMCommon
        ''' <summary>The modules the current user may read.</summary>
        Public Shared Function GetProvidedNamesFromCurrentUser(sp As Secure.Interface.ISecurityProvider) As List(Of String)
            Dim rights = DirectCast(sp, Secure.Interface.SecurityProvider).ReadRights
            Return rights.Where(Function(r) r.Value AndAlso Not r.Key.Contains("/")).Select(Function(r) r.Key).ToList
        End Function

        ''' <summary>Every item of the tree below items, depth first, items included.</summary>
        Public Shared Iterator Function IterH(Of T)(items As IEnumerable, getChildren As Func(Of T, IEnumerable)) As IEnumerable
            For Each item As T In items
                Yield item
                For Each child In IterH(getChildren(item), getChildren)
                    Yield child
                Next
            Next
        End Function
    End Class

    Public Class FMRKVLayer
        Public Shared Function GetDwfNames(ds As ISHDataSource, rkvId As String) As String()
            Return New String() {}
        End Function
    End Class

    Public Class FMStartPage
        Friend Const Filters = "T_STARTPAGE_FILTER", Values = "T_STARTPAGE_FILTERVALUE", Modi = "T_STARTPAGE_MODI", Groups = "T_GROUPS"

        ''' <summary>The table of that name in the data source, created with its columns when missing.</summary>
        Friend Shared Function Table(ds As ISHDataSource, name As String) As DataTable
            If ds.Tables.Tables.Contains(name) Then Return ds.Tables.Tables(name)
            Dim t = ds.Tables.Tables.Add(name)
            Select Case name
                Case Filters
                    t.Columns.Add("UID", GetType(Guid))
                    t.Columns.Add("CRUID", GetType(Integer))
                    t.Columns.Add("Provider", GetType(String))
                    t.Columns.Add("DisplayName", GetType(String))
                    t.Columns.Add("Description", GetType(String))
                    t.Columns.Add("ExactSearch", GetType(Boolean))
                    t.Columns.Add("Groups", GetType(String))
                    t.Columns.Add("Color", GetType(String))
                    t.Columns.Add("ModiUid", GetType(Guid))
                Case Values
                    t.Columns.Add("FilterUID", GetType(Guid))
                    t.Columns.Add("ValueName", GetType(String))
                    t.Columns.Add("Value", GetType(String))
                    t.Columns.Add("Inverted", GetType(Boolean))
                    t.Columns.Add("OrConnected", GetType(Boolean))
                Case Modi
                    t.Columns.Add("UID", GetType(Guid))
                    t.Columns.Add("Name", GetType(String))
                Case Groups
                    t.Columns.Add("Id", GetType(Integer))
                    t.Columns.Add("Name", GetType(String))
            End Select
            Return t
        End Function

        Private Shared Function Rows(ds As ISHDataSource, name As String) As IEnumerable(Of DataRow)
            Return Table(ds, name).Rows.Cast(Of DataRow).ToList
        End Function

        ''' <summary>
        ''' The filters a user sees: all of them up to group level 100, else the user's own. A
        ''' filter uid narrows to that filter, whoever made it; a provider name to its filters.
        ''' </summary>
        Public Shared Function GetStartPageFilter(ds As ISHDataSource, userId As Integer, providerName As String, filterUid As String, groupLevel As Integer) As DataTable
            Dim result = Table(ds, Filters).Clone
            For Each r In Rows(ds, Filters)
                If filterUid IsNot Nothing Then
                    If r("UID").ToString <> New Guid(filterUid).ToString Then Continue For
                ElseIf groupLevel > 100 AndAlso r("CRUID") <> userId Then
                    Continue For
                End If
                If providerName IsNot Nothing AndAlso r("Provider") <> providerName Then Continue For
                result.ImportRow(r)
            Next
            Return result
        End Function

        ''' <summary>As GetStartPageFilter, one row per stored value; a filter without values gives one row with a null ValueName.</summary>
        Public Shared Function GetStartPageFilterWithValues(ds As ISHDataSource, userId As Integer, providerName As String, filterUid As String, groupLevel As Integer) As DataTable
            Dim result = GetStartPageFilter(ds, userId, providerName, filterUid, groupLevel)
            For Each c As DataColumn In Table(ds, Values).Columns
                If c.ColumnName <> "FilterUID" Then result.Columns.Add(c.ColumnName, c.DataType)
            Next
            For Each f In result.Rows.Cast(Of DataRow).ToList
                Dim vals = Rows(ds, Values).Where(Function(v) v("FilterUID").Equals(f("UID"))).ToList
                For Each v In vals
                    Dim r = result.Rows.Add(f.ItemArray)
                    For Each n In {"ValueName", "Value", "Inverted", "OrConnected"}
                        r(n) = v(n)
                    Next
                Next
                If vals.Count > 0 Then result.Rows.Remove(f)
            Next
            Return result
        End Function

        Public Shared Function GetProviderByName(name As String) As Search.ISearchProvider
            Dim providers = PlugInLib.PlugInManager.Instance.SearchProviders
            Return If(providers.ContainsKey(name), providers(name), Nothing)
        End Function

        Public Shared Sub DeleteFilter(ds As ISHDataSource, filterUid As String)
            For Each r In Rows(ds, Filters).Where(Function(f) f("UID").ToString = filterUid)
                Table(ds, Filters).Rows.Remove(r)
            Next
            FMDataSearch.DeleteFilterValue(ds, New Guid(filterUid))
        End Sub

        ''' <summary>Whether a filter with a mode has this name.</summary>
        Public Shared Function ExistsModusFilter(ds As ISHDataSource, displayName As String) As Boolean
            Return Rows(ds, Filters).Any(Function(f) f("DisplayName").ToString = displayName AndAlso Not IsDBNull(f("ModiUid")))
        End Function

        Public Shared Function GetStartPageModi(ds As ISHDataSource) As DataTable
            Return Table(ds, Modi).Copy
        End Function

        Public Shared Sub DeleteModus(ds As ISHDataSource, modusUid As String)
            For Each r In Rows(ds, Modi).Where(Function(m) m("UID").ToString = modusUid)
                Table(ds, Modi).Rows.Remove(r)
            Next
        End Sub

        Public Shared Function IsModusUsed(ds As ISHDataSource, modusUid As String) As Boolean
            Return Rows(ds, Filters).Any(Function(f) f("ModiUid").ToString = modusUid)
        End Function

        ''' <summary>All groups, with Selected set for those in selectedGroups (sign ignored).</summary>
        Public Shared Function GetGroupes(ds As ISHDataSource, selectedGroups As List(Of Integer)) As DataTable
            Dim result = Table(ds, Groups).Copy
            result.Columns.Add("Selected", GetType(Boolean))
            For Each r As DataRow In result.Rows
                r("Selected") = selectedGroups IsNot Nothing AndAlso selectedGroups.Any(Function(g) Math.Abs(g) = r("Id"))
            Next
            Return result
        End Function
    End Class

    Public Class FMDataSearch
        ''' <summary>The modes for a choice box (uid, Name), led by the empty choice "no mode".</summary>
        Public Shared Function SelectFilterModis(ds As ISHDataSource) As DataView
            Dim result As New DataTable
            result.Columns.Add("uid", GetType(Guid))
            result.Columns.Add("Name", GetType(String))
            result.Rows.Add(Guid.Empty, "")
            For Each r As DataRow In FMStartPage.Table(ds, FMStartPage.Modi).Rows
                result.Rows.Add(r("UID"), r("Name"))
            Next
            Return result.DefaultView
        End Function

        ''' <summary>False when another filter has the same name and mode.</summary>
        Public Shared Function AllowFilterEdit(ds As ISHDataSource, filterUid As Guid, displayName As String, modus As Guid) As Boolean
            Return Not FMStartPage.Table(ds, FMStartPage.Filters).Rows.Cast(Of DataRow).Any(
                Function(f) Not f("UID").Equals(filterUid) AndAlso f("DisplayName").ToString = displayName AndAlso
                    If(IsDBNull(f("ModiUid")), Guid.Empty, f("ModiUid")).Equals(modus))
        End Function

        ''' <summary>Inserts the filter (made by the current user) when its uid is empty, else updates it; returns its uid.</summary>
        Public Shared Function SaveFilter(ds As ISHDataSource, filterUid As Guid, providerName As String, displayName As String, description As String, exactSearch As Boolean, groups As List(Of Integer), color As String, modus As Guid) As Guid
            Dim t = FMStartPage.Table(ds, FMStartPage.Filters)
            Dim r = t.Rows.Cast(Of DataRow).FirstOrDefault(Function(f) f("UID").Equals(filterUid))
            If r Is Nothing Then
                If filterUid = Guid.Empty Then filterUid = Guid.NewGuid
                r = t.Rows.Add(filterUid, PlugInLib.PlugInManager.Instance.SecurityProvider.CurrentUser.ID)
            End If
            r("Provider") = providerName
            r("DisplayName") = displayName
            r("Description") = description
            r("ExactSearch") = exactSearch
            r("Groups") = If(groups Is Nothing, "", String.Join(",", groups))
            r("Color") = color
            r("ModiUid") = If(modus = Guid.Empty, DBNull.Value, CObj(modus))
            Return filterUid
        End Function

        Public Shared Sub DeleteFilterValue(ds As ISHDataSource, filterUid As Guid)
            Dim t = FMStartPage.Table(ds, FMStartPage.Values)
            For Each r In t.Rows.Cast(Of DataRow).Where(Function(v) v("FilterUID").Equals(filterUid)).ToList
                t.Rows.Remove(r)
            Next
        End Sub

        Public Shared Sub SaveFilterValue(ds As ISHDataSource, filterUid As Guid, name As String, value As Object, inverted As Boolean, orConnected As Boolean)
            FMStartPage.Table(ds, FMStartPage.Values).Rows.Add(filterUid, name, value, inverted, orConnected)
        End Sub

        ''' <summary>False when another mode has the same name.</summary>
        Public Shared Function AllowModusSave(ds As ISHDataSource, modusId As Guid, name As String) As Boolean
            Return Not FMStartPage.Table(ds, FMStartPage.Modi).Rows.Cast(Of DataRow).Any(Function(m) Not m("UID").Equals(modusId) AndAlso m("Name").ToString = name)
        End Function

        Public Shared Sub SaveModus(ds As ISHDataSource, modusId As Guid, name As String)
            Dim t = FMStartPage.Table(ds, FMStartPage.Modi)
            Dim r = t.Rows.Cast(Of DataRow).FirstOrDefault(Function(m) m("UID").Equals(modusId))
            If r Is Nothing Then r = t.Rows.Add(If(modusId = Guid.Empty, Guid.NewGuid, modusId))
            r("Name") = name
        End Sub
    End Class
End Namespace

Namespace ISH.BLL.FmsTreeNodes
    Public Class cFMSTreeNode
        Inherits System.Windows.Forms.TreeNode
        Public Property DWFFile As String = String.Empty
    End Class
End Namespace

Namespace ISH.BLL.Documents
    Public Class DocumentHelper
        Public Shared Property ExcludedCatIdsString As String = "0"
        ''' <summary>No editor is started here.</summary>
        Public Shared Function OpenDocumentForEdit(docId As Integer, ds As ISHDataSource) As Process
            Return Nothing
        End Function
    End Class
End Namespace
