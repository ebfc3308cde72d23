' Stand-in for the host's SQL Server data access (ISH.XMLStructure): it runs no SQL. It holds a
' DataSet of tables that the example or a test fills, hands back a copy of the held table that a
' statement names (the longest held name that occurs in the statement; an empty table when none),
' and keeps every statement with its parameters. Also the host's project and document objects.
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace ISH.XMLStructure

    Public Class ISHDataSource
        Public ReadOnly Property Tables As New DataSet
        Public ReadOnly Property Statements As New List(Of Tuple(Of String, DbParameter()))
        Public Property TimeOut As Integer = 30

        Public Function GetNewParameter(name As String, value As Object) As DbParameter
            Return New SqlParameter(name, value)
        End Function

        Public Function RunQuery(sql As String, ParamArray params As DbParameter()) As DataTable
            Statements.Add(Tuple.Create(sql, params))
            Dim held = (From t As DataTable In Tables.Tables
                        Where sql.IndexOf(t.TableName, StringComparison.OrdinalIgnoreCase) >= 0
                        Order By t.TableName.Length Descending).FirstOrDefault
            Return If(held Is Nothing, New DataTable, held.Copy)
        End Function

        ''' <summary>
        ''' Answers spSearchInTables from the held tables: one result set (name, RowCnt) per table
        ''' whose name is like @Tablenames, counting its rows with a value like @SearchStr.
        ''' </summary>
        Public Function ExcecuteProcedureQuerySetTimeOut(procedure As String, timeOut As Integer, ParamArray params As DbParameter()) As DataSet
            Statements.Add(Tuple.Create(procedure, params))
            Dim result As New DataSet
            If procedure <> "spSearchInTables" Then Return result
            Dim arg = Function(n As String) SqlToLike(params.First(Function(p) p.ParameterName = n).Value.ToString)
            Dim tableNames = arg("@Tablenames")
            Dim searchStr = arg("@SearchStr")
            For Each t As DataTable In Tables.Tables
                If Not t.TableName.ToLower Like tableNames Then Continue For
                Dim hits = t.Rows.Cast(Of DataRow).Count(Function(r) r.ItemArray.Any(Function(v) v.ToString.ToLower Like searchStr))
                Dim rs = result.Tables.Add()
                rs.Columns.Add("TableName", GetType(String))
                rs.Columns.Add("RowCnt", GetType(Integer))
                rs.Rows.Add("[" & t.TableName & "]", hits)
            Next
            Return result
        End Function

        Private Shared Function SqlToLike(pattern As String) As String
            Return pattern.ToLower.Replace("[", "[[]").Replace("*", "[*]").Replace("?", "[?]").Replace("%", "*").Replace("_", "?")
        End Function
    End Class

    Public Class XMLProject
        Public Shared Property ActiveProject As XMLProject
        Public Property DefaultDataSource As ISHDataSource
        Public ReadOnly Property DataSources As New List(Of ISHDataSource)
    End Class
End Namespace

Namespace ISH.XMLStructure.XMLDocument
    Public Class XMLDoc
        Public Shared Property CurrentXMLDoc As XMLDoc
        Public Property XMLPath As String = String.Empty
        Public Property GraphDoc As ISH2DEngine.ISHDocuments.ISHGDocument
    End Class
End Namespace

' Stand-in for the host's CAD engine: plain objects.
Namespace ISH.ISH2DEngine.ISHGraphObjects
    Public Class ISHGraphNode
        Public ReadOnly Property ThemeFieldValColl As New Dictionary(Of String, String)
    End Class

    Public Class ISHGBase
        Public Property Name As String = String.Empty
        Public Property RKVId As String = String.Empty
        Public Property AttachedObjects As ISHGraphNode
        Public Sub SelectMe(addToSelection As Boolean)
        End Sub
    End Class
End Namespace

Namespace ISH.ISH2DEngine.ISHDocuments
    Public Class ISHGDocument
        Public ReadOnly Property GraphObjects As New List(Of ISHGraphObjects.ISHGBase)
        Public ReadOnly Property DrawableObjects As New DrawableObjectList
    End Class

    ''' <summary>Takes the same element more than once.</summary>
    Public Class DrawableObjectList
        Inherits List(Of ISHGraphObjects.ISHGBase)
        Public Overloads Sub Add(element As ISHGraphObjects.ISHGBase, name As String)
            Add(element)
        End Sub
    End Class
End Namespace
