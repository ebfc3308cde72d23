' Provides a document search to the search host. The constructor sets names, result key columns
' and twelve filter parameters; Search turns the filled parameters into a SQL where text and hands
' it to GetAlleDokumente. GetAlleDokumente runs a two-branch union over documents and returns a
' DataTable. Search then drops rows the current user may not read and wraps the rest in result
' entries whose links point to the document files. The list of permitted module names is kept
' between calls and rebuilt only when the user id changes.
Imports ISH.PlugInLib
Imports ISH.Search

Public Class DocSearchProvider
    Inherits ISH.Search.SearchProviderBase
    ''' <summary>
    ''' Shared slot that holds whichever instance a caller assigns; nothing in this class assigns
    ''' it.
    ''' </summary>
    Private Shared m_Instance As DocSearchProvider
    Public Shared Property Instance As DocSearchProvider
        Get
            Return m_Instance
        End Get
        Set(value As DocSearchProvider)
            m_Instance = value
        End Set
    End Property
    ''' <summary>
    ''' Data source used both to create SQL parameters in Search and to run every query in
    ''' GetAlleDokumente.
    ''' </summary>
    Private m_ds As ISH.XMLStructure.ISHDataSource
    ''' <summary>
    ''' Each instance gets a fresh Guid, so two providers built on the same data source still have
    ''' distinct ids. The sort, id and title column names must match columns returned by
    ''' GetAlleDokumente.
    ''' </summary>
    Public Sub New(ds As ISH.XMLStructure.ISHDataSource)
        MyBase.New()
        m_Id = System.Guid.NewGuid
        m_ds = ds
        m_Name = "DocSearchProvider"
        m_DisplayName = "Suchen in den Dokumenten"
        m_Description = m_DisplayName
        m_PluginName = "Dokumentenmanagement"
        m_PluginIcon = My.Resources.PlugInIcon
        m_SortDateColumn = "datum_erinnerung"
        m_ItemIDColumn = "DocID"
        m_ItemTitleColumn = "Bezeichnung"
        AddParameters()
    End Sub

    ''' <summary>
    ''' Search reads this list by position (index 10, datum_erinnerung). Inserting, removing or
    ''' reordering entries changes which parameter it reads there.
    ''' </summary>
    Private Sub AddParameters()
        m_Parameters = New List(Of ISearchParameter)
        m_Parameters.Add(New SearchParameter("DocName", "Dokumentenname", GetType(String), "", True, "bezeichnung"))
        m_Parameters.Add(New SearchParameter("DocSchlagwort", "Schlagwort", GetType(String), "", True, "schlagwoerter"))
        m_Parameters.Add(New SearchParameter("AZ", "AZ", GetType(String), "", True, "az"))
        m_Parameters.Add(New SearchParameter("Liegenschaft", "Liegenschaft", GetType(String), "", True, "wirtschaftskoerper"))
        m_Parameters.Add(New SearchParameter("Objekttyp", "Objekttyp", GetType(String), "", True, "objekttyp"))
        m_Parameters.Add(New SearchParameter("Objektbezeichnung", "Objektbezeichnung", GetType(String), "", True, "objektbez"))
        m_Parameters.Add(New SearchParameter("Firma", "Firmenname", GetType(String), "", True, "firma"))
        m_Parameters.Add(New SearchParameter("Providedname", "Modulname", GetType(String), "", True, "providedname"))
        m_Parameters.Add(New SearchParameter("category", "Dokumentenkategorien", GetType(String), "", True, "category"))
        m_Parameters.Add(New SearchParameter("word", "Dokumentenunterkategorien", GetType(String), "", True, "word"))

        ' Built without a target column and with the IstKleinGleich operand. Its value is a number
        ' of months, which Search turns into a date range itself.
        Dim sp As New SearchParameter("datum_erinnerung", "Erinnerung in x Monaten", GetType(String), True)
        sp.SQLOperand = ISearchParameter.Operand.IstKleinGleich
        m_Parameters.Add(sp)
        m_Parameters.Add(New SearchParameter("aufgelassen", "Liegenschaft aufgelassen", GetType(String), "", True, "aufgelassen"))
    End Sub
    ''' <summary>
    ''' Comma-separated, single-quoted module names the current user may see, used as an IN list. It
    ''' is cached together with m_LastUserId.
    ''' </summary>
    Private m_ModulnamenBerechtigung As String = ""
    Private m_LastUserId As Integer = 0
    Public Overrides Function Search(Parameter As List(Of ISearchParameter)) As ISearchResultList
        Try
            Dim tSQLWHere As String = ""
            Dim sp As Secure.Interface.ISecurityProvider = PlugInManager.Instance.SecurityProvider
            ' Rebuilt on the first call and whenever the user id differs from the cached one. For
            ' permitted names A and B the loop yields "'A','B',", and TrimEnd drops the last
            ' comma. If no names are permitted the value stays empty.
            If m_LastUserId = 0 OrElse m_LastUserId <> sp.CurrentUser.ID Then
                Dim Modulnamenberechtigung = ISH.BLL.FMCommon.GetProvidedNamesFromCurrentUser(sp)
                m_ModulnamenBerechtigung = ""
                For Each pn As String In Modulnamenberechtigung
                    m_ModulnamenBerechtigung &= "'" & pn & "',"
                Next
                m_ModulnamenBerechtigung = m_ModulnamenBerechtigung.TrimEnd(",")
                m_LastUserId = sp.CurrentUser.ID
            End If
            ' GetSQLWhere creates its parameters through this data source. Item1 of the tuple is
            ' the where text and Item2 the parameter list, which is passed on to GetAlleDokumente.
            Dim CreateParam = Function(name As String, value As Object) m_ds.GetNewParameter(name, value)
            Dim SQLWhereTupel = GetSQLWhere(Parameter, False, CreateParam)
            tSQLWHere = SQLWhereTupel.Item1
            ' Index 10 is the reminder parameter. Stars are removed before parsing, so "6*"
            ' becomes 6 and keeps documents whose reminder date lies between today and six months
            ' from now. A value that does not parse adds no date filter.
            If Parameter.Item(10).Value <> Nothing Then
                Dim val As Integer = 0
                Parameter.Item(10).Value = Parameter.Item(10).Value.ToString.Replace("*", "")
                If Integer.TryParse(CStr(Parameter.Item(10).Value), val) Then
                    tSQLWHere &= " and (convert(date,datum_erinnerung) >= getdate() and convert(date,datum_erinnerung) <= '" & Now.AddMonths(val) & "') "
                End If
            End If
            ' Excludes the category ids listed by DocumentHelper, whatever the other filters are.
            tSQLWHere &= " and categoryid not in (" & ISH.BLL.Documents.DocumentHelper.ExcludedCatIdsString & ")"

            ' GetAlleDokumente appends this text directly after "where 1=1", so it must start with
            ' " and".
            If Not tSQLWHere.ToLower().StartsWith(" and") Then
                tSQLWHere = " and " & tSQLWHere
            End If
            Dim alleDok As DataTable = GetAlleDokumente(m_ds, m_ModulnamenBerechtigung, True, tSQLWHere, SQLWhereTupel.Item2)
            Dim result As New ISH.Search.SearchResult
            AddResultColumns(result)
            If alleDok IsNot Nothing Then
                ' Rows are collected first and removed after the loop, because removing rows from
                ' a table while enumerating its Rows collection ends the enumeration with an
                ' error. If a policy lookup throws for a row, that row is kept.
                If sp.GetInheritedSecPolicy("Dokumentenmanagement").GroupLevel > 100 Then
                    Dim al As New ArrayList
                    For Each dr As DataRow In alleDok.Rows
                        Try
                            If Not sp.GetInheritedSecPolicyProjectDependend("Dokumentenmanagement", dr("LIEGID").ToString() & "").AllowRead Then
                                al.Add(dr)
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                    For Each dr As DataRow In al
                        alleDok.Rows.Remove(dr)
                    Next
                End If

                ' Rows are walked from last to first, so result entries come out in the reverse of
                ' the query's category, word and reminder-date order.
                For i As Integer = alleDok.Rows.Count - 1 To 0 Step -1
                    Dim tPath As String = ""
                    ' Link is Path plus Name, then the extension with its dots removed. For Path
                    ' "C:\docs", Name "Vertrag" and Ext ".pdf" it gives "C:\docs\Vertrag.pdf", and
                    ' Ext "pdf" gives the same. If building the path throws, the entry is still
                    ' added with an empty path.
                    If alleDok.Rows(i).Item("ProvidedName") = "Personaldatenverwaltung" Then
                        With alleDok.Rows(i)
                            Try
                                tPath = System.IO.Path.Combine(.Item("Path").ToString(), .Item("Name").ToString) & "." & .Item("Ext").ToString.Replace(".", "")
                            Catch ex As Exception
                            End Try
                            Dim link As ExternalLink = CreateLink(tPath, alleDok.Rows(i))
                            Dim sre As New SearchResultEntryForDataRow(alleDok.Rows(i), link)
                            result.AddResultEntry(sre)
                        End With

                    ElseIf alleDok.Rows(i).Item("ProvidedName") = "Geräteverwaltung" Then
                        With alleDok.Rows(i)
                            Try
                                tPath = .Item("Path").ToString() & "." & .Item("Ext").ToString.Replace(".", "")
                            Catch ex As Exception
                            End Try
                            Dim link As ExternalLink = CreateLink(tPath, alleDok.Rows(i))
                            Dim sre As New SearchResultEntryForDataRow(alleDok.Rows(i), link)
                            result.AddResultEntry(sre)
                        End With
                    Else
                        ' For other modules, a document without hid needs a liegid of at least six
                        ' characters. Rows with a shorter or missing liegid get no entry at all.
                        Dim tRKV As String = ""
                        If Not IsDBNull(alleDok.Rows(i).Item("liegid")) Then
                            tRKV = alleDok.Rows(i).Item("liegid")
                        End If
                        If IsDBNull(alleDok.Rows(i).Item("hid")) OrElse alleDok.Rows(i).Item("hid") = String.Empty Then
                            If tRKV.Length >= 6 Then
                                tRKV = tRKV.Substring(0, 6)
                                ' Readable rows get a file link. Otherwise the row is still
                                ' listed, but with an empty link and its title overwritten by a
                                ' no-permission message, so the path is not offered.
                                If sp.GetInheritedSecPolicyProjectDependend("DataSearch", tRKV).AllowRead Then
                                    With alleDok.Rows(i)
                                        Try
                                            tPath = System.IO.Path.Combine(.Item("Path").ToString(), .Item("Name").ToString) & "." & .Item("Ext").ToString.Replace(".", "")
                                        Catch ex As Exception
                                        End Try
                                        Dim link As ExternalLink = CreateLink(tPath, alleDok.Rows(i))
                                        Dim sre As New SearchResultEntryForDataRow(alleDok.Rows(i), link)
                                        result.AddResultEntry(sre)
                                    End With
                                Else
                                    With alleDok.Rows(i)
                                        Dim el As New ExternalLink
                                        .Item("Bezeichnung") = ("!!  Sie haben keine Berechtigung auf diese Liegenschaft")
                                        Dim sre As New SearchResultEntryForDataRow(alleDok.Rows(i), el)
                                        result.AddResultEntry(sre)
                                    End With
                                End If
                            End If
                        Else
                            With alleDok.Rows(i)
                                Try
                                    ' Line breaks are stripped from the name before the path is
                                    ' built for documents that carry a hid.
                                    tPath = System.IO.Path.Combine(.Item("Path").ToString(), .Item("Name").ToString.Replace(vbNewLine, "")) & "." & .Item("Ext").ToString.Replace(".", "")
                                Catch ex As Exception
                                End Try
                                Dim link As ExternalLink = CreateLink(tPath, alleDok.Rows(i))
                                Dim sre As New SearchResultEntryForDataRow(alleDok.Rows(i), link)
                                result.AddResultEntry(sre)
                            End With
                        End If
                    End If
                Next

            End If
            Return result
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(DocSearchProvider), "Fehler bei der Suche nach Dokumenten.", ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Tag carries the row's docid, so the link identifies the document as well as its file path.
    ''' </summary>
    Private Shared Function CreateLink(tPath As String, dr As DataRow) As ExternalLink
        Return New ExternalLink() With {.Name = dr.Item("Bezeichnung").ToString, .ExternalLink = tPath, .Tag = dr.Item("docid")}
    End Function

    ''' <summary>
    ''' Returns Nothing after showing and logging any error. Search treats Nothing as a result with
    ''' columns but no entries.
    ''' </summary>
    Public Shared Function GetAlleDokumente(ds As ISH.XMLStructure.ISHDataSource, Modulname As String, ShowAuchInaktiveDok As Boolean, tsqlWhere As String, Params As List(Of System.Data.Common.DbParameter)) As DataTable
        Try
            Dim tfilter As String = ""
            ' Joins the hid-assignment SQL of every application space with Or. With no spaces the
            ' filter stays empty, and the HID branch below then returns no rows.
            If DOX.Framework.Core.Infrastructure.AppSpaces IsNot Nothing Then

                For Each tkey As Object In DOX.Framework.Core.Infrastructure.AppSpaces.Keys
                    Dim ap As DOX.Framework.Core.ApplicationSpace = DOX.Framework.Core.Infrastructure.AppSpaces.Item(tkey)
                    If tfilter = String.Empty Then
                        tfilter = ap.SecurityProvider.IsHidAssignedSQL("ix")
                    Else
                        tfilter &= " Or " & ap.SecurityProvider.IsHidAssignedSQL("ix")
                    End If
                Next
            End If

            ' Property data per six-character rkv_id prefix, taken from PIDX entries in state 10.
            ' On duplicate keys the first row is kept. It is used after the main query to fill in
            ' HID rows.
            Dim dictLiegData As New Dictionary(Of String, DataRow)
            Dim tSQLLiegenschaft As String = vbNewLine
            tSQLLiegenschaft &= " Select left(rkv_id, 6) As rkv_id, min(hid) As hid, lieg.Wirtschaftskoerper, lieg.Objekttyp,case when len(lieg.Aufgelassen) > 0 then 'Ja' else 'Nein' end as aufgelassen from ish_dox.PIDX " & vbNewLine
            tSQLLiegenschaft &= "  left join T_LIEGENSCHAFT lieg On lieg.LIEGID = left(rkv_id, 6)" & vbNewLine
            tSQLLiegenschaft &= "  where Not RKV_ID Is null And STATE = 10" & vbNewLine
            tSQLLiegenschaft &= "  group by left(rkv_id,6),lieg.Wirtschaftskoerper,lieg.Objekttyp,lieg.aufgelassen" & vbNewLine
            Dim dtLiegenschaft As DataTable = ds.RunQuery(tSQLLiegenschaft)
            For Each dr As DataRow In dtLiegenschaft.Rows
                If Not dictLiegData.ContainsKey(dr.Item("rkv_id")) Then
                    dictLiegData.Add(dr.Item("rkv_id"), dr)
                End If
            Next


            Dim dtDokumente As System.Data.DataTable
            Dim tsql As String
            ' Date strings written into the where text are read as day, month, year.
            tsql = "set dateformat dmy;" & vbNewLine
            ' Table variable holding the full element name of each distinct hid of HID documents.
            ' The second union branch joins it to fill hidfullname.
            tsql &= "Declare @hidnames As table(hid nvarchar(130),fullname nvarchar(1000))" & vbNewLine
            tsql &= "insert into @hidnames (hid,fullname)" & vbNewLine
            tsql &= "Select hid, (Select ISH_dox.GetFullElementName(hid,' - ',0))" & vbNewLine
            tsql &= "from" & vbNewLine
            tsql &= "(" & vbNewLine
            tsql &= "select distinct hid" & vbNewLine
            tsql &= "from ixDoc ix" & vbNewLine
            tsql &= "left join t_doc_ext ext on ext.DocID = ix.id" & vbNewLine
            tsql &= "left join T_DOC_CAT cat on cat.CategoryID = ext.CategoryID" & vbNewLine
            tsql &= "where ix.RKV = 'HID' " & vbNewLine
            tsql &= ") as xx" & vbNewLine & vbNewLine
            tsql &= "select * from (" & vbNewLine
            tsql &= "SELECT ext.categoryid,ext.WID,ext.RKV_ID,ext.DocID,case when len(ext.bezeichnung) = 0 then ix.name else ext.Bezeichnung end as Bezeichnung,ext.az,ext.Datum_Vertrag,ext.Datum_Beginn,ext.Datum_Ende,ext.Datum_Erinnerung,ext.FirmenID,ext.Schlagwoerter,ext.LaufzeitVon,ext.LaufzeitBis,ext.Schlagwoerter2,"
            tsql &= "cat.Category, wcat.word, cat.CatDir, ix.Name, ix.ext, ix.hid, " & vbNewLine
            tsql &= "fir.firma,left(ext.rkv_id,6) as liegid" & vbNewLine
            tsql &= ", case when len(ix.hid) > 0 then    (Select ISH_dox.GetFullElementName(ext.rkv_id,' - ',0)) else '' end as hidfullname" & vbNewLine
            tsql &= ",lieg.wirtschaftskoerper,lieg.objekttyp,obj.BEZ as Objektbez,cat.ProvidedName,ix.path,ix.path + '\' + ix.name + '.' + ix.ext as PfadMitDatei,case when len(lieg.Aufgelassen) >0 then 'Ja' else 'Nein' end as aufgelassen" & vbNewLine
            tsql &= "FROM T_DOC_EXT ext" & vbNewLine
            tsql &= "INNER JOIN ixDoc ix ON ext.DocID = ix.ID " & vbNewLine
            tsql &= "left join T_DOC_CAT cat on ext.CategoryID = cat.CategoryID" & vbNewLine
            tsql &= "left join t_doc_wordtocat wcat on wcat.categoryid=cat.categoryid  and ext.WID = wcat.WID" & vbNewLine
            tsql &= "left join T_FIRMENVERWALTUNG fir on fir.AutoId = ext.FirmenID" & vbNewLine
            tsql &= "left join t_liegenschaft lieg on lieg.liegid=left(ext.rkv_id,6)" & vbNewLine
            tsql &= "left join T_OBJEKT obj on obj.liegid = left(ext.rkv_id,6) and obj.OBJID = SUBSTRING(ext.rkv_id,8,3)" & vbNewLine
            ' An empty permission list still produces a valid IN clause, which matches no real
            ' module name, so the first branch returns nothing for such a user.
            If Modulname = String.Empty Then
                tsql &= "where providedname in ('xxxx')" & vbNewLine
            Else
                tsql &= "where providedname in (" & Modulname & ")" & vbNewLine
            End If
            ' The first branch covers documents without a hid. Unless inactive documents are
            ' requested, documents whose laufzeitbis is past are left out. Search always requests
            ' them.
            tsql &= "and (hid is null or len(hid) = 0)" & vbNewLine
            If ShowAuchInaktiveDok = False Then
                tsql &= "and (laufzeitbis > getdate() or laufzeitbis is null)" & vbNewLine
            End If
            tsql &= " union all" & vbNewLine & vbNewLine

            tsql &= " select ext.categoryid,ext.WID,ext.RKV_ID,ext.DocID,case when len(ext.bezeichnung) = 0 then ix.name else ext.Bezeichnung end as Bezeichnung,ext.az,ext.Datum_Vertrag,ext.Datum_Beginn,ext.Datum_Ende,ext.Datum_Erinnerung,ext.FirmenID,ext.Schlagwoerter,ext.LaufzeitVon,ext.LaufzeitBis,ext.Schlagwoerter2,cat.Category,wcat.word,cat.CatDir,ix.Name,ix.ext,ix.hid," & vbNewLine
            tsql &= "fir.firma,left(p.rkv_id,6) as liegid" & vbNewLine
            tsql &= ", case when len(ix.hid) > 0 then  hidnames.fullname  else '' end as hidfullname " & vbNewLine
            ' HID rows get blank property columns and the marker 'HID' in aufgelassen. Both are
            ' replaced after the query where property data for the liegid is found.
            tsql &= ",'' as wirtschaftskoerper,'' as objekttyp,'' as objektbez,cat.ProvidedName,ix.path,ix.path + '\' + ix.name + '.' + ix.ext as PfadMitDatei,'HID' as aufgelassen" & vbNewLine
            tsql &= " from ixDoc ix" & vbNewLine
            tsql &= "      left join t_doc_ext ext on ext.DocID = ix.id" & vbNewLine
            tsql &= "left join @hidnames as hidnames on ext.RKV_ID = hidnames.hid" & vbNewLine
            tsql &= "      left join T_DOC_CAT cat on cat.CategoryID = ext.CategoryID" & vbNewLine
            tsql &= "      left join T_DOC_WORDTOCAT wcat on wcat.WID = ext.WID and ext.CategoryID = wcat.CategoryID" & vbNewLine
            tsql &= "          left join T_FIRMENVERWALTUNG fir on fir.AutoId = ext.FirmenID" & vbNewLine
            tsql &= vbTab & "  left join (" & vbNewLine
            tsql &= vbTab & vbTab & "  select left(rkv_id,6) as rkv_id, hid as hid from ish_dox.PIDX " & vbNewLine
            tsql &= vbTab & vbTab & "  where not RKV_ID is null and STATE = 10 and LEN(rkv_id) = 6" & vbNewLine
            ' liegid for a HID document comes from the six-character PIDX entry whose hid is a
            ' prefix of the document's hid.
            tsql &= vbTab & "  ) as p on  p.hid = left(ix.hid,len(p.hid)) " & vbNewLine
            tsql &= "      where ix.RKV = 'HID' " & vbNewLine
            If tfilter <> String.Empty Then
                tsql &= "and (" & tfilter & ")" & vbNewLine
            Else
                tsql &= "and 1=2" & vbNewLine
            End If
            ' The caller's filters apply to the combined union rows. Filters on
            ' wirtschaftskoerper, objekttyp or aufgelassen therefore see the SQL values, which are
            ' blank or 'HID' for HID rows, before the fill-in below.
            tsql &= ") as doc" & vbNewLine
            tsql &= "where 1=1 " & vbNewLine
            If tsqlWhere <> String.Empty Then
                tsql &= tsqlWhere & vbNewLine
            End If
            tsql &= "order by category,word,Datum_Erinnerung" & vbNewLine
            ds.TimeOut = 120
            ' Parameters are passed only together with a where text, since they belong to that
            ' text.
            If tsqlWhere <> String.Empty Then
                dtDokumente = ds.RunQuery(tsql, Params.ToArray)
            Else
                dtDokumente = ds.RunQuery(tsql)
            End If

            ' Rows whose wirtschaftskoerper is empty and whose liegid is found in the lookup get
            ' property type and name filled in. aufgelassen is overwritten only if it still holds
            ' the 'HID' marker, so rows from the first branch keep their own value.
            For Each dr As DataRow In dtDokumente.Rows
                If dr.Item("wirtschaftskoerper").ToString = String.Empty AndAlso Not IsDBNull(dr.Item("liegid")) AndAlso dictLiegData.ContainsKey(dr.Item("liegid")) Then
                    dr.Item("wirtschaftskoerper") = dictLiegData.Item(dr.Item("liegid"))("Wirtschaftskoerper").ToString
                    dr.Item("objekttyp") = dictLiegData.Item(dr.Item("liegid"))("objekttyp").ToString
                    If dr.Item("aufgelassen") = "HID" Then
                        dr.Item("aufgelassen") = dictLiegData.Item(dr.Item("liegid"))("aufgelassen").ToString
                    End If
                End If
            Next
            Return dtDokumente
        Catch ex As Exception
            MsgBox("Fehler beim Auslesen der Dokumente. " & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            ISH.LogHandler.LogError(GetType(DocSearchProvider), "Fehler beim Auslesen der Dokumente.", ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Column keys must match the column names of the DataTable from GetAlleDokumente, because each
    ''' result entry wraps one of its rows. The last argument is False only for DocID, PfadMitDatei
    ''' and aufgelassen.
    ''' </summary>
    Public Sub AddResultColumns(ByRef result As SearchResult)
        If result IsNot Nothing Then
            AddResultColumn(result, "providedname", "Modulname", GetType(String), True)
            AddResultColumn(result, "Bezeichnung", "Dokumentenname", GetType(String), True)
            AddResultColumn(result, "AZ", "AZ", GetType(String), True)
            AddResultColumn(result, "rkv_id", "RKV_ID", GetType(String), True)
            AddResultColumn(result, "wirtschaftskoerper", "Wirtschaftskörper", GetType(String), True)
            AddResultColumn(result, "objektbez", "Objektbezeichnung", GetType(String), True)
            AddResultColumn(result, "objekttyp", "Objekttyp", GetType(String), True)
            AddResultColumn(result, "Datum_vertrag", "Vertragsdatum", GetType(String), True)
            AddResultColumn(result, "datum_beginn", "Beginndatum", GetType(String), True)
            AddResultColumn(result, "datum_ende", "Enddatum", GetType(String), True)
            AddResultColumn(result, "datum_erinnerung", "Erinnerungsdatum", GetType(String), True)
            AddResultColumn(result, "firma", "Firmenname", GetType(String), True)
            AddResultColumn(result, "schlagwoerter", "Schlagwörter", GetType(String), True)
            AddResultColumn(result, "category", "Dokumentenkategorie", GetType(String), True)
            AddResultColumn(result, "word", "Unterkategorie", GetType(String), True)
            AddResultColumn(result, "DocID", "DocID", GetType(String), False)
            AddResultColumn(result, "PfadMitDatei", "Pfad", GetType(String), False)
            AddResultColumn(result, "aufgelassen", "Liegenschaft aufgelassen", GetType(String), False)
        End If
    End Sub
End Class
