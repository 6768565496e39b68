' Stand-in for the host's FilteredComboBox (assembly RKVView.BLL, namespace TORTERIO.BLL): a text
' box above a combo box (InternalComboBox) that lists only the items whose shown text contains
' the typed text.
Imports System.ComponentModel
Imports System.Windows.Controls

''' <summary>
''' Filters by a case-insensitive substring match under the current culture against each item's
''' DisplayMemberPath value, or the item itself, with a missing value counting as empty text. The
''' list is rebuilt whenever the filter text or ItemsSource changes.
''' </summary>
Public Class FilteredComboBox
    Inherits UserControl

    Private ReadOnly m_Filter As New TextBox
    Private m_ItemsSource As IEnumerable

    Public ReadOnly Property InternalComboBox As New ComboBox

    Public Event SelectionChanged As SelectionChangedEventHandler

    Public Sub New()
        Dim panel As New StackPanel
        panel.Children.Add(m_Filter)
        panel.Children.Add(InternalComboBox)
        Content = panel
        AddHandler m_Filter.TextChanged, Sub(s, e) ShowItems()
        AddHandler InternalComboBox.SelectionChanged, Sub(s, e) RaiseEvent SelectionChanged(Me, e)
    End Sub

    Public Property ItemsSource As IEnumerable
        Get
            Return m_ItemsSource
        End Get
        Set(value As IEnumerable)
            m_ItemsSource = value
            ShowItems()
        End Set
    End Property

    Public Property DisplayMemberPath As String
        Get
            Return InternalComboBox.DisplayMemberPath
        End Get
        Set(value As String)
            InternalComboBox.DisplayMemberPath = value
        End Set
    End Property

    Public Property SelectedValuePath As String
        Get
            Return InternalComboBox.SelectedValuePath
        End Get
        Set(value As String)
            InternalComboBox.SelectedValuePath = value
        End Set
    End Property

    Public Property SelectedValue As Object
        Get
            Return InternalComboBox.SelectedValue
        End Get
        Set(value As Object)
            InternalComboBox.SelectedValue = value
        End Set
    End Property

    Public Property SelectedIndex As Integer
        Get
            Return InternalComboBox.SelectedIndex
        End Get
        Set(value As Integer)
            InternalComboBox.SelectedIndex = value
        End Set
    End Property

    Private Sub ShowItems()
        If m_ItemsSource Is Nothing Then
            InternalComboBox.ItemsSource = Nothing
        Else
            InternalComboBox.ItemsSource = m_ItemsSource.Cast(Of Object)().Where(Function(item) ShownText(item).IndexOf(m_Filter.Text, StringComparison.CurrentCultureIgnoreCase) >= 0).ToList()
        End If
    End Sub

    Private Function ShownText(item As Object) As String
        Dim shown As Object = If(String.IsNullOrEmpty(DisplayMemberPath), item, TypeDescriptor.GetProperties(item)(DisplayMemberPath)?.GetValue(item))
        Return If(shown?.ToString(), "")
    End Function
End Class
