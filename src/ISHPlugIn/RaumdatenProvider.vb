' Searches rooms in a facility database by text fields and, when plan highlighting is on, marks
' the matching rooms' drawing elements in the plan that is currently open. The constructor builds
' a search-field table, and both the public search parameters and the result columns come from it.
' Search turns each parameter into SQL LIKE parameters through SplitParameter and
' CombineParameters, runs the query, drops rows the security provider denies, and collects
' elements from CreateGraphObjectsDic for DrawObjects to place. The highlighting setters redraw
' the elements kept from the last Search. SearchStringMatchesSearchPattern picks a field for a
' free search string from its shape and from the row counts that GetValueCount returns.
Imports System.Data.Common
Imports ISH
Imports ISH.ISH2DEngine.ISHDocuments
Imports ISH.ISH2DEngine.ISHGraphObjects
Imports ISH.PlugInLib
Imports ISH.Search
Imports ISH.XMLStructure

Namespace ISHPlugIn
	Public Class RaumdatenProvider
		Inherits SearchProviderBase

		''' <summary>
		''' Data source that runs every query and creates every DbParameter. It is set once in the
		''' constructor.
		''' </summary>
		Private m_ds As ISHDataSource

		Public Sub New(ByVal ds As ISHDataSource)
			m_Parameters = New List(Of ISearchParameter)
			' The field initializers for m_SearchFields and m_DrawableObjects run before this
			' body, so the list already exists here. Each tuple holds a key, which is also the SQL
			' alias and the parameter name, then a display label, a SQL column expression and a
			' type.
			m_SearchFields.Add(New ValueTuple(Of String, String, String, Type)("tuersnr", "Türschildnummer", "raum.tuersnr", GetType(String)))
			m_SearchFields.Add(New ValueTuple(Of String, String, String, Type)("raumbuchnummer", "Raumbuchnummer", "raum.raumbuchnummer", GetType(String)))
			m_SearchFields.Add(New ValueTuple(Of String, String, String, Type)("rkv_id", "Rkv-Id", "raum.RKV_ID", GetType(String)))
			m_SearchFields.Add(New ValueTuple(Of String, String, String, Type)("NUTZUNG", "Raumnutzung", "raum.nutzung", GetType(String)))
			m_SearchFields.Add(New ValueTuple(Of String, String, String, Type)("LIEGBEZ", "Liegenschaftsbezeichnung", "lieg.wirtschaftskoerper", GetType(String)))
			m_SearchFields.Add(New ValueTuple(Of String, String, String, Type)("KSTID", "Kostenstelle", "kst.KOSTEN_ID", GetType(String)))
			m_SearchFields.Add(New ValueTuple(Of String, String, String, Type)("KSTNAME", "Kostenstellenname", "kst.name", GetType(String)))
			m_SearchFields.Add(New ValueTuple(Of String, String, String, Type)("KSTOGROUP", "Kostenstellengruppe", "kst.ogroup", GetType(String)))
			m_SearchFields.Add(New ValueTuple(Of String, String, String, Type)("REINGR", "Reinigungskategorie", "rein.REINKAT_BEZ", GetType(String)))

			' Four extra fields from t_raum_zusatz are added only when the customer property has
			' this exact value. The query always joins that table, so the zus.* columns resolve
			' either way.
			If PropertyService.Get("RKVView.Costumer", "") = "JalriNix" Then
				m_SearchFields.Add(New ValueTuple(Of String, String, String, Type)("PE_1", "PE_1", "zus.PE1", GetType(String)))
				m_SearchFields.Add(New ValueTuple(Of String, String, String, Type)("PE_2", "PE_2", "zus.PE2", GetType(String)))
				m_SearchFields.Add(New ValueTuple(Of String, String, String, Type)("PE_3", "PE_3", "zus.PE3", GetType(String)))
				m_SearchFields.Add(New ValueTuple(Of String, String, String, Type)("PE_4", "PE_4", "zus.PE4", GetType(String)))
			End If

			' Every search field becomes a search parameter with the same name and type. The SQL
			' expression in Item3 stays internal to this class.
			m_Parameters.AddRange(m_SearchFields.Select(Function(ByVal field) New SearchParameter(field.Item1, field.Item2, field.Item4)))

			m_Name = "RaumdatenProvider"
			m_DisplayName = "Raumsuche"
			m_Description = m_DisplayName
			' A new Guid is drawn for each instance, so two providers built the same way still
			' have different ids.
			m_Id = Guid.NewGuid
			m_ds = ds
		End Sub

		''' <summary>
		''' Elements gathered by the last Search for highlighting. The highlighting setters draw
		''' them again without running a new query.
		''' </summary>
		Private m_DrawableObjects As New List(Of ISHGBase)

		Private m_SearchFields As New List(Of ValueTuple(Of String, String, String, Type))

		Public Overrides ReadOnly Property IsPlanHighlightEnabled As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides Property EnablePlanHighlighting As Boolean
			Get
				Return MyBase.EnablePlanHighlighting
			End Get
			Set
				MyBase.EnablePlanHighlighting = Value

				If Not Value Then
					' Clear empties the document's whole drawable collection, not only the entries
					' this provider added.
					XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc?.DrawableObjects.Clear()
				Else
					' Draws the elements kept from the last Search. If that search ran while both
					' highlighting flags were off, the list is empty and nothing appears.
					DrawObjects(XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc)
				End If
			End Set
		End Property

		Public Overrides ReadOnly Property IsPlanHighlightingIncludeDependentElementsEnabled As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides Property PlanHighlightingIncludeDependentElements As Boolean
			Get
				Return MyBase.PlanHighlightingIncludeDependentElements
			End Get
			Set
				MyBase.PlanHighlightingIncludeDependentElements = Value

				If Not Value Then
					XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc?.DrawableObjects.Clear()
				Else
					DrawObjects(XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc)
				End If
			End Set
		End Property

		Public Overrides Function Search(ByVal Parameter As List(Of ISearchParameter)) As ISearchResultList
			If Parameter Is Nothing Then
				Parameter = New List(Of ISearchParameter)
			End If

			Dim searchResult As New SearchResult
			' Result columns follow the search fields in the same order. The query aliases each
			' expression with its key, so the DataTable columns line up by name.
			searchResult.Columns.AddRange(m_SearchFields.Select(Function(ByVal field) New SearchResultColumn(field.Item1, field.Item2, field.Item4)))

			searchResult.Columns.Add(New SearchResultColumn("ObjBez", "Objektbezeichnung", GetType(String)))
			searchResult.Columns.Add(New SearchResultColumn("flaeche", "Fläche", GetType(String)))
			searchResult.Columns.Add(New SearchResultColumn("bodenbelag", "Bodenbelag", GetType(String)))

			' Split Parameters by ';'
			Dim paramDict As Dictionary(Of String, IEnumerable(Of DbParameter)) = Parameter.ToDictionary(Function(param) param.Name, AddressOf SplitParameter)

			' Make where clause out of params
			Dim whereclause As String = String.Join($") {vbNewLine} AND (", From paramPair In paramDict Join field In m_SearchFields On paramPair.Key Equals field.Item1 Select CombineParameters(field.Item3, paramPair))
			' Without a parameter named like a search field there is no condition, and every row is read.
			If whereclause = String.Empty Then whereclause = "1 = 1"

			' Both CTEs keep only rows whose version has Bestand <> 0. The property and object
			' joins read the first 6 characters of rkv_id, and characters 8–10 for the object, so
			' "123456-789-…" joins liegid "123456" and objid "789". A room with several cost or
			' cleaning rows yields several result rows.
			Dim query As String =
			$"WITH kosten
									AS (
										SELECT belkst.RKV_ID
											,belkst.KOSTEN_ID
											,kst.BEREICH
											,kst.OGROUP
											,kst.BESCHREIBUNG
											,kst.NAME
										FROM T_FM_BELEGKOSTEN belkst
										INNER JOIN T_FM_VERSION vers ON vers.ID = belkst.VERS_ID
											AND vers.Bestand <> 0
										LEFT JOIN T_KOSTEN kst ON kst.id = belkst.KOSTEN_ID
										)
										,reinigung
									AS (
										SELECT r.RKV_ID
											,rk.REINKAT_BEZ
											,r.RAUM_REIN_INT_EINHEIT
											,RAUM_REIN_INT
										FROM T_FM_REINIGUNG r
										INNER JOIN T_FM_VERSION vers ON vers.ID = r.VERS_ID
											AND vers.Bestand <> 0
										LEFT JOIN T_REINKAT rk ON r.REINKAT_ID = rk.REINKAT_ID
										)
									SELECT {String.Join(",", m_SearchFields.Select(Function(ByVal field) $"{field.Item3} as {field.Item1}"))}, obj.bez AS ObjBez, raum.flaeche, raum.bodenbelag
									FROM QRR_RAUM raum
									LEFT JOIN t_liegenschaft AS lieg ON left(rkv_id, 6) = lieg.liegid
									LEFT JOIN t_objekt AS obj ON left(rkv_id, 6) = obj.liegid
										AND substring(rkv_id, 8, 3) = obj.[objid]
									LEFT JOIN kosten kst ON kst.RKV_ID = raum.RKV_ID
									LEFT JOIN reinigung rein ON rein.RKV_ID = raum.RKV_ID
									LEFT JOIN t_raum_zusatz zus on zus.rkv_id = raum.rkv_id
									WHERE (
											{whereclause}
											)"

			' Every split parameter is passed, including those of parameters that match no field.
			' SplitParameter's lazy Select creates fresh DbParameters here with the same names the
			' WHERE text uses.
			Dim dt = m_ds.RunQuery(query, paramDict.SelectMany(Function(pair) pair.Value).ToArray)

			Dim doc As ISHGDocument = Nothing
			Dim graphObjects As Dictionary(Of String, List(Of ISHGBase)) = Nothing

			' Elements are only collected when a plan document is open and at least one
			' highlighting flag is set. Otherwise graphObjects stays Nothing and the cleared list
			' stays empty.
			If EnablePlanHighlighting OrElse PlanHighlightingIncludeDependentElements Then
				If XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc IsNot Nothing Then
					doc = XMLDocument.XMLDoc.CurrentXMLDoc?.GraphDoc
					doc.DrawableObjects.Clear()
					graphObjects = CreateGraphObjectsDic(doc, PlanHighlightingIncludeDependentElements)
				End If
			End If

			m_DrawableObjects.Clear()

			For Each row As DataRow In dt.Rows
				' Reads the "rkv_id" alias produced by the SELECT list. It is also the key for the
				' graph-element lookup.
				Dim raumId As String = row("rkv_id")
				Dim liegID As String = raumId

				' The first 14 characters serve as the key for the security policy. Shorter IDs
				' are used whole.
				If raumId.Length >= 14 Then
					liegID = raumId.Substring(0, 14)
				End If

				' Rows without read permission are left out of both the results and the
				' highlighting.
				If Not PlugInManager.Instance.SecurityProvider.GetInheritedSecPolicyProjectDependend("DataSearch", liegID).AllowRead Then
					Continue For
				End If

				' Attaches a navigation element that jumps to this room as a T_Raum object.
				Dim res = New SearchResultEntryForDataRow(row, New IAttachedBase() {New RKVElement("Gehe zu Raum", row("rkv_id"), Global.ISH.MasterData.XMLType.T_Raum)})
				searchResult.AddResultEntry(res)

				If graphObjects IsNot Nothing AndAlso graphObjects.ContainsKey(raumId) Then
					m_DrawableObjects.AddRange(graphObjects(raumId))
				End If
			Next

			' Runs after the loop so the whole set is drawn at once. It does nothing when doc is
			' Nothing because highlighting is off or no plan is open.
			DrawObjects(doc)

			Return searchResult
		End Function

		''' <summary>
		''' Maps a room ID to the graph elements that belong to it. An element with an empty RKVId
		''' is skipped entirely, even if it has attached references.
		''' </summary>
		Private Function CreateGraphObjectsDic(ByVal doc As ISHGDocument, ByVal includeDependend As Boolean) As Dictionary(Of String, List(Of ISHGBase))
			Dim res As New Dictionary(Of String, List(Of ISHGBase))

			For Each obj As ISHGBase In doc.GraphObjects
				If obj.RKVId = String.Empty Then
					Continue For
				End If

				If Not res.ContainsKey(obj.RKVId) Then
					res.Add(obj.RKVId, New List(Of ISHGBase))
				End If

				res(obj.RKVId).Add(obj)

				' With dependent elements on, the same element is also filed under each room ID
				' found in these theme fields of its attached node. Searching a room then
				' highlights elements that only refer to it. An element can therefore sit under
				' several keys, or twice under one key if two fields hold the same ID.
				If includeDependend AndAlso obj.AttachedObjects IsNot Nothing Then
					Dim node As ISHGraphNode = obj.AttachedObjects
					Dim values As String() = New String() {"ZU_RAUM_ID", "ZU_RAUM_INNEN", "ZU_RAUM_AUSSEN", "ZU_RAUM_ID_INNEN", "ZU_RAUM_ID_AUSSEN"}

					For Each field As String In values
						If node.ThemeFieldValColl.ContainsKey(field) AndAlso node.ThemeFieldValColl(field) <> String.Empty Then
							Dim id = node.ThemeFieldValColl(field)

							If Not res.ContainsKey(id) Then
								res.Add(id, New List(Of ISHGBase))
							End If

							res(id).Add(obj)
						End If
					Next
				End If
			Next

			Return res
		End Function

		Private Sub DrawObjects(ByVal tDoc As ISHGDocument)
			' When the last search collected no elements or no plan is open, nothing is added and no
			' notification is published.
			If m_DrawableObjects.Count > 0 AndAlso tDoc IsNot Nothing Then
				For Each graphObject As ISHGBase In m_DrawableObjects
					' Each element is added under its Name as the key.
					tDoc.DrawableObjects.Add(graphObject, graphObject.Name)
				Next
				' Both notifications carry this provider's Name and are sent once per draw, not
				' once per element.
				PlugInManager.Instance.PublishInformation("Eigenschaftenfärbung", Name, Nothing, Nothing)
				PlugInManager.Instance.PublishInformation("Beschriften", Name, Nothing, Nothing)
			End If
		End Sub

		Private Shared Function CombineParameters(ByVal column As String, ByVal tParam As KeyValuePair(Of String, IEnumerable(Of DbParameter))) As String
			Dim paramdefs = From paramval In tParam.Value Select $" {column} Like @{paramval.ParameterName} OR @{paramval.ParameterName} = '' "
			Return String.Join(" OR ", paramdefs)
		End Function

		''' <summary>
		''' Splits the parameter value at ';' and converts '*' to the SQL wildcard '%'. Parameters
		''' are numbered by position, so "A*;B" for tuersnr yields tuersnr0 = "A%" and tuersnr1 =
		''' "B". "A;;B" yields three values, the middle one empty.
		''' </summary>
		Public Function SplitParameter(ByVal param As ISearchParameter) As IEnumerable(Of DbParameter)
			If param IsNot Nothing Then
				If param.Value Is Nothing Then
					' A parameter without a value becomes a single empty parameter named name0,
					' and that field then matches all rows.
					Return New DbParameter() {m_ds.GetNewParameter($"{param.Name}0", "")}
				Else
					Return param.Value.ToString.Split(";").Select(Function(paramval, i) m_ds.GetNewParameter($"{param.Name}{i}", paramval.Replace("*", "%")))
				End If
			Else
				Return New List(Of DbParameter)
			End If

		End Function

		''' <summary>
		''' These are VB Like patterns, where '?' is one character and '*' is any run. A full
		''' 22-character ID matches all five rkv_id patterns, so a count query runs once per matching
		''' pattern. The key with the highest count wins; on equal positive counts the earlier one
		''' is kept. An empty pair means no pattern yielded rows.
		''' </summary>
		Public Overrides Function SearchStringMatchesSearchPattern(ByVal searchString As String) As KeyValuePair(Of String, String())
			Dim tableDict As New Dictionary(Of String, String())

			' The rkv_id patterns run from a full ID down to a bare six-character prefix with a
			' dash. The tuersnr pattern "*" matches any string, so tuersnr is always counted.
			tableDict.Add("rkv_id", {"??????-???-???-???-???", "??????-???-???-???-*", "??????-???-???-*", "??????-???-*", "??????-*"})
			tableDict.Add("tuersnr", {"*"})

			Dim res As KeyValuePair(Of String, String())
			Dim maxCount As Integer = 0
			Dim bestMatch As KeyValuePair(Of String, String())

			For Each kvp In tableDict
				For Each searchPattern In kvp.Value
					If searchString Like searchPattern Then
						' The Parameters list is only scanned for a name equal to this key, which
						' decides the column GetValueCount counts on.
						Dim count As Integer = GetValueCount(kvp.Key, searchString, Parameters)

						' While maxCount is 0, any matching pattern replaces bestMatch, even with
						' a count of 0. After that, only a strictly higher count wins.
						If count > maxCount Or maxCount = 0 Then
							bestMatch = kvp
							maxCount = count
						End If
					End If
				Next
			Next

			If maxCount > 0 Then
				res = bestMatch
			Else
				res = New KeyValuePair(Of String, String())
			End If

			Return res
		End Function

		''' <summary>
		''' Counts rooms whose searchCol value starts with value, using the same CTEs and joins as
		''' Search. The result is 0 when no table or no row comes back.
		''' </summary>
		Public Overrides Function GetValueCount(ByVal paramName As String, ByVal value As String, ByVal Parameter As List(Of ISearchParameter)) As Integer
			Dim res As Integer = 0

			' None of these filter values changes in this method, so each is DBNull. Every "Or @x
			' Is NULL" branch is then true, and only the final Like on searchCol filters the rows.
			Dim tsnr As Object = DBNull.Value
			Dim rbnr As Object = DBNull.Value
			Dim rkvid As Object = DBNull.Value
			Dim nutzung As Object = DBNull.Value
			Dim liegbez As Object = DBNull.Value
			' Stays RKV_ID unless the list holds a parameter named paramName. The LIEGBEZ case and
			' unknown names also keep this default.
			Dim searchCol As String = "RKV_ID"

			Dim kstid As Object = DBNull.Value
			Dim kstname As Object = DBNull.Value
			Dim kstgroup As Object = DBNull.Value
			Dim reingr As Object = DBNull.Value

			For Each param As ISearchParameter In Parameter
				If param.Name = paramName Then
					Select Case param.Name
						Case "tuersnr"
							searchCol = "TUERSNR"
						Case "raumbuchnummer"
							searchCol = "RAUMBUCHNUMMER"
						Case "rkv_id"
							searchCol = "RKV_ID"
						Case "NUTZUNG"
							searchCol = "NUTZUNG"
						Case "KSTID"
							searchCol = "KSTID"
						Case "REINGR"
							searchCol = "REINGR"
						Case "KSTNAME"
							searchCol = "KSTNAME"
						Case "KSTOGROUP"
							searchCol = "KSTOGROUP"
						Case "LIEGBEZ"
						Case Else
					End Select
				End If
			Next

			Dim query As String = $"With kosten
									AS (
										Select belkst.RKV_ID
											,belkst.KOSTEN_ID
											,kst.BEREICH
											,kst.OGROUP
											,kst.BESCHREIBUNG
											,kst.NAME
										From T_FM_BELEGKOSTEN belkst
										INNER Join T_FM_VERSION vers ON vers.ID = belkst.VERS_ID
											And vers.Bestand <> 0
										Left Join T_KOSTEN kst ON kst.id = belkst.KOSTEN_ID
										)
										,reinigung
									AS (
										Select r.RKV_ID
											,rk.REINKAT_BEZ
											,r.RAUM_REIN_INT_EINHEIT
											,RAUM_REIN_INT
										From T_FM_REINIGUNG r
										INNER Join T_FM_VERSION vers ON vers.ID = r.VERS_ID
											And vers.Bestand <> 0
										Left Join T_REINKAT rk ON r.REINKAT_ID = rk.REINKAT_ID
										)
									Select Count(*) As Anzahl FROM(Select raum.tuersnr
										,raum.raumbuchnummer
										,raum.rkv_id
										,raum.nutzung
										,raum.flaeche
										,raum.bodenbelag
										,lieg.wirtschaftskoerper AS LiegBez
										,obj.bez AS ObjBez
										,kst.KOSTEN_ID as kstid
										,kst.NAME as kstname
										,rein.REINKAT_BEZ as reingr
									From QRR_RAUM raum
									Left Join t_liegenschaft As lieg On left(rkv_id, 6) = lieg.liegid
									Left Join t_objekt As obj On left(rkv_id, 6) = obj.liegid
										And substring(rkv_id, 8, 3) = obj.[objid]
									Left Join kosten kst ON kst.RKV_ID = raum.RKV_ID
									Left Join reinigung rein ON rein.RKV_ID = raum.RKV_ID
									WHERE(
											(
												TUERSNR Like @tsnr
												Or @tsnr Is NULL
												)
											And (
												RAUMBUCHNUMMER Like @rbnr
												Or @rbnr Is NULL
												)
											And (
												raum.RKV_ID Like @rkvid
												Or @rkvid Is NULL
												)
											And (
												NUTZUNG Like @nutzung
												Or @nutzung Is NULL
												)
											And (
												lieg.wirtschaftskoerper Like @liegbez
												Or @liegbez Is NULL
												)
											And (
												rein.REINKAT_BEZ Like @reingr
												Or @reingr Is NULL
												)
											And (
												kst.KOSTEN_ID Like @kstid
												Or @kstid Is NULL
												)
											And (
												kst.name Like @kstname
												Or @kstname Is NULL
												)
											)) as Search
"
			' Wildcard: the value is a prefix, so a partial room ID counts the rooms it begins.
			query &= "where " & searchCol & " Like @searchvalue" & vbNewLine

			Dim params = New List(Of DbParameter)
			Params.Add(m_ds.GetNewParameter("@tsnr", tsnr))
			Params.Add(m_ds.GetNewParameter("@rbnr", rbnr))
			Params.Add(m_ds.GetNewParameter("@rkvid", rkvid))
			Params.Add(m_ds.GetNewParameter("@nutzung", nutzung))
			Params.Add(m_ds.GetNewParameter("@liegbez", liegbez))
			Params.Add(m_ds.GetNewParameter("@kstname", kstname))
			Params.Add(m_ds.GetNewParameter("@kstgroup", kstname))
			Params.Add(m_ds.GetNewParameter("@kstid", kstid))
			Params.Add(m_ds.GetNewParameter("@reingr", reingr))

			' Converts '*' to '%' in any filter value that is set. DBNull values are left as they
			' are.
			For Each newParam In Params
				If Not IsDBNull(newParam.Value) AndAlso newParam.Value <> String.Empty Then
					newParam.Value = newParam.Value.ToString.Replace("*", "%")
				End If
			Next

			' Added after the wildcard loop, so a '*' typed into value is not converted here.
			Params.Add(m_ds.GetNewParameter("@searchvalue", value & "%"))

			Dim dt As DataTable = m_ds.RunQuery(query, Params.ToArray)

			If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
				' The single cell of the Count(*) row holds the count.
				res = CInt(dt.Rows.Item(0)(0))
			End If

			Return res
		End Function

	End Class
End Namespace
