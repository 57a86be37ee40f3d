''' <summary>
''' Checks the deposit operations of SentCreditos against the shared database, counting rows with
''' SQL after each call. Each test seeds its own company, 301 to 313, with Catalogo and usually
''' registers a deposit through Depositar, whose key Credito then recovers as the company's highest
''' CODCREDITO. Modificar keeps the deposit's catalogue codes but changes its date, detail, cheque
''' and amounts, so edited rows can be told apart from inserted ones.
''' </summary>
Public Class CreditosPrueba

    Private ReadOnly creditos As New SentCreditos.SentCreditos

    ''' <summary>
    ''' The argument is everything after FROM, so "Creditos WHERE CODEMPRESA = 302" becomes SELECT
    ''' COUNT(*) FROM Creditos WHERE CODEMPRESA = 302.
    ''' </summary>
    Private Function Cuenta(ByVal sql As String) As Integer
        Return CInt(Valor("SELECT COUNT(*) FROM " & sql))
    End Function

    ''' <summary>
    ''' Edits the company's latest deposit with date 15/12/2026, detail "Modificado" and the given
    ''' cheque and note table; the "150" argument is what the modification test later finds in
    ''' EFECTIVO.
    ''' </summary>
    Private Function Modificar(ByVal e As Integer, ByVal numcheque As String, ByVal billetes As DataTable) As Boolean
        Return creditos.Modificar(Credito(e), "", "C" & e, e, e, e, e, "15/12/2026", "123", "80", "150", "1", "1", 1, e, "Modificado",
                                  e, e, Cheques(e, numcheque), billetes, "")
    End Function

    <Fact>
    Public Sub InsertarGuardaDepositoChequesBilletesYAuditoria()
        Catalogo(301)
        Assert.True(Depositar(301))
        Dim codigo As Long = Credito(301)
        Assert.Equal(1, Cuenta("Creditos WHERE CODEMPRESA = 301 AND FECHAVENTA IS NULL AND NROORDEN IS NULL AND CODEMPRESAORDEN IS NULL AND FECHA = '14/12/2026' AND IMPORTE = 100"))
        Assert.Equal(1, Cuenta("CreditosCheque WHERE NUMCHEQUE = 'CH1' AND CODCREDITO = " & codigo))
        Assert.Equal(1, Cuenta("DesgloseBillete D, DesgloseBilleteDetalle DD WHERE D.CODDESGLOSE = DD.CODDESGLOSE AND DD.IMPORTE = 50 AND CODCREDITO = " & codigo))
        Assert.Equal(1, Cuenta("DesgloseBillete D, DesgloseBilleteDet DD WHERE D.CODDESGLOSE = DD.CODDESGLOSE AND DD.CANTIDAD = 1 AND DD.IMPORTE = 50 AND CODCREDITO = " & codigo))
        Assert.Equal(1, Cuenta("AuditoriaMovimiento WHERE CODEMPRESA = 301 AND ALTA = 1 AND SUCURSAL = 'Central 301' AND MONEDA = 'Guaraníes 301'"))
    End Sub

    <Fact>
    Public Sub InsertarConFechaInvalidaNoDejaNada()
        Catalogo(302)
        ' The rejected date brings up a message box that would block the test, so the helper
        ' thread must be started first; it clicks the box's Accept button, polling every 100 ms
        ' for up to 30 seconds.
        CerrarMensaje()
        Assert.False(Depositar(302, "31/02/2026"))
        ' A failed insert must leave nothing behind: no deposit, no cheque link and no audit row.
        Assert.Equal(0, Cuenta("Creditos WHERE CODEMPRESA = 302"))
        Assert.Equal(0, Cuenta("CreditosCheque WHERE CODBANCO = 302"))
        Assert.Equal(0, Cuenta("AuditoriaMovimiento WHERE CODEMPRESA = 302"))
    End Sub

    <Fact>
    Public Sub ModificarCambiaDepositoChequesYDesgloseExistente()
        Catalogo(303)
        Depositar(303)
        ' This note table is read back from DsRecorrerBilletes instead of built with the
        ' CODDESGLOSE 0 rows of Billetes, so raising CANTIDAD to 3 must edit the stored breakdown,
        ' whose total becomes 3 × 50 = 150.
        Dim billetes As DataTable = creditos.DsRecorrerBilletes(Credito(303))
        billetes.Rows(0)("CANTIDAD") = 3
        Assert.True(Modificar(303, "CH2", billetes))
        Assert.Equal(1, Cuenta("Creditos WHERE CODEMPRESA = 303 AND DETALLE = 'Modificado' AND FECHA = '15/12/2026' AND EFECTIVO = 150"))
        ' Swapping CH1 for CH2 must replace the cheque link, not add one.
        Assert.Equal(1, Cuenta("CreditosCheque WHERE CODBANCO = 303"))
        Assert.Equal(1, Cuenta("CreditosCheque WHERE NUMCHEQUE = 'CH2' AND CODBANCO = 303"))
        Assert.Equal(1, Cuenta("DesgloseBilleteDet WHERE CODBILLETE = 303 AND CANTIDAD = 3 AND IMPORTE = 50"))
        Assert.Equal(1, Cuenta("DesgloseBilleteDetalle WHERE CODMONEDA = 303 AND IMPORTE = 150"))
        Assert.Equal(1, Cuenta("AuditoriaMovimiento WHERE CODEMPRESA = 303 AND MODIFICACION = 1"))
    End Sub

    <Fact>
    Public Sub ModificarSinBilletesQuitaElDesgloseYConBilletesNuevosLoCrea()
        Catalogo(304)
        Depositar(304)
        Dim desglose As String = "DesgloseBillete WHERE CODEMPRESA = 304 AND CODCREDITO = " & Credito(304)
        ' Billetes(304, 0) is an empty table with the columns, so the breakdown and its lines must
        ' go; the next edit, with a CODDESGLOSE 0 row, must create a new one with CANTIDAD 2.
        Assert.True(Modificar(304, "CH1", Billetes(304, 0)))
        Assert.Equal(0, Cuenta(desglose))
        Assert.Equal(0, Cuenta("DesgloseBilleteDet WHERE CODBILLETE = 304"))
        Assert.True(Modificar(304, "CH1", Billetes(304, 2)))
        Assert.Equal(1, Cuenta(desglose))
        Assert.Equal(1, Cuenta("DesgloseBilleteDet WHERE CODBILLETE = 304 AND CANTIDAD = 2"))
    End Sub

    <Fact>
    Public Sub EliminarBorraElDepositoConSusChequesYBilletes()
        Catalogo(305)
        Depositar(305)
        Dim codigo As Long = Credito(305)
        ' Eliminar gets the deposit's key with the company, amounts, account and date Depositar
        ' used, and must remove its cheque links and breakdown too, leaving a BAJA audit row.
        Assert.True(creditos.Eliminar(codigo, 305, 305, 305, "Depósito", 305, "1", "1", "C305", "100", "50", 305, "14/12/2026", 1, 305))
        Assert.Equal(0, Cuenta("Creditos WHERE CODEMPRESA = 305"))
        Assert.Equal(0, Cuenta("CreditosCheque WHERE CODCREDITO = " & codigo))
        Assert.Equal(0, Cuenta("DesgloseBillete WHERE CODCREDITO = " & codigo))
        Assert.Equal(0, Cuenta("DesgloseBilleteDet WHERE CODBILLETE = 305"))
        Assert.Equal(1, Cuenta("AuditoriaMovimiento WHERE CODEMPRESA = 305 AND BAJA = 1"))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigoDevuelveTodosParaNivelUnoYLosDeLaCajaParaOtros()
        Catalogo(306)
        Depositar(306)
        Depositar(306, caja:=3060)
        ' Level 1 lists both deposits of the company whatever their box; level 2 lists only those
        ' of box 3060, here the second deposit, whose key is the highest and comes back as text.
        Assert.Equal(2, creditos.DsRecorrerCodigo(306, 306, 1).Tables(0).Rows.Count)
        Dim dt As DataTable = creditos.DsRecorrerCodigo(306, 3060, 2).Tables(0)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(Credito(306).ToString(), dt.Rows(0)("CODCREDITO"))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionDevuelveElDeposito()
        Catalogo(307)
        Depositar(307)
        ' Dates come back as dd/MM/yyyy text, NULL order fields as "" rather than DBNull, and the
        ' collector code as its name.
        Dim fila As DataRow = creditos.DsRecorrerDescripcion(Credito(307), 307).Tables(0).Rows(0)
        Assert.Equal("Depósito", fila("DETALLE"))
        Assert.Equal("Cajero 307", fila("DESCOBRADOR"))
        Assert.Equal("14/12/2026", fila("FECHA"))
        Assert.Equal("", fila("FECHAVENTA"))
        Assert.Equal("", fila("NROORDEN"))
    End Sub

    <Fact>
    Public Sub DsRecorrerChequeDevuelveLosChequesDelDeposito()
        Catalogo(308)
        Depositar(308)
        Dim dt As DataTable = creditos.DsRecorrerCheque(Credito(308))
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("Librador 1", dt.Rows(0)("LIBRADOR"))
        Assert.Equal("20/12/2026", dt.Rows(0)("VENCIMIENTO"))
    End Sub

    <Fact>
    Public Sub DsRecorrerDatosChequeNoDevuelveChequesDepositados()
        Catalogo(309)
        ' CH1 is listed while undeposited and disappears once Depositar links it; CH2 stays, with
        ' its amount of 80.
        Assert.Equal(1, creditos.DsRecorrerDatosCheque(309, "CH1").Rows.Count)
        Depositar(309)
        Assert.Equal(0, creditos.DsRecorrerDatosCheque(309, "CH1").Rows.Count)
        Assert.Equal(80D, CDec(creditos.DsRecorrerDatosCheque(309, "CH2").Rows(0)("IMPORTE")))
    End Sub

    <Fact>
    Public Sub DsRecorrerDatosChequeSinDepositarDejaFueraLosDepositados()
        Catalogo(310)
        Depositar(310)
        ' An empty filter lists every undeposited cheque of the company, so of CH1 and CH2 only
        ' CH2 remains.
        Dim dt As DataTable = creditos.DsRecorrerDatosChequeSinDepositar(310, "")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("CH2", dt.Rows(0)("NUMCHEQUE"))
    End Sub

    <Fact>
    Public Sub DsRecorrerBilletesDevuelveElDesglose()
        Catalogo(311)
        Depositar(311)
        Dim fila As DataRow = creditos.DsRecorrerBilletes(Credito(311)).Rows(0)
        Assert.Equal("Billete de 50", fila("BILLETE"))
        ' VALOR was passed as the text "50,00" and must read back as 50; IMPORTE is 1 × 50.
        Assert.Equal(50D, CDec(fila("VALOR")))
        Assert.Equal(50D, CDec(fila("IMPORTE")))
    End Sub

    <Fact>
    Public Sub ConciliarPoneLaFechaDeConciliacion()
        Catalogo(312)
        Depositar(312)
        Dim detalle As DataTable = creditos.DsConciliar("", 312)
        Assert.Equal(1, detalle.Rows.Count)
        ' The caller adds the selection and date columns, as the form would, and marks the single
        ' pending row.
        detalle.Columns.Add("CONCILIAR", GetType(Boolean))
        detalle.Columns.Add("FECHACONCILIACION1", GetType(String))
        detalle.Rows(0)("CONCILIAR") = True
        detalle.Rows(0)("FECHACONCILIACION1") = "16/12/2026"
        Assert.True(New SentCreditos.SentCreditos().Conciliar("16/12/2026", detalle, "Banco 312", "C312", "16/12/2026", 1, 312))
        Assert.Equal(1, Cuenta("Creditos WHERE CODEMPRESA = 312 AND FECHACONCILIACION = '16/12/2026'"))
        Assert.Equal(0, creditos.DsConciliar("", 312).Rows.Count)
        Assert.Equal(1, Cuenta("AuditoriaMovimiento WHERE CODEMPRESA = 312 AND CANTIDAD = 1 AND MODULO = 'Conciliación de Depósitos'"))
    End Sub

    <Fact>
    Public Sub DesconciliarQuitaLaFechaDeConciliacion()
        Catalogo(313)
        Depositar(313)
        ' One batch marks the deposit reconciled and adds an imported line flagged 'S', which the
        ' undo must reset to NULL.
        Valor("UPDATE Creditos SET FECHACONCILIACION = '16/12/2026' WHERE CODEMPRESA = 313 INSERT INTO ImportarDatosDetalle VALUES ('313', 'S')")
        Dim detalle As DataTable = creditos.DsDesconciliar("", 313)
        Assert.Equal("16/12/2026", detalle.Rows(0)("FECHACONCILIACION"))
        detalle.Columns.Add("CONCILIAR", GetType(Boolean))
        detalle.Columns.Add("NUMBOLETA", GetType(Long))
        detalle.Rows(0)("CONCILIAR") = True
        detalle.Rows(0)("NUMBOLETA") = detalle.Rows(0)("NUMDEPOSITO")
        Assert.True(New SentCreditos.SentCreditos().Desconciliar(detalle, "Banco 313", "C313", "16/12/2026", 1, 313))
        Assert.Equal(1, Cuenta("Creditos WHERE CODEMPRESA = 313 AND FECHACONCILIACION IS NULL"))
        Assert.Equal(1, Cuenta("ImportarDatosDetalle WHERE COMPROBANTENRO = '313' AND REALIZADO IS NULL"))
        Assert.Equal(1, Cuenta("AuditoriaMovimiento WHERE CODEMPRESA = 313 AND MODULO = 'Desconciliación de Depósitos'"))
    End Sub

End Class
