' Lets the user pick a project from a DataView shown in a combo box, then confirm or cancel.
' Assigning Projekts fills the combo and preselects the number remembered by an earlier dialog, or
' else the first row. SelectionChanged records the chosen row, which the number and name
' properties read. The remembered number is shared by all instances.
Imports System.Windows
Imports System.Windows.Controls
Imports TORTERIO.BLL

Public Class dProjektSelection

    ''' <summary>
    ''' Shared by every dialog instance, so a new dialog can preselect the previous choice.
    ''' </summary>
    Private Shared LastSelectedProjektNr As String = String.Empty
    Private m_SelectedProjekt As String
    Private Property SelectedProjekt As String
        Set(value As String)
            m_SelectedProjekt = value
            If RemberLastProjektNr Then
                LastSelectedProjektNr = m_SelectedProjekt
            End If
            cmbProjekt.SelectedValue = m_SelectedProjekt
        End Set
        Get
            Return m_SelectedProjekt
        End Get
    End Property
    Private m_Projekts As DataView
    Public Property Projekts As DataView
        Set(value As DataView)
            m_Projekts = value
            cmbProjekt.ItemsSource = m_Projekts
            If Projekts IsNot Nothing AndAlso Projekts.Count > 0 Then
                ' Quotes are doubled for the DataTable.Select filter; a remembered number that is
                ' absent from the table falls back to the first row.
                If Not LastSelectedProjektNr = String.Empty AndAlso Projekts.Table.Select("Projektnr = '" & LastSelectedProjektNr.Replace("'", "''") & "'").Length > 0 Then
                    SelectedProjekt = LastSelectedProjektNr
                Else
                    SelectedProjekt = Projekts(0).Item("Projektnr").ToString
                End If

            End If
        End Set
        Get
            Return m_Projekts
        End Get
    End Property
    Private m_SelectedProjektRow As DataRowView
    Public ReadOnly Property SelectedProjektRow As DataRowView
        Get
            Return m_SelectedProjektRow
        End Get
    End Property

    ''' <summary>
    ''' Read from the recorded row, not from m_SelectedProjekt; empty when no row is selected.
    ''' </summary>
    Public ReadOnly Property SelectedProjekNr As String
        Get
            Dim projeknr As String = String.Empty
            If m_SelectedProjektRow IsNot Nothing Then
                projeknr = m_SelectedProjektRow("Projektnr").ToString
            End If
            Return projeknr
        End Get
    End Property
    Public ReadOnly Property SelectedProjekName As String
        Get
            Dim projekname As String = String.Empty
            If m_SelectedProjektRow IsNot Nothing Then
                projekname = m_SelectedProjektRow("Projektname").ToString
            End If
            Return projekname
        End Get
    End Property

    Public Property RemberLastProjektNr As Boolean = True

    ''' <summary>
    ''' The other constructors chain here because the Projekts setter touches cmbProjekt, which
    ''' exists only after InitializeComponent.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub
    Sub New(projekts As DataView)
        Me.New()
        Me.Projekts = projekts
    End Sub
    ''' <summary>
    ''' The explicit number overrides the preselection made by the Projekts setter and, while
    ''' remembering is on, also becomes the shared last number.
    ''' </summary>
    Sub New(projekts As DataView, selectedProjektNr As String)
        Me.New(projekts)
        Me.SelectedProjekt = selectedProjektNr
    End Sub

    Private Sub cmbProjekt_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbProjekt.SelectionChanged
        m_SelectedProjektRow = cmbProjekt.InternalComboBox.SelectedItem
        m_SelectedProjekt = cmbProjekt.SelectedValue
        ' assign last selected value
        If RemberLastProjektNr Then
            LastSelectedProjektNr = m_SelectedProjekt
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Clearing the selection before closing keeps a cancelled dialog from looking like a
        ' choice.
        cmbProjekt.SelectedIndex = -1
        Me.DialogResult = False
        Me.Close()
    End Sub
End Class
