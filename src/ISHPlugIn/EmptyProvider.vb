' Offers a named search choice that finds nothing, because Search returns Nothing for any
' parameters.
Namespace ISHPlugIn
    Public Class EmptyProvider
        Inherits ISH.Search.SearchProviderBase

        Public Sub New()
            m_Name = "EmptyProvider"
            m_DisplayName = "(keine Suche gewählt)"
            m_Description = m_DisplayName
        End Sub

        Public Overrides Function Search(Parameter As System.Collections.Generic.List(Of ISH.Search.ISearchParameter)) As ISH.Search.ISearchResultList
            Return Nothing
        End Function
    End Class
End Namespace
