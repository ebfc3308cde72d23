Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports Secure.Interface

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Sets up the stand-in host as the host would and loads the plug-in into it.</summary>
Public Module Host
    Public Function Start(Optional groupLevel As Integer = 1000) As PlugInManager
        Dim ds As New ISHDataSource
        Dim project As New XMLProject With {.DefaultDataSource = ds}
        project.DataSources.Add(ds)
        XMLProject.ActiveProject = project
        Dim security As New SecurityProvider With {.GroupLevel = groupLevel}
        security.CurrentUser.ID = 7
        security.CurrentUser.PNR = "P7"
        For Each moduleName In {"DataSearch", "StartSeite", "Dokumentenmanagement"}
            security.ReadRights(moduleName) = True
        Next
        PlugInManager.Instance = New PlugInManager With {.SecurityProvider = security}
        PlugInManager.Instance.LoadPlugIn(GetType(DataSearch.Core.ISHPlugIn.Plugin).Assembly)
        Return PlugInManager.Instance
    End Function

    Public ReadOnly Property Data As ISHDataSource
        Get
            Return XMLProject.ActiveProject.DefaultDataSource
        End Get
    End Property

    Public ReadOnly Property Security As SecurityProvider
        Get
            Return DirectCast(PlugInManager.Instance.SecurityProvider, SecurityProvider)
        End Get
    End Property

    ''' <summary>Holds a table in the data source with the given columns (all text) and rows.</summary>
    Public Function Hold(name As String, columns As String(), ParamArray rows As Object()()) As DataTable
        Dim t = Data.Tables.Tables.Add(name)
        For Each c In columns
            t.Columns.Add(c)
        Next
        For Each r In rows
            t.Rows.Add(r)
        Next
        Return t
    End Function
End Module
