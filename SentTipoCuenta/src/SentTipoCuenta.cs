/*
 * Manages account types (TipoCuenta rows) for one company in SQL Server: it inserts, updates and
 * deletes rows, reads codes and descriptions back as DataSets, and clears the priority flag for a
 * company. Every method opens its own connection through BD.ABD.Abrir and releases it with Cerrar
 * in a finally block. The three write methods run their statement and an audit record on the same
 * command inside one named ReadCommitted transaction, so both commit or both roll back. The fields
 * are working state that each call overwrites rather than data kept between calls.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
namespace SentTipoCuenta
{
    public class SentTipoCuenta
    {
        private string sql;
        private Funcion.Funcion sentFuncion;
        private SentAuditoria.Auditoria auditoria;
        private SqlCommand cmd;
        private DataSet ds;
        private SqlDataReader dr;
        private SqlDataAdapter da;
        private SqlConnection cnn;
        private SqlTransaction myTrans;
        /// <summary>
        /// strFecha and b hold the timestamp of the latest call; only Modificarpriori sends b to
        /// the database.
        /// </summary>
        private string strFecha;
        /// <summary>
        /// es-PY culture with user overrides enabled; used to format and re-parse the current time
        /// so both steps use the same date pattern.
        /// </summary>
        private CultureInfo formato;
        private DateTime fecha;
        private DateTime b;
        public SentTipoCuenta ()
        {
            sentFuncion = new Funcion.Funcion ();
            auditoria = new SentAuditoria.Auditoria ();
            formato = new CultureInfo ("es-PY", true);
        }

        /// <summary>
        /// Returns the new codTipoCuenta on success, or 0 when the insert or the audit fails and
        /// the transaction is rolled back.
        /// </summary>
        public int Insertar (string numTipoCuenta, string desTipoCuenta, string prioridad, int usugra, int codempresa)
        {
            cnn = new SqlConnection ();
            int resultado;
            BD.ABD s = new BD.ABD ();
            cnn = s.Abrir ();
            var cmd = cnn.CreateCommand ();
            // The new key is the current maximum plus one. For example, a maximum of 7 gives 8.
            // checked makes an overflow throw instead of wrapping.
            long maximo = checked(sentFuncion.Maximo ("codTipoCuenta", "TipoCuenta") + 1);
            // A result of 0 here means Maximo returned -1; the key is then forced to 1.
            if (maximo == 0) maximo = 1;
            // Round-trips the current time through the culture's general pattern, which keeps only
            // whole seconds.
            b = DateTime.Parse (DateAndTime.Now.ToString (formato), formato);
            strFecha = Conversions.ToString (b);
            myTrans = cnn.BeginTransaction (IsolationLevel.ReadCommitted, "TipoCuentaInsertar");
            cmd.Connection = cnn;
            cmd.Transaction = myTrans;
            // Runs before the try block, so a non-numeric prioridad throws to the caller instead
            // of producing 0. When the new row is to be the priority one, the helper resets the
            // existing priority rows first. It does not get this method's command or transaction.
            if (Conversions.ToDouble (prioridad) == 1d)
            {
                if (sentFuncion.ExistePrioridad ("TipoCuenta", "CODTipoCuenta", codempresa, "codempresa", "prioridad"))
                    sentFuncion.EstablerPrioridad ("TipoCuenta", usugra, codempresa, "CODUSUARIO", "FECGRA", "codempresa", "prioridad");
            }

            try
            {
                sql = "";
                sql = "INSERT INTO TipoCuenta (codTipoCuenta, numTipoCuenta, desTipoCuenta, CODUSUARIO, CODEMPRESA, PRIORIDAD, FECGRA) VALUES (" + Conversions.ToString (maximo) + ", @numTipoCuenta, @desTipoCuenta, " + Conversions.ToString (usugra) + "," + Conversions.ToString (codempresa) + ",@prioridad, getdate ())";
                cmd.CommandText = sql;
                cmd.Parameters.AddWithValue ("@numTipoCuenta", (object)numTipoCuenta ?? DBNull.Value);
                cmd.Parameters.AddWithValue ("@desTipoCuenta", (object)desTipoCuenta ?? DBNull.Value);
                cmd.Parameters.AddWithValue ("@prioridad", (object)prioridad ?? DBNull.Value);
                cmd.ExecuteNonQuery ();
                // Empties the parameters so the audit call gets the same command, still bound to
                // this transaction, without this statement's values.
                cmd.Parameters.Clear ();
                // The three flags are 1,0,0 here, 0,1,0 in Modificar and 0,0,1 in Eliminar.
                auditoria.InsertarTabla ("Tipo de Cuenta", numTipoCuenta, desTipoCuenta, 1, 0, 0, usugra, codempresa, cmd);
                myTrans.Commit ();
                resultado = checked((int)maximo);
            }
            catch (Exception)
            {
                try
                {
                    // A failed rollback is swallowed so the caller still receives the failure
                    // value rather than an exception.
                    myTrans.Rollback ("TipoCuentaInsertar");
                }
                catch (SqlException)
                {
                }

                resultado = 0;
            }
            finally
            {
                s.Cerrar (ref cnn);
            }
            return resultado;
        }

        /// <summary>
        /// Deletes by primary key alone, with no company filter. codusuario and codempresa arrive
        /// as strings and are converted inside the try block, so a bad value rolls back the delete
        /// and returns false.
        /// </summary>
        public bool Eliminar (long valor_de_la_clave_primaria, string numtipocuenta, string destipocuenta, string codusuario, string codempresa)
        {
            cnn = new SqlConnection ();
            BD.ABD s = new BD.ABD ();
            cnn = s.Abrir ();
            var cmd = cnn.CreateCommand ();
            b = DateTime.Parse (DateAndTime.Now.ToString (formato), formato);
            strFecha = Conversions.ToString (b);
            myTrans = cnn.BeginTransaction (IsolationLevel.ReadCommitted, "TipoCuentaEliminar");
            cmd.Connection = cnn;
            cmd.Transaction = myTrans;
            try
            {
                sql = "";
                sql = "DELETE FROM TipoCuenta WHERE codTipoCuenta = " + Conversions.ToString (valor_de_la_clave_primaria) + "";
                cmd.CommandText = sql;
                cmd.ExecuteNonQuery ();
                auditoria.InsertarTabla ("Tipo de Cuenta", numtipocuenta, destipocuenta, 0, 0, 1, Conversions.ToLong (codusuario), Conversions.ToLong (codempresa), cmd);
                myTrans.Commit ();
                return true;
            }
            catch (Exception)
            {
                try
                {
                    myTrans.Rollback ("TipoCuentaEliminar");
                }
                catch (SqlException)
                {
                }

                return false;
            }
            finally
            {
                s.Cerrar (ref cnn);
            }
        }

        /// <summary>
        /// Returns -1 on success and 0 on failure. The row count is ignored, so a numTipoCuenta
        /// that matches no row still returns -1 and still writes an audit record.
        /// </summary>
        public int Modificar (string numTipoCuenta, string desTipoCuenta, string prioridad, int usugra, int codempresa)
        {
            cnn = new SqlConnection ();
            int resultado;
            BD.ABD s = new BD.ABD ();
            cnn = s.Abrir ();
            var cmd = cnn.CreateCommand ();
            b = DateTime.Parse (DateAndTime.Now.ToString (formato), formato);
            strFecha = Conversions.ToString (b);
            myTrans = cnn.BeginTransaction (IsolationLevel.ReadCommitted, "TipoCuentaModificar");
            cmd.Connection = cnn;
            cmd.Transaction = myTrans;
            if (Conversions.ToDouble (prioridad) == 1d)
            {
                if (sentFuncion.ExistePrioridad ("TipoCuenta", "CODTipoCuenta", codempresa, "codempresa", "prioridad"))
                    sentFuncion.EstablerPrioridad ("TipoCuenta", usugra, codempresa, "CODUSUARIO", "FECGRA", "codempresa", "prioridad");
            }

            try
            {
                sql = "";
                // The row is found by numTipoCuenta within the company. CODEMPRESA is rewritten
                // with the same value it is matched on, so a row never moves to another company.
                sql = "UPDATE TipoCuenta SET desTipoCuenta=@desTipoCuenta,CODUSUARIO=" + Conversions.ToString (usugra) + ",CODEMPRESA=" + Conversions.ToString (codempresa) + ",PRIORIDAD = @prioridad,FECGRA = GETDATE () WHERE numTipoCuenta=@numTipoCuenta AND CODEMPRESA = " + Conversions.ToString (codempresa) + "";
                cmd.CommandText = sql;
                cmd.Parameters.AddWithValue ("@desTipoCuenta", (object)desTipoCuenta ?? DBNull.Value);
                cmd.Parameters.AddWithValue ("@prioridad", (object)prioridad ?? DBNull.Value);
                cmd.Parameters.AddWithValue ("@numTipoCuenta", (object)numTipoCuenta ?? DBNull.Value);
                cmd.ExecuteNonQuery ();
                cmd.Parameters.Clear ();
                auditoria.InsertarTabla ("Tipo de Cuenta", numTipoCuenta, desTipoCuenta, 0, 1, 0, usugra, codempresa, cmd);
                myTrans.Commit ();
                resultado = -1;
            }
            catch (Exception)
            {
                try
                {
                    myTrans.Rollback ("TipoCuentaModificar");
                }
                catch (SqlException)
                {
                }

                resultado = 0;
            }
            finally
            {
                s.Cerrar (ref cnn);
            }
            return resultado;
        }

        /// <summary>
        /// Returns a DataSet whose first table lists every codTipoCuenta of the company. There is
        /// no catch block: a query error closes the connection and then reaches the caller.
        /// </summary>
        public DataSet DsRecorrerCodigo (long cod_empresa)
        {
            cnn = new SqlConnection ();
            BD.ABD s = new BD.ABD ();
            cnn = s.Abrir ();
            da = new SqlDataAdapter ();
            da = new SqlDataAdapter ("SELECT codTipoCuenta FROM TipoCuenta WHERE CODEMPRESA = " + Conversions.ToString (cod_empresa) + "", cnn);
            ds = new DataSet ();
            try
            {
                da.Fill (ds);
            }
            finally
            {
                s.Cerrar (ref cnn);
            }
            return ds;
        }

        /// <summary>
        /// Yields one row with trailing spaces trimmed when the code exists in that company, and an
        /// empty table otherwise.
        /// </summary>
        public DataSet DsRecorrerDescripcion (long codigo_de_busqueda, long codigo_empresa)
        {
            cnn = new SqlConnection ();
            BD.ABD s = new BD.ABD ();
            cnn = s.Abrir ();
            da = new SqlDataAdapter ();
            sql = "";
            sql = "SELECT rtrim(numTipoCuenta) as numTipoCuenta, rtrim(desTipoCuenta) as desTipoCuenta, PRIORIDAD FROM TipoCuenta WHERE codTipoCuenta = " + Conversions.ToString (codigo_de_busqueda) + " AND CODEMPRESA = " + Conversions.ToString (codigo_empresa) + "";
            da = new SqlDataAdapter (sql, cnn);
            ds = new DataSet ();
            try
            {
                da.Fill (ds);
            }
            finally
            {
                s.Cerrar (ref cnn);
            }
            return ds;
        }

        /// <summary>
        /// Sets PRIORIDAD to '0' on every row of the company that has '1', stamping each with the
        /// user and the local time in b. The update runs with no transaction. It returns false on
        /// any error and true otherwise, even when no row changed.
        /// </summary>
        public bool Modificarpriori (int cod_Usuario, int cod_empresa)
        {
            // Instanciar a la conexión
            cnn = new SqlConnection ();
            BD.ABD s = new BD.ABD ();

            // Abrir a la conexión
            cnn = s.Abrir ();
            b = DateTime.Parse (DateAndTime.Now.ToString (formato), formato);
            strFecha = Conversions.ToString (b);
            string prioridadNo = "0";
            string prioridadSi = "1";
            try
            {
                sql = "";
                // FECGRA gets the local time as a date parameter. Insertar and Modificar take the
                // date from GETDATE() on the server instead.
                sql = "UPDATE TipoCuenta SET CODUSUARIO = '" + Conversions.ToString (cod_Usuario) + "', FECGRA = @fecgra, PRIORIDAD = '" + prioridadNo + "' WHERE PRIORIDAD = '" + prioridadSi + "' AND CODEMPRESA = " + Conversions.ToString (cod_empresa) + " ";
                // Assigns the shared cmd field rather than a local, so the instance keeps this
                // command after the call.
                cmd = new SqlCommand (sql, cnn);
                cmd.Parameters.AddWithValue ("@fecgra", b);
                cmd.ExecuteNonQuery ();
            }
            catch (Exception)
            {
                return false;
            }
            finally
            {
                s.Cerrar (ref cnn);
            }

            return true;
        }
    }
}
