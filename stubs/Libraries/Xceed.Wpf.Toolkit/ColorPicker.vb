' Stand-in for the Xceed WPF toolkit's ColorPicker: a drop-down of the named colours of
' System.Windows.Media.Colors.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

<Assembly: Markup.XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>

Namespace Xceed.Wpf.Toolkit

    Public Class ColorPicker
        Inherits ComboBox

        ''' <summary>The chosen colour; a binding on it writes back by default.</summary>
        Public Shared ReadOnly SelectedColorProperty As DependencyProperty = DependencyProperty.Register("SelectedColor", GetType(Color), GetType(ColorPicker),
            New FrameworkPropertyMetadata(New Color, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, Sub(d, e) CType(d, ColorPicker).OnSelectedColorChanged(e)))

        Public Event SelectedColorChanged As RoutedPropertyChangedEventHandler(Of Color)

        Public Sub New()
            ' Only the named colours are offered, unlike the Xceed picker, which also lets the
            ' user pick any colour on a canvas.
            ItemsSource = GetType(Colors).GetProperties().Select(Function(p) p.GetValue(Nothing)).ToList()
        End Sub

        Public Property SelectedColor As Color
            Get
                Return CType(GetValue(SelectedColorProperty), Color)
            End Get
            Set(value As Color)
                SetValue(SelectedColorProperty, value)
            End Set
        End Property

        Private Sub OnSelectedColorChanged(e As DependencyPropertyChangedEventArgs)
            SelectedItem = e.NewValue
            RaiseEvent SelectedColorChanged(Me, New RoutedPropertyChangedEventArgs(Of Color)(CType(e.OldValue, Color), CType(e.NewValue, Color)))
        End Sub

        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            If SelectedItem IsNot Nothing Then SelectedColor = CType(SelectedItem, Color)
        End Sub
    End Class
End Namespace
