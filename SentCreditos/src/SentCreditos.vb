Imports System.Data.SqlClient

''' <summary>
''' Data access for deposit credits (CREDITOS), the cheques linked to them and their banknote
''' breakdowns. Each public method opens its own connection through BD.ABD and closes it in a
''' Finally block. The connection, command, adapter, transaction and SQL text live in shared fields,
''' so every call overwrites what the previous call left there.
''' </summary>
Public Class SentCreditos
    ''' <summary>
    ''' Scratch SQL text that every method rebuilds from scratch before it executes.
    ''' </summary>
    Dim sql As String

    ''' <summary>
    ''' Supplies Maximo, which yields the next credit code, and Descripcion_Tabla, which turns codes
    ''' into readable names for the audit text.
    ''' </summary>
    Private sentfuncion As New Funcion.Funcion
    ''' <summary>
    ''' The audit row is written through the caller's command, so it commits or rolls back together
    ''' with the data changes.
    ''' </summary>
    Dim auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Only the conciliation and lookup methods use this field; Insertar, Eliminar and Modificar
    ''' declare a local cmd that hides it.
    ''' </summary>
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection

    'transaccion
    Dim myTrans As SqlTransaction

    'PARA LAS FECHAS
    Dim strFecha As String
    ''' <summary>
    ''' Paraguayan Spanish culture, used to format the current time and parse it back into b.
    ''' </summary>
    Dim formato As New Globalization.CultureInfo("es-PY", True)
    Dim fecha, b As Date


    ''' <summary>
    ''' Replaced by a new table on each DsConciliar call, so earlier results held by a caller are
    ''' not touched.
    ''' </summary>
    Dim dtCodigo As New DataTable
    ''' <summary>
    ''' Same lifecycle as dtCodigo, but for DsDesconciliar.
    ''' </summary>
    Dim dtCodigoD As New DataTable
    ''' <summary>
    ''' Shared loop index for Conciliar and Desconciliar; its name is also the suffix of each
    ''' reconciliation-date parameter.
    ''' </summary>
    Dim i As Integer

    ''' <summary>
    ''' Reused across calls: DsRecorrerCheque clears its rows and refills it, then returns this same
    ''' object, so a table a caller received earlier is emptied by the next call.
    ''' </summary>
    Dim dtCheques As New DataTable("CHEQUES")
    ''' <summary>
    ''' Shared by DsRecorrerDatosCheque and DsRecorrerDatosChequeSinDepositar; calling either one
    ''' clears the table the other returned.
    ''' </summary>
    Dim dtDatosCheque As New DataTable("DATOSCHEQUE")
    ''' <summary>
    ''' Filled by DsRecorrerBilletes. Insertar and Modificar take a parameter with the same name,
    ''' which hides this field inside them.
    ''' </summary>
    Dim dtBilletes As New DataTable("BILLETES")

    ''' <summary>
    ''' Saves the credit header, then one CREDITOSCHEQUE link per dtDetalle row, then an optional
    ''' banknote breakdown, then the audit row, all in one transaction. Returns True only after the
    ''' commit. Any failure shows a message box, rolls back and returns False.
    ''' </summary>
    Public Function Insertar(ByVal numcuenta As String, ByVal FechaVenta As String, ByVal CodMoneda As Long, ByVal CodBanco As Long, ByVal CodTipoCredito As Long, ByVal numdeposito As Long, ByVal FECHA As String, _
                             ByVal numcedula As String, ByVal Importe As String, ByVal efectivo As String, ByVal cotizacion1 As String, _
                             ByVal cotizacion2 As String, ByVal codusuario As Integer, ByVal codempresa As Integer, ByVal detalle As String, _
                             ByVal codsucursal As Long, ByVal numcaja As Long, ByVal dtDetalle As DataTable, ByVal dtBilletes As DataTable, _
                             ByVal nroOrdenPago As String) As Boolean

        Dim iFilas As Integer
        Dim CodDesglose As Long
        Dim tot As String
        Dim codEmpresaOrden As String

        ' This SqlConnection is discarded at once; Abrir must return an open connection, because
        ' BeginTransaction below needs one.
        cnn = New SqlConnection

        Dim conec As New BD.ABD

        cnn = conec.Abrir

        'creamos el objeto comand
        Dim cmd As SqlCommand = cnn.CreateCommand

        'obtener el codigo de creditos
        Dim codigo As Long
        ' The new key is MAX(codcredito)+1 and is read before the transaction starts. Example: if
        ' the highest code is 120, this credit gets 121, and the cheque and breakdown rows below
        ' reuse that same 121.
        codigo = sentfuncion.Maximo("codcredito", "Creditos") + 1

        ' Formatting Now with the culture and parsing it back yields a Date truncated to whole
        ' seconds; strFecha then receives its string form.
        b = Date.Parse(Now.ToString(formato), formato)
        strFecha = b

        ' The transaction is named, so Rollback can refer to it by the same name
        ' "CreditosInsertar".
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CreditosInsertar")
        cmd.Connection = cnn
        ' SqlClient refuses to run a command on a connection with a pending local transaction
        ' unless the command is enlisted in it.
        cmd.Transaction = myTrans

        ' Val returns 0 for "", for text that does not start with digits and for "0", so any of
        ' these means no payment order. The literal text "NULL" is later spliced into the SQL for
        ' CODEMPRESAORDEN and becomes DBNull for @NROORDEN. Example: "15" keeps the order and sets
        ' codEmpresaOrden to the company code.
        If Val(nroOrdenPago) = 0 Then
            nroOrdenPago = "NULL"
            codEmpresaOrden = "NULL"
        Else
            ' Implicit Integer-to-String conversion; the value is concatenated into the SQL as a
            ' bare number.
            codEmpresaOrden = codempresa
        End If

        Try
            sql = ""
            'GUARDA LA CREDITOS
            sql = "INSERT INTO CREDITOS (CODCREDITO, NUMCUENTA, CODMONEDA, CODTIPOCREDITO, NUMDEPOSITO, FECHA, FECHAVENTA, NUMCEDULA, " & _
                  "IMPORTE, EFECTIVO, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, FECGRA, CODBANCO,NUMCAJA,DETALLE, NROORDEN, CODEMPRESAORDEN) " & _
                  " VALUES ( " & codigo & " , @NUMCUENTA, " & CodMoneda & " , " & CodTipoCredito & ", " & numdeposito & ", @FECHA,"

            ' In VB, Nothing compares equal to "", so a missing sale date also takes the branch
            ' that writes NULL.
            If FechaVenta <> "" Then
                sql = sql & "@FECHAVENTA, @NUMCEDULA, @IMPORTE, @EFECTIVO, " & _
                      " @COTIZACION1, @COTIZACION2, " & codusuario & " ," & codempresa & ", " & _
                      "GETDATE (), " & CodBanco & "," & numcaja & ", @DETALLE, @NROORDEN, " & codEmpresaOrden & ")"
                ' @FECHAVENTA is added only in the branch whose SQL references it.
                cmd.Parameters.AddWithValue("@FECHAVENTA", FechaVenta)
            Else
                sql = sql & "NULL, @NUMCEDULA, @IMPORTE, @EFECTIVO, " & _
                      " @COTIZACION1, @COTIZACION2, " & codusuario & " ," & codempresa & ", " & _
                      "GETDATE (), " & CodBanco & "," & numcaja & ", @DETALLE, @NROORDEN, " & codEmpresaOrden & ")"

            End If

            cmd.CommandText = sql
            ' If(x, "") sends an empty string in place of Nothing, because SqlClient reports a
            ' parameter whose Value is null as not supplied. All these values go as strings, and
            ' SQL Server converts them to the column types.
            cmd.Parameters.AddWithValue("@NUMCUENTA", If(numcuenta, ""))
            cmd.Parameters.AddWithValue("@FECHA", If(FECHA, ""))
            cmd.Parameters.AddWithValue("@NUMCEDULA", If(numcedula, ""))
            cmd.Parameters.AddWithValue("@DETALLE", If(detalle, ""))
            cmd.Parameters.AddWithValue("@IMPORTE", If(Importe, ""))
            cmd.Parameters.AddWithValue("@EFECTIVO", If(efectivo, ""))
            cmd.Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
            cmd.Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
            ' CObj gives both branches of If the type Object, so DBNull and a String can share one
            ' expression.
            cmd.Parameters.AddWithValue("@NROORDEN", If(nroOrdenPago = "NULL", CObj(DBNull.Value), nroOrdenPago))
            cmd.ExecuteNonQuery()
            ' Clearing the parameters lets each later statement reuse names such as @EFECTIVO
            ' without a duplicate-parameter error.
            cmd.Parameters.Clear()

            'CHEQUES

            For iFilas = 0 To dtDetalle.Rows.Count - 1
                ' Each cheque runs as its own batch inside the transaction, so each MAX+1 sees the
                ' row inserted just before it. Example: if the max CODAFECTADA is 40, three
                ' cheques get 41, 42 and 43. The dtDetalle rows must have CODBANCO and NUMCHEQUE
                ' columns.
                sql = " DECLARE @CODAFECTADA NUMERIC(18) SET @CODAFECTADA = (SELECT ISNULL(MAX(CODAFECTADA),0) FROM CREDITOSCHEQUE) " & _
                      " + 1 INSERT INTO CREDITOSCHEQUE(CODAFECTADA, CODCREDITO, CODBANCO, NUMCHEQUE) VALUES (@CODAFECTADA, " & codigo & ", " & dtDetalle.Rows(iFilas).Item("CODBANCO") & ", @NUMCHEQUE) "
                cmd.CommandText = sql
                ' ToString turns a DBNull cheque number into an empty string instead of failing.
                cmd.Parameters.AddWithValue("@NUMCHEQUE", dtDetalle.Rows(iFilas).Item("NUMCHEQUE").ToString)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next
            sql = ""

            'BILLETES
            If dtBilletes.Rows.Count > 0 Then

                ' One batch creates the breakdown header, writes a single totals row holding the
                ' whole cash amount, and selects the new CODDESGLOSE back. Example: if the max
                ' CODDESGLOSE is 7, this breakdown becomes 8.
                sql = sql & "DECLARE @CODDESGLOSE NUMERIC(9) " & _
                      " SET @CODDESGLOSE = (SELECT ISNULL(MAX(CODDESGLOSE),0) + 1 FROM DESGLOSEBILLETE) " & _
                      " INSERT INTO DESGLOSEBILLETE (CODDESGLOSE, CODCREDITO, CODEMPRESA, CODUSUARIO, FECGRA) " & _
                      " VALUES(@CODDESGLOSE, " & codigo & ", " & codempresa & ", " & codusuario & ", GETDATE()) " & _
                      " INSERT INTO DESGLOSEBILLETEDETALLE (CODDESGLOSE, CODMONEDA, IMPORTE) " & _
                      " VALUES(@CODDESGLOSE, " & CodMoneda & ", @EFECTIVO ) " & _
                      " SELECT @CODDESGLOSE  AS CODDESGLOSE "


                cmd.CommandText = sql
                ' Re-added because the parameters were cleared after the cheque loop.
                cmd.Parameters.AddWithValue("@EFECTIVO", If(efectivo, ""))
                ' The batch returns exactly one row; the loop keeps the last CODDESGLOSE it reads.
                dr = cmd.ExecuteReader
                While dr.Read
                    CodDesglose = dr("CODDESGLOSE")
                End While
                sql = ""

                For iFilas = 0 To dtBilletes.Rows.Count - 1
                    ' VALOR arrives in Paraguayan format, with dots for thousands and a comma for
                    ' decimals. Example: "1.000,50" becomes "1000.50", and "100.000" becomes
                    ' "100000". A DBNull VALOR throws here and rolls back the whole insert.
                    tot = dtBilletes.Rows(iFilas).Item("VALOR")
                    tot = tot.Replace(".", "")
                    tot = tot.Replace(",", ".")
                    ' Row-indexed names (@CODBILLETE0, @CANTIDAD0, @VALOR0, @CODBILLETE1, and so
                    ' on) let every line go into one batch. The leftover @EFECTIVO stays attached
                    ' but this batch does not reference it.
                    sql = sql & "INSERT INTO DESGLOSEBILLETEDET(CODDESGLOSE, CODMONEDA, CODBILLETE, CANTIDAD, IMPORTE) " & _
                                " VALUES (" & CodDesglose & ", " & CodMoneda & ", @CODBILLETE" & iFilas & ",  @CANTIDAD" & iFilas & ", @VALOR" & iFilas & "  )"
                    cmd.Parameters.AddWithValue("@CODBILLETE" & iFilas, dtBilletes.Rows(iFilas).Item("CODBILLETE"))
                    cmd.Parameters.AddWithValue("@CANTIDAD" & iFilas, dtBilletes.Rows(iFilas).Item("CANTIDAD"))
                    cmd.Parameters.AddWithValue("@VALOR" & iFilas, tot)

                Next
                ' The reader must be closed before the next execute, because the connection can
                ' hold only one open reader.
                dr.Close()

                cmd.CommandText = sql
                ' All banknote lines go to the server in a single round trip.
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()

            End If

            ' The audit call receives cmd and so writes inside this transaction. Its four numeric
            ' flags are 0,1,0,0 here, against 0,0,0,1 in Eliminar and 0,0,1,0 in Modificar.
            auditoria.InsertarMovimiento("Depósitos", sentfuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL",
                                         codsucursal, codempresa), "Tipo Crédito = " & sentfuncion.Descripcion_Tabla("DESTIPOCREDITO", "TIPOCREDITO",
                                         "CODTIPOCREDITO", CodTipoCredito, codempresa) & " Detalle = " & detalle,
                                         numdeposito & " Cuenta = " & numcuenta & " Banco = " & sentfuncion.Descripcion_Tabla("DESBANCO", "BANCO", "CODBANCO",
                                         CodBanco, codempresa), sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", CodMoneda, codempresa),
                                         cotizacion1, cotizacion2, FECHA, FECHA, "", "Importe Cheque = " & Importe & " Importe efectivo = " & efectivo,
                                         0, 1, 0, 0, codusuario, codempresa, cmd)

            ' The commit comes after the audit, so a failing audit write undoes the credit as
            ' well.
            myTrans.Commit()
            Return True

        Catch ex As Exception
            ' The full exception text is shown, and the message box blocks until dismissed, before
            ' the rollback runs.
            MsgBox(ex.ToString)
            Try
                ' Only a SqlException from Rollback is caught here. Any other exception thrown by
                ' Rollback leaves the function once Finally has run.
                myTrans.Rollback("CreditosInsertar")
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False


        Finally
            ' Runs on success, on failure and on early return alike.
            conec.Cerrar(cnn)

        End Try

    End Function
    ''' <summary>
    ''' Deletes a credit and everything hanging from it in one batch, then writes the audit row.
    ''' Every parameter except the key and CODEMPRESA is used only for the audit text.
    ''' </summary>
    Public Function Eliminar(ByVal valor_de_la_clave_primaria As String, ByVal codsucursal As Long, ByVal codtipocredito As Long,
                            ByVal numdeposito As Long, ByVal detalle As String, ByVal codmoneda As Long, ByVal cotizacion1 As String,
                             ByVal cotizacion2 As String, ByVal numcuenta As String, ByVal importe As String, ByVal efectivo As String,
                             ByVal codbanco As Long, ByVal fechamovimiento As String, ByVal codusuario As Long, CODEMPRESA As Integer) As Boolean
        cnn = New SqlConnection

        Dim conec As New BD.ABD

        cnn = conec.Abrir

        'creamos el objeto comand
        Dim cmd As SqlCommand = cnn.CreateCommand

        b = Date.Parse(Now.ToString(formato), formato)
        strFecha = b
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CreditosEliminar")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try
            sql = ""
            ' DESGLOSEBILLETE is deleted after its detail tables because their subqueries look up
            ' CODDESGLOSE through it. If a credit has no breakdown, the subqueries return NULL and
            ' delete nothing; more than one breakdown makes "=" raise an error and the batch rolls
            ' back. Only the CREDITOS delete filters by company.
            sql = " DELETE FROM CREDITOSCHEQUE WHERE CODCREDITO = @CODCREDITO" &
                  "  DELETE FROM DESGLOSEBILLETEDET WHERE CODDESGLOSE = (SELECT CODDESGLOSE FROM DESGLOSEBILLETE WHERE CODCREDITO =  @CODCREDITO ) " &
                  " DELETE FROM DESGLOSEBILLETEDETALLE WHERE CODDESGLOSE = (SELECT CODDESGLOSE FROM DESGLOSEBILLETE WHERE CODCREDITO =  @CODCREDITO ) " &
                  " DELETE FROM DESGLOSEBILLETE WHERE CODCREDITO =  @CODCREDITO" &
                  "  DELETE FROM CREDITOS WHERE CODCREDITO = @CODCREDITO AND" & " CODEMPRESA = " & CODEMPRESA & ""


            cmd.CommandText = sql
            ' The key is passed as a trimmed string, and SQL Server converts it for the comparison
            ' with CODCREDITO.
            cmd.Parameters.AddWithValue("@CODCREDITO", valor_de_la_clave_primaria.Trim())
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            auditoria.InsertarMovimiento("Depósitos", sentfuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL",
                                         codsucursal, CODEMPRESA), "Tipo Crédito = " & sentfuncion.Descripcion_Tabla("DESTIPOCREDITO", "TIPOCREDITO",
                                         "CODTIPOCREDITO", codtipocredito, CODEMPRESA) & " Detalle = " & detalle,
                                         numdeposito & " Cuenta = " & numcuenta & " Banco = " &
                                         sentfuncion.Descripcion_Tabla("DESBANCO", "BANCO", "CODBANCO", codbanco, CODEMPRESA),
                                         sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, CODEMPRESA),
                                         cotizacion1, cotizacion2, fechamovimiento, fechamovimiento, "", "Importe Cheque = " & importe &
                                         " Importe efectivo = " & efectivo, 0, 0, 0, 1, codusuario, CODEMPRESA, cmd)

            myTrans.Commit()
            Return True

        Catch ex As Exception
            ' Unlike Insertar and Modificar, no message is shown; the caller only gets False.
            Try
                myTrans.Rollback("CreditosEliminar")
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            conec.Cerrar(cnn)

        End Try
    End Function
    ''' <summary>
    ''' Updates the header and deletes all cheque links in one batch, then re-inserts the links from
    ''' dtDetalle. Then it either creates or rebuilds the banknote breakdown, or deletes it when
    ''' dtBilletes is empty. Returns True on commit, or False after rollback.
    ''' </summary>
    Public Function Modificar(ByVal CodCredito As Long, ByVal FechaVenta As String, ByVal numcuenta As String, ByVal codmoneda As Long,
                              ByVal codbanco As Long, ByVal codtipocredito As Long, ByVal numdeposito As Long, ByVal fecha As String,
                              ByVal numcedula As String, ByVal importe As String, ByVal efectivo As String, ByVal cotizacion1 As String,
                              ByVal cotizacion2 As String, ByVal codusuario As Long, ByVal codempresa As Long, ByVal detalle As String,
                              ByVal codsucursal As Long, ByVal numcaja As Long, ByVal dtDetalle As DataTable, ByVal dtBilletes As DataTable,
                              ByVal nroOrdenPago As String) As Boolean

        Dim iFilas As Integer
        Dim CodDesglose As Long
        Dim tot As String
        Dim codEmpresaOrden As String

        cnn = New SqlConnection

        Dim conec As New BD.ABD

        cnn = conec.Abrir

        'creamos el objeto comand
        Dim cmd As SqlCommand = cnn.CreateCommand


        ' Same rule as Insertar: an empty, zero or non-numeric order number stores NULL in both
        ' NROORDEN and CODEMPRESAORDEN.
        If Val(nroOrdenPago) = 0 Then
            nroOrdenPago = "NULL"
            codEmpresaOrden = "NULL"
        Else
            codEmpresaOrden = codempresa
        End If

        b = Date.Parse(Now.ToString(formato), formato)
        strFecha = b

        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CreditosModificar")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try
            sql = ""
            'primeto la modificacion de creditos
            sql = "UPDATE Creditos SET CODUSUARIO='" & codusuario & "', CODEMPRESA= " & codempresa & ", " &
                  "numcuenta= @NUMCUENTA, codmoneda = " & codmoneda & ", codbanco = " & codbanco & ", " &
                  "codtipocredito= " & codtipocredito & ", numdeposito = " & numdeposito & " , " &
                  "Fecha =@FECHA, numcedula = @NUMCEDULA, importe = @IMPORTE, efectivo = @EFECTIVO, " &
                  "cotizacion1= @COTIZACION1, cotizacion2= @COTIZACION2, FECGRA = GETDATE (),NUMCAJA = " & numcaja & ", " &
                  "DETALLE = @DETALLE, NROORDEN = @NROORDEN, CODEMPRESAORDEN = " & codEmpresaOrden & ", "

            If FechaVenta <> "" Then
                sql = sql & "Fechaventa = @FECHAVENTA WHERE CODCREDITO = " & CodCredito & " AND" & " CODEMPRESA = " & codempresa & ""
                cmd.Parameters.AddWithValue("@FECHAVENTA", FechaVenta)
            Else
                sql = sql & "Fechaventa = NULL WHERE CODCREDITO = " & CodCredito & " AND" & " CODEMPRESA = " & codempresa & ""
            End If

            ' Every existing cheque link is removed in the same batch as the update, and the loop
            ' below re-inserts the current ones with new CODAFECTADA values. Example: three old
            ' cheques and two in the grid leave exactly two links.
            sql = sql & " DELETE FROM CREDITOSCHEQUE WHERE CODCREDITO = " & CodCredito & " "

            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@NUMCUENTA", If(numcuenta, ""))
            cmd.Parameters.AddWithValue("@FECHA", If(fecha, ""))
            cmd.Parameters.AddWithValue("@NUMCEDULA", If(numcedula, ""))
            cmd.Parameters.AddWithValue("@DETALLE", If(detalle, ""))
            cmd.Parameters.AddWithValue("@IMPORTE", If(importe, ""))
            cmd.Parameters.AddWithValue("@EFECTIVO", If(efectivo, ""))
            cmd.Parameters.AddWithValue("@COTIZACION1", If(cotizacion1, ""))
            cmd.Parameters.AddWithValue("@COTIZACION2", If(cotizacion2, ""))
            cmd.Parameters.AddWithValue("@NROORDEN", If(nroOrdenPago = "NULL", CObj(DBNull.Value), nroOrdenPago))
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            'CHEQUES

            For iFilas = 0 To dtDetalle.Rows.Count - 1
                sql = ""

                sql = " DECLARE @CODAFECTADA NUMERIC(18) SET @CODAFECTADA = (SELECT ISNULL(MAX(CODAFECTADA),0) FROM CREDITOSCHEQUE) " & _
                      " + 1 INSERT INTO CREDITOSCHEQUE(CODAFECTADA, CODCREDITO, CODBANCO, NUMCHEQUE) VALUES (@CODAFECTADA, " & _
                      CodCredito & ", " & dtDetalle.Rows(iFilas).Item("CODBANCO") & ", @NUMCHEQUE)"
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@NUMCHEQUE", dtDetalle.Rows(iFilas).Item("NUMCHEQUE").ToString)
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Next

            If dtBilletes.Rows.Count > 0 Then

                sql = ""
                ' Added once before the branch, because both the new-breakdown SQL and the rebuild
                ' SQL use @EFECTIVO.
                cmd.Parameters.AddWithValue("@EFECTIVO", If(efectivo, ""))

                ' A CODDESGLOSE of 0 in the first row means the lines were never saved, so a new
                ' breakdown is created. Rows loaded by DsRecorrerBilletes carry their existing
                ' code.
                If dtBilletes.Rows(0).Item("CODDESGLOSE") = 0 Then
                    sql = "DECLARE @CODDESGLOSE NUMERIC(9) " &
                         " SET @CODDESGLOSE = (SELECT ISNULL(MAX(CODDESGLOSE),0) + 1 FROM DESGLOSEBILLETE) " &
                         " INSERT INTO DESGLOSEBILLETE (CODDESGLOSE, CODCREDITO, CODEMPRESA, CODUSUARIO, FECGRA) " &
                         " VALUES(@CODDESGLOSE, " & CodCredito & ", " & codempresa & ", " & codusuario & ", GETDATE()) " &
                         " INSERT INTO DESGLOSEBILLETEDETALLE (CODDESGLOSE, CODMONEDA, IMPORTE) " &
                         " VALUES(@CODDESGLOSE, " & codmoneda & ", @EFECTIVO ) " &
                         " SELECT @CODDESGLOSE  AS CODDESGLOSE "

                    cmd.CommandText = sql
                    dr = cmd.ExecuteReader
                    While dr.Read
                        CodDesglose = dr("CODDESGLOSE")
                    End While
                    ' Closed before the detail batch executes, since the connection allows only
                    ' one open reader.
                    dr.Close()
                    ' Starts the detail batch empty, so it holds only the line inserts.
                    sql = ""
                Else
                    ' An existing breakdown keeps its header row and therefore its original user
                    ' and date. Its lines and totals are deleted, the totals are re-inserted, and
                    ' the loop appends the new lines, so all of this runs in one execute.
                    CodDesglose = dtBilletes.Rows(0).Item("CODDESGLOSE")
                    sql = "DELETE FROM DESGLOSEBILLETEDET WHERE CODDESGLOSE = " & CodDesglose & " " &
                          "DELETE FROM DESGLOSEBILLETEDETALLE WHERE CODDESGLOSE = " & CodDesglose & " " &
                          "INSERT INTO DESGLOSEBILLETEDETALLE (CODDESGLOSE, CODMONEDA, IMPORTE) " &
                          "VALUES(" & CodDesglose & ", " & codmoneda & ", @EFECTIVO )"
                End If

                For iFilas = 0 To dtBilletes.Rows.Count - 1

                    ' Same conversion as in Insertar: "25.000" becomes "25000", and "1.000,50"
                    ' becomes "1000.50".
                    tot = dtBilletes.Rows(iFilas).Item("VALOR")
                    tot = tot.Replace(".", "")
                    tot = tot.Replace(",", ".")

                    sql = sql & "INSERT INTO DESGLOSEBILLETEDET(CODDESGLOSE, CODMONEDA, CODBILLETE, CANTIDAD, IMPORTE) " &
                                " VALUES (" & CodDesglose & " , " & codmoneda & ", @CODBILLETE" & iFilas &
                                ",  @CANTIDAD" & iFilas & ", @VALOR" & iFilas & "  )"
                    cmd.Parameters.AddWithValue("@CODBILLETE" & iFilas, dtBilletes.Rows(iFilas).Item("CODBILLETE"))
                    cmd.Parameters.AddWithValue("@CANTIDAD" & iFilas, dtBilletes.Rows(iFilas).Item("CANTIDAD"))
                    cmd.Parameters.AddWithValue("@VALOR" & iFilas, tot)
                Next

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Else
                ' With no banknote rows, any saved breakdown is removed. The header goes last
                ' because the two earlier deletes find CODDESGLOSE through it.
                sql = " DELETE FROM DESGLOSEBILLETEDET WHERE CODDESGLOSE = (SELECT CODDESGLOSE FROM DESGLOSEBILLETE" &
                      " WHERE CODCREDITO = " & CodCredito & ")" &
                      " DELETE FROM DESGLOSEBILLETEDETALLE WHERE CODDESGLOSE = (SELECT CODDESGLOSE FROM DESGLOSEBILLETE" &
                      " WHERE CODCREDITO = " & CodCredito & ")" &
                      " DELETE FROM DESGLOSEBILLETE WHERE CODDESGLOSE = (SELECT CODDESGLOSE FROM DESGLOSEBILLETE" &
                      " WHERE CODCREDITO = " & CodCredito & ") "

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If

            ' Audit flags 0,0,1,0 distinguish this call from insert and delete.
            auditoria.InsertarMovimiento("Depósitos", sentfuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL",
                                         codsucursal, codempresa), "Tipo Crédito = " & sentfuncion.Descripcion_Tabla("DESTIPOCREDITO", "TIPOCREDITO",
                                         "CODTIPOCREDITO", codtipocredito, codempresa) & " Detalle = " & detalle,
                                         numdeposito & " Cuenta = " & numcuenta & " Banco = " &
                                         sentfuncion.Descripcion_Tabla("DESBANCO", "BANCO", "CODBANCO", codbanco, codempresa),
                                         sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa),
                                         cotizacion1, cotizacion2, fecha, fecha, "", "Importe Cheque = " & importe &
                                         " Importe efectivo = " & efectivo, 0, 0, 1, 0, codusuario, codempresa, cmd)
            myTrans.Commit()
            Return True

        Catch ex As Exception
            ' Shows only the message text, while Insertar shows the full exception.
            MsgBox(ex.Message)
            Try
                myTrans.Rollback("CreditosModificar")
            Catch ex2 As SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False


        Finally
            conec.Cerrar(cnn)

        End Try
    End Function
    ''' <summary>
    ''' Lists credit codes with their bank for the company, leaving out NUMCUENTA '99'. usuNivel 1
    ''' sees every cash box, and any other level only credits of codCaja. There is no ORDER BY, so
    ''' row order is whatever the server returns.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal cod_empresa As Long, ByVal codCaja As Long, ByVal usuNivel As Byte) As DataSet
        cnn = New SqlConnection

        Dim conec As New BD.ABD

        cnn = conec.Abrir

        da = New SqlDataAdapter

        sql = ""
        If usuNivel = 1 Then
            sql = "SELECT RTRIM(C.CODCREDITO) AS CODCREDITO, C.CODBANCO, RTRIM(B.NUMBANCO) AS NUMBANCO " & _
                  " FROM CREDITOS C, BANCO B " & _
                  " WHERE C.CODEMPRESA = " & cod_empresa & "  AND NUMCUENTA <> '99' AND C.CODBANCO = B.CODBANCO "
        Else
            sql = "SELECT RTRIM(C.CODCREDITO) AS CODCREDITO, C.CODBANCO, RTRIM(B.NUMBANCO) AS NUMBANCO " & _
                  " FROM CREDITOS C, BANCO B " & _
                  " WHERE C.CODEMPRESA = " & cod_empresa & " " & _
                  " AND C.CODBANCO = B.CODBANCO " & _
                  " AND NUMCUENTA <> '99' AND C.NUMCAJA = " & codCaja & " "
        End If

        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        ' There is no Catch, so a query error reaches the caller after the connection is closed.
        Try
            da.Fill(ds)
        Finally
            conec.Cerrar(cnn)
        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Loads one credit with its bank, account, currency, credit type, cash box and collector. The
    ''' joins are written in the WHERE clause, so a credit missing any of these related rows returns
    ''' an empty set.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As String, ByVal codigo_empresa As Long) As DataSet
        cnn = New SqlConnection

        Dim conec As New BD.ABD

        cnn = conec.Abrir

        da = New SqlDataAdapter


        'OBTIENE DATOS DEL BANCO
        sql = ""
        ' Style 103 formats dates as dd/mm/yyyy, and empty strings stand in for null conciliation
        ' and sale dates. CODNROORDEN is 0 when there is no order, which matches the Val(...) = 0
        ' test in Insertar and Modificar. CODBANCO is selected twice, and the adapter names the
        ' second copy CODBANCO1.
        sql = "SELECT rtrim(C.DETALLE) AS DETALLE, rtrim(C.CODBANCO) AS CODBANCO, RTRIM(B.NUMBANCO) AS NUMBANCO, " & _
              " rtrim(C.NUMCUENTA) AS NUMCUENTA, rtrim(CB.DESCRIPCION)AS DESCRIPCION, " & _
              "rtrim(M.CODMONEDA) AS CODMONEDA, rtrim(M.DESMONEDA) AS DESMONEDA, rtrim(M.NUMMONEDA) AS NUMMONEDA, " & _
              " rtrim(C.CODTIPOCREDITO) as CODTIPOCREDITO, rtrim(TC.DESTIPOCREDITO) AS DESTIPOCREDITO, rtrim(TC.NUMTIPOCREDITO) AS NUMTIPOCREDITO, " & _
              "rtrim(C.NUMDEPOSITO) as NUMDEPOSITO, rtrim(B.CODBANCO) AS CODBANCO , C.NUMCAJA AS NUMCAJA , CA.NUMEROCAJA AS NUMEROCAJA , " & _
              "RTRIM(CO.DESCOBRADOR) AS DESCOBRADOR , rtrim(B.DESBANCO) AS DESBANCO, CONVERT(VARCHAR(10),C.FECHA,103) AS FECHA, " & _
              "rtrim(C.NUMCEDULA) AS NUMCEDULA, (C.IMPORTE) AS IMPORTE, " & _
              "(C.EFECTIVO) AS EFECTIVO, " & _
              " (C.COTIZACION1) AS COTIZACION1, (C.COTIZACION2) AS COTIZACION2, " & _
              "isnull(CONVERT(VARCHAR(10),C.FECHACONCILIACION,103),'') AS FECHACONCILIACION, " & _
              " isnull(CONVERT(VARCHAR(10),C.FECHAVENTA,103),'') AS FECHAVENTA,  " & _
              " ISNULL(C.NROORDEN,0) AS CODNROORDEN, ISNULL(RTRIM(C.NROORDEN),'') AS NROORDEN " & _
              " FROM Creditos C, TipoCredito TC, CuentaBancaria CB, Moneda M, Banco B  , CAJA CA , COBRADOR CO " & _
              " WHERE CodCredito = @CODCREDITO AND C.CODEMPRESA = " & codigo_empresa & " " & _
              " AND C.CODtipocredito = TC.CODTipoCredito " & _
              " AND C.CODMONEDA = M.CODMONEDA " & _
              " AND C.NUMCAJA = CA.NUMCAJA AND CA.CODCOBRADOR = CO.CODCOBRADOR AND " & _
              " C.NUMCUENTA = CB.NUMCUENTA AND CB.CODBANCO = B.CODBANCO "

        da = New SqlDataAdapter(sql, cnn)
        ' The code is passed as a string, and SQL Server converts it for the comparison with the
        ' numeric key.
        da.SelectCommand.Parameters.AddWithValue("@CODCREDITO", If(codigo_de_busqueda, ""))
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            conec.Cerrar(cnn)
        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Returns the company's credits with no conciliation date, ordered by date and then deposit
    ''' number. condicion is appended verbatim after the base filter, so it must be empty or start
    ''' with AND.
    ''' </summary>
    Public Function DsConciliar(ByVal condicion As String, ByVal codempresa As Long) As DataTable
        dtCodigo = New DataTable
        dtCodigo.Rows.Clear()

        Dim conec As New BD.ABD
        cnn = conec.Abrir

        sql = ""

        ' CONCILIADO is a constant 0 in every row, not read from the table. The currency comes
        ' from the bank account, not from the credit.
        sql = " SELECT C.CODCREDITO AS CODCREDITO, RTRIM(B.DESBANCO) AS BANCO, " & _
              " RTRIM(TC.DESTIPOCREDITO) AS TIPOCREDITO, " & _
              " C.NUMDEPOSITO AS NUMDEPOSITO, CONVERT(VARCHAR(10),C.FECHA,103) AS FECHA, " & _
              " C.IMPORTE AS IMPORTECHEQUE, C.EFECTIVO AS IMPORTEEFECTIVO, " & _
              " RTRIM(C.DETALLE) AS DETALLE, RTRIM(M.DESMONEDA) AS MONEDA, 0 AS CONCILIADO " & _
              " FROM CREDITOS C " & _
              " INNER JOIN CUENTABANCARIA CB ON C.NUMCUENTA = CB.NUMCUENTA " & _
              " INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & _
              " INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO " & _
              " INNER JOIN MONEDA M ON CB.CODMONEDA = M.CODMONEDA " & _
              " WHERE C.CODEMPRESA = " & codempresa & " AND FECHACONCILIACION IS NULL " & condicion & " " & _
              " ORDER BY C.FECHA, C.NUMDEPOSITO "

        ' On error the message is shown and the table is returned empty or partly filled, instead
        ' of throwing.
        Try
            cmd = New SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)

        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            conec.Cerrar(cnn)

        End Try

        Return dtCodigo
    End Function

    ''' <summary>
    ''' Sets the conciliation date on every row of detalle marked CONCILIAR, all in one batch inside
    ''' a transaction, then writes an audit row with the count. Each row supplies its own date in
    ''' FECHACONCILIACION1; fecha only goes into the audit text.
    ''' </summary>
    Public Function Conciliar(ByVal fecha As String, ByVal detalle As DataTable, ByVal banco As String, ByVal cuenta As String, ByVal hastafecha As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean

        Dim cont As Integer

        Dim conec As New BD.ABD

        cnn = conec.Abrir

        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ConciliarDepositos")
        cmd = cnn.CreateCommand
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try
            sql = ""
            cmd.Parameters.Clear()
            ' Uses the shared field i, so each marked row's parameter gets a unique suffix.
            ' Example: with rows 0 and 2 marked, @FECHACONCILIACION0 and @FECHACONCILIACION2 are
            ' added and cont ends at 2.
            For i = 0 To detalle.Rows.Count - 1

                If detalle.Rows(i).Item("CONCILIAR") = True Then
                    sql = sql & "UPDATE CREDITOS " & _
                          " SET FECHACONCILIACION = @FECHACONCILIACION" & i & " " & _
                          " WHERE CODCREDITO = " & detalle.Rows(i).Item("CODCREDITO") & " " & _
                          " AND CODEMPRESA = " & codEmpresa & " "
                    cmd.Parameters.AddWithValue("@FECHACONCILIACION" & i, detalle.Rows(i).Item("FECHACONCILIACION1").ToString)

                    cont += 1

                End If
            Next

            cmd.CommandText = sql
            ' With nothing marked, the SQL is empty, and executing a command with empty
            ' CommandText throws. The guard skips the execute, but the audit is still written with
            ' a count of 0.
            If cont > 0 Then cmd.ExecuteNonQuery()
            ' Cleared so the audit call starts with no leftover date parameters.
            cmd.Parameters.Clear()

            auditoria.InsertarMovimiento("Conciliación de Depósitos", "", "Banco = " & banco & " Cuenta = " & cuenta, "", "", "", "", "Hasta Fecha = " & hastafecha,
                        "Fecha Conciliación = " & fecha, "", "", cont, 1, 0, 0, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Return True

        Catch ex As Exception
            MsgBox(ex.ToString)

            Try
                ' This untyped Catch catches any exception from Rollback, not only SqlException.
                myTrans.Rollback("ConciliarDepositos")
            Catch
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally
            conec.Cerrar(cnn)

        End Try
    End Function

    ''' <summary>
    ''' Returns the company's reconciled credits with their conciliation date as dd/mm/yyyy,
    ''' filtered by condicion, which must be empty or start with AND. No order is imposed.
    ''' </summary>
    Public Function DsDesconciliar(ByVal condicion As String, ByVal codempresa As Long) As DataTable
        dtCodigoD = New DataTable
        dtCodigoD.Rows.Clear()

        Dim conec As New BD.ABD
        cnn = conec.Abrir

        sql = ""

        sql = " SELECT C.CODCREDITO AS CODCREDITO, RTRIM(B.DESBANCO) AS BANCO, " & _
              " RTRIM(TC.DESTIPOCREDITO) AS TIPOCREDITO, " & _
              " C.NUMDEPOSITO AS NUMDEPOSITO, CONVERT(VARCHAR(10),C.FECHA,103) AS FECHA, " & _
              " C.IMPORTE AS IMPORTECHEQUE, C.EFECTIVO AS IMPORTEEFECTIVO, " & _
              " RTRIM(C.DETALLE) AS DETALLE, RTRIM(M.DESMONEDA) AS MONEDA, 0 AS CONCILIADO, " & _
              " CONVERT(VARCHAR(10), FECHACONCILIACION, 103) AS FECHACONCILIACION" & _
              " FROM CREDITOS C " & _
              " INNER JOIN CUENTABANCARIA CB ON C.NUMCUENTA = CB.NUMCUENTA " & _
              " INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & _
              " INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO " & _
              " INNER JOIN MONEDA M ON CB.CODMONEDA = M.CODMONEDA " & _
              " WHERE C.CODEMPRESA = " & codempresa & " AND FECHACONCILIACION IS NOT NULL " & condicion & " "

        Try
            cmd = New SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigoD)

        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            conec.Cerrar(cnn)

        End Try

        Return dtCodigoD
    End Function

    ''' <summary>
    ''' For each row marked CONCILIAR, clears the credit's conciliation date and resets REALIZADO on
    ''' the IMPORTARDATOSDETALLE rows whose COMPROBANTENRO matches the row's NUMBOLETA. detalle must
    ''' carry a NUMBOLETA column, which DsDesconciliar's query does not return.
    ''' </summary>
    Public Function Desconciliar(ByVal detalle As DataTable, ByVal banco As String, ByVal cuenta As String, ByVal hastafecha As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean

        Dim cont As Integer

        Dim conec As New BD.ABD

        cnn = conec.Abrir

        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "DesconciliarDepositos")
        cmd = cnn.CreateCommand
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try
            sql = ""
            For i = 0 To detalle.Rows.Count - 1

                If detalle.Rows(i).Item("CONCILIAR") = True Then
                    sql = sql & "UPDATE CREDITOS " & _
                        " SET FECHACONCILIACION = NULL " & _
                        " WHERE CODCREDITO = " & detalle.Rows(i).Item("CODCREDITO") & " " & _
                        " AND CODEMPRESA = " & codEmpresa & " "

                    ' NUMBOLETA is spliced in as a literal and converted to trimmed text. Example:
                    ' a value of 12345 matches COMPROBANTENRO '12345'.
                    sql = sql & "UPDATE IMPORTARDATOSDETALLE " & _
                           " SET REALIZADO = NULL " & _
                           " WHERE COMPROBANTENRO = Rtrim(convert(varchar(20)," & detalle.Rows(i).Item("NUMBOLETA") & ")) "

                    cont += 1

                End If
            Next

            cmd.CommandText = sql
            ' The same empty-batch guard as in Conciliar. No parameters are added here, so none
            ' need clearing before the audit.
            If cont > 0 Then cmd.ExecuteNonQuery()

            auditoria.InsertarMovimiento("Desconciliación de Depósitos", "", "Banco = " & banco & " Cuenta = " & cuenta, "", "", "", "", "Hasta Fecha = " & hastafecha,
                        "", "", "", cont, 1, 0, 0, codUsuario, codEmpresa, cmd)
            myTrans.Commit()
            Return True

        Catch ex As Exception
            MsgBox(ex.ToString)

            Try
                myTrans.Rollback("DesconciliarDepositos")
            Catch
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False

        Finally
            conec.Cerrar(cnn)

        End Try
    End Function

    ''' <summary>
    ''' Lists the cheques linked to a credit from both cheque stores: rows from CHEQUERECIBIDO are
    ''' tagged 1 and rows from CAJACHEQUESRECIBIDOS are tagged 2. Matching is by cheque number plus
    ''' bank. UNION ALL keeps duplicates, so a cheque present in both stores appears twice.
    ''' </summary>
    Public Function DsRecorrerCheque(ByVal CodCredito As Long) As DataTable
        ' Rows.Clear keeps the columns from the first Fill, and later fills map onto them by name.
        dtCheques.Rows.Clear()

        Dim conec As New BD.ABD
        cnn = conec.Abrir

        sql = ""


        sql = " SELECT 1 AS CODCHEQUE, CHR.CODBANCO AS CODBANCO, " & _
              " RTRIM(B.DESBANCO) AS DESBANCO, " & _
              " RTRIM(CHR.NUMCHEQUE) AS NUMCHEQUE, RTRIM(CHR.LIBRADOR) AS LIBRADOR, " & _
              " CONVERT(VARCHAR, CHR.FECHAVCTO, 103) AS VENCIMIENTO, " & _
              " CHR.IMPORTE AS IMPORTE " & _
              " FROM CHEQUERECIBIDO CHR " & _
              " INNER JOIN BANCO B ON CHR.CODBANCO = B.CODBANCO " & _
              " INNER JOIN CREDITOSCHEQUE CRE ON CHR.NUMCHEQUE = CRE.NUMCHEQUE AND CHR.CODBANCO = CRE.CODBANCO " & _
              " WHERE CRE.CODCREDITO = " & CodCredito & " " & _
              " UNION ALL " & _
              " SELECT 2 AS CODCHEQUE, CHR.CODBANCO AS CODBANCO, " & _
              " RTRIM(B.DESBANCO) AS DESBANCO, " & _
              " RTRIM(CHR.NUMCHEQUE) AS NUMCHEQUE, RTRIM(CHR.LIBRADOR) AS LIBRADOR, " & _
              " CONVERT(VARCHAR, CHR.FECHAVCTO, 103) AS VENCIMIENTO, " & _
              " CHR.IMPORTE AS IMPORTE " & _
              " FROM CAJACHEQUESRECIBIDOS CHR " & _
              " INNER JOIN CREDITOSCHEQUE CRE ON CHR.NUMCHEQUE = CRE.NUMCHEQUE AND CHR.CODBANCO = CRE.CODBANCO " & _
              " INNER JOIN BANCO B ON CHR.CODBANCO = B.CODBANCO " & _
              " WHERE CRE.CODCREDITO = " & CodCredito & " "

        Try
            cmd = New SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCheques)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            conec.Cerrar(cnn)

        End Try
        Return dtCheques

    End Function

    ''' <summary>
    ''' Looks up one cheque by bank and number in both stores. It qualifies if its state's NUMESTADO
    ''' is '0' and it has no CREDITOSCHEQUE link yet, or if NUMESTADO is '2' whether linked or not.
    ''' </summary>
    Public Function DsRecorrerDatosCheque(ByVal CodBanco As Long, ByVal numCheque As String) As DataTable
        dtDatosCheque.Rows.Clear()

        Dim conec As New BD.ABD
        cnn = conec.Abrir

        sql = ""


        ' The NOT IN subquery is correlated on both bank and number, so a cheque number already
        ' linked under another bank does not exclude this one.
        sql = " SELECT 1 AS CODCHEQUE, CHR.CODBANCO AS CODBANCO, " & _
              " RTRIM(B.DESBANCO) AS DESBANCO, " & _
              " RTRIM(CHR.NUMCHEQUE) AS NUMCHEQUE, RTRIM(CHR.LIBRADOR) AS LIBRADOR, " & _
              " CONVERT(VARCHAR, CHR.FECHAVCTO, 103) AS VENCIMIENTO, " & _
              " CHR.IMPORTE AS IMPORTE " & _
              " FROM CHEQUERECIBIDO CHR " & _
              " INNER JOIN BANCO B ON CHR.CODBANCO = B.CODBANCO " & _
              " INNER JOIN ESTADOCHEQUE ECH ON CHR.CODESTADO = ECH.CODESTADO " & _
              " WHERE RTRIM(CHR.NUMCHEQUE) = @NUMCHEQUE AND CHR.CODBANCO = " & CodBanco & " " & _
              "  AND ((ECH.NUMESTADO = '0' AND CHR.NUMCHEQUE NOT IN (SELECT CH.NUMCHEQUE FROM CREDITOSCHEQUE CH " & _
              " WHERE CHR.CODBANCO = CH.CODBANCO AND CHR.NUMCHEQUE = CH.NUMCHEQUE)) OR ECH.NUMESTADO = '2') " & _
              " UNION ALL " & _
              " SELECT 2 AS CODCHEQUE, CHR.CODBANCO AS CODBANCO, " & _
              " RTRIM(B.DESBANCO) AS DESBANCO, " & _
              " RTRIM(CHR.NUMCHEQUE) AS NUMCHEQUE, RTRIM(CHR.LIBRADOR) AS LIBRADOR, " & _
              " CONVERT(VARCHAR, CHR.FECHAVCTO, 103) AS VENCIMIENTO, " & _
              " CHR.IMPORTE AS IMPORTE " & _
              " FROM CAJACHEQUESRECIBIDOS CHR " & _
              " INNER JOIN BANCO B ON CHR.CODBANCO = B.CODBANCO " & _
              " INNER JOIN ESTADOCHEQUE ECH ON CHR.CODESTADO = ECH.CODESTADO " & _
              " WHERE RTRIM(CHR.NUMCHEQUE) =  @NUMCHEQUE AND CHR.CODBANCO = " & CodBanco & " " & _
              " AND ((ECH.NUMESTADO = '0' AND CHR.NUMCHEQUE NOT IN (SELECT CH.NUMCHEQUE FROM CREDITOSCHEQUE CH " & _
              " WHERE CHR.CODBANCO = CH.CODBANCO AND CHR.NUMCHEQUE = CH.NUMCHEQUE)) OR ECH.NUMESTADO = '2') "

        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@NUMCHEQUE", If(numCheque, ""))
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDatosCheque)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            conec.Cerrar(cnn)

        End Try
        Return dtDatosCheque

    End Function

    ''' <summary>
    ''' Lists every qualifying cheque of the company in both stores, using the same state rules as
    ''' DsRecorrerDatosCheque. condiciones is appended to both halves of the UNION, so it may use
    ''' only the aliases CHR, B and ECH and must start with AND.
    ''' </summary>
    Public Function DsRecorrerDatosChequeSinDepositar(ByVal codEmpresa As Long, ByVal condiciones As String) As DataTable
        dtDatosCheque.Rows.Clear()

        Dim conec As New BD.ABD
        cnn = conec.Abrir

        sql = ""


        sql = " SELECT 1 AS CODCHEQUE, CHR.CODBANCO AS CODBANCO, " & _
              " RTRIM(B.DESBANCO) AS DESBANCO, " & _
              " RTRIM(CHR.NUMCHEQUE) AS NUMCHEQUE, RTRIM(CHR.LIBRADOR) AS LIBRADOR, " & _
              " CONVERT(VARCHAR, CHR.FECHAVCTO, 103) AS VENCIMIENTO, " & _
              " CHR.IMPORTE AS IMPORTE " & _
              " FROM CHEQUERECIBIDO CHR " & _
              " INNER JOIN BANCO B ON CHR.CODBANCO = B.CODBANCO " & _
              " INNER JOIN ESTADOCHEQUE ECH ON CHR.CODESTADO = ECH.CODESTADO " & _
              " WHERE CHR.CODEMPRESA = " & codEmpresa & " " & _
              " AND ((ECH.NUMESTADO = '0' AND CHR.NUMCHEQUE NOT IN (SELECT CH.NUMCHEQUE FROM CREDITOSCHEQUE CH " & _
              " WHERE CHR.CODBANCO = CH.CODBANCO AND CHR.NUMCHEQUE = CH.NUMCHEQUE)) OR ECH.NUMESTADO = '2') " & _
              condiciones & " " & _
              " UNION ALL " & _
              " SELECT 2 AS CODCHEQUE, CHR.CODBANCO AS CODBANCO, " & _
              " RTRIM(B.DESBANCO) AS DESBANCO, " & _
              " RTRIM(CHR.NUMCHEQUE) AS NUMCHEQUE, RTRIM(CHR.LIBRADOR) AS LIBRADOR, " & _
              " CONVERT(VARCHAR, CHR.FECHAVCTO, 103) AS VENCIMIENTO, " & _
              " CHR.IMPORTE AS IMPORTE " & _
              " FROM CAJACHEQUESRECIBIDOS CHR " & _
              " INNER JOIN BANCO B ON CHR.CODBANCO = B.CODBANCO " & _
              " INNER JOIN ESTADOCHEQUE ECH ON CHR.CODESTADO = ECH.CODESTADO " & _
              " WHERE CHR.CODEMPRESA = " & codEmpresa & " " & _
              " AND ((ECH.NUMESTADO = '0' AND CHR.NUMCHEQUE NOT IN (SELECT CH.NUMCHEQUE FROM CREDITOSCHEQUE CH " & _
              " WHERE CHR.CODBANCO = CH.CODBANCO AND CHR.NUMCHEQUE = CH.NUMCHEQUE)) OR ECH.NUMESTADO = '2') " & _
              condiciones & " "

        Try
            cmd = New SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDatosCheque)
        Catch ex As Exception
            MsgBox(ex.ToString)

        Finally
            conec.Cerrar(cnn)

        End Try
        Return dtDatosCheque

    End Function

    ''' <summary>
    ''' Returns the banknote lines of a credit's breakdown, highest unit value first. VALOR is the
    ''' unit value and IMPORTE is VALOR times CANTIDAD, for example 3 × 50000 = 150000. CODDESGLOSE
    ''' feeds the check in Modificar that decides between creating and rebuilding the breakdown.
    ''' </summary>
    Public Function DsRecorrerBilletes(ByVal CodCredito As Long) As DataTable
        dtBilletes.Rows.Clear()

        Dim conec As New BD.ABD
        cnn = conec.Abrir

        sql = ""


        ' The join to the totals row also matches CODMONEDA, so lines in a currency different from
        ' the totals row are not returned.
        sql = " SELECT DD.CODDESGLOSE AS CODDESGLOSE, DD.CODBILLETE AS CODBILLETE, RTRIM(B.DESBILLETE) AS BILLETE, " & _
              " DD.CANTIDAD AS CANTIDAD, DD.IMPORTE AS VALOR, DD.IMPORTE * DD.CANTIDAD AS IMPORTE " & _
              " FROM DESGLOSEBILLETEDET DD " & _
              " INNER JOIN DESGLOSEBILLETEDETALLE DB ON DD.CODDESGLOSE = DB.CODDESGLOSE AND DD.CODMONEDA = DB.CODMONEDA " & _
              " INNER JOIN DESGLOSEBILLETE D ON D.CODDESGLOSE = DB.CODDESGLOSE " & _
              " INNER JOIN BILLETES B ON DD.CODBILLETE = B.CODBILLETE " & _
              " WHERE D.CODCREDITO = " & CodCredito & " " & _
              " ORDER BY DD.IMPORTE DESC "

        Try
            cmd = New SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtBilletes)
        Catch ex As Exception
            ' Errors are shown rather than thrown, and the shared table is returned empty or
            ' partly filled.
            MsgBox(ex.ToString)

        Finally
            conec.Cerrar(cnn)

        End Try
        Return dtBilletes

    End Function

End Class
