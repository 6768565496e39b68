' Stand-in for MahApps.Metro's ToggleSwitch and NumericUpDown, as plain WPF controls: the switch
' is a check box showing its header, the number box a text box holding a number.
Imports System.Windows
Imports System.Windows.Controls

<Assembly: Markup.XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/controls", "MahApps.Metro.Controls")>

Namespace MahApps.Metro.Controls

    Public Class ToggleSwitch
        Inherits CheckBox

        Public Property Header As Object
            Get
                Return Content
            End Get
            Set(value As Object)
                Content = value
            End Set
        End Property
    End Class

    Public Class NumericUpDown
        Inherits TextBox

        Private m_Value As Double?

        Public Event ValueChanged As RoutedPropertyChangedEventHandler(Of Double?)

        Public Property Minimum As Double = Double.MinValue

        ''' <summary>Nothing while the box holds no number; never below Minimum.</summary>
        Public Property Value As Double?
            Get
                Return m_Value
            End Get
            Set(value As Double?)
                ChangeValue(value, True)
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            Dim typed As Double
            ChangeValue(If(Double.TryParse(Text, typed), typed, New Double?), False)
        End Sub

        Private Sub ChangeValue(newValue As Double?, showText As Boolean)
            If newValue.HasValue AndAlso newValue.Value < Minimum Then newValue = Minimum
            If Nullable.Equals(newValue, m_Value) Then Return
            Dim oldValue As Double? = m_Value
            m_Value = newValue
            If showText Then Text = If(newValue.HasValue, newValue.Value.ToString(), "")
            RaiseEvent ValueChanged(Me, New RoutedPropertyChangedEventArgs(Of Double?)(oldValue, newValue))
        End Sub
    End Class
End Namespace
