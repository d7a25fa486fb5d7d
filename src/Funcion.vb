Namespace Funcion
    ' The program's shared helpers; sentPrecioPrioridad creates one and calls none of them.
    Public Class Funcion
    End Class
End Namespace
