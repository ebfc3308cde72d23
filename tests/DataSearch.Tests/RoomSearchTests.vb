Imports DataSearch.Core.ISHPlugIn
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.XMLStructure.XMLDocument

''' <summary>
''' Checks the room search provider. The tests cover the SQL it builds and the values it binds, and
''' how room rights filter the results. They also cover highlighting found rooms and their dependent
''' objects on an open plan, matching clipboard text to a parameter by row counts, and the
''' customer-specific PE parameters. Plan tests put a graph document into XMLDoc.CurrentXMLDoc and
''' must clear it afterwards.
''' </summary>
Public Class RoomSearchTests
    Private Shared ReadOnly RoomColumns As String() = {"tuersnr", "rkv_id", "NUTZUNG"}

    Private Shared Function HoldRooms() As DataTable
        ' The two rooms' rkv ids differ in their first segment, which the rights test denies on.
        Return Hold("QRR_RAUM", RoomColumns, {"1.01", "000001-001-001-001-001", "Büro"}, {"2.01", "000002-001-001-001-001", "Lager"})
    End Function

    <Fact>
    Public Sub SearchOrsTheValuesOfAFieldAndsTheFieldsAndBindsStarAsPercent()
        Host.Start()
        HoldRooms()
        Dim rooms = Provider("RaumdatenProvider")
        ' A semicolon splits the value into two bound values, tuersnr0 and tuersnr1, which are
        ' ORed; different fields are ANDed.
        Param(rooms, "tuersnr").Value = "1.01;2*"
        Param(rooms, "NUTZUNG").Value = "Büro"

        ' An exact search keeps the wildcards as given; ProviderSearch still lowercases the values.
        Dim result = ProviderSearch.Search(rooms, Nothing, True)

        ' Each value is also ORed with "= ''", so an empty value, as bound for unset fields like
        ' raumbuchnummer, matches every row.
        Assert.Contains("WHERE ( raum.tuersnr Like @tuersnr0 OR @tuersnr0 = '' OR raum.tuersnr Like @tuersnr1 OR @tuersnr1 = '' ) AND ( raum.raumbuchnummer Like @raumbuchnummer0", LastSql())
        Assert.Contains(") AND ( raum.nutzung Like @NUTZUNG0 OR @NUTZUNG0 = '' ) AND (", LastSql())
        Dim values = Bound()
        Assert.Equal("1.01", values("tuersnr0"))
        ' The exact search turns "2*" into "2%" without wrapping, while "1.01" is kept as given.
        Assert.Equal("2%", values("tuersnr1"))
        Assert.Equal("büro", values("NUTZUNG0"))
        ' Unset fields are still bound, with an empty value.
        Assert.Equal("", values("KSTID0"))
        Assert.Equal(2, result.Count)
        ' Each room result offers the single action "Gehe zu Raum".
        Assert.Equal({"Gehe zu Raum"}, result.Result(0).AssociatedElements.Select(Function(e) e.Name))

        ' Without parameters the WHERE clause still holds a condition.
        rooms.Search(Nothing)
        Assert.DoesNotContain("WHERE ( )", LastSql())
    End Sub

    <Fact>
    Public Sub DeniedRoomsAreLeftOutAndOnlyFoundRoomsAndTheirDependentsAreHighlighted()
        Host.Start()
        HoldRooms()
        ' Rights are keyed by the first three segments of the rkv id, so room 2 is left out of the
        ' results.
        Security.ReadRights("DataSearch/000002-001-001") = False
        Dim doc As New ISHGDocument
        Dim room1 As New ISHGBase With {.RKVId = "000001-001-001-001-001"}
        Dim door As New ISHGBase With {.RKVId = "T-1", .AttachedObjects = New ISHGraphNode}
        ' The door is attached to room 1 through its ZU_RAUM_INNEN theme field, which makes it a
        ' dependent of that room.
        door.AttachedObjects.ThemeFieldValColl("ZU_RAUM_INNEN") = "000001-001-001-001-001"
        Dim room2 As New ISHGBase With {.RKVId = "000002-001-001-001-001"}
        doc.GraphObjects.AddRange({room1, door, room2})
        XMLDoc.CurrentXMLDoc = New XMLDoc With {.GraphDoc = doc}
        Dim rooms = Provider("RaumdatenProvider")

        ' Highlighting is on before the search, so the search draws its rooms on the current plan.
        rooms.EnablePlanHighlighting = True
        Dim result = ProviderSearch.Search(rooms)
        Assert.Equal({"000001-001-001-001-001"}, result.Result.Select(Function(r) r.AssociatedElements.OfType(Of ISH.Search.IRKVElement).Single.RkvId))
        Assert.Equal({room1}, doc.DrawableObjects)
        ' The manager records the published "Eigenschaftenfärbung" call in Calls.
        Assert.Contains("PublishInformation:Eigenschaftenfärbung", ISH.PlugInLib.PlugInManager.Instance.Calls)

        ' Switching off clears the plan; switching on redraws the last search without searching again.
        Dim statements = Data.Statements.Count
        rooms.EnablePlanHighlighting = False
        Assert.Empty(doc.DrawableObjects)
        rooms.EnablePlanHighlighting = True
        Assert.Equal({room1}, doc.DrawableObjects)
        Assert.Equal(statements, Data.Statements.Count)

        rooms.EnablePlanHighlighting = False
        rooms.PlanHighlightingIncludeDependentElements = True
        ProviderSearch.Search(rooms)
        ' With dependents included, the door joins room 1 because its ZU_RAUM_INNEN names that
        ' room.
        Assert.Equal({room1, door}, doc.DrawableObjects)
        XMLDoc.CurrentXMLDoc = Nothing
        ' With no plan open, switching on draws nothing and does not fail.
        rooms.EnablePlanHighlighting = True
    End Sub

    <Fact>
    Public Sub ClipboardTextIsMatchedToTheParameterThatCountsMostRows()
        Host.Start()
        ' Every count query the match runs reads this one row, so each candidate parameter counts
        ' 3 rows.
        Dim count = Hold("Count(*) As Anzahl", {"Anzahl"}, {"3"})
        Dim rooms = Provider("RaumdatenProvider")

        Dim match = rooms.SearchStringMatchesSearchPattern("000001-001-001-001-001")
        Assert.Equal("rkv_id", match.Key)
        ' The rkv-shaped text is bound with a trailing % as a prefix search on RKV_ID.
        Assert.Contains(Data.Statements, Function(s) s.Item1.Contains("where RKV_ID Like @searchvalue") AndAlso s.Item2.Last.Value = "000001-001-001-001-001%")

        match = rooms.SearchStringMatchesSearchPattern("1.01")
        Assert.Equal("tuersnr", match.Key)
        Assert.Contains("where TUERSNR Like @searchvalue", LastSql())
        ' The tuersnr count runs on the cost query and contains no Select Case.
        Assert.StartsWith("With kosten AS ( Select belkst.RKV_ID", LastSql())
        Assert.DoesNotContain("Select Case", LastSql())
        ' The match's key is always the name of one of the provider's parameters.
        Assert.Contains(rooms.Parameters, Function(p) p.Name = match.Key)

        ' With a count of 0, no parameter matches and Value is Nothing.
        count.Rows(0)(0) = "0"
        Assert.Null(rooms.SearchStringMatchesSearchPattern("1.01").Value)
    End Sub

    <Fact>
    Public Sub PEFieldsAreOfferedOnlyForTheirCustomer()
        Try
            ' The customer setting must be in place before Host.Start, which builds the provider's
            ' parameters.
            ISH.PropertyService.Values("RKVView.Costumer") = "JalriNix"
            Host.Start()
            Assert.Equal({"PE_1", "PE_2", "PE_3", "PE_4"}, Provider("RaumdatenProvider").Parameters.Select(Function(p) p.Name).Where(Function(n) n.StartsWith("PE_")))
        Finally
            ' PropertyService.Values is shared and Host.Start does not reset it, so it is cleared
            ' here.
            ISH.PropertyService.Values.Clear()
        End Try
        Host.Start()
        ' Without the setting, no PE_ parameters are offered.
        Assert.DoesNotContain(Provider("RaumdatenProvider").Parameters, Function(p) p.Name.StartsWith("PE_"))
    End Sub
End Class
