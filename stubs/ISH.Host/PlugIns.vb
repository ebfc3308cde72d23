' Stand-in for the host's plug-in interface and plug-in manager (ISH.Forms, ISH.PlugInLib). It
' loads a plug-in the way the host does; the drawing calls are only remembered for inspection.
Imports System.Reflection
Imports ISH.Search

Namespace ISH.Forms
    Public Interface ISHPlugIn
        Function CreateForm(parameter As Object) As Object
        Function GetMenuEntry() As List(Of Object)
        Sub Init(parameters As PlugInLib.PluginInitParams)
    End Interface

    <AttributeUsage(AttributeTargets.Assembly)>
    Public Class ISHPlugInDefinition
        Inherits Attribute
        Public Enum Areas
            Liegenschaften
        End Enum
        Public Sub New(area As Areas, className As String, name As String, resourceName As String, iconName As String, version As String, versionDate As String, author As String)
            Me.ClassName = className
        End Sub
        Public ReadOnly Property ClassName As String
    End Class
End Namespace

Namespace ISH.PlugInLib
    Public Class PluginInitParams
    End Class

    Public Class PlugInManager
        Public Shared Property Instance As PlugInManager
        Public Property SecurityProvider As Secure.Interface.ISecurityProvider
        Public ReadOnly Property SearchProviders As New Dictionary(Of String, ISearchProvider)
        ''' <summary>Every call to the drawing, as "Method:argument".</summary>
        Public ReadOnly Property Calls As New List(Of String)

        ''' <summary>
        ''' Loads a plug-in as the host does: reads the assembly's ISHPlugInDefinition, creates the
        ''' class it names, calls Init and GetMenuEntry and registers every SearchPlugin's provider.
        ''' </summary>
        Public Function LoadPlugIn(assembly As Assembly) As Forms.ISHPlugIn
            Dim definition = assembly.GetCustomAttribute(Of Forms.ISHPlugInDefinition)()
            Dim plugIn = DirectCast(Activator.CreateInstance(assembly.GetType(definition.ClassName, True)), Forms.ISHPlugIn)
            plugIn.Init(New PluginInitParams)
            For Each entry In plugIn.GetMenuEntry()
                If TypeOf entry Is SearchPlugin Then
                    Dim provider = DirectCast(entry, SearchPlugin).Provider
                    SearchProviders(provider.Name) = provider
                End If
            Next
            Return plugIn
        End Function

        Public Function QueryInformation(query As String, target As String, sender As String) As Object
            Calls.Add("QueryInformation:" & query)
            Return String.Empty
        End Function

        ''' <summary>Makes the opened plan the current document.</summary>
        Public Sub OpenDrawingWaitForNew(path As String)
            Calls.Add("OpenDrawingWaitForNew:" & path)
            XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc = New XMLStructure.XMLDocument.XMLDoc With {.XMLPath = path, .GraphDoc = New ISH2DEngine.ISHDocuments.ISHGDocument}
        End Sub

        Public Sub ZoomOnElement(layer As String, rkvId As String, name As String, type As String, border As Integer, selectElement As Boolean)
            Calls.Add("ZoomOnElement:" & rkvId)
        End Sub

        Public Sub PublishInformation(information As String, sender As String, data As Object, target As Object)
            Calls.Add("PublishInformation:" & information)
        End Sub
    End Class
End Namespace
