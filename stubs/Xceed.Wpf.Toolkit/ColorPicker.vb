' Stand-in for the Xceed WPF toolkit's ColorPicker: a text box for the colour text
' (SelectedColorText only), mapped to the toolkit's XAML namespace.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>

Namespace Xceed.Wpf.Toolkit
    Public Class ColorPicker
        Inherits TextBox

        Public Shared ReadOnly SelectedColorTextProperty As DependencyProperty = DependencyProperty.Register("SelectedColorText", GetType(String), GetType(ColorPicker))

        Public Sub New()
            SetBinding(TextProperty, New Binding("SelectedColorText") With {.Source = Me, .Mode = BindingMode.TwoWay})
        End Sub

        Public Property SelectedColorText As String
            Get
                Return CStr(GetValue(SelectedColorTextProperty))
            End Get
            Set(value As String)
                SetValue(SelectedColorTextProperty, value)
            End Set
        End Property
    End Class
End Namespace
