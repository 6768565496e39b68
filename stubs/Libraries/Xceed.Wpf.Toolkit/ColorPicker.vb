' Stand-in for the Xceed WPF toolkit's ColorPicker: a drop-down of the named colours of
' System.Windows.Media.Colors.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

<Assembly: Markup.XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/toolkit", "Xceed.Wpf.Toolkit")>

Namespace Xceed.Wpf.Toolkit

    Public Class ColorPicker
        Inherits ComboBox

        Private m_SelectedColor As Color

        Public Event SelectedColorChanged As RoutedPropertyChangedEventHandler(Of Color)

        Public Sub New()
            ItemsSource = GetType(Colors).GetProperties().Select(Function(p) p.GetValue(Nothing)).ToList()
        End Sub

        Public Property SelectedColor As Color
            Get
                Return m_SelectedColor
            End Get
            Set(value As Color)
                If value = m_SelectedColor Then Return
                Dim oldColor As Color = m_SelectedColor
                m_SelectedColor = value
                SelectedItem = value
                RaiseEvent SelectedColorChanged(Me, New RoutedPropertyChangedEventArgs(Of Color)(oldColor, value))
            End Set
        End Property

        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            If SelectedItem IsNot Nothing Then SelectedColor = CType(SelectedItem, Color)
        End Sub
    End Class
End Namespace
