' Stand-in for the xBIM BCF library (Xbim.BCF): a BCF topic. The defect list's BCF export only names the type; the
' host's BCF writer writes the archive.
Namespace Xbim.BCF
    Public Class Topic
    End Class
End Namespace
