Imports System.Data.SqlClient
Imports Xunit

' Every job runs through sentPrecioPrioridad against the database that BD_CONEXION names. The
' tests share it, so each one starts from empty tables.
Public Class PruebasPrecioPrioridad

    ''' <summary>
    ''' Sorting by CODPRIORIDAD puts the orders in insertion sequence, so each expected string reads
    ''' as the orders of the first, second and later rows.
    ''' </summary>
    Const ORDENES As String = "SELECT ORDEN FROM PRECIOPRIORIDAD ORDER BY CODPRIORIDAD"
    Const AUDITORIA As String = "SELECT TABLA, CODIGO, DESCRIPCION, INSERTA, MODIFICA, ELIMINA, CODUSUARIO, CODEMPRESA FROM AUDITORIA WHERE "
    Dim prioridades As New sentPrecioPrioridad.sentPrecioPrioridad

    Public Sub New()
        ' xUnit builds a new instance for each test, so both tables are emptied before every test,
        ' with the two DELETE statements sent as one batch.
        Texto("DELETE FROM PRECIOPRIORIDAD DELETE FROM AUDITORIA")
    End Sub

    ' Adds priorities N1, N2, ... at orders 1, 2, ... for company 1.
    Private Sub Agregar(ByVal cuantas As Integer)
        For i = 1 To cuantas
            Assert.True(prioridades.Insertar("N" & i, "Prioridad " & i, i, i, 9, 1))
        Next
    End Sub

    ' A table's rows, fields split by spaces and rows by semicolons.
    Private Function Filas(ByVal tabla As DataTable) As String
        Return String.Join(";", tabla.Rows.Cast(Of DataRow).Select(Function(fila) String.Join(" ", fila.ItemArray)))
    End Function

    Private Function Texto(ByVal sql As String) As String
        Dim tabla As New DataTable
        Using da As New SqlDataAdapter(sql, Environment.GetEnvironmentVariable("BD_CONEXION"))
            da.Fill(tabla)
        End Using
        Return Filas(tabla)
    End Function

    <Fact>
    Public Sub InsertarAbreUnLugarYAudita()
        Agregar(4)
        ' X belongs to company 2, so inserting N5 at order 2 in company 1 must leave X at order 3.
        Assert.True(prioridades.Insertar("X", "Otra empresa", 3, 3, 9, 2))
        Assert.True(prioridades.Insertar("N5", "Nueva", 2, 5, 8, 1))
        ' N2 to N4 move from orders 2, 3, 4 to 3, 4, 5 to open order 2, X keeps 3, and N5 takes 2.
        Assert.Equal("1;3;4;5;3;2", Texto(ORDENES))
        Assert.Equal("N5 Nueva 8 1", Texto("SELECT NUMPRIORIDAD, DESPRIORIDAD, CODUSUARIO, CODEMPRESA FROM PRECIOPRIORIDAD WHERE CODPRIORIDAD = 6"))
        Assert.Equal("Prioridad de Precio N5 Nueva 1 0 0 8 1", Texto(AUDITORIA & "CODIGO = 'N5'"))
    End Sub

    <Fact>
    Public Sub InsertarGuardaNothingComoTextoVacio()
        Assert.True(prioridades.Insertar(Nothing, Nothing, 1, 1, 9, 1))
        Assert.Equal("1", Texto("SELECT COUNT(*) FROM PRECIOPRIORIDAD WHERE NUMPRIORIDAD = '' AND DESPRIORIDAD = ''"))
    End Sub

    <Fact>
    Public Sub UnFalloEnLaAuditoriaLoDeshaceTodo()
        Agregar(2)
        ' The schema is read before the drop, from a path relative to the test's output folder.
        Dim schema = IO.File.ReadAllText("../../../../src/schema.sql")
        Texto("DROP TABLE AUDITORIA")
        Try
            ' With AUDITORIA gone, the audit insert fails, so both calls report False.
            Assert.False(prioridades.Insertar("N3", "Nueva", 1, 3, 9, 1))
            Assert.False(prioridades.Eliminar(1, "N1", "Prioridad 1", 1, 1, 9, 1))
        Finally
            ' Runs the script from CREATE TABLE AUDITORIA to its end, inside Finally, so later
            ' tests find the table even when an assertion fails.
            Texto(schema.Substring(schema.IndexOf("CREATE TABLE AUDITORIA")))
        End Try
        ' The orders are untouched: the insert at order 1 would have pushed N1 and N2 to 2 and 3,
        ' and the delete would have removed N1.
        Assert.Equal("1;2", Texto(ORDENES))
    End Sub

    <Fact>
    Public Sub ModificarBajaYSubeUnaPrioridad()
        Agregar(5)
        Assert.True(prioridades.Insertar("X", "Otra empresa", 3, 3, 9, 2))
        Assert.True(prioridades.Modificar(2, "N2", "Cambiada", 5, 2, 8, 1))
        ' N2 moves from order 2 to 5, so N3 to N5 drop from 3, 4, 5 to 2, 3, 4, and company 2's X
        ' stays at 3.
        Assert.Equal("1;5;2;3;4;3", Texto(ORDENES))
        Assert.Equal("Cambiada 8", Texto("SELECT DESPRIORIDAD, CODUSUARIO FROM PRECIOPRIORIDAD WHERE CODPRIORIDAD = 2"))
        Assert.Equal("Prioridad de Precio N2 Cambiada 0 1 0 8 1", Texto(AUDITORIA & "MODIFICA = 1"))
        Assert.True(prioridades.Modificar(2, "N2", "Cambiada", 2, 5, 8, 1))
        ' Moving back from 5 to 2 pushes N3 to N5 up again, restoring orders 1 to 5.
        Assert.Equal("1;2;3;4;5;3", Texto(ORDENES))
    End Sub

    <Fact>
    Public Sub EliminarBorraYAudita()
        Agregar(2)
        Assert.True(prioridades.Eliminar(1, "N1", "Prioridad 1", 1, 1, 8, 1))
        Assert.Equal("2", Texto(ORDENES))
        Assert.Equal("Prioridad de Precio N1 Prioridad 1 0 0 1 8 1", Texto(AUDITORIA & "ELIMINA = 1"))
    End Sub

    <Fact>
    Public Sub ListaLosCodigosDeUnaEmpresa()
        Agregar(2)
        Assert.True(prioridades.Insertar("X", "Otra", 1, 1, 9, 2))
        Dim tabla = prioridades.DsRecorrerCodigo(1)
        Assert.Equal("1;2", Filas(tabla))
        ' Both methods must hand back the same DataTable, and the second fill must not add rows to
        ' it.
        Assert.Same(tabla, prioridades.DsRecorrerCodigoNuevo(1))
        Assert.Equal("1;2", Filas(tabla))
    End Sub

    <Fact>
    Public Sub LeeUnaPrioridadSinEspaciosAlFinal()
        Assert.True(prioridades.Insertar("A1  ", "Mayorista  ", 1, 1, 9, 1))
        ' Values stored with trailing spaces come back without them.
        Assert.Equal("A1 Mayorista 1", Filas(prioridades.DsRecorrerDescripcion(1)))
    End Sub

    <Fact>
    Public Sub LeeUnaPrioridadConEstadoYVigencia()
        Assert.True(prioridades.Insertar("A1", "Mayorista", 1, 1, 9, 1))
        Texto("UPDATE PRECIOPRIORIDAD SET FECHADESDE = '2026-01-31', FECHAHASTA = '2026-12-05'")
        ' The dates come back as day/month/year text.
        Assert.Equal("A1 Mayorista 1 31/01/2026 05/12/2026 1", Filas(prioridades.DsRecorrerDescripcionNuevo(1)))
    End Sub

    <Fact>
    Public Sub DaElOrdenMasAltoDeUnaEmpresa()
        Agregar(3)
        Assert.Equal(3L, prioridades.NuevoRegistro(1))
        Assert.Equal(3L, prioridades.NuevoRegistroNuevo(1))
        ' Company 2 has no rows, which yields 0.
        Assert.Equal(0L, prioridades.NuevoRegistro(2))
    End Sub

End Class
