''' <summary>
''' Lookups shared by the Sent classes. Each call opens and closes its own connection through
''' BD.ABD, so it runs outside the caller's transaction. Table and column names come from the
''' callers' code; every value is a parameter.
''' </summary>
Public Class Funcion

    'Devuelve el mayor valor del campo en la tabla, 0 si la tabla está vacía
    Public Function Maximo(ByVal campo As String, ByVal tabla As String) As Long
        Return Escalar("SELECT ISNULL(MAX(" & campo & "),0) FROM " & tabla)
    End Function

    'Indica si la empresa tiene una fila marcada con prioridad '1'
    Public Function ExistePrioridad(ByVal tabla As String, ByVal campoCodigo As String, ByVal codempresa As Long, _
                                    ByVal campoEmpresa As String, ByVal campoPrioridad As String) As Boolean
        Return Escalar("SELECT COUNT(" & campoCodigo & ") FROM " & tabla & " WHERE " & campoEmpresa & " = @codempresa AND " & campoPrioridad & " = '1'", _
                       New SqlParameter("@codempresa", codempresa)) > 0
    End Function

    'Quita la prioridad '1' de las filas de la empresa, registrando usuario y fecha
    Public Sub EstablerPrioridad(ByVal tabla As String, ByVal codusuario As Long, ByVal codempresa As Long, ByVal campoUsuario As String, _
                                 ByVal campoFecha As String, ByVal campoEmpresa As String, ByVal campoPrioridad As String)
        Escalar("UPDATE " & tabla & " SET " & campoUsuario & " = @codusuario, " & campoFecha & " = GETDATE (), " & _
                campoPrioridad & " = '0' WHERE " & campoPrioridad & " = '1' AND " & campoEmpresa & " = @codempresa", _
                New SqlParameter("@codusuario", codusuario), New SqlParameter("@codempresa", codempresa))
    End Sub

    'Devuelve la descripción del código en la empresa, "" si no existe
    Public Function Descripcion_Tabla(ByVal campoDescripcion As String, ByVal tabla As String, ByVal campoCodigo As String, _
                                      ByVal codigo As Long, ByVal codempresa As Long) As String
        Dim valor As Object = Escalar("SELECT RTRIM(" & campoDescripcion & ") FROM " & tabla & " WHERE " & campoCodigo & " = @codigo AND CODEMPRESA = @codempresa", _
                                      New SqlParameter("@codigo", codigo), New SqlParameter("@codempresa", codempresa))
        If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
        Return valor
    End Function

    'Ejecuta la sentencia en una conexión propia y devuelve el primer valor
    Private Function Escalar(ByVal sql As String, ByVal ParamArray parametros() As SqlParameter) As Object
        Dim abd As New BD.ABD
        Dim cnn As SqlConnection = abd.Abrir
        Try
            Dim cmd As New SqlCommand(sql, cnn)
            cmd.Parameters.AddRange(parametros)
            Return cmd.ExecuteScalar()
        Finally
            abd.Cerrar(cnn)
        End Try
    End Function

End Class
