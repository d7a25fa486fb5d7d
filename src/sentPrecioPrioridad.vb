' Stores and edits one company's price priorities in the PRECIOPRIORIDAD table and reads them
' back. Insertar and Modificar first shift the ORDEN of the company's other rows to free or close
' a position, then write the row, all in one batch. Each write opens the shared connection through
' ser, runs inside a named transaction, and passes the same command to the audit object before
' committing. The read methods refill two DataTables that the class owns and reuses. Every method
' reuses the single connection, command and sql fields, so one call must finish before another
' starts on the same instance.
Imports System.Data.SqlClient
Public Class sentPrecioPrioridad

    Dim funcion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria
    Dim ser As New BD.ABD
    ''' <summary>
    ''' Each method sets the Connection, CommandText and sometimes Transaction of these shared
    ''' objects again before it uses them.
    ''' </summary>
    Dim sqlc As SqlConnection
    Dim cmd As SqlCommand
    Dim myTrans As SqlTransaction
    Dim sql As String
    ''' <summary>
    ''' These tables are what the read methods return. They are cleared and refilled on each call,
    ''' never recreated.
    ''' </summary>
    Dim dtCodigo As New DataTable("CODIGO")
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter

    ''' <summary>
    ''' Both start empty. ser.Abrir is given sqlc at the start of every method.
    ''' </summary>
    Public Sub New()
        cmd = New SqlCommand
        sqlc = New SqlConnection
    End Sub

    ''' <summary>
    ''' codigo is stored as NUMPRIORIDAD, and the key CODPRIORIDAD is generated. Returns True only
    ''' after the commit. On any exception it rolls back and returns False.
    ''' </summary>
    Public Function Insertar(ByVal codigo As String, ByVal descripcion As String, ByVal orden As Long, ByVal ordenanterior As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean

        ser.Abrir(sqlc)

        ' The name given here is passed back to Rollback in the Catch, which undoes the whole
        ' transaction.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarPrecioPrioridad")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' Opens a slot at orden by moving the company's rows in [orden, ordenanterior) up one,
            ' e.g. orden 2 and ordenanterior 5 turn orders 2,3,4 into 3,4,5. If ordenanterior is not
            ' above orden, nothing moves. This runs before the insert so the new row is not shifted.
            sql = "UPDATE PRECIOPRIORIDAD SET ORDEN = ORDEN+1 WHERE ORDEN >= " & orden & " and ORDEN < " & ordenanterior & " and CODEMPRESA = @CODEMPRESA "

            ' The new key is the highest CODPRIORIDAD across all companies plus one, e.g. max 7
            ' gives 8, or 1 when the table is empty. It is computed inside the same batch and
            ' transaction as the insert.
            sql = sql & " DECLARE @CODIGO AS NUMERIC(18) " & _
                   "SET @CODIGO = (SELECT ISNULL(MAX(CODPRIORIDAD), 0) + 1 FROM PRECIOPRIORIDAD) " & _
                   "INSERT INTO PRECIOPRIORIDAD(CODPRIORIDAD, NUMPRIORIDAD, DESPRIORIDAD, ORDEN, CODUSUARIO, CODEMPRESA, FECGRA) " & _
                   "VALUES(@CODIGO, @NUMPRIORIDAD, @DESPRIORIDAD, " & orden & ", " & codUsuario & ", " & codEmpresa & ", GETDATE())"

            cmd.CommandText = sql
            cmd.Parameters.Clear()
            ' A Nothing code or description is stored as an empty string. The numeric values are
            ' put into the SQL text, while the strings go as parameters.
            cmd.Parameters.AddWithValue("@NUMPRIORIDAD", If(codigo, ""))
            cmd.Parameters.AddWithValue("@DESPRIORIDAD", If(descripcion, ""))
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            cmd.ExecuteNonQuery()
            ' The parameters are cleared before the audit call reuses cmd, which still carries
            ' myTrans. If the audit throws, the Catch rolls back the shift and the insert too. The
            ' flags passed are 1,0,0 here, 0,1,0 in Modificar and 0,0,1 in Eliminar.
            cmd.Parameters.Clear()
            auditoria.InsertarTabla("Prioridad de Precio", codigo, descripcion, 1, 0, 0, codUsuario, codEmpresa, cmd)

            myTrans.Commit()

            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarPrecioPrioridad")
            Catch ex1 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ' Runs after the Return value is set, so the connection is closed on success and on
            ' failure.
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' codigo is the CODPRIORIDAD key. numcodigo only goes to the audit, so NUMPRIORIDAD and
    ''' CODEMPRESA stay unchanged. ordenanterior must be the row's current ORDEN for the shift to
    ''' leave it out.
    ''' </summary>
    Public Function Modificar(ByVal codigo As Long, ByVal numcodigo As String, ByVal descripcion As String, ByVal orden As Long, ByVal ordenanterior As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean

        ser.Abrir(sqlc)

        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarPrecioPrioridad")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' Within the company, moving down, e.g. from 2 to 5, turns orders 3,4,5 into 2,3,4.
            ' Moving up, from 5 to 2, turns 2,3,4 into 3,4,5. The edited row sits at ordenanterior,
            ' so it falls outside both ranges. Equal orders shift nothing.
            If ordenanterior <> orden Then
                If ordenanterior < orden Then
                    sql = "UPDATE PRECIOPRIORIDAD SET ORDEN = ORDEN - 1 WHERE ORDEN > " & ordenanterior & " and ORDEN <= " & orden & " and CODEMPRESA = @CODEMPRESA "
                Else
                    sql = "UPDATE PRECIOPRIORIDAD SET ORDEN = ORDEN + 1 WHERE ORDEN >= " & orden & " and ORDEN < " & ordenanterior & " and CODEMPRESA = @CODEMPRESA "
                End If
            End If

            ' The final update selects the row by key alone, not by company.
            sql = sql & " UPDATE PRECIOPRIORIDAD SET DESPRIORIDAD = @DESPRIORIDAD, ORDEN = " & orden & ", CODUSUARIO = " & codUsuario & _
            ", FECGRA = GETDATE() WHERE CODPRIORIDAD = " & codigo & ""

            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@DESPRIORIDAD", If(descripcion, ""))
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            auditoria.InsertarTabla("Prioridad de Precio", numcodigo, descripcion, 0, 1, 0, codUsuario, codEmpresa, cmd)

            myTrans.Commit()

            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("ModificarPrecioPrioridad")
            Catch ex1 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            ' Modificar is the only write method that shows the exception text to the user before
            ' returning False.
            MsgBox(ex.ToString)
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' orden and ordenanterior are not used here. The other rows keep their ORDEN, so deleting
    ''' order 3 of orders 1 to 5 leaves 1,2,4,5.
    ''' </summary>
    Public Function Eliminar(ByVal codigo As Long, ByVal numcodigo As String, ByVal descripcion As String, ByVal orden As Long, ByVal ordenanterior As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean

        ser.Abrir(sqlc)

        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarPrecioPrioridad")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            sql = ""
            sql = "DELETE FROM PRECIOPRIORIDAD WHERE CODPRIORIDAD = " & codigo & " "

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            auditoria.InsertarTabla("Prioridad de Precio", numcodigo, descripcion, 0, 0, 1, codUsuario, codEmpresa, cmd)

            myTrans.Commit()

            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarPrecioPrioridad")
            Catch ex1 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function


    Public Function DsRecorrerCodigo(ByVal codEmpresa As Long) As DataTable

        ' The same DataTable instance is emptied and returned on every call, so a table returned
        ' earlier shows the new rows too. On error the exception goes on to the caller.
        dtCodigo.Rows.Clear()

        ser.Abrir(sqlc)

        sql = ""
        sql = "SELECT CODPRIORIDAD FROM PRECIOPRIORIDAD WHERE CODEMPRESA = " & codEmpresa & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo

    End Function

    ''' <summary>
    ''' Returns the trimmed code and description plus ORDEN for one key, or no rows when the key
    ''' does not exist.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo As Long) As DataTable

        dtDescripcion.Rows.Clear()

        ser.Abrir(sqlc)

        sql = ""
        sql = "SELECT RTRIM(NUMPRIORIDAD) AS NUMPRIORIDAD, RTRIM(DESPRIORIDAD) AS DESPRIORIDAD, ORDEN FROM PRECIOPRIORIDAD WHERE CODPRIORIDAD = " & codigo & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion

    End Function

    ''' <summary>
    ''' For orders 1 to 4 the result is 4. If Read or the conversion fails, the inner Catch returns
    ''' 0 instead.
    ''' </summary>
    Public Function NuevoRegistro(ByVal codEmpresa As Long) As Long

        ser.Abrir(sqlc)

        sql = ""
        ' Gives the highest ORDEN for the company, or 0 when it has none. The outer Finally closes
        ' the connection on every path.
        sql = "SELECT ISNULL(MAX(ORDEN),0) AS maximo FROM PRECIOPRIORIDAD WHERE CODEMPRESA = " & codEmpresa & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            Try
                dr.Read()
                Return dr("maximo")
            Catch ex As Exception
                Return 0
            End Try
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Asks WMI for the IP-enabled network adapters and returns the first non-null MacAddress, or
    ''' an empty string when none has one.
    ''' </summary>
    Private Shared Function GetMacAddress() As String
        Const qry As String = "SELECT * FROM Win32_NetworkAdapterConfiguration where IPEnabled = true"
        For Each mo As Management.ManagementObject In _
        New Management.ManagementObjectSearcher(qry).Get()
            Dim p As String = CStr(mo.Item("MacAddress"))
            If p IsNot Nothing Then Return p
        Next
        Return ""
    End Function


    ''' <summary>
    ''' Runs the same query as DsRecorrerCodigo and fills the same dtCodigo, so a table returned by
    ''' either method shows the rows of whichever ran last.
    ''' </summary>
    Public Function DsRecorrerCodigoNuevo(ByVal codEmpresa As Long) As DataTable

        dtCodigo.Rows.Clear()

        ser.Abrir(sqlc)

        sql = ""
        sql = "SELECT CODPRIORIDAD FROM PRECIOPRIORIDAD WHERE CODEMPRESA = " & codEmpresa & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtCodigo

    End Function

    ''' <summary>
    ''' Besides the fields of DsRecorrerDescripcion, returns ESTADO (1 when null) and both dates as
    ''' dd/mm/yyyy text through CONVERT style 103. It fills the same dtDescripcion.
    ''' </summary>
    Public Function DsRecorrerDescripcionNuevo(ByVal codigo As Long) As DataTable

        dtDescripcion.Rows.Clear()

        ser.Abrir(sqlc)

        sql = ""
        sql = "SELECT RTRIM(NUMPRIORIDAD) AS NUMPRIORIDAD, RTRIM(DESPRIORIDAD) AS DESPRIORIDAD, " & _
              " ISNULL(ESTADO, 1) AS ESTADO, CONVERT (VARCHAR, FECHADESDE, 103) AS FECHADESDE, " & _
              " CONVERT(VARCHAR, FECHAHASTA, 103) AS FECHAHASTA, " & _
              " ORDEN FROM PRECIOPRIORIDAD " & _
              " WHERE CODPRIORIDAD = " & codigo & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion

    End Function

    ''' <summary>
    ''' Same query and fallback to 0 as NuevoRegistro.
    ''' </summary>
    Public Function NuevoRegistroNuevo(ByVal codEmpresa As Long) As Long

        ser.Abrir(sqlc)

        sql = ""
        sql = "SELECT ISNULL(MAX(ORDEN),0) AS maximo FROM PRECIOPRIORIDAD WHERE CODEMPRESA = " & codEmpresa & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader

            Try
                dr.Read()
                Return dr("maximo")
            Catch ex As Exception
                Return 0
            End Try
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function
End Class
