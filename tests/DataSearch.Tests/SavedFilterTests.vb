Imports DataSearch.Core
Imports ISH.BLL

Public Class SavedFilterTests
    ''' <summary>Stores a filter with the calls and values that SaveSearchViewModel.OnSave makes.</summary>
    Private Shared Function SaveAsOnSave(name As String, Optional modus As Guid = Nothing, Optional groups As List(Of Integer) = Nothing) As Guid
        ' The first argument, Guid.Empty, asks SaveFilter for a new filter, and the id it returns
        ' keys every later call. Per the assertions in the first test, the name goes in as both
        ' display name and description, True is stored as exact search, and an omitted modus
        ' arrives as Guid.Empty.
        Dim uid = FMDataSearch.SaveFilter(Data, Guid.Empty, "RaumdatenProvider", name, name, True, groups, "#FF0000", modus)
        ' Values are cleared before they are written, as OnSave does. For a fresh id there is
        ' nothing to remove, but the call order stays the same as in OnSave.
        FMDataSearch.DeleteFilterValue(Data, uid)
        ' The first test reads these two flags back as Inverted for "tuersnr" and IsOrConnected
        ' for "NUTZUNG". That pins which boolean argument is which.
        FMDataSearch.SaveFilterValue(Data, uid, "tuersnr", "1.*", True, False)
        FMDataSearch.SaveFilterValue(Data, uid, "NUTZUNG", "Büro", False, True)
        Return uid
    End Function

    <Fact>
    Public Sub ASavedFilterIsListedAndLoadedWithItsValuesAndGroups()
        Host.Start(100)
        Dim uid = SaveAsOnSave("Büros", groups:=New List(Of Integer) From {3, -5})

        Dim vm As New ViewSavedSearchViewModel(Data)
        ' Only one filter exists, so row 0 is "Büros". The commands are checked against this row
        ' at the end of the test.
        Dim row = vm.FiltersView(0)
        Assert.Equal({"Büros"}, vm.FiltersView.Cast(Of DataRowView).Select(Function(r) r("DisplayName")))
        Dim filter = ViewSavedSearchViewModel.GetStartPageFilterWithValues(uid.ToString, Data)
        Assert.Equal({"Büros", "Büros", "RaumdatenProvider", "#FF0000"}, {filter.DisplayName, filter.Description, filter.ProviderName, filter.Color})
        Assert.True(filter.ExactSearch)
        ' No modus was passed, so the stored mode reads back as Guid.Empty rather than Nothing.
        Assert.Equal(Guid.Empty, filter.Modus)
        Assert.Equal({3, -5}, filter.Groups)
        Assert.Equal({"1.*", "Büro"}, {filter.FilterValues("tuersnr").Value, filter.FilterValues("NUTZUNG").Value})
        Assert.True(filter.FilterValues("tuersnr").Inverted)
        Assert.True(filter.FilterValues("NUTZUNG").IsOrConnected)
        Assert.True(vm.EditCommand.CanExecute(row))
        Assert.True(vm.DeleteCommand.CanExecute(row))
    End Sub

    <Fact>
    Public Sub FiltersAreListedAndEditableByLevelAndOwnerAndAModeNameBlocksDeletingItsTwin()
        Host.Start(100)
        Dim modus = Guid.NewGuid
        FMDataSearch.SaveModus(Data, modus, "Woche")
        SaveAsOnSave("Eigen")
        SaveAsOnSave("Zwilling")
        SaveAsOnSave("Zwilling", modus)
        ' "Fremd" is saved under user 9. The id then goes back to 7, and the later assertions at
        ' level 500 treat the other filters as that user's own.
        Security.CurrentUser.ID = 9
        SaveAsOnSave("Fremd")
        Security.CurrentUser.ID = 7
        ' The key adds "+Modus" when ModiUid is set, which gives the two "Zwilling" filters
        ' distinct keys. Without it, ToDictionary would throw on the duplicate name.
        Dim rows = New ViewSavedSearchViewModel(Data).FiltersView.Cast(Of DataRowView).ToDictionary(Function(r) r("DisplayName") & If(IsDBNull(r("ModiUid")), "", "+Modus"))
        Assert.Equal({"Eigen", "Fremd", "Zwilling", "Zwilling+Modus"}, rows.Keys.OrderBy(Function(k) k))

        Dim admin As New ViewSavedSearchViewModel(Data)
        Assert.True(admin.EditCommand.CanExecute(rows("Fremd")))
        Assert.True(admin.DeleteCommand.CanExecute(rows("Fremd")))
        ' A filter without a mode cannot be deleted while a same-named filter with a mode exists.
        ' Its twin that has the mode can be deleted.
        Assert.False(admin.DeleteCommand.CanExecute(rows("Zwilling")))
        Assert.True(admin.DeleteCommand.CanExecute(rows("Zwilling+Modus")))
        Assert.False(admin.EditCommand.CanExecute(Nothing))

        ' At level 500 the list drops "Fremd", which was saved by user 9. Rights still come from
        ' the row's owner, so rows built earlier stay valid inputs.
        Security.GroupLevel = 500
        Dim user As New ViewSavedSearchViewModel(Data)
        Assert.Equal({"Eigen", "Zwilling", "Zwilling"}, user.FiltersView.Cast(Of DataRowView).Select(Function(r) r("DisplayName")).OrderBy(Function(n) n))
        Assert.True(user.EditCommand.CanExecute(rows("Eigen")))
        Assert.True(user.DeleteCommand.CanExecute(rows("Eigen")))
        Assert.False(user.EditCommand.CanExecute(rows("Fremd")))
        Assert.False(user.DeleteCommand.CanExecute(rows("Fremd")))

        ' Raising the level by one blocks editing even the user's own filter.
        Security.GroupLevel = 501
        Assert.False(New ViewSavedSearchViewModel(Data).EditCommand.CanExecute(rows("Eigen")))
    End Sub

    <Fact>
    Public Sub ModesAreListedEditableByAdminsAndDeletableWhenUnused()
        Host.Start(100)
        Dim used = Guid.NewGuid, unused = Guid.NewGuid
        FMDataSearch.SaveModus(Data, used, "Woche")
        FMDataSearch.SaveModus(Data, unused, "Monat")
        ' Tying a filter to "used" is what later blocks deleting "Woche", while "Monat", with no
        ' filter, stays deletable.
        SaveAsOnSave("Zwilling", used)

        Dim vm As New ModusViewViewModel(Data)
        Dim rows = vm.ModiView.Cast(Of DataRowView).ToDictionary(Function(r) r("Name").ToString)
        Assert.Equal({"Monat", "Woche"}, rows.Keys.OrderBy(Function(k) k))
        Assert.True(vm.EditCommand.CanExecute(rows("Woche")))
        Assert.False(vm.DeleteCommand.CanExecute(rows("Woche")))
        Assert.True(vm.DeleteCommand.CanExecute(rows("Monat")))
        Assert.False(vm.EditCommand.CanExecute(Nothing))

        ' Level 101 takes away both edit and delete for modes, checked against a row read at the
        ' starting level.
        Security.GroupLevel = 101
        vm = New ModusViewViewModel(Data)
        Assert.False(vm.EditCommand.CanExecute(rows("Monat")))
        Assert.False(vm.DeleteCommand.CanExecute(rows("Monat")))
    End Sub

    <Fact>
    Public Sub AModeIsSavedUnderAUniqueNonEmptyName()
        Host.Start(100)
        Dim add As New ModusEditViewModel(Data) With {.ModusName = "Woche"}
        add.SaveCommand.Execute(Nothing)
        Dim modi = New ModusViewViewModel(Data).ModiView
        Assert.Equal({"Woche"}, modi.Cast(Of DataRowView).Select(Function(r) r("Name")))

        ' An empty name and a name another mode has are refused.
        Dim empty As New ModusEditViewModel(Data) With {.ModusName = ""}
        empty.SaveCommand.Execute(Nothing)
        Dim twin As New ModusEditViewModel(Data) With {.ModusName = "Woche"}
        twin.SaveCommand.Execute(Nothing)
        Assert.Equal(1, New ModusViewViewModel(Data).ModiView.Count)

        ' Editing keeps the mode's id and may keep its own name.
        Dim id As Guid = modi(0)("UID")
        ' The editor gets the existing id and its current name. Saving unchanged must not count as
        ' a clash with itself, and renaming must update the same row.
        Dim edit As New ModusEditViewModel(Data, id, "Woche")
        edit.SaveCommand.Execute(Nothing)
        edit.ModusName = "Wochenende"
        edit.SaveCommand.Execute(Nothing)
        ' A single row with the original id and the new name shows the rename updated the mode
        ' rather than adding one.
        Assert.Equal({id.ToString & "=Wochenende"}, New ModusViewViewModel(Data).ModiView.Cast(Of DataRowView).Select(Function(r) r("UID").ToString & "=" & r("Name")))
    End Sub
End Class
