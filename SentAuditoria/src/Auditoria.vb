''' <summary>
''' Audit records. Each method writes one row through the command it is handed, so the row commits
''' or rolls back with the caller's transaction, and clears the parameters it added. A failure
''' throws, so the caller rolls back.
''' </summary>
Public Class Auditoria

    'Registra el alta, modificación o baja de un registro de una tabla
    Public Sub InsertarTabla(ByVal tabla As String, ByVal codigo As String, ByVal descripcion As String, _
                             ByVal alta As Integer, ByVal modificacion As Integer, ByVal baja As Integer, _
                             ByVal codusuario As Long, ByVal codempresa As Long, ByVal cmd As SqlCommand)
        cmd.CommandText = "INSERT INTO AUDITORIATABLA (TABLA, CODIGO, DESCRIPCION, ALTA, MODIFICACION, BAJA, CODUSUARIO, CODEMPRESA, FECGRA) " _
            & "VALUES (@TABLA, @CODIGO, @DESCRIPCION, @ALTA, @MODIFICACION, @BAJA, @CODUSUARIO, @CODEMPRESA, GETDATE ())"
        cmd.Parameters.AddWithValue("@TABLA", If(tabla, ""))
        cmd.Parameters.AddWithValue("@CODIGO", If(codigo, ""))
        cmd.Parameters.AddWithValue("@DESCRIPCION", If(descripcion, ""))
        cmd.Parameters.AddWithValue("@ALTA", alta)
        cmd.Parameters.AddWithValue("@MODIFICACION", modificacion)
        cmd.Parameters.AddWithValue("@BAJA", baja)
        cmd.Parameters.AddWithValue("@CODUSUARIO", codusuario)
        cmd.Parameters.AddWithValue("@CODEMPRESA", codempresa)
        cmd.ExecuteNonQuery()
        cmd.Parameters.Clear()
    End Sub

    'Registra un movimiento de un módulo (depósitos, conciliaciones)
    Public Sub InsertarMovimiento(ByVal modulo As String, ByVal sucursal As String, ByVal descripcion1 As String, ByVal descripcion2 As String, _
                                  ByVal moneda As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, _
                                  ByVal fecha1 As String, ByVal fecha2 As String, ByVal texto As String, ByVal importes As String, _
                                  ByVal cantidad As Integer, ByVal alta As Integer, ByVal modificacion As Integer, ByVal baja As Integer, _
                                  ByVal codusuario As Long, ByVal codempresa As Long, ByVal cmd As SqlCommand)
        cmd.CommandText = "INSERT INTO AUDITORIAMOVIMIENTO (MODULO, SUCURSAL, DESCRIPCION1, DESCRIPCION2, MONEDA, COTIZACION1, COTIZACION2, " _
            & "FECHA1, FECHA2, TEXTO, IMPORTES, CANTIDAD, ALTA, MODIFICACION, BAJA, CODUSUARIO, CODEMPRESA, FECGRA) " _
            & "VALUES (@MODULO, @SUCURSAL, @DESCRIPCION1, @DESCRIPCION2, @MONEDA, @COTIZACION1, @COTIZACION2, " _
            & "@FECHA1, @FECHA2, @TEXTO, @IMPORTES, @CANTIDAD, @ALTA, @MODIFICACION, @BAJA, @CODUSUARIO, @CODEMPRESA, GETDATE ())"
        cmd.Parameters.AddWithValue("@MODULO", If(modulo, ""))
        cmd.Parameters.AddWithValue("@SUCURSAL", If(sucursal, ""))
        cmd.Parameters.AddWithValue("@DESCRIPCION1", If(descripcion1, ""))
        cmd.Parameters.AddWithValue("@DESCRIPCION2", If(descripcion2, ""))
        cmd.Parameters.AddWithValue("@MONEDA", If(moneda, ""))
        cmd.Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
        cmd.Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
        cmd.Parameters.AddWithValue("@FECHA1", If(fecha1, ""))
        cmd.Parameters.AddWithValue("@FECHA2", If(fecha2, ""))
        cmd.Parameters.AddWithValue("@TEXTO", If(texto, ""))
        cmd.Parameters.AddWithValue("@IMPORTES", If(importes, ""))
        cmd.Parameters.AddWithValue("@CANTIDAD", cantidad)
        cmd.Parameters.AddWithValue("@ALTA", alta)
        cmd.Parameters.AddWithValue("@MODIFICACION", modificacion)
        cmd.Parameters.AddWithValue("@BAJA", baja)
        cmd.Parameters.AddWithValue("@CODUSUARIO", codusuario)
        cmd.Parameters.AddWithValue("@CODEMPRESA", codempresa)
        cmd.ExecuteNonQuery()
        cmd.Parameters.Clear()
    End Sub

End Class
