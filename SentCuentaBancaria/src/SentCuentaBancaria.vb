' Keeps the CuentaBancaria table (bank accounts kept per company) in step with the user's changes
' and writes one audit row for each insert, update or delete. Insertar, Modificar and Eliminar
' each open a connection through BD.ABD and start a named ReadCommitted transaction. Each then
' runs its statement and the audit insert on the same command, so both rows are committed or
' rolled back together, and closes the connection in Finally. The two DsRecorrer methods read rows
' into a new DataSet without a transaction. Fields such as cnn, myTrans, sql, da and ds are shared
' by every method and reassigned on each call.
Imports System.Data.SqlClient
Public Class SentCuentaBancaria

    Dim sql As String
    Dim sentfuncion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    Dim myTrans As SqlTransaction
    Dim strFecha As String

    'Formato de fecha que acepta formatos dd/mm/aaaa
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Dim fecha As Date
    Dim b As Date

    'Método que realiza la inserción de datos en la tabla CuentaBancaria
    Public Function Insertar(ByVal numcuenta As String, _
                             ByVal CodTipoCuenta As Long, _
                             ByVal CodPlanCuenta As String, _
                             ByVal CodMoneda As Long, _
                             ByVal CodBanco As Long, _
                             ByVal descripcion As String, _
                             ByVal FECHAAPERTURA As Date, _
                             ByVal SaldoMinimo As Long, _
                             ByVal tipocuenta As String, _
                             ByVal plancuenta As String, _
                             ByVal codusuario As Integer, _
                             ByVal codempresa As Integer) As Boolean
        cnn = New SqlConnection
        Dim sqlconn As New BD.ABD
        cnn = sqlconn.Abrir
        Dim cmd As SqlCommand = cnn.CreateCommand()
        b = Date.Parse(Now.ToString(formato), formato)
        strFecha = CStr(b)

        ' Starts as the code string and is sent unchanged unless the check below replaces it with
        ' DBNull.
        Dim planCuentaValor As Object = CodPlanCuenta

        ' The transaction is named so that Rollback in the Catch block can refer to it by the same
        ' name.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CuentaBancariaInsertar")
        cmd.Connection = cnn
        ' SqlClient refuses to execute a command on a connection with an open local transaction
        ' unless the command carries that transaction.
        cmd.Transaction = myTrans
        Try
            ' The comparison converts the string to a number, so "0" or "00" means no ledger account
            ' and is stored as NULL; a code that is not a number fails here and returns False.
            If CodPlanCuenta = 0 Then
                planCuentaValor = DBNull.Value
            End If
            sql = ""
            ' Numeric codes are written straight into the text, while account number, ledger code,
            ' description and date go as parameters, so quotes in a description cannot break the
            ' statement. The stored fecgra comes from the server's GETDATE(), not from b or
            ' strFecha.
            sql = "INSERT INTO CuentaBancaria (numcuenta, codtipocuenta, codplancuenta, codmoneda, codbanco, descripcion, fechaapertura, " _
             & "saldominimo, codusuario, codempresa,  fecgra) " _
             & " VALUES ( @numcuenta ," _
             & " " & CodTipoCuenta & "," _
             & " @codplancuenta," _
             & " " & CodMoneda & " ," _
             & " " & CodBanco & "," _
             & " @descripcion, " _
             & " @fechaapertura," _
             & " " & SaldoMinimo & ", " _
             & " " & codusuario & " ," _
             & " " & codempresa & "," _
             & " GETDATE ())"
            cmd.CommandText = sql
            ' If() turns a Nothing argument into an empty string, so the parameter always has a
            ' value.
            cmd.Parameters.AddWithValue("@numcuenta", If(numcuenta, ""))
            cmd.Parameters.AddWithValue("@codplancuenta", planCuentaValor)
            cmd.Parameters.AddWithValue("@descripcion", If(descripcion, ""))
            ' Sent as a typed date, so no es-PY text parsing is involved in what is stored.
            cmd.Parameters.AddWithValue("@fechaapertura", FECHAAPERTURA)
            cmd.ExecuteNonQuery()
            ' The same command, still bound to this transaction, is passed to the audit insert
            ' below. Clearing it leaves none of this statement's parameters attached.
            cmd.Parameters.Clear()

            'Inserta el registro en la tabla de auditoria
            auditoria.InsertarTabla("Cuenta Bancaria", numcuenta, descripcion & " Tipo de Cuenta = " & tipocuenta & " Plan de Cuenta = " & plancuenta, 1, 0, 0, codusuario, codempresa, cmd)

            ' Commit runs only after both the account row and the audit row succeed. If the audit
            ' insert throws, the Catch block undoes the account insert as well.
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("CuentaBancariaInsertar")
            Catch ex1 As SqlException
                ' Only a SqlException raised by the rollback itself is handled. While the
                ' transaction still has a connection it returns quietly; otherwise the user sees
                ' the message box.
                If Not myTrans.Connection Is Nothing Then
                    Return False
                Else
                    MsgBox(ex1.Message, MsgBoxStyle.Critical, "Error en SQL")
                End If
            End Try
            ' Every failure path reports False to the caller. The exception itself is not passed
            ' on.
            Return False
        Finally
            ' Runs on success and failure alike, after the Return value has been chosen.
            sqlconn.Cerrar(cnn)
        End Try
    End Function

    'Método que realiza la eliminación de datos en la tabla
    Public Function Eliminar(ByVal valor_del_nro_de_cuenta As String, ByVal valor_codigo_banco As Long, ByVal numcuenta As String, _
                             ByVal descripcion As String, ByVal tipocuenta As String, ByVal plancuenta As String, ByVal codusuario As Long, _
                             ByVal CODEMPRESA As Integer) _
                             As Boolean
        cnn = New SqlConnection
        Dim sqlconn As New BD.ABD
        cnn = sqlconn.Abrir
        Dim cmd As SqlCommand = cnn.CreateCommand()
        b = Date.Parse(Now.ToString(formato), formato)
        strFecha = CStr(b)
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CuentaBancariaEliminar")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' A row is identified by account number, bank and company together, so the same number
            ' under another bank or company is untouched.
            sql = "DELETE FROM CuentaBancaria WHERE NUMCUENTA = @valor_del_nro_de_cuenta AND CODBANCO = " & valor_codigo_banco & " AND CODEMPRESA = " & CODEMPRESA & ""
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@valor_del_nro_de_cuenta", If(valor_del_nro_de_cuenta, ""))
            cmd.ExecuteNonQuery()
            ' The affected-row count is not checked. Deleting an account that does not exist still
            ' writes an audit row, commits and returns True. The audit flags here are 0,0,1,
            ' against 1,0,0 in Insertar and 0,1,0 in Modificar.
            cmd.Parameters.Clear()

            'Inserta el registro en la tabla de auditoria
            auditoria.InsertarTabla("Cuenta Bancaria", numcuenta, descripcion & " Tipo de Cuenta = " & tipocuenta & " Plan de Cuenta = " & plancuenta, 0, 0, 1, codusuario, CODEMPRESA, cmd)

            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("CuentaBancariaEliminar")
            Catch ex1 As SqlException
                ' Unlike Insertar, no message is shown. The result is False either way.
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            sqlconn.Cerrar(cnn)
        End Try
    End Function

    'Método que realiza la modificación de datos en la tabla
    Public Function Modificar(ByVal numcuenta As String, ByVal codtipocuenta As Long, ByVal codplancuenta As String, ByVal codmoneda As Long, _
                              ByVal codbanco1 As Long, ByVal Descripcion As String, ByVal Fechaapertura As DateTime, ByVal saldominimo As Long, _
                              ByVal tipocuenta As String, ByVal plancuenta As String, ByVal codusuario As Long, ByVal codempresa As Long) As Boolean
        cnn = New SqlConnection
        Dim sqlconn As New BD.ABD
        cnn = sqlconn.Abrir
        Dim cmd As SqlCommand = cnn.CreateCommand()
        b = Date.Parse(Now.ToString(formato), formato)
        strFecha = CStr(b)
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CuentaBancariaModificar")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        ' Same rule as in Insertar: a code that compares equal to 0 is stored as NULL.
        Dim planCuentaValor As Object = codplancuenta
        Try
            If codplancuenta = 0 Then
                planCuentaValor = DBNull.Value
            End If
            sql = ""
            ' The row is found by account number, bank and company. codbanco1 is both the new
            ' value and the key, so this method never moves an account to another bank.
            sql = "UPDATE CuentaBancaria SET " _
             & "CODUSUARIO = " & codusuario & ", CODEMPRESA = " & codempresa & ", " _
             & "codtipocuenta = " & codtipocuenta & ", codplancuenta = @codplancuenta, codmoneda = " & codmoneda & ", " _
             & "codbanco = " & codbanco1 & ", " _
             & " descripcion = @descripcion , " _
             & "fechaapertura = @fechaapertura, saldominimo = " & saldominimo & ", " _
             & " FECGRA = GETDATE ()  WHERE numcuenta = @numcuenta AND Codbanco = " & codbanco1 & " AND CODEMPRESA = " & codempresa & " "
            ' CODEMPRESA is also in the WHERE, so setting it leaves the value unchanged. numcuenta
            ' is used only as a key and is never updated. For example, numcuenta "123", codbanco1
            ' 5 and codempresa 2 change only the row keyed (123, 5, 2).
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@codplancuenta", planCuentaValor)
            cmd.Parameters.AddWithValue("@descripcion", If(Descripcion, ""))
            cmd.Parameters.AddWithValue("@numcuenta", If(numcuenta, ""))
            cmd.Parameters.AddWithValue("@fechaapertura", Fechaapertura)
            ' As in Eliminar, an update matching no row still commits, audits and returns True.
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            'Inserta el registro en la tabla de auditoria
            auditoria.InsertarTabla("Cuenta Bancaria", numcuenta, Descripcion & " Tipo de Cuenta = " & tipocuenta & " Plan de Cuenta = " & plancuenta, 0, 1, 0, codusuario, codempresa, cmd)

            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("CuentaBancariaModificar")
            Catch ex1 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            sqlconn.Cerrar(cnn)
        End Try
    End Function

    'Método que realiza la busqueda de datos en la tabla
    Public Function DsRecorrerCodigo(cod_empresa As Long) As DataSet
        cnn = New SqlConnection
        Dim abd = New BD.ABD()
        cnn = abd.Abrir()
        da = New SqlDataAdapter
        ' RTRIM removes trailing padding so the returned numbers compare equal to typed input.
        ' Each row gives the (account number, bank) pair that DsRecorrerDescripcion takes as its
        ' key.
        da = New SqlDataAdapter("SELECT RTRIM(NUMCUENTA) As NUMCUENTA, codbanco FROM CUENTABANCARIA WHERE CODEMPRESA = " & cod_empresa & "", cnn)
        ds = New DataSet
        Try
            ' An exception from Fill reaches the caller, but only after Finally has closed the
            ' connection.
            da.Fill(ds)
        Finally
            abd.Cerrar(cnn)
        End Try
        ' The result has a single table, Tables(0), which is empty when the company has no
        ' accounts.
        Return ds
    End Function


    Public Function DsRecorrerDescripcion(codigo_de_busqueda As String, codigo_busqueda2 As Long, ByVal codigo_empresa As Long) As DataSet
        cnn = New SqlConnection
        Dim abd = New BD.ABD()
        cnn = abd.Abrir()
        da = New SqlDataAdapter
        sql = ""

        ' The ledger columns come from correlated subqueries filtered by company and wrapped in
        ' isnull(...,''). An account with a NULL or unmatched codplancuenta therefore still
        ' returns a row, with empty strings. TipoCuenta, Moneda and Banco are inner-joined through
        ' the WHERE, so an account lacking any of those matches yields no row. FECHAAPERTURA is
        ' returned as dd/mm/yyyy text (style 103), not as a date.
        sql = " SELECT RTRIM(CB.NUMCUENTA) AS NUMCUENTA, rtrim(TC.CODTIPOCUENTA) AS CODTIPOCUENTA, rtrim(TC.DESTIPOCUENTA) AS DESTIPOCUENTA, rtrim(TC.NUMTIPOCUENTA) AS NUMTIPOCUENTA, isnull(rtrim(cast((SELECT RTRIM(PLA.CODPLANCUENTA) AS CodPlanCuenta FROM PLANCUENTAS PLA WHERE cb.Codplancuenta = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = " & codigo_empresa & ") as varchar(40))),'') AS CODPLANCUENTA, isnull(rtrim(cast((SELECT RTRIM(PLA.NUMPLANCUENTA) AS NumPlanCuenta FROM PLANCUENTAS PLA WHERE cb.Codplancuenta = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = " & codigo_empresa & ") as varchar(40))),'') AS NUMPLANCUENTA, isnull(rtrim(cast((SELECT RTRIM(PLA.DESPLANCUENTA) AS DesPlanCuenta FROM PLANCUENTAS PLA WHERE cb.Codplancuenta = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = " & codigo_empresa & ") as varchar(40))),'') AS DESPLANCUENTA, rtrim(M.CODMONEDA) AS CODMONEDA, rtrim(M.DESMONEDA) AS DESMONEDA, rtrim(M.NUMMONEDA) AS NUMMONEDA, rtrim(B.CODBANCO) AS CODBANCO, rtrim(B.DESBANCO) AS DESBANCO, rtrim(B.NUMBANCO) AS NUMBANCO, rtrim(CB.DESCRIPCION) AS DESCRIPCION, CONVERT(VARCHAR(10),CB.FECHAAPERTURA,103) AS FECHAAPERTURA,(CB.SALDOMINIMO) AS SALDOMINIMO FROM TipoCuenta TC, CuentaBancaria CB, Moneda M, Banco B WHERE(CB.NUMCUENTA= @codigo_de_busqueda And CB.CODBANCO = " & codigo_busqueda2 & " AND  CB.CODEMPRESA = '" & codigo_empresa & "') AND TC.CODTIPOCUENTA = CB.CODTIPOCUENTA AND CB.CODMONEDA = M.CODMONEDA AND B.CODBANCO = CB.CODBANCO "

        da = New SqlDataAdapter(sql, cnn)
        ' Only the account number is a parameter. Bank and company codes are already in the SQL
        ' text.
        da.SelectCommand.Parameters.AddWithValue("@codigo_de_busqueda", If(codigo_de_busqueda, ""))
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            abd.Cerrar(cnn)
        End Try
        ' When no account matches, Tables(0) exists but has zero rows.
        Return ds
    End Function

End Class
