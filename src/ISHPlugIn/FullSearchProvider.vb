' Counts, table by table, how often a search text occurs in the database by calling a stored
' procedure, and returns those counts as a result list with the highest count first. The
' constructor declares two string parameters, the search text and a table-name pattern, and keeps
' the data source. Search reads those values from the caller's list and turns "*" into SQL "%". It
' then runs the procedure in count-only mode with a 1200 timeout and adds one result entry per
' returned table that has rows.
Imports ISH.Search
Imports System.Data.Common
Imports ISH.XMLStructure


Namespace ISHPlugIn
    Public Class FullSearchProvider
        Inherits SearchProviderBase
        Private m_ds As ISHDataSource
        Public Sub New(ds As ISHDataSource)
            ' Search matches these by lowercased name, so any other parameter the caller passes is
            ' ignored.
            m_Parameters = New List(Of ISearchParameter)()
            m_Parameters.Add(New SearchParameter("suchtext", "Suchtext", GetType(String)))
            m_Parameters.Add(New SearchParameter("tablename", "Tabellenname", GetType(String)))

            Me.m_Name = "FullSearchProvider"
            Me.m_DisplayName = "Datensuche"
            MyBase.m_Description = m_DisplayName
            Me.m_Id = Guid.NewGuid()
            Me.m_ds = ds
        End Sub

        Public Overrides Function Search(Parameter As List(Of ISearchParameter)) As ISearchResultList
            Dim res As New SearchResult()
            res.Columns.Add(New SearchResultColumn("Table", "Tabelle", GetType(String)))
            res.Columns.Add(New SearchResultColumn("Count", "Anzahl", GetType(Int32)))
            ' "%" stands for all tables when no table name is given.
            Dim tbname As Object = "%"
            Dim st As Object = ""
            Dim sql As String = "spSearchInTables"
            For Each p As ISearchParameter In Parameter
                Select Case p.Name.ToLower()
                    Case "suchtext"
                        st = IIf(p.Value = String.Empty, "", p.Value)
                    Case "tablename"
                        tbname = IIf(p.Value = String.Empty, "%", p.Value)
                End Select
            Next
            ' Stars in the table name are dropped rather than turned into "%", so "*Kunde*"
            ' becomes "Kunde".
            tbname = tbname.Replace("*", "")
            Dim paras As New List(Of DbParameter)
            paras.Add(m_ds.GetNewParameter("@Tablenames", tbname))
            paras.Add(m_ds.GetNewParameter("@SearchStr", st))
            paras.Add(m_ds.GetNewParameter("@GenerateSQLOnly", 0))
            paras.Add(m_ds.GetNewParameter("@AdditionalWhereClause", ""))
            paras.Add(m_ds.GetNewParameter("@SelectColumns", ""))
            paras.Add(m_ds.GetNewParameter("@CountOnly", 1))
            paras.Add(m_ds.GetNewParameter("@searchViews", 0))
            ' Stars left in non-empty string values become SQL wildcards, so the search text
            ' "Mei*er" is sent as "Mei%er".
            For Each p As DbParameter In paras
                If Not IsDBNull(p.Value) AndAlso Not p.Value.ToString() = String.Empty Then
                    p.Value = p.Value.ToString().Replace("*", "%")
                End If
            Next
            ' Each returned table holds a table name in its first column and a count in "RowCnt".
            ' Tables that come back without rows are skipped.
            Dim ds As DataSet = Me.m_ds.ExcecuteProcedureQuerySetTimeOut(sql, 1200, paras.ToArray)
            Dim dt As New DataTable()
            dt.Columns.Add("Table", GetType(String))
            dt.Columns.Add("Count", GetType(Int32))
            If ds IsNot Nothing Then
                Dim tn As String
                Dim cn As Integer
                For Each dtc As DataTable In ds.Tables
                    If dtc.Rows.Count > 0 Then
                        tn = CStr(dtc.Rows(0)(0))
                        cn = CInt(dtc.Rows(0)("RowCnt"))
                        Dim dr As DataRow = dt.NewRow()
                        ' Brackets are stripped for display, so "[dbo].[Kunde]" is shown as
                        ' "dbo.Kunde".
                        dr("Table") = tn.Replace("[", "").Replace("]", "")
                        dr("Count") = cn
                        dt.Rows.Add(dr)
                    End If
                Next
            End If
            Dim v As DataView = dt.DefaultView
            v.Sort = "Count DESC"
            For Each dr As DataRow In v.ToTable().Rows
                Dim er As New SearchResultEntryForDataRow(dr)
                res.AddResultEntry(er)
            Next
            Return res
        End Function
    End Class
End Namespace
