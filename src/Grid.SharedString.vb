' Mutable format holder, "G" by default, shared by reference between cells.
Partial Public Class Grid

    Friend Class SharedString
        Public Format As String = "G"
    End Class

End Class
