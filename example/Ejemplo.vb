' Runs every job of sentPrecioPrioridad against the database that BD_CONEXION names.
Module Ejemplo

    Sub Main()
        ' One instance serves every call below.
        Dim prioridades As New sentPrecioPrioridad.sentPrecioPrioridad

        ' A, B and C take orders 1, 2 and 3 in company 1, while D takes order 1 in company 2,
        ' which keeps its own sequence of orders.
        Console.WriteLine("Insertar A, empresa 1: " & prioridades.Insertar("A", "Mayorista", 1, 1, 7, 1))
        Console.WriteLine("Insertar B, empresa 1: " & prioridades.Insertar("B", "Minorista", 2, 2, 7, 1))
        Console.WriteLine("Insertar C, empresa 1: " & prioridades.Insertar("C", "Oferta", 3, 3, 7, 1))
        Console.WriteLine("Insertar D, empresa 2: " & prioridades.Insertar("D", "Lista", 1, 1, 7, 2))
        Mostrar("Orden de A", prioridades.DsRecorrerDescripcion(1))
        ' The new order comes before the old one, so moving A from 1 to 3 should leave B and C at
        ' orders 1 and 2, as the next listing of B shows.
        Console.WriteLine("Modificar A, de 1 a 3: " & prioridades.Modificar(1, "A", "Mayorista", 3, 1, 7, 1))
        Mostrar("Orden de B", prioridades.DsRecorrerDescripcion(2))
        Console.WriteLine("Modificar A, de 3 a 1: " & prioridades.Modificar(1, "A", "Mayorista", 1, 3, 7, 1))
        Mostrar("DsRecorrerCodigo(1)", prioridades.DsRecorrerCodigo(1))
        Mostrar("DsRecorrerCodigoNuevo(1)", prioridades.DsRecorrerCodigoNuevo(1))
        Mostrar("DsRecorrerDescripcion(2)", prioridades.DsRecorrerDescripcion(2))
        Mostrar("DsRecorrerDescripcionNuevo(2)", prioridades.DsRecorrerDescripcionNuevo(2))
        Console.WriteLine("NuevoRegistro(1): " & prioridades.NuevoRegistro(1))
        Console.WriteLine("NuevoRegistroNuevo(3): " & prioridades.NuevoRegistroNuevo(3))
        ' Removing D, the only row of company 2, makes the following NuevoRegistro(2) report 0.
        Console.WriteLine("Eliminar D: " & prioridades.Eliminar(4, "D", "Lista", 1, 1, 7, 2))
        Console.WriteLine("NuevoRegistro(2): " & prioridades.NuevoRegistro(2))
    End Sub

    Sub Mostrar(ByVal titulo As String, ByVal tabla As DataTable)
        Console.WriteLine(titulo & ":")
        For Each fila As DataRow In tabla.Rows
            ' ItemArray gives the row's values in column order, joined here with bars.
            Console.WriteLine("  " & String.Join(" | ", fila.ItemArray))
        Next
    End Sub

End Module
