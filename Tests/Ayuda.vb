' The tests share one database: they run one at a time, and each uses its own company code, which
' is also the code of that company's catalogue rows.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Ayuda

    'Ejecuta SQL directamente en la base y devuelve el primer valor
    Function Valor(ByVal sql As String) As Object
        Dim abd As New BD.ABD
        Dim cnn As SqlConnection = abd.Abrir
        Try
            Return New SqlCommand(sql, cnn).ExecuteScalar()
        Finally
            abd.Cerrar(cnn)
        End Try
    End Function

    'Moneda, banco, plan, tipo de cuenta, cuenta "C<e>", tipo de crédito, sucursal, cobrador, caja,
    'billete, estado de cheque en cartera y los cheques recibidos CH1 y CH2 de la empresa e
    Sub Catalogo(ByVal e As Integer)
        Valor(String.Format("INSERT INTO Moneda VALUES ({0}, 'GS', 'Guaraníes {0}', {0}) " &
            "INSERT INTO Banco VALUES ({0}, '{0}', 'Banco {0}', {0}) " &
            "INSERT INTO PlanCuentas VALUES ({0}, '1.1', 'Bancos', {0}) " &
            "INSERT INTO TipoCuenta VALUES ({0}, '01', 'Corriente', '0', 1, {0}, GETDATE()) " &
            "INSERT INTO CuentaBancaria VALUES ('C{0}', {0}, {0}, {0}, {0}, 'Cuenta {0}', '01/12/2026', 0, 1, {0}, GETDATE()) " &
            "INSERT INTO TipoCredito VALUES ({0}, '01', 'Depósito', {0}) " &
            "INSERT INTO Sucursal VALUES ({0}, 'Central {0}', {0}) " &
            "INSERT INTO Cobrador VALUES ({0}, 'Cajero {0}') " &
            "INSERT INTO Caja VALUES ({0}, '1', {0}) " &
            "INSERT INTO Billetes VALUES ({0}, 'Billete de 50') " &
            "INSERT INTO EstadoCheque VALUES ({0}, '0', 'En cartera') " &
            "INSERT INTO ChequeRecibido VALUES ({0}, 'CH1', 'Librador 1', '20/12/2026', 100, {0}, {0}), ({0}, 'CH2', 'Librador 2', '21/12/2026', 80, {0}, {0})", e))
    End Sub

    Function Cheques(ByVal e As Integer, ByVal numcheque As String) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("CODBANCO", GetType(Long))
        dt.Columns.Add("NUMCHEQUE", GetType(String))
        dt.Rows.Add(e, numcheque)
        Return dt
    End Function

    'Desglose de billetes como lo arma el formulario; CODDESGLOSE 0 es un desglose nuevo
    Function Billetes(ByVal e As Integer, ByVal cantidad As Integer) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("CODDESGLOSE", GetType(Long))
        dt.Columns.Add("CODBILLETE", GetType(Long))
        dt.Columns.Add("CANTIDAD", GetType(Long))
        dt.Columns.Add("VALOR", GetType(String))
        If cantidad > 0 Then dt.Rows.Add(0, e, cantidad, "50,00")
        Return dt
    End Function

    'Registra un depósito de la empresa e con el cheque CH1 y un billete de 50
    Function Depositar(ByVal e As Integer, Optional ByVal fecha As String = "14/12/2026", Optional ByVal caja As Integer = 0) As Boolean
        Return New SentCreditos.SentCreditos().Insertar("C" & e, "", e, e, e, e, fecha, "123", "100", "50", "1", "1", 1, e, "Depósito",
                                                         e, If(caja = 0, e, caja), Cheques(e, "CH1"), Billetes(e, 1), "")
    End Function

    Function Credito(ByVal e As Integer) As Long
        Return Valor("SELECT MAX(CODCREDITO) FROM Creditos WHERE CODEMPRESA = " & e)
    End Function

    'Ejecuta la acción con la cultura dada, como en un equipo configurado así
    Sub EnCultura(ByVal nombre As String, ByVal accion As Action)
        Dim anterior As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(nombre)
        Try
            accion()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = anterior
        End Try
    End Sub

    'Cierra el próximo cuadro de mensaje con su botón Aceptar, como lo haría el usuario
    Sub CerrarMensaje()
        Dim hilo As New Threading.Thread(
            Sub()
                For i = 1 To 300
                    Threading.Thread.Sleep(100)
                    Try
                        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                            If f.AcceptButton IsNot Nothing Then
                                f.Invoke(Sub() CType(f.AcceptButton, Button).PerformClick())
                                Return
                            End If
                        Next
                    Catch ex As InvalidOperationException
                    End Try
                Next
            End Sub)
        hilo.IsBackground = True
        hilo.Start()
    End Sub

End Module
