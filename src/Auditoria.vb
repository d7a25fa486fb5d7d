Imports System.Data.SqlClient
Namespace SentAuditoria
    ' Writes one row of AUDITORIA through the caller's command, inside the caller's open
    ' transaction. It catches nothing, so a failure here reaches the caller before its commit.
    Public Class Auditoria

        Public Sub InsertarTabla(ByVal tabla As String, ByVal codigo As String, ByVal descripcion As String, ByVal inserta As Integer, ByVal modifica As Integer, ByVal elimina As Integer, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlCommand)

            cmd.CommandText = "INSERT INTO AUDITORIA(TABLA, CODIGO, DESCRIPCION, INSERTA, MODIFICA, ELIMINA, CODUSUARIO, CODEMPRESA, FECGRA) " & _
                              "VALUES(@TABLA, @CODIGO, @DESCRIPCION, @INSERTA, @MODIFICA, @ELIMINA, @CODUSUARIO, @CODEMPRESA, GETDATE())"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@TABLA", tabla)
            cmd.Parameters.AddWithValue("@CODIGO", If(codigo, ""))
            cmd.Parameters.AddWithValue("@DESCRIPCION", If(descripcion, ""))
            cmd.Parameters.AddWithValue("@INSERTA", inserta)
            cmd.Parameters.AddWithValue("@MODIFICA", modifica)
            cmd.Parameters.AddWithValue("@ELIMINA", elimina)
            cmd.Parameters.AddWithValue("@CODUSUARIO", codUsuario)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            cmd.ExecuteNonQuery()

        End Sub

    End Class
End Namespace
