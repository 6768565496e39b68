' Code-behind for a WPF control that shows the view model's rows in the grid dgMaengel and keeps
' each user's column layout. The ViewModel setter binds the model as DataContext and subscribes to
' its events. Filter changes go straight to the DataView, save requests end in SaveDataGridView,
' and grid selections flow back into SelectedMaengel. The constructor applies the saved layout
' under the same keys and user ID that saving writes under.
Imports System.Windows.Controls
Imports MahApps.Metro.IconPacks
Imports System.Windows.Media.Animation
Imports TORTERIO.Wpf.Behaviors
Imports System.Windows
Imports TORTERIO.XMLStructure
Imports TORTERIO.Wpf.Controls
Imports TORTERIO.BLL
Imports TORTERIO.Wpf.Windows
Imports TORTERIO.PlugInLib
Imports Microsoft.CAL
Imports TORTERIO.BLL.RuleDefinitions
Imports TORTERIO2DEngine.Templates
Imports TORTERIO.BLL.FMWPFLayer

Public Class Maengel
	Inherits UserControl

#Region "MVVM"

	Private m_ViewModel As MaengelViewModel
	Public Property ViewModel As MaengelViewModel
		Get
			Return m_ViewModel
		End Get
		Set(value As MaengelViewModel)
			If m_ViewModel IsNot Nothing Then
				RemoveHandler m_ViewModel.BringCurrentMangelToView, AddressOf BringCurrentMangelToView
				RemoveHandler CType(DataContext, MaengelViewModel).RequestSaveDataGridView, AddressOf OnRequestSaveDataGridView
				RemoveHandler m_ViewModel.PropertyChanged, AddressOf OnViewModelPropertyChanged
			End If
			' Handlers on the old model are removed first, so replacing the model never leaves two
			' models driving this control.
			m_ViewModel = value
			' DataContext is set before the handlers are added, so the cast below refers to the
			' new model.
			DataContext = m_ViewModel
			If m_ViewModel IsNot Nothing Then
				AddHandler m_ViewModel.BringCurrentMangelToView, AddressOf BringCurrentMangelToView
				AddHandler CType(DataContext, MaengelViewModel).RequestSaveDataGridView, AddressOf OnRequestSaveDataGridView
				AddHandler m_ViewModel.PropertyChanged, AddressOf OnViewModelPropertyChanged
			End If
		End Set
	End Property

	Private Sub OnRequestSaveDataGridView(sender As Object, e As EventArgs)
		SaveDataGridView()
	End Sub

	''' <summary>
	''' The grid shows the view model's DataView itself, so MaengelFilter becomes its row filter.
	''' </summary>
	Private Sub OnViewModelPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
		If e.PropertyName = "MaengelFilter" AndAlso m_ViewModel.Maengel IsNot Nothing Then m_ViewModel.Maengel.RowFilter = m_ViewModel.MaengelFilter
	End Sub
#End Region

	Private m_ds As TORTERIODataSource
	Sub New()

		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()

		' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
		m_ds = XMLProject.ActiveProject.DefaultDataSource

		' Uses the same "Fotodokumentation"/"MangelUebersicht" keys and current user ID that
		' SaveDataGridView writes, so that user's widths and order come back.
		ApplyListenansicht(m_ds, "Fotodokumentation", "MangelUebersicht", PlugInManager.Instance.SecurityProvider.CurrentUser.ID, Me.dgMaengel)

	End Sub

	''' <summary>
	''' Scrolls to the grid's selected item rather than to the mangel argument, and any error is
	''' swallowed.
	''' </summary>
	Private Sub BringCurrentMangelToView(mangel As DataRowView)
		Try
			dgMaengel.ScrollIntoView(dgMaengel.SelectedItem)
		Catch ex As Exception

		End Try
	End Sub

	Public Sub SaveDataGridView()
		Try
			'Anzeige speichern - Filter bleibt gleich 
			For Each column As DataGridColumn In dgMaengel.Columns
				' The header text is the storage key, so columns with no header text are not
				' saved.
				If column.Header IsNot Nothing AndAlso Not String.IsNullOrEmpty(column.Header.ToString()) Then
					' Stores ActualWidth (the rendered width) and DisplayIndex (the position after
					' user reordering), two entries per column.
					Call SaveListenansicht(m_ds, "Fotodokumentation", "MangelUebersicht", PlugInManager.Instance.SecurityProvider.CurrentUser.ID, column.Header.ToString(), "Width", column.ActualWidth)
					Call SaveListenansicht(m_ds, "Fotodokumentation", "MangelUebersicht", PlugInManager.Instance.SecurityProvider.CurrentUser.ID, column.Header.ToString(), "Index", column.DisplayIndex)
				End If
			Next

			' Shown only after every column has been saved; otherwise the error is logged instead.
			MsgBox("Speichern der Ansichtseinstellungen erfolgreich", MsgBoxStyle.Information)
		Catch ex As Exception
			LogHandler.ShowError(Me.GetType(), "Fehler beim Speichern der Ansicht " + vbNewLine + ex.Message, ex)
		End Try
	End Sub

	Private Sub cmdShowMenuClick(sender As Object, e As RoutedEventArgs)
		' Switches the panel's visibility and swaps the eye icon and brush to match.
		If Me.spPointCloudSettings.Visibility = Visibility.Visible Then
			Me.spPointCloudSettings.Visibility = Windows.Visibility.Collapsed
			Me.cmdShowMenuContent.Kind = PackIconMaterialKind.EyeOff
			Me.cmdShowMenuContent.Foreground = Me.FindResource("EyeBoxOpen")
		Else
			Me.spPointCloudSettings.Visibility = Windows.Visibility.Visible
			Me.cmdShowMenuContent.Kind = PackIconMaterialKind.EyeOutline
			Me.cmdShowMenuContent.Foreground = Me.FindResource("EyeBoxClose")
		End If
	End Sub

	Private Sub dgMaengel_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
		Try
			'Multiselection
			If m_ViewModel IsNot Nothing Then
				' Rebuilds the whole list on each change, so multi-selection is carried over;
				' items must be DataRowView.
				m_ViewModel.SelectedMaengel = (From r As DataRowView In dgMaengel.SelectedItems Select r).ToList
			End If
		Catch ex As Exception

		End Try

	End Sub
End Class
