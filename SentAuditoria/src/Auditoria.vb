''' <summary>
''' Audit records. Each method writes one row, dated by the server, through the command it is
''' handed, so the row commits or rolls back with the caller's transaction, and clears the
''' parameters it added. A failure throws, so the caller rolls back.
''' </summary>
Public Class Auditoria

    'Registra el alta, modificación o baja de un registro de una tabla
    Public Sub InsertarTabla(ByVal tabla As String, ByVal codigo As String, ByVal descripcion As String, _
                             ByVal alta As Integer, ByVal modificacion As Integer, ByVal baja As Integer, _
                             ByVal codusuario As Long, ByVal codempresa As Long, ByVal cmd As SqlCommand)
        Insertar(cmd, "AUDITORIATABLA", "TABLA, CODIGO, DESCRIPCION, ALTA, MODIFICACION, BAJA, CODUSUARIO, CODEMPRESA", _
                 tabla, codigo, descripcion, alta, modificacion, baja, codusuario, codempresa)
    End Sub

    'Registra un movimiento de un módulo (depósitos, conciliaciones)
    Public Sub InsertarMovimiento(ByVal modulo As String, ByVal sucursal As String, ByVal descripcion1 As String, ByVal descripcion2 As String, _
                                  ByVal moneda As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, _
                                  ByVal fecha1 As String, ByVal fecha2 As String, ByVal texto As String, ByVal importes As String, _
                                  ByVal cantidad As Integer, ByVal alta As Integer, ByVal modificacion As Integer, ByVal baja As Integer, _
                                  ByVal codusuario As Long, ByVal codempresa As Long, ByVal cmd As SqlCommand)
        Insertar(cmd, "AUDITORIAMOVIMIENTO", "MODULO, SUCURSAL, DESCRIPCION1, DESCRIPCION2, MONEDA, COTIZACION1, COTIZACION2, FECHA1, FECHA2, " _
                 & "TEXTO, IMPORTES, CANTIDAD, ALTA, MODIFICACION, BAJA, CODUSUARIO, CODEMPRESA", modulo, sucursal, descripcion1, descripcion2, _
                 moneda, cotizacion1, cotizacion2, fecha1, fecha2, texto, importes, cantidad, alta, modificacion, baja, codusuario, codempresa)
    End Sub

    'Inserta una fila con FECGRA = GETDATE (); cada valor va como parámetro del campo del mismo orden
    Private Sub Insertar(ByVal cmd As SqlCommand, ByVal tabla As String, ByVal campos As String, ByVal ParamArray valores() As Object)
        Dim parametros() As String = campos.Split(","c).Select(Function(campo) "@" & campo.Trim()).ToArray()
        cmd.CommandText = "INSERT INTO " & tabla & " (" & campos & ", FECGRA) VALUES (" & String.Join(", ", parametros) & ", GETDATE ())"
        For i As Integer = 0 To valores.Length - 1
            cmd.Parameters.AddWithValue(parametros(i), If(valores(i), ""))
        Next
        cmd.ExecuteNonQuery()
        cmd.Parameters.Clear()
    End Sub

End Class
