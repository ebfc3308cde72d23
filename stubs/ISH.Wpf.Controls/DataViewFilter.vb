' Stand-in for the host maker's control library (ISH.Wpf.Controls): DataViewFilter applies a filter
' text to a DataView. Plain; Resources/refresh.png is a blank placeholder.
Imports System.Windows
Imports System.Windows.Controls

Namespace ISH.Wpf.Controls
    Public Class DataViewFilter
        Inherits Control

        Public Shared ReadOnly ViewProperty As DependencyProperty = DependencyProperty.Register("View", GetType(DataView), GetType(DataViewFilter), New PropertyMetadata(AddressOf Apply))
        Public Shared ReadOnly FilterProperty As DependencyProperty = DependencyProperty.Register("Filter", GetType(String), GetType(DataViewFilter), New PropertyMetadata(AddressOf Apply))

        Public Property View As DataView
            Get
                Return CType(GetValue(ViewProperty), DataView)
            End Get
            Set(value As DataView)
                SetValue(ViewProperty, value)
            End Set
        End Property

        Public Property Filter As String
            Get
                Return CStr(GetValue(FilterProperty))
            End Get
            Set(value As String)
                SetValue(FilterProperty, value)
            End Set
        End Property

        Private Shared Sub Apply(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim f = DirectCast(d, DataViewFilter)
            If f.View IsNot Nothing Then f.View.RowFilter = f.Filter
        End Sub
    End Class
End Namespace
