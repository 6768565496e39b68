' Stand-in for the host's DataViewFilter control: the views only place it, so it is a plain text
' box to type a filter into.
Imports System.Windows.Controls

Public Class DataViewFilter
    Inherits TextBox
End Class
