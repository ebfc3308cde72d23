Imports ISH.PlugInLib
Imports ISH.Search
Imports ISH.XMLStructure
Imports Secure.Interface

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Sets up the stand-in host as the host would and loads the plug-in into it.</summary>
Public Module Host
    ''' <summary>
    ''' Each call builds a new data source and active project, and a security provider with user 7,
    ''' PNR "P7" and read rights on three modules. It then replaces PlugInManager.Instance and loads
    ''' the plug-in into it. Earlier state is dropped, but PropertyService values and application
    ''' spaces are left as they are.
    ''' </summary>
    Public Function Start(Optional groupLevel As Integer = 1000) As PlugInManager
        Dim ds As New ISHDataSource
        Dim project As New XMLProject With {.DefaultDataSource = ds}
        project.DataSources.Add(ds)
        XMLProject.ActiveProject = project
        Dim security As New SecurityProvider With {.GroupLevel = groupLevel}
        ' The placeholder tests expect these: $UID$ becomes 7 and $PNR$ becomes P7.
        security.CurrentUser.ID = 7
        security.CurrentUser.PNR = "P7"
        For Each moduleName In {"DataSearch", "StartSeite", "Dokumentenmanagement"}
            security.ReadRights(moduleName) = True
        Next
        ' The instance is set before loading, so the plug-in finds this security provider.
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
            ' The cast lets tests edit ReadRights and CurrentUser directly; it throws if another
            ' provider type was installed.
            Return DirectCast(PlugInManager.Instance.SecurityProvider, SecurityProvider)
        End Get
    End Property

    Public Function Provider(name As String) As ISearchProvider
        Return PlugInManager.Instance.SearchProviders(name)
    End Function

    Public Function Param(searchProvider As ISearchProvider, name As String) As ISearchParameter
        ' First throws InvalidOperationException when no parameter has this name.
        Return searchProvider.Parameters.First(Function(p) p.Name = name)
    End Function

    ''' <summary>The values bound in the last statement, by parameter name.</summary>
    Public Function Bound() As Dictionary(Of String, Object)
        ' Last throws if no statement was recorded, and ToDictionary throws if a parameter name
        ' appears twice.
        Return Data.Statements.Last.Item2.ToDictionary(Function(p) p.ParameterName, Function(p) p.Value)
    End Function

    ''' <summary>The last statement with its white space folded.</summary>
    Public Function LastSql() As String
        ' Folding runs of white space into one space lets assertions match SQL regardless of its
        ' layout.
        Return Text.RegularExpressions.Regex.Replace(Data.Statements.Last.Item1, "\s+", " ")
    End Function

    ''' <summary>Holds a table in the data source with the given columns (all text) and rows.</summary>
    Public Function Hold(name As String, columns As String(), ParamArray rows As Object()()) As DataTable
        ' A DataTableCollection refuses a second table with the same name, so a test must call
        ' Start before holding a table again.
        Dim t = Data.Tables.Tables.Add(name)
        For Each c In columns
            t.Columns.Add(c)
        Next
        For Each r In rows
            ' Rows.Add stores Nothing entries as DBNull, as in the first two document rows.
            t.Rows.Add(r)
        Next
        Return t
    End Function
End Module
