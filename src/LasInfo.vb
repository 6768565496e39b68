''' <summary>
''' Pairs a parsed LAS header with an optional list of point records.
''' </summary>
Public Class LasInfo

    Public Header As LasHeader


    Public Points As List(Of LasPointRecord)

    Public Sub New()

    End Sub

    Public Sub New(header As LasHeader, points As List(Of LasPointRecord))
        Me.Header = header
        Me.Points = points
    End Sub

End Class
