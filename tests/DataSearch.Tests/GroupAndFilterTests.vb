Imports DataSearch.Core

''' <summary>
''' Covers two pieces of the plug-in: the group selection view model and spFilter. The view model
''' reads T_GROUPS, preselects the given IDs, offers a row filter string the view applies, tracks
''' the Selected column and reports the chosen close action through its OK or Cancel event. spFilter
''' holds one sub-filter per mode, with Guid.Empty as the fallback mode, and stores cached searches
''' on whichever sub-filter a mode resolves to.
''' </summary>
Public Class GroupAndFilterTests
    <Fact>
    Public Sub GroupsArePreselectedFilteredToStartPageGroupsAndReturnedOnOK()
        Host.Start()
        Hold("T_GROUPS", {"Id", "Name"}, {"3", "KG Startseite Technik"}, {"5", "KG Startseite Verwaltung"}, {"8", "Hausmeister"})
        ' The -8 entry still preselects group 8, so the sign is ignored when matching IDs.
        Dim vm As New GroupListViewModel(Data, New List(Of Integer) From {3, -8})
        Dim ended As New List(Of String)
        AddHandler vm.OK, Sub() ended.Add("OK")
        AddHandler vm.Cancel, Sub() ended.Add("Cancel")

        Assert.Equal({3, 8}, vm.SelectedGroups)
        ' The test applies GroupsFilter itself; by default only groups 3 and 5, the two start page
        ' groups, remain.
        vm.Groups.RowFilter = vm.GroupsFilter
        Assert.Equal({"3", "5"}, vm.Groups.Cast(Of DataRowView).Select(Function(r) r("Id").ToString))
        vm.ShowAllGroups = True
        vm.Groups.RowFilter = vm.GroupsFilter
        Assert.Equal(3, vm.Groups.Count)

        ' With the full list, rows 0 and 1 are groups 3 and 5 in held order. Clearing 3 and
        ' setting 5 gives {5, 8}.
        vm.Groups(0)("Selected") = False
        vm.Groups(1)("Selected") = True
        Assert.Equal({5, 8}, vm.SelectedGroups)
        ' A parameter of Nothing raises Cancel and "OK" raises OK, giving the order checked below.
        vm.CloseCommand.Execute(Nothing)
        vm.CloseCommand.Execute("OK")
        Assert.Equal({"Cancel", "OK"}, ended)
    End Sub

    <Fact>
    Public Sub SubFiltersFallBackToTheDefaultModeAndCacheSearchesThere()
        Dim modus = Guid.NewGuid, other = Guid.NewGuid
        Dim filter As New spFilter("Büros")
        Dim fallback As New spFilter("Büros") With {.Modus = Guid.Empty}
        Dim week As New spFilter("Büros") With {.Modus = modus}
        Assert.True(filter.AddFilter(week))
        ' A second sub-filter for a mode already present is refused.
        Assert.False(filter.AddFilter(New spFilter("Büros") With {.Modus = modus}))
        ' With no Guid.Empty sub-filter yet, an unknown mode resolves to nothing.
        Assert.Null(filter.GetModusFilter(other))
        filter.AddFilter(fallback)

        Assert.Same(week, filter.GetModusFilter(modus))
        ' GetModusFilter falls back to the Guid.Empty sub-filter, while GetFilter below does not.
        Assert.Same(fallback, filter.GetModusFilter(other))
        Assert.Null(filter.GetFilter(other))

        Dim result As New ISH.Search.SearchResult
        ' The key of an unknown mode resolves to the fallback, so the result lands there. Any
        ' other unknown key reads it back, while the week mode's own sub-filter has no cached
        ' search.
        filter.SetCachedSearch(other.ToString, result)
        Assert.Same(result, fallback.CachedSearch)
        Assert.Same(result, filter.GetCachedSearch(Guid.NewGuid.ToString))
        Assert.Null(filter.GetCachedSearch(modus.ToString))

        filter.AddValue("tuersnr", "1.*", True, False)
        ' A second value for the same field, with False as its third argument, leaves the first
        ' value in place.
        filter.AddValue("tuersnr", "2.*", False, False)
        Assert.Equal("1.*", filter.FilterValues("tuersnr").Value)
        ' Without a colour set, Color reads "#FFFFFF".
        Assert.Equal("#FFFFFF", filter.Color)
    End Sub
End Class
