' Turns a project number bound in WPF into a display name, using one dictionary shared by all
' instances. Convert fills it from the whole project table when it is empty, answers from it, and
' on a miss queries only that project and caches the answer. InvalidateCache empties the
' dictionary so the next Convert reloads the table.
Imports TORTERIO.BLL.DataConverterBase
Imports System.Windows.Data
Imports System.Collections.Generic
Imports TORTERIO.BLL

Public Class ProjektNameConverter
    Inherits TORTERIO.BLL.DataConverterBase
    Implements IValueConverter

    ''' <summary>
    ''' This cache is shared by all converter instances and guarded by SyncLock in Convert and
    ''' InvalidateCache.
    ''' </summary>
    Private Shared m_Names As New Dictionary(Of String, String)

    Public Overloads Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim result As String = String.Empty
        ' The lock covers both the table load and the lookup, so parallel Convert calls wait
        ' instead of filling the dictionary twice; InvalidateCache locks the same object.
        SyncLock m_Names
            If m_Names Is Nothing OrElse m_Names.Count = 0 Then
                Dim projekte = TORTERIO.BLL.FMBauDoku.GetProjekNrsConverter(TORTERIO.BLL.FMBauDoku.DataSource, Nothing)
                If Not projekte Is Nothing AndAlso projekte.Rows.Count > 0 Then
                    For Each row In projekte.Rows
                        If Not IsDBNull(row("Projektnr")) Then
                            ' When the name column is null, the number becomes the label, e.g.
                            ' number 4711 shows "Projekt Nr.: 4711".
                            Dim ProjName As String = "Projekt Nr.: " & row("Projektnr")
                            If Not IsDBNull(row("Projektname")) Then
                                ProjName = row("Projektname")
                            End If
                            ' If the table holds a number twice, the first row's name is kept.
                            If Not m_Names.ContainsKey(row("Projektnr")) Then m_Names.Add(row("Projektnr"), ProjName)
                        End If
                    Next
                End If
            End If

            ' DBNull or an empty value returns the empty string without any lookup.
            If Not IsDBNull(value) AndAlso value <> String.Empty Then

                If m_Names.ContainsKey(value) Then
                    result = m_Names(value)
                Else
                    ' On a miss the value is used as a filter. If no row comes back, nothing is
                    ' cached and the result stays empty, so the next call for that value queries
                    ' again.
                    Dim projekte = TORTERIO.BLL.FMBauDoku.GetProjekNrsConverter(TORTERIO.BLL.FMBauDoku.DataSource, value)
                    If Not projekte Is Nothing AndAlso projekte.Rows.Count > 0 AndAlso Not IsDBNull(projekte(0)("Projektnr")) Then
                        Dim ProjName As String = "Projekt Nr.: " & projekte(0)("Projektnr")
                        If Not IsDBNull(projekte(0)("Projektname")) Then
                            ProjName = projekte(0)("Projektname")
                        End If

                        m_Names.Add(projekte(0)("Projektnr"), ProjName)
                        result = ProjName
                    End If
                End If
            End If
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' The conversion is one-way, and writing back always yields Nothing.
    ''' </summary>
    Public Overloads Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function

    Public Overrides Sub InvalidateCache()
        SyncLock m_Names
            m_Names.Clear()
        End SyncLock
    End Sub


End Class
