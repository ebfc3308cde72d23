Imports DataSearch.Core.ISHPlugIn
Imports DOX.Framework.Core
Imports ISH.Search

''' <summary>
''' Tests the document search provider end to end. Each test starts a fresh host and data source,
''' and some hold document rows and a property index there. The provider then runs through
''' ProviderSearch, and the tests check the links it builds, how read rights mark or drop entries,
''' and the generated SQL: the module list, the HID branch and the reminder condition. Security
''' settings are changed on the host's security provider after Host.Start and before the search, so
''' the provider sees them.
''' </summary>
Public Class DocSearchTests
    ''' <summary>
    ''' Each row covers one link-building case. Row 1 has an extension that already has its dot. Row
    ''' 2 has an empty Name, so its Path ends in the file name. Row 5 has a line break inside its
    ''' Name and a hid that links to PIDX. Row 4 is denied by a right on its liegid, row 7 by a
    ''' right on its own module, and row 6 has a four-character liegid.
    ''' </summary>
    Private Shared Sub HoldDocuments()
        Hold("T_DOC_EXT", {"DocID", "providedname", "Bezeichnung", "liegid", "hid", "Path", "Name", "Ext", "wirtschaftskoerper", "objekttyp", "aufgelassen"},
             {"1", "Personaldatenverwaltung", "Arbeitsvertrag", Nothing, "", "/personal", "av", ".docx", "", "", "Nein"},
             {"2", "Geräteverwaltung", "Prüfbericht", Nothing, "", "/geraete/aufzug", "", "pdf", "", "", "Nein"},
             {"3", "Dokumentenmanagement", "Mietvertrag", "000001", "", "/docs", "mv", "pdf", "Rathaus", "", "Ja"},
             {"4", "Dokumentenmanagement", "Plan", "000002", "", "/docs", "plan", "pdf", "Schule", "", "Nein"},
             {"5", "Dokumentenmanagement", "Brandschutz", "000001", "H1", "/hid", "br" & vbNewLine & "and", "pdf", "", "", "HID"},
             {"6", "Dokumentenmanagement", "Kurz", "0001", "", "/docs", "k", "pdf", "", "", "Nein"},
             {"7", "Dokumentenmanagement", "Fremd", "000003", "", "/docs", "f", "pdf", "", "", "Nein"})
        Hold("PIDX", {"rkv_id", "hid", "Wirtschaftskoerper", "Objekttyp", "aufgelassen"}, {"000001", "H1", "Rathaus", "Verwaltung", "Nein"})
    End Sub

    ''' <summary>
    ''' Formats every result as "Bezeichnung|link". Single throws unless each entry has exactly one
    ''' associated element, so this also checks that every entry carries one link.
    ''' </summary>
    Private Shared Function Links(result As ISearchResultList) As String()
        Return result.Result.Select(Function(r) $"{r.GetValue(New SearchResultColumn("Bezeichnung", "", GetType(String)))}|{DirectCast(r.AssociatedElements.Single, IExternalLink).ExternalLink}").ToArray
    End Function

    <Fact>
    Public Sub DocumentsGetLinksByKindAndDeniedPropertiesAreMarkedOrRemoved()
        ' The default group level of 1000 is above 100, so the per-property module rights below
        ' are checked.
        Host.Start()
        HoldDocuments()
        ' A denial on DataSearch plus the liegid keeps the entry but replaces it with a marker. A
        ' denial on the document's own module plus the liegid removes it. Each key entry overrides
        ' the module's granted right.
        Security.ReadRights("DataSearch/000002") = False
        Security.ReadRights("Dokumentenmanagement/000003") = False
        Dim docs = Provider("DocSearchProvider")

        Dim result = ProviderSearch.Search(docs)

        ' Traced: the order runs from DocID 5 down to 1. Plan becomes the marker with an empty
        ' link, Fremd is dropped and Kurz is absent. The links are "/hid/" plus "brand" (line
        ' break removed) plus ".pdf", "/personal/av" plus ".docx" with no second dot, and
        ' "/geraete/aufzug" plus ".pdf" for the empty Name.
        Assert.Equal({"Brandschutz|/hid/brand.pdf", "!!  Sie haben keine Berechtigung auf diese Liegenschaft|", "Mietvertrag|/docs/mv.pdf", "Prüfbericht|/geraete/aufzug.pdf", "Arbeitsvertrag|/personal/av.docx"}, Links(result))
        ' The link's Tag carries the DocID; entry 2 is Mietvertrag, DocID 3.
        Assert.Equal("3", DirectCast(result.Result(2).AssociatedElements.Single, IExternalLink).Tag)
        ' The HID document takes its property data from the property index.
        Dim hid = DirectCast(result.Result(0), SearchResultEntryForDataRow).Row
        ' Row 5 held "", "" and "HID" in these columns; the values come from the PIDX row whose
        ' hid is H1.
        Assert.Equal({"Rathaus", "Verwaltung", "Nein"}, {hid("wirtschaftskoerper"), hid("objekttyp"), hid("aufgelassen")})

        ' Up to group level 100 the per-property module right is not checked.
        Host.Start(100)
        ' Host.Start builds a new data source, so the documents must be held again.
        HoldDocuments()
        Assert.Contains("Fremd|/docs/f.pdf", Links(ProviderSearch.Search(Provider("DocSearchProvider"))))
    End Sub

    <Fact>
    Public Sub TheModuleListFollowsTheUsersRightsAndHidDocumentsNeedAnApplicationSpace()
        Host.Start()
        Dim docs = Provider("DocSearchProvider")
        ProviderSearch.Search(docs)
        ' The list holds exactly the modules Host.Start grants, in that order. The first branch
        ' excludes documents that carry a hid, and the HID ones come from the union's second
        ' branch.
        Assert.Contains("where providedname in ('DataSearch','StartSeite','Dokumentenmanagement') and (hid is null or len(hid) = 0) union all", LastSql())
        ' With no application space registered, the HID branch gets an always-false condition and
        ' returns nothing.
        Assert.Contains("where ix.RKV = 'HID' and 1=2", LastSql())

        ' The list is kept for the same user and rebuilt for another.
        Security.ReadRights("Personaldatenverwaltung") = True
        ' A registered application space supplies its security provider's IsHidAssignedSQL, called
        ' with the alias ix, as the HID condition.
        Infrastructure.AppSpaces.Add("space", New ApplicationSpace With {.SecurityProvider = Security})
        Try
            ProviderSearch.Search(docs)
            ' The right granted above is not yet in the list, because the user is still ID 7 and
            ' the earlier list is reused.
            Assert.Contains("in ('DataSearch','StartSeite','Dokumentenmanagement')", LastSql())
            Assert.Contains("where ix.RKV = 'HID' and (ix.hid in (select hid from HID_ASSIGNED))", LastSql())
            ' A different user ID forces the list to be rebuilt, and the new module is appended
            ' last.
            Security.CurrentUser.ID = 8
            ProviderSearch.Search(docs)
            Assert.Contains("in ('DataSearch','StartSeite','Dokumentenmanagement','Personaldatenverwaltung')", LastSql())
        Finally
            ' Host.Start does not reset the application spaces, so they are cleared here for later
            ' tests.
            Infrastructure.AppSpaces.Clear()
        End Try
    End Sub

    <Fact>
    Public Sub TheReminderConditionComesFromTheMonthsParameterOnly()
        Host.Start()
        Dim docs = Provider("DocSearchProvider")
        Const Reminder = "and (convert(date,datum_erinnerung) >= getdate() and convert(date,datum_erinnerung) <= '"

        ' A value in word alone is only bound as a like pattern and adds no reminder condition.
        Param(docs, "word").Value = "3"
        ProviderSearch.Search(docs)
        Assert.DoesNotContain(Reminder, LastSql())
        Assert.Contains("%3%", Bound().Values)

        Param(docs, "word").Value = Nothing
        Param(docs, "datum_erinnerung").Value = "3"
        ProviderSearch.Search(docs)
        ' Only the first 8 characters of the date three months ahead, in CStr form, are compared,
        ' so the time part of the bound text does not matter.
        Assert.Contains(Reminder & CStr(Now.AddMonths(3)).Substring(0, 8), LastSql())

        Param(docs, "datum_erinnerung").Value = "drei"
        ProviderSearch.Search(docs)
        ' A non-numeric month count adds no condition and does not fail.
        Assert.DoesNotContain(Reminder, LastSql())
    End Sub
End Class
