''' <summary>
''' Checks SentTipoCuenta for companies 201 to 207 without Catalogo, since each test inserts its own
''' types. Insertar returns the new CODTIPOCUENTA, which is compared with the table-wide maximum, so
''' Prioridad and the other lookups read by that key without a company filter. The priority tests
''' expect a single type per company to keep PRIORIDAD "1": marking another clears it and stamps the
''' acting user on the cleared row.
''' </summary>
Public Class TipoCuentaPrueba

    Private ReadOnly tipos As New SentTipoCuenta.SentTipoCuenta

    Private Function Prioridad(ByVal codigo As Integer) As String
        Return Valor("SELECT PRIORIDAD FROM TipoCuenta WHERE CODTIPOCUENTA = " & codigo)
    End Function

    <Fact>
    Public Sub InsertarDevuelveLaNuevaClave()
        Dim codigo As Integer = tipos.Insertar("01", "Ahorro", "0", 1, 201)
        Assert.Equal(CInt(Valor("SELECT MAX(CODTIPOCUENTA) FROM TipoCuenta")), codigo)
        Assert.Equal("Ahorro", Valor("SELECT DESTIPOCUENTA FROM TipoCuenta WHERE CODEMPRESA = 201 AND CODTIPOCUENTA = " & codigo))
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM AuditoriaTabla WHERE CODEMPRESA = 201 AND ALTA = 1")))
    End Sub

    <Fact>
    Public Sub PrioridadUnoQuitaLaPreferenciaAnterior()
        Dim primero As Integer = tipos.Insertar("01", "A", "1", 1, 202)
        ' User 7's insert with priority "1" must demote the first type and stamp user 7 on it;
        ' Modificar, which names the type by its number "01" and company, then swaps the
        ' preference back.
        Dim segundo As Integer = tipos.Insertar("02", "B", "1", 7, 202)
        Assert.Equal("0", Prioridad(primero))
        Assert.Equal("1", Prioridad(segundo))
        Assert.Equal(7, CInt(Valor("SELECT CODUSUARIO FROM TipoCuenta WHERE CODTIPOCUENTA = " & primero)))
        Assert.Equal(-1, tipos.Modificar("01", "A", "1", 1, 202))
        Assert.Equal("1", Prioridad(primero))
        Assert.Equal("0", Prioridad(segundo))
    End Sub

    <Fact>
    Public Sub ModificarDevuelveMenosUno()
        tipos.Insertar("01", "Ahorro", "0", 1, 203)
        ' Modificar reports success with -1, not with a key or a Boolean.
        Assert.Equal(-1, tipos.Modificar("01", "Caja de ahorro", "0", 1, 203))
        Assert.Equal("Caja de ahorro", Valor("SELECT DESTIPOCUENTA FROM TipoCuenta WHERE CODEMPRESA = 203"))
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM AuditoriaTabla WHERE CODEMPRESA = 203 AND MODIFICACION = 1")))
    End Sub

    <Fact>
    Public Sub EliminarBorraElTipoYConUsuarioInvalidoNoBorraNada()
        Dim codigo As Integer = tipos.Insertar("01", "Ahorro", "0", 1, 204)
        ' With "x" as the user code Eliminar returns False and deletes nothing; with "1" the type
        ' goes and a BAJA audit row remains.
        Assert.False(tipos.Eliminar(codigo, "01", "Ahorro", "x", "204"))
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM TipoCuenta WHERE CODEMPRESA = 204")))
        Assert.True(tipos.Eliminar(codigo, "01", "Ahorro", "1", "204"))
        Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM TipoCuenta WHERE CODEMPRESA = 204")))
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM AuditoriaTabla WHERE CODEMPRESA = 204 AND BAJA = 1")))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigoDevuelveLosTiposDeLaEmpresa()
        Dim codigo As Integer = tipos.Insertar("01", "Ahorro", "0", 1, 205)
        Dim dt As DataTable = tipos.DsRecorrerCodigo(205).Tables(0)
        Assert.Equal(1, dt.Rows.Count)
        ' Both sides go through CDec because the column's numeric type need not be Integer.
        Assert.Equal(CDec(codigo), CDec(dt.Rows(0)("codTipoCuenta")))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionDevuelveElTipo()
        Dim codigo As Integer = tipos.Insertar("07", "Ahorro", "1", 1, 206)
        Dim fila As DataRow = tipos.DsRecorrerDescripcion(codigo, 206).Tables(0).Rows(0)
        ' The number comes back as text with its leading zero, "07".
        Assert.Equal("07", fila("numTipoCuenta"))
        Assert.Equal("Ahorro", fila("desTipoCuenta"))
        Assert.Equal("1", fila("PRIORIDAD"))
    End Sub

    <Fact>
    Public Sub ModificarprioriQuitaLaPreferencia()
        ' Priority "1" gives Modificarpriori a preference to clear; user 9 must then appear on the
        ' cleared row.
        Dim codigo As Integer = tipos.Insertar("01", "Ahorro", "1", 1, 207)
        ' En un equipo con fechas mes/día FECGRA toma la fecha de hoy
        EnCultura("en-US", Sub() Assert.True(tipos.Modificarpriori(9, 207)))
        Assert.Equal("0", Prioridad(codigo))
        Assert.Equal(9, CInt(Valor("SELECT CODUSUARIO FROM TipoCuenta WHERE CODTIPOCUENTA = " & codigo)))
        Assert.Equal(Date.Today, CDate(Valor("SELECT FECGRA FROM TipoCuenta WHERE CODTIPOCUENTA = " & codigo)).Date)
    End Sub

End Class
