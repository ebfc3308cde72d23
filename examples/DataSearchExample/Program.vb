Imports System.IO
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports Secure.Interface

''' <summary>
''' The host's part, no more: sets up the stand-in host from SampleData.xml, loads the plug-in and
''' prints its providers. Given a provider's name and name=value parameters, it searches with
''' ProviderSearch.Search and prints the visible columns and the rows.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        Dim sample As New DataSet
        sample.ReadXml(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SampleData.xml"))

        ' The tables User and Rights set up the sign-in; every other table is held by the data source.
        Dim user = sample.Tables("User").Rows(0)
        Dim security As New SecurityProvider With {.GroupLevel = CInt(user("GroupLevel"))}
        security.CurrentUser.ID = CInt(user("ID"))
        security.CurrentUser.PNR = user("PNR").ToString
        For Each right As DataRow In sample.Tables("Rights").Rows
            security.ReadRights(right("Name").ToString) = CBool(right("AllowRead"))
        Next
        Dim ds As New ISHDataSource
        For Each t As DataTable In sample.Tables
            If t.TableName <> "User" AndAlso t.TableName <> "Rights" Then ds.Tables.Tables.Add(t.Copy)
        Next
        Dim project As New XMLProject With {.DefaultDataSource = ds}
        project.DataSources.Add(ds)
        XMLProject.ActiveProject = project
        PlugInManager.Instance = New PlugInManager With {.SecurityProvider = security}
        PlugInManager.Instance.LoadPlugIn(GetType(DataSearch.Core.ISHPlugIn.Plugin).Assembly)

        Console.WriteLine("Providers:")
        For Each provider In PlugInManager.Instance.SearchProviders.Values
            Console.WriteLine($"  {provider.Name} ({provider.DisplayName}): {String.Join(", ", provider.Parameters.Select(Function(p) p.Name))}")
        Next
        If args.Length = 0 Then Return 0

        Try
            Dim searched = PlugInManager.Instance.SearchProviders(args(0))
            For Each arg In args.Skip(1)
                Dim pair = arg.Split({"="c}, 2)
                searched.Parameters.First(Function(p) p.Name = pair(0)).Value = pair(1)
            Next
            Dim sentBefore = ds.Statements.Count
            Dim result = DataSearch.Core.ISHPlugIn.ProviderSearch.Search(searched)
            If result Is Nothing Then
                Console.WriteLine("No result.")
                Return 1
            End If
            Dim columns = result.Columns.Where(Function(c) c.IsVisible).ToList
            Console.WriteLine(String.Join(vbTab, columns.Select(Function(c) c.DisplayName)))
            For Each entry In result.Result
                Console.WriteLine(String.Join(vbTab, columns.Select(Function(c) entry.GetValue(c))))
            Next
            Console.WriteLine($"{result.Count} row(s)")
            ' The stand-in data source doesn't filter; these are the values the server would filter by.
            Dim sent = ds.Statements.Skip(sentBefore).SelectMany(Function(s) s.Item2).
                Where(Function(p) Convert.ToString(p.Value) <> "")
            Console.WriteLine("Sent to the data source: " & String.Join(" ", sent.Select(Function(p) $"{p.ParameterName}={p.Value}")))
            Return 0
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)(0))
            Return 1
        End Try
    End Function
End Module
