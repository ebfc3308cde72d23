Imports DataSearch.Core.ISHPlugIn

Public Class TableAndTestSearchTests
    <Fact>
    Public Sub TableSearchListsTablesByHitCountWithoutBrackets()
        Host.Start()
        Hold("PIDX", {"hid"}, {"H1"})
        Hold("T_DOC_EXT", {"Bezeichnung"}, {"Büroplan"})
        Hold("QRR_RAUM", {"nutzung"}, {"Büro"}, {"büro 2"}, {"Lager"})
        Dim tables = Provider("FullSearchProvider")
        Param(tables, "suchtext").Value = "büro"

        Dim result = ProviderSearch.Search(tables)

        ' Both "Büro" and "büro 2" match "büro", so matching ignores case here. Tables come back
        ' in descending hit count, and PIDX is listed even with zero hits.
        Assert.Equal({"QRR_RAUM:2", "T_DOC_EXT:1", "PIDX:0"}, result.Result.Select(Function(r) $"{r.GetValue(result.Columns(0))}:{r.GetValue(result.Columns(1))}"))
        ' The search text is bound wrapped in % on both sides, and with no table name given the
        ' table pattern is just "%".
        Assert.Equal("%büro%", Bound()("@SearchStr"))
        Assert.Equal("%", Bound()("@Tablenames"))

        ' The table name loses its wildcards, so it names one table.
        Param(tables, "tablename").Value = "T_DOC_EXT"
        ' The columns from the first result are reused to read this result's table names.
        Assert.Equal({"T_DOC_EXT"}, ProviderSearch.Search(tables).Result.Select(Function(r) r.GetValue(result.Columns(0))))
    End Sub

    <Fact>
    Public Sub TestSearchFiltersUsageCaseSensitiveOnlyWhenAsked()
        Host.Start()
        Hold("QRR_RAUM", {"rkv_id", "nutzung", "bodenbelag"}, {"R1", "Büro", "PVC"}, {"R2", "büro 2", "Fliesen"}, {"R3", "Lager", "PVC"})
        Dim test = Provider("TestSearchProvider")
        Param(test, "RBez").Value = "Büro*"

        ' "Büro*" picks R1 and R2 but not "Lager".
        Assert.Equal({"R1", "R2"}, ProviderSearch.Search(test, Nothing, True).Result.Select(Function(r) r.GetValue(New ISH.Search.SearchResultColumn("rkv_id", "", GetType(String)))))

        ' ProviderSearch lowercases the value, so a case-sensitive "B*" finds lowercase usages only.
        Param(test, "RBez").CaseSensitive = True
        Param(test, "RBez").Value = "B*"
        Assert.Equal({"R2"}, ProviderSearch.Search(test, Nothing, True).Result.Select(Function(r) r.GetValue(New ISH.Search.SearchResultColumn("rkv_id", "", GetType(String)))))

        ' The chosen floor covering narrows the rooms.
        Param(test, "RBez").Value = "*"
        Param(test, "RBodBelag").Value = "PVC"
        Assert.Equal({"R1", "R3"}, ProviderSearch.Search(test, Nothing, True).Result.Select(Function(r) r.GetValue(New ISH.Search.SearchResultColumn("rkv_id", "", GetType(String)))))
    End Sub
End Class
