Namespace ctrsNF
    'A TreeView that paints double-buffered, without flicker.
    Public Class TreeViewFF
        Inherits TreeView

        Public Sub New()
            DoubleBuffered = True
        End Sub
    End Class

    'A ListView that paints double-buffered, without flicker.
    Public Class ListViewFF
        Inherits ListView

        Public Sub New()
            DoubleBuffered = True
        End Sub
    End Class
End Namespace
