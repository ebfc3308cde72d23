Imports System.Reflection
Imports System.Windows
Imports ISH.Forms
<Assembly: ISHPlugInDefinition(ISHPlugInDefinition.Areas.Liegenschaften, "DataSearch.Core.ISHPlugIn.Plugin", "DataSearch", "DataSearch.Core.My.Resources.Resources", "MenuIcon", "0.0.0.2", "18.11.2021", "NN")> 

Namespace ISHPlugIn
    ''' <summary>
    ''' Entry point the host loads through the assembly attribute above. It offers no form of its
    ''' own, only the placeholder search.
    ''' </summary>
    Public Class Plugin
        Implements ISH.Forms.ISHPlugIn

        Public Function CreateForm(Parameter As Object) As Object Implements ISH.Forms.ISHPlugIn.CreateForm
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns a single menu entry, which wraps EmptyProvider.
        ''' </summary>
        Public Function GetMenuEntry() As System.Collections.Generic.List(Of Object) Implements ISH.Forms.ISHPlugIn.GetMenuEntry
            Dim li As New List(Of Object)
            li.Add(New ISH.Search.SearchPlugin(New EmptyProvider))
            Return li
        End Function

        Public Sub Init(Parameters As ISH.PlugInLib.PluginInitParams) Implements ISH.Forms.ISHPlugIn.Init

        End Sub
    End Class
End Namespace
