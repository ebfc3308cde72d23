Imports System.Reflection
Imports System.Windows
Imports ISH.Forms
<Assembly: ISHPlugInDefinition(ISHPlugInDefinition.Areas.Liegenschaften, "DataSearch.Core.ISHPlugIn.Plugin", "DataSearch", "DataSearch.Core.My.Resources.Resources", "MenuIcon", "0.0.0.2", "18.11.2021", "NN")> 

Namespace ISHPlugIn
    ''' <summary>
    ''' Entry point the host loads through the assembly attribute above. It offers the DataSearch
    ''' screen and the four searches, all on the active project's default data source.
    ''' </summary>
    Public Class Plugin
        Implements ISH.Forms.ISHPlugIn

        Public Function CreateForm(Parameter As Object) As Object Implements ISH.Forms.ISHPlugIn.CreateForm
            Return New DataSearchMain(ISH.XMLStructure.XMLProject.ActiveProject.DefaultDataSource)
        End Function

        ''' <summary>
        ''' Returns one menu entry per search provider. DataSearchMain puts EmptyProvider first itself.
        ''' </summary>
        Public Function GetMenuEntry() As System.Collections.Generic.List(Of Object) Implements ISH.Forms.ISHPlugIn.GetMenuEntry
            Dim ds = ISH.XMLStructure.XMLProject.ActiveProject.DefaultDataSource
            Dim li As New List(Of Object)
            li.Add(New ISH.Search.SearchPlugin(New RaumdatenProvider(ds)))
            li.Add(New ISH.Search.SearchPlugin(New FullSearchProvider(ds)))
            li.Add(New ISH.Search.SearchPlugin(New TestSearchProvider(ds)))
            li.Add(New ISH.Search.SearchPlugin(New DocSearchProvider(ds)))
            Return li
        End Function

        Public Sub Init(Parameters As ISH.PlugInLib.PluginInitParams) Implements ISH.Forms.ISHPlugIn.Init

        End Sub
    End Class
End Namespace
