Imports System.Data.SqlClient
Namespace BD
    ' Opens and closes the connections of the data-access classes. The connection string is
    ' read from the environment variable BD_CONEXION.
    Public Class ABD

        Public Sub Abrir(ByVal sqlc As SqlConnection)
            sqlc.ConnectionString = Environment.GetEnvironmentVariable("BD_CONEXION")
            sqlc.Open()
        End Sub

        Public Sub Cerrar(ByVal sqlc As SqlConnection)
            sqlc.Close()
        End Sub

    End Class
End Namespace
