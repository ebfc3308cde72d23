Imports DataSearch.Core.ISHPlugIn
Imports DataSearch.Core.Parameter
Imports ISH.Search

''' <summary>
''' Checks that the text, selection and check box parameter views read and write straight through to
''' the provider's parameters, converting values where needed. It also checks that
''' ProviderSearch.ViewParametersToProviderParams turns a list of views back into the provider's own
''' parameter objects.
''' </summary>
Public Class ParameterViewTests
    <Fact>
    Public Sub WrappersConvertValuesAndWriteThroughToTheirParameters()
        Host.Start()
        Dim test = Provider("TestSearchProvider")
        Dim text As New ParameterViewText(Param(test, "RBez"))
        Dim selection As New ParameterViewSelection(Param(test, "RBodBelag"))
        Dim flag As New ParameterViewCheckBox(New SearchParameter("aktiv", "Aktiv", GetType(Boolean)))

        Assert.Equal("", text.ParamValue)
        Param(test, "RBez").DefaultValue = "Büro"
        ' The view keeps no copy of its own, so a default set later shows through at once.
        Assert.Equal("Büro", text.ParamValue)
        ' RBodBelag in the test provider offers two lookup values.
        Assert.Equal(2, selection.LookupValues.Count)
        Assert.Null(flag.ParamValue)
        flag.ParamValue = True
        ' The check box stores True as "1" and reads "0" back as False; an unset parameter reads
        ' as Nothing.
        Assert.Equal("1", flag.Parameter.Value)
        Assert.Equal(True, flag.ParamValue)
        flag.Parameter.Value = "0"
        Assert.Equal(False, flag.ParamValue)

        text.IsInverted = True
        selection.IsOrConnected = True
        selection.ParamValue = "PVC"
        Assert.True(Param(test, "RBez").IsInverted)
        Assert.True(Param(test, "RBodBelag").IsOrConnected)
        Assert.True(text.IsEditable)
        ' A parameter of search type Result cannot be edited in the view.
        Assert.False(New ParameterViewText(New SearchParameter("x", "X", GetType(String), ISH.SearchTypeEnum.Result)).IsEditable)

        ' The views' values go into the provider's own parameters for the search.
        Dim params = ProviderSearch.ViewParametersToProviderParams(New List(Of ParameterViewBase) From {text, Nothing, selection})
        ' The Nothing entry is skipped, so three list entries give two parameters, and they are
        ' the provider's own objects.
        Assert.Equal({"Büro", "PVC"}, params.Select(Function(p) p.Value))
        Assert.Same(Param(test, "RBez"), params(0))
    End Sub
End Class
