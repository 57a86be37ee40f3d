''' <summary>
''' The library's example: what the forms do, in order. Company 1, user 1, the catalogue rows of
''' Datos.sql.
''' </summary>
Module Ejemplo

    ''' <summary>
    ''' Runs the steps in form order, each feeding the next: the key returned by tipos.Insertar
    ''' becomes the account's type, "1001-01" names the deposit's account, and the deposit's
    ''' CODCREDITO is read back from a listing.
    ''' </summary>
    Sub Main()
        Dim tipos As New SentTipoCuenta.SentTipoCuenta
        Dim cuentas As New SentCuentaBancaria.SentCuentaBancaria
        Dim creditos As New SentCreditos.SentCreditos

        ' The returned key is reused for the description lookup and as the bank account's type
        ' argument.
        Dim codTipo As Integer = tipos.Insertar("01", "Cuenta corriente", "1", 1, 1)
        Console.WriteLine("Tipo de cuenta creado: " & codTipo)
        Mostrar(tipos.DsRecorrerDescripcion(codTipo, 1).Tables(0))

        Console.WriteLine("Cuenta bancaria creada: " & cuentas.Insertar("1001-01", codTipo, "1", 1, 1, "Cuenta principal", New Date(2026, 12, 1), 0, "Cuenta corriente", "Bancos", 1, 1))
        Mostrar(cuentas.DsRecorrerDescripcion("1001-01", 1, 1).Tables(0))

        Dim cheques As New DataTable
        cheques.Columns.Add("CODBANCO", GetType(Long))
        cheques.Columns.Add("NUMCHEQUE", GetType(String))
        cheques.Rows.Add(1, "000123")
        ' Unlike the form-shaped table of Ayuda.Billetes, this one has no CODDESGLOSE column, and
        ' VALOR is held as text.
        Dim billetes As New DataTable
        billetes.Columns.Add("CODBILLETE", GetType(Long))
        billetes.Columns.Add("CANTIDAD", GetType(Long))
        billetes.Columns.Add("VALOR", GetType(String))
        billetes.Rows.Add(1, 2, "100.000")
        billetes.Rows.Add(2, 1, "50.000")
        Console.WriteLine("Depósito registrado: " & creditos.Insertar("1001-01", "", 1, 1, 1, 501, "14/12/2026", "1234567", "100000", "250000", "1", "1", 1, 1, "Depósito del día", 1, 1, cheques, billetes, ""))

        Dim depositos As DataTable = creditos.DsRecorrerCodigo(1, 1, 1).Tables(0)
        Mostrar(depositos)
        ' Takes the first row of the company-1 listing at level 1; it is the deposit just made
        ' only if that one is listed first, and an empty listing throws here.
        Dim codCredito As Long = depositos.Rows(0)("CODCREDITO")
        Mostrar(creditos.DsRecorrerDescripcion(codCredito, 1).Tables(0))
        Console.WriteLine("Cheques del depósito:")
        Mostrar(creditos.DsRecorrerCheque(codCredito))
        Console.WriteLine("Billetes del depósito:")
        Mostrar(creditos.DsRecorrerBilletes(codCredito))

        Dim pendientes As DataTable = creditos.DsConciliar("", 1)
        Console.WriteLine("Depósitos sin conciliar:")
        Mostrar(pendientes)
        ' The pending table comes back without selection columns, so the caller adds CONCILIAR and
        ' FECHACONCILIACION1 and marks every row, reconciling all pending deposits on 15/12/2026.
        pendientes.Columns.Add("CONCILIAR", GetType(Boolean))
        pendientes.Columns.Add("FECHACONCILIACION1", GetType(String))
        For Each fila As DataRow In pendientes.Rows
            fila("CONCILIAR") = True
            fila("FECHACONCILIACION1") = "15/12/2026"
        Next
        Console.WriteLine("Conciliación: " & creditos.Conciliar("15/12/2026", pendientes, "Banco Nacional", "1001-01", "15/12/2026", 1, 1))
        Console.WriteLine("Depósitos conciliados:")
        Mostrar(creditos.DsDesconciliar("", 1))
    End Sub

    ''' <summary>
    ''' Prints each row on one indented line as COLUMN=value pairs joined by commas; an empty table
    ''' prints nothing.
    ''' </summary>
    Sub Mostrar(ByVal tabla As DataTable)
        For Each fila As DataRow In tabla.Rows
            Dim campos As New List(Of String)
            For Each columna As DataColumn In tabla.Columns
                campos.Add(columna.ColumnName & "=" & fila(columna).ToString())
            Next
            Console.WriteLine("  " & String.Join(", ", campos))
        Next
    End Sub

End Module
