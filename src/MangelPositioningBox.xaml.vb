' Code-behind class for a user control, holding its mouse-down event handler.
Imports System.Windows

Public Class MangelPositioningBox

    Private Sub UserControl_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
    End Sub


End Class
