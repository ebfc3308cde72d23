Imports DataSearch.Core.ISHPlugIn
Imports ISH.Search

''' <summary>
''' Checks how ProviderSearch turns parameter values into bound SQL values. Values get a % on each
''' side unless the search is exact, and placeholders are filled according to the parameter's kind.
''' Some date placeholders become two-bound ranges. The tests also cover how SearchAsync reports
''' failures. Bound values are read back by parameter name, with the value's index appended.
''' </summary>
Public Class ProviderSearchTests
    <Fact>
    Public Sub ValuesAreWrappedInOneStarEachSideUnlessTheSearchIsExact()
        Host.Start()
        Dim rooms = Provider("RaumdatenProvider")
        Param(rooms, "tuersnr").Value = "1.0*"
        Param(rooms, "raumbuchnummer").Value = "**"

        ProviderSearch.Search(rooms)
        ' Stars become %. "1.0*" gets a single % on each side rather than a doubled one, "**"
        ' collapses to "%%", and the unset rkv_id stays empty instead of becoming "%%".
        Assert.Equal({"%1.0%", "%%", ""}, {Bound()("tuersnr0"), Bound()("raumbuchnummer0"), Bound()("rkv_id0")})
        ' The caller's parameters keep their values.
        Assert.Equal("1.0*", Param(rooms, "tuersnr").Value)

        ProviderSearch.Search(rooms, Nothing, True)
        ' An exact search only swaps the star for %, without wrapping.
        Assert.Equal("1.0%", Bound()("tuersnr0"))
    End Sub

    <Theory>
    <InlineData(ISearchParameter.Dataxs.Patient, "x$PNR$", "%xP7%")>
    <InlineData(ISearchParameter.Dataxs.Benutzer, "$UID$", "%7%")>
    <InlineData(ISearchParameter.Dataxs.Benutzer, "$PNR$", "%$pnr$%")>
    <InlineData(ISearchParameter.Dataxs.Erstellungsdatum, "$VORJAHR$-$JAHR$-$NACHJAHR$", "%{0}-{1}-{2}%")>
    Public Sub PlaceholdersAreFilledForTheirParameterKindOnly(kind As ISearchParameter.Dataxs, value As String, expected As String)
        Host.Start()
        Dim rooms = Provider("RaumdatenProvider")
        Param(rooms, "tuersnr").Datax = kind
        Param(rooms, "tuersnr").Value = value

        ProviderSearch.Search(rooms)

        Assert.Equal(String.Format(expected, Now.Year - 1, Now.Year, Now.Year + 1), Bound()("tuersnr0"))
    End Sub

    <Fact>
    Public Sub DatePlaceholdersBecomeRanges()
        Host.Start()
        Dim docs = Provider("DocSearchProvider")
        Dim name = Param(docs, "DocName")
        ' With this kind, a date placeholder binds a range through a second parameter named with a
        ' trailing b.
        name.Datax = ISearchParameter.Dataxs.Geburtsdatum
        Dim day = Function(d As Date) Format(d, "yyyy.MM.dd")

        name.Value = "$LWOCHE$"
        ProviderSearch.Search(docs, Nothing, True)
        Assert.Contains("bezeichnung between @p0 and @p0b", LastSql())
        ' Only the leading yyyy.MM.dd part is compared; $LWOCHE$ runs from seven days back to
        ' today.
        Assert.Equal({day(Now.AddDays(-7)), day(Now)}, {Bound()("@p0").Substring(0, 10), Bound()("@p0b").Substring(0, 10)})

        name.Value = "$NMONAT$"
        ProviderSearch.Search(docs, Nothing, True)
        ' $NMONAT$ runs from today to one month ahead.
        Assert.Equal({day(Now), day(Now.AddMonths(1))}, {Bound()("@p0").Substring(0, 10), Bound()("@p0b").Substring(0, 10)})

        name.Datax = ISearchParameter.Dataxs.Aenderungsdatum
        name.Value = "$NOW$"
        ProviderSearch.Search(docs, Nothing, True)
        ' For this kind, $NOW$ binds a single value that starts with the current date text.
        Assert.StartsWith(CStr(Now).Substring(0, 10), Bound()("@p0"))
    End Sub

    <Fact>
    Public Async Function SearchAsyncSearchesAndFailuresCarryTheCause() As Task
        Host.Start()
        Hold("QRR_RAUM", {"rkv_id"}, {"000001-001-001-001-001"})
        Dim rooms = Provider("RaumdatenProvider")

        Dim result = Await ProviderSearch.SearchAsync(rooms)
        ' The one room held under QRR_RAUM comes back as one result.
        Assert.Equal(1, result.Count)

        Dim twice As New List(Of ISearchParameter) From {Param(rooms, "tuersnr"), Param(rooms, "tuersnr")}
        ' Listing the same parameter twice makes the search fail, and the awaited exception's
        ' message names the ArgumentException behind it.
        Dim ex = Await Assert.ThrowsAsync(Of Exception)(Function() ProviderSearch.SearchAsync(rooms, twice))
        Assert.Contains("ArgumentException", ex.Message)
        ' A provider of Nothing yields Nothing rather than an exception.
        Assert.Null(ProviderSearch.Search(Nothing))
    End Function
End Class
