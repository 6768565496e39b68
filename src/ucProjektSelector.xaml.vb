' A user control that shows a project number as text and lets the user pick one in a dialog or
' clear it. It works in two modes. If Binding is set before Loaded, the text box binds through the
' name converter, and picks or clears write straight into DataContext under the binding's path.
' Otherwise ProjektNr is converted into the text box by hand. A pick opens a modal selection
' dialog whose Closed handler applies the result, raises ProjektChanged and drops the dialog
' reference.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports TORTERIO
Imports TORTERIO.XMLStructure
Imports DRARALIOSecure.DRARALIOSecurityProvider

Partial Public Class ucProjektSelector
    Inherits System.Windows.Controls.UserControl
    Implements INotifyPropertyChanged

    Public Event ProjektChanged(ByVal projektNr As String, ByVal oldProjektNr As String)
    Public Event PropertyChanged(ByVal obj As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' A non-Nothing value means a dialog is open, so a second click cannot create another one.
    ''' </summary>
    Private m_ProjektSelectorForm As dProjektSelection
    Private m_SecPolicy As DRARALIOSecurityPolicy

    ''' <summary>
    ''' Must be set before the control loads, because Loaded attaches the converter and applies the
    ''' binding only once. Its Path.Path also serves as the key into DataContext.
    ''' </summary>
    Public Property Binding As Binding
        Get
            Return m_Binding
        End Get
        Set(value As Binding)
            m_Binding = value
        End Set
    End Property
    Dim m_Binding As Binding

    Public Property ProjektNr As String

    ''' <summary>
    ''' Any non-empty text blocks the dialog and is shown as a message instead.
    ''' </summary>
    Public Property NotAllowedMessage As String = String.Empty

    Public ReadOnly Property ProjektConverter As ProjektNameConverter
        Get
            Return m_ProjektConverter

        End Get
    End Property


    Dim m_ProjektConverter As New ProjektNameConverter

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        If Not DesignerProperties.GetIsInDesignMode(Me) Then
            ' Only read outside the designer; Loaded skips the policy check in design mode.
            m_SecPolicy = GetInheritedSecPolicy("Baudokumentation")

        End If

    End Sub

    Public Sub CloseProjektSelector()
        If m_ProjektSelectorForm IsNot Nothing Then
            ' Setting DialogResult to False sends the Closed handler down its no-selection path,
            ' so nothing is written and no event is raised.
            m_ProjektSelectorForm.DialogResult = False
            m_ProjektSelectorForm?.Close()
        End If
    End Sub

    Private Sub ucProjektSelector_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not DesignerProperties.GetIsInDesignMode(Me) Then
            ' Clearing is allowed only with write rights and a group level below 600. For example,
            ' 599 enables the button and 600 disables it.
            btnClear.IsEnabled = m_SecPolicy.AllowWrite AndAlso m_SecPolicy.GroupLevel < 600


            If Binding IsNot Nothing Then
                Try
                    ' WPF throws if a binding already in use is changed; the exception is
                    ' swallowed and the old converter stays.
                    Binding.Converter = m_ProjektConverter
                Catch ex As Exception
                End Try

                txtText.SetBinding(TextBox.TextProperty, Binding)

            Else
                ' Unbound mode: the converted text is set once at load and later only by the
                ' dialog or by clearing.
                txtText.Text = m_ProjektConverter.Convert(ProjektNr, GetType(String), Nothing, CultureInfo.CurrentCulture)
            End If
        End If
    End Sub

    Private Sub btnOpenWindow_Click(sender As Object, e As RoutedEventArgs)
        If m_ProjektSelectorForm Is Nothing Then
            If NotAllowedMessage = String.Empty Then

                'lese den aktuellen Objektnamen
                Dim dcObj = Nothing
                Dim dcPath As String = String.Empty

                If XMLProject.ActiveProject?.DefaultDataSource IsNot Nothing Then
                    Dim ds As XMLDataSource = XMLProject.ActiveProject?.DefaultDataSource
                    Dim currentProjektnr As String = ProjektNr

                    If Binding IsNot Nothing Then
                        dcObj = DataContext
                        dcPath = m_Binding.Path.Path
                        ' In bound mode the current value is read late-bound from DataContext,
                        ' indexed by the path name, and ProjektNr is ignored.
                        currentProjektnr = dcObj(dcPath)?.ToString
                    End If

                    m_ProjektSelectorForm = New dProjektSelection(MaengelViewModel.GetProjektsForUser(m_SecPolicy, Nothing).DefaultView, currentProjektnr)
                    m_ProjektSelectorForm.RemberLastProjektNr = False

                    ' Runs on every close, including CloseProjektSelector. It captures dcObj and
                    ' dcPath from this click.
                    AddHandler m_ProjektSelectorForm.Closed, Sub(s As Object, ea As EventArgs)

                                                                 If m_ProjektSelectorForm.DialogResult Then
                                                                     Dim oldProjektNr = ProjektNr
                                                                     ProjektNr = m_ProjektSelectorForm.SelectedProjekNr

                                                                     If Binding IsNot Nothing Then

                                                                         ' Writes back through the same indexer; the text box
                                                                         ' then updates through its binding.
                                                                         dcObj(dcPath) = ProjektNr

                                                                     Else
                                                                         txtText.Text = m_ProjektConverter.Convert(ProjektNr, GetType(String), Nothing, CultureInfo.CurrentCulture)

                                                                     End If

                                                                     RaiseEvent ProjektChanged(ProjektNr, oldProjektNr)

                                                                 End If

                                                                 ' Releasing the reference lets the next click open a
                                                                 ' fresh dialog.
                                                                 m_ProjektSelectorForm = Nothing
                                                             End Sub

                    m_ProjektSelectorForm.ShowDialog()
                Else
                    LogHandler.ShowWarn(GetType(ucProjektSelector), "Es konnte keine aktive Datenquelle gefunden werden.", Nothing)
                End If
            Else
                MsgBox(NotAllowedMessage, MsgBoxStyle.Information, "Projektzuweisung...")
            End If
        Else
            ' A click while a dialog is still open only brings the control into view.
            m_ProjektSelectorForm.BringIntoView()
        End If

    End Sub

    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs)
        If MsgBox("Wollen Sie die Projektszuweisung wirklich entfernen?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Projektszuweisung...") = MsgBoxResult.Yes Then
            Dim oldProjektNr = ProjektNr

            If Binding IsNot Nothing Then
                ' Bound mode stores an empty string rather than Nothing in the data object.
                DataContext(m_Binding.Path.Path) = String.Empty
            End If
            ProjektNr = String.Empty
            txtText.Text = String.Empty


            ' PropertyChanged is raised only here; a selection from the dialog changes ProjektNr
            ' without it.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProjektNr"))
            RaiseEvent ProjektChanged(String.Empty, oldProjektNr)
        End If
    End Sub


End Class
