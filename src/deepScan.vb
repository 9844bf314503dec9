'The deep scan's progress, for the form to show.
Public Class deepScan
    Public Event reportProgress(ByVal percent As Integer)
End Class
