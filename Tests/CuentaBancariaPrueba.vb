''' <summary>
''' Checks SentCuentaBancaria for companies 101 to 106, each seeded with Catalogo, which already
''' holds account "C&lt;e&gt;" of bank e. After each change the test reads CuentaBancaria and
''' AuditoriaTabla directly, and a failed change must leave neither data nor audit row. Insertar and
''' Modificar also run under en-US to show the opening date is stored day first whatever the thread
''' culture.
''' </summary>
Public Class CuentaBancariaPrueba

    Private ReadOnly cuentas As New SentCuentaBancaria.SentCuentaBancaria

    <Fact>
    Public Sub InsertarGuardaLaCuentaSinPlanYSuAuditoria()
        Catalogo(101)
        ' En un equipo con fechas mes/día la fecha de apertura se guarda igual
        EnCultura("en-US", Sub() Assert.True(cuentas.Insertar("N101", 101, "0", 101, 101, "Nueva", New Date(2026, 12, 25), 10, "Corriente", "", 1, 101)))
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM CuentaBancaria WHERE NUMCUENTA = 'N101' AND CODPLANCUENTA IS NULL AND SALDOMINIMO = 10 AND FECHAAPERTURA = '25/12/2026'")))
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM AuditoriaTabla WHERE CODEMPRESA = 101 AND CODIGO = 'N101' AND ALTA = 1")))
    End Sub

    <Fact>
    Public Sub InsertarRepetidaDevuelveFalseYDeshaceDatosYAuditoria()
        Catalogo(102)
        Assert.True(cuentas.Insertar("N102", 102, "102", 102, 102, "Nueva", New Date(2026, 12, 1), 0, "Corriente", "Bancos", 1, 102))
        ' The repeated number N102 must fail and leave exactly one account and one audit row for
        ' the company, so nothing of the second insert survives.
        Assert.False(cuentas.Insertar("N102", 102, "102", 102, 102, "Otra", New Date(2026, 12, 1), 0, "Corriente", "Bancos", 1, 102))
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM CuentaBancaria WHERE NUMCUENTA = 'N102' AND CODPLANCUENTA = 102")))
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM AuditoriaTabla WHERE CODEMPRESA = 102")))
    End Sub

    <Fact>
    Public Sub ModificarCambiaLaCuenta()
        Catalogo(103)
        ' La misma cuenta del mismo banco en otra empresa no cambia
        Valor("INSERT INTO CuentaBancaria VALUES ('C103', 103, 103, 103, 103, 'Otra empresa', '01/12/2026', 0, 1, 1030, GETDATE())")
        ' Plan "0" again clears CODPLANCUENTA, and only the row of company 103 may change.
        EnCultura("en-US", Sub() Assert.True(cuentas.Modificar("C103", 103, "0", 103, 103, "Cambiada", New Date(2026, 11, 20), 500, "Corriente", "", 1, 103)))
        Assert.Equal("Cambiada", Valor("SELECT DESCRIPCION FROM CuentaBancaria WHERE NUMCUENTA = 'C103' AND CODEMPRESA = 103 AND SALDOMINIMO = 500 AND CODPLANCUENTA IS NULL AND FECHAAPERTURA = '20/11/2026'"))
        Assert.Equal("Otra empresa", Valor("SELECT DESCRIPCION FROM CuentaBancaria WHERE NUMCUENTA = 'C103' AND CODEMPRESA = 1030"))
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM AuditoriaTabla WHERE CODEMPRESA = 103 AND MODIFICACION = 1")))
        ' Un plan de cuenta vacío no es un número: la modificación no se hace
        Assert.False(cuentas.Modificar("C103", 103, "", 103, 103, "Sin plan", New Date(2026, 11, 20), 500, "Corriente", "", 1, 103))
        Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM CuentaBancaria WHERE DESCRIPCION = 'Sin plan'")))
    End Sub

    <Fact>
    Public Sub EliminarBorraLaCuenta()
        Catalogo(104)
        ' Removes the catalogue account C104 and must record a BAJA audit row.
        Assert.True(cuentas.Eliminar("C104", 104, "C104", "Cuenta 104", "Corriente", "Bancos", 1, 104))
        Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM CuentaBancaria WHERE CODEMPRESA = 104")))
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM AuditoriaTabla WHERE CODEMPRESA = 104 AND BAJA = 1")))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigoDevuelveLasCuentasDeLaEmpresa()
        Catalogo(105)
        Dim dt As DataTable = cuentas.DsRecorrerCodigo(105).Tables(0)
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("C105", dt.Rows(0)("NUMCUENTA"))
        ' The bank code comes back under the lower-case name codbanco and as a numeric type, hence
        ' CDec.
        Assert.Equal(105D, CDec(dt.Rows(0)("codbanco")))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionDevuelveLaCuentaConSusDatos()
        Catalogo(106)
        ' The codes must come back resolved to the catalogue's names, and the opening date as
        ' dd/MM/yyyy text.
        Dim fila As DataRow = cuentas.DsRecorrerDescripcion("C106", 106, 106).Tables(0).Rows(0)
        Assert.Equal("Corriente", fila("DESTIPOCUENTA"))
        Assert.Equal("Bancos", fila("DESPLANCUENTA"))
        Assert.Equal("Guaraníes 106", fila("DESMONEDA"))
        Assert.Equal("Banco 106", fila("DESBANCO"))
        Assert.Equal("01/12/2026", fila("FECHAAPERTURA"))
    End Sub

End Class
