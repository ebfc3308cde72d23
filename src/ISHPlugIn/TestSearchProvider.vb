' Provides a search over room data with two parameters: a text pattern for the room usage and a
' floor covering chosen from lookup values. Search loads the whole room table, applies both
' filters in memory with VB Like patterns, and returns one entry per matching row.
Imports ISH
Imports ISH.Search
Imports ISH.XMLStructure
Namespace ISHPlugIn

	Public Class TestSearchProvider
		Inherits SearchProviderBase
		Private m_ds As ISHDataSource

		Public Sub New(ByVal ds As ISHDataSource)
			MyBase.New()
			' Order matters: index 1 below refers to RBodBelag because it is added second.
			m_Parameters = New List(Of ISearchParameter)

			m_Parameters.Add(New SearchParameter("RBez", "Raumbezeichnung", GetType(String), True))
			m_Parameters.Add(New SearchParameter("RBodBelag", "Bodenbelag", GetType(String), SearchTypeEnum.Selection))
			m_Parameters(1).LookupValues.Add(New KeyValuePair(Of Object, Object)("PVC", "PVC Boden"))
			m_Parameters(1).LookupValues.Add(New KeyValuePair(Of Object, Object)("FLIESEN", "Fliesen Boden"))

			MyBase.m_Name = "TestSearchProvider"
			MyBase.m_DisplayName = "Testsuchprovider für Raumdaten"
			MyBase.m_Description = MyBase.m_DisplayName
			' A new Guid per instance, so two instances never share an Id.
			MyBase.m_Id = Guid.NewGuid

			m_ds = ds
		End Sub

		''' <summary>
		''' A given RBez parameter whose value is Nothing turns the pattern into "", which matches
		''' only empty usage values; without that parameter "*" lets every row pass. Wildcard
		''' characters typed by the user act as Like wildcards.
		''' </summary>
		Public Overrides Function Search(ByVal Parameter As System.Collections.Generic.List(Of ISH.Search.ISearchParameter)) As ISH.Search.ISearchResultList
			Dim sqlStr As String = "SELECT * FROM QRR_RAUM"

			Dim caseSensitive As Boolean = False
			Dim rbfilter As String = "*"
			' The floor covering chosen in "RBodBelag" narrows "bodenbelag"; none chosen lets every row pass.
			Dim bbfilter As String = "*"
			For Each para As ISearchParameter In Parameter
				If para.Name = "RBez" Then
					rbfilter = para.Value & ""
					caseSensitive = para.CaseSensitive
				End If
				If para.Name = "RBodBelag" AndAlso para.Value & "" <> "" Then bbfilter = para.Value & ""
			Next

			Dim res As New SearchResult()
			res.Columns.Add(New SearchResultColumn("Rkv_Id", "RkvId", GetType(String)))
			res.Columns.Add(New SearchResultColumn("nutzung", "Raumnutzung", GetType(String)))
			Dim dt As DataTable = m_ds.RunQuery(sqlStr)
			For Each dr As DataRow In dt.Rows
				Dim v As String = dr("nutzung").ToString
				' Lowercasing both sides makes Like ignore case, e.g. pattern "Lager*" and value
				' "LAGER 2" become "lager*" and "lager 2", which match.
				If Not caseSensitive Then v = v.ToLower

				' The pattern is tested against the "nutzung" column, the floor covering against
				' "bodenbelag" without regard to case, and the whole table is filtered in memory.
				If v Like If(caseSensitive, rbfilter, rbfilter.ToLower) AndAlso dr("bodenbelag").ToString.ToLower Like bbfilter.ToLower Then
					' Each hit wraps the DataRow together with an RKVElement built from the row's
					' rkv_id.
					Dim entry = New SearchResultEntryForDataRow(dr, New RKVElement("Raum", dr("rkv_id"), ISHObjectLibrary.ISHObjectType._Raumdaten))
					res.AddResultEntry(entry)
				End If
			Next
			Return res
		End Function

	End Class


End Namespace
