''' <summary>
''' Declares an empty class that has no members.
''' </summary>
Public Class cl_monta_equipe

End Class
