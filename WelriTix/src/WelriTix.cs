using System;
using System.Data.SqlClient;

namespace WelriTix
{
    /// <summary>
    /// All methods share one SqlCommand, so each method sets Connection, Transaction, CommandText
    /// and CommandTimeout itself before executing. The three generators that take
    /// canDecimalesImporte also clear Parameters before adding their one parameter, because
    /// whatever an earlier call left on cmd would otherwise still be attached.
    /// </summary>
    public class welriTix
    {
        /// <summary>
        /// Supplies the exchange rates. The four generator methods call Moneda_Cotizacion and read
        /// Cotizacion1venta and Cotizacion2venta from the first row of the DataSet table named
        /// "Table".
        /// </summary>
        Funcion.Funcion funcion;
        SentAuditoria.Auditoria sentAuditoria;
        /// <summary>
        /// Connection helper. Abrir(ref sqlc) must leave sqlc open, because BeginTransaction is
        /// called on it at once, and Cerrar runs in every finally block. The integration deletion
        /// methods replace this field with a new BD.ABD and use the Abrir overload that returns the
        /// connection into cnn.
        /// </summary>
        BD.ABD ser;
        /// <summary>
        /// Connection for the generators, the posting methods, RevertirAsiento,
        /// EliminaPropuestaAsiento and Modulos. It is created once, unopened, in the constructor
        /// and handed to ser by reference on every call.
        /// </summary>
        SqlConnection sqlc;
        SqlCommand cmd;
        /// <summary>
        /// Transaction of the current call. Each method overwrites it, and each catch block uses it
        /// to roll back under the same name that was given to BeginTransaction.
        /// </summary>
        SqlTransaction myTrans;
        /// <summary>
        /// Batch text. Each method starts it with = rather than +=, which throws away whatever text
        /// the previous call left behind.
        /// </summary>
        string sql;
        System.Data.DataTable dtCodigo, dtDescripcion, dt;
        /// <summary>
        /// Reader for the one-row CONTADOR result. Every method that opens it closes it in a
        /// finally block before Commit runs on the same connection.
        /// </summary>
        SqlDataReader dr;
        SqlDataAdapter da;
        /// <summary>
        /// Connection used only by the four integration deletion methods. It comes from ser.Abrir()
        /// and is released with ser.Cerrar(ref cnn).
        /// </summary>
        SqlConnection cnn;
        public string sucursal;


        /// <summary>
        /// Only creates the helpers and an unopened connection and command. No database work
        /// happens here; every method opens its own connection.
        /// </summary>
        public welriTix()
        {
            funcion = new Funcion.Funcion();
            sentAuditoria = new SentAuditoria.Auditoria();
            ser = new BD.ABD();
            dtCodigo = new System.Data.DataTable("CODIGO");
            dtDescripcion = new System.Data.DataTable("DESCRIPCION");
            dt = new System.Data.DataTable();
            cmd = new SqlCommand();
            sqlc = new SqlConnection();
        }

        /// <summary>
        /// Builds one proposal per egreso date from PRESTAMOCAJAEGRESO rows that have not been
        /// proposed yet. It returns how many debe and haber rows the SQL cursor handled, or 0 when
        /// nothing was generated or an error was caught. codSucursal, centroCosto, codUsuario and
        /// codMonedaPrincipal go into every new MOVIASIENTO header. condiciones is appended in four
        /// places after the last test of a WHERE clause, so it must be empty or continue that
        /// clause (for example starting with AND), and it may use the aliases E, CO and SU. A null
        /// canDecimalesImporte is sent as DBNull.
        /// </summary>
        public long EgresosVarios(string condiciones, long codMonedaPrincipal, long centroCosto, long codSucursal, string canDecimalesImporte, long codUsuario, long codEmpresa)
        {
            long retorno = 0;
            // sqlc must be open when this returns, because BeginTransaction is called on it next
            // and the whole batch runs inside that transaction.
            ser.Abrir(ref sqlc);
            myTrans = sqlc.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "EgresosVarios");
            cmd.Connection = sqlc;
            cmd.Transaction = myTrans;
            dt = new System.Data.DataTable();
            // Gets the rate rows for the main currency, passing the current date as a short date
            // string. Rows[0] needs at least one row.
            dt = funcion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Microsoft.VisualBasic.DateAndTime.Now.ToShortDateString()).Tables["Table"];
            var cotacion1 = dt.Rows[0]["Cotizacion1venta"].ToString();
            // Removes every dot and then turns each comma into a dot, so the rate can be spliced
            // into the batch as a T-SQL numeric literal. For example "1.234,56" becomes "1234,56"
            // and then "1234.56". The second rate goes through the same two steps.
            cotacion1 = cotacion1.Replace(".", "");
            cotacion1 = cotacion1.Replace(",", ".");
            var cotizacion2 = dt.Rows[0]["Cotizacion2venta"].ToString();
            cotizacion2 = cotizacion2.Replace(".", "");
            cotizacion2 = cotizacion2.Replace(",", ".");
            try
            {
                // The batch declares its own T-SQL variables and sets them from the method
                // arguments written in as literals. The only exception is @CANDECIMALESIMPORTE,
                // which takes its value from the @CANDECIMALESIMPORTEP command parameter added
                // after the text is built.
                sql = "";
                sql = " DECLARE @CODEMPRESA NUMERIC(9) \r\n";
                sql += " DECLARE @CODUSUARIO NUMERIC(9) \r\n";
                sql += " DECLARE @CODSUCURSAL NUMERIC(9) \r\n";
                sql += " DECLARE @CODASIENTO NUMERIC(25) \r\n";
                sql += " DECLARE @CODMODULO NUMERIC(9) \r\n";
                sql += " DECLARE @CODSISTEMAS NUMERIC(9) \r\n";
                sql += " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) \r\n";
                sql += " DECLARE @COTIZACION1P NUMERIC(18,5) \r\n";
                sql += " DECLARE @COTIZACION2P NUMERIC(18,5) \r\n";
                sql += " DECLARE @FECHAASIENTO DATETIME \r\n";
                sql += " DECLARE @CONTADOR NUMERIC(25) \r\n";
                sql += " DECLARE @CODCENTROCOSTO NUMERIC(9) \r\n";
                sql += " DECLARE @CANDECIMALESIMPORTE NUMERIC(9) \r\n";
                sql += " DECLARE @NUMMOVIMIENTO NUMERIC(18) \r\n";
                sql += " DECLARE @CODEGRESO NUMERIC(25) \r\n";
                sql += " DECLARE @COLUMNA INT \r\n";
                sql += " DECLARE @FECHAEGRESO DATETIME \r\n";
                sql += " DECLARE @IMPORTE NUMERIC(18,5) \r\n";
                sql += " DECLARE @CODPLANCUENTA NUMERIC(25) \r\n";
                sql += " DECLARE @CODDETASIENTO NUMERIC(18) \r\n";
                sql += " DECLARE @FECHAANTERIOR DATETIME \r\n";
                sql += " DECLARE @COMENTARIOD CHAR(80) \r\n";
                sql += " DECLARE @PRIMERO  INT \r\n";
                sql += " DECLARE @FECHA DATETIME \r\n";
                // @CONTADOR counts every row the main cursor returns. The batch ends by selecting
                // it, and the method returns that value.
                sql += " SET @CONTADOR = 0 \r\n";
                sql += " SET @CODSUCURSAL =  " + codSucursal + " \r\n";
                sql += " SET @CODEMPRESA =   " + codEmpresa + " \r\n";
                sql += " SET @CODUSUARIO =    " + codUsuario + " \r\n";
                sql += " SET @CODCENTROCOSTO =   " + centroCosto + " \r\n";
                sql += " SET @CANDECIMALESIMPORTE =  @CANDECIMALESIMPORTEP \r\n";
                sql += " SET @CODMONEDAPRINCIPAL  = " + codMonedaPrincipal + " \r\n";
                // The rates are stored only in the MOVIASIENTO headers. The amounts in the detail
                // lines are converted with each egreso's own COTIZACION1 instead.
                sql += " SET @COTIZACION1P = " + cotacion1 + " \r\n";
                sql += " SET @COTIZACION2P = " + cotizacion2 + " \r\n";
                // A STATIC cursor works on a copy of its result taken when it is opened. Because
                // of that, the MOVIASIENTOMOVI inserts made inside the loop do not change which
                // rows it returns, even though its own filter reads MOVIASIENTOMOVI.
                sql += " DECLARE EGRESOSVARIOS CURSOR STATIC FOR \r\n";
                // First half of the union: one row per date and concept account, holding the total
                // of IMPORTE times COTIZACION1 for that group. COLUMNA 1 marks these rows as debe
                // lines.
                sql += " SELECT  1 AS COLUMNA,  E.FECHAEGRESO AS FECHAEGRESO, \r\n";
                sql += " SUM(E.IMPORTE * E.COTIZACION1) AS IMPORTE, \r\n";
                sql += " CO.CODPLANCUENTA AS CODPLANCUENTA \r\n";
                sql += " FROM PRESTAMOCAJAEGRESO E \r\n";
                sql += " INNER JOIN PRESTAMOCAJACONCEPTO CO ON E.CODCONCEPTO = CO.CODCONCEPTO \r\n";
                sql += " INNER JOIN SUCURSAL SU ON E.CODSUCURSAL = SU.CODSUCURSAL \r\n";
                // Only rows that are not ELIMINADO, belong to this company, are tied to neither
                // CODPRESTAMOPER nor CODPRESTAMOASO, have a concept with an account, and belong to
                // a company whose configuration has a CTACAJA account.
                sql += " WHERE  E.ELIMINADO = 0 AND E.CODEMPRESA = @CODEMPRESA \r\n";
                sql += " AND E.CODPRESTAMOPER IS NULL AND E.CODPRESTAMOASO IS NULL \r\n";
                sql += " AND CO.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND (SELECT CTACAJA FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL \r\n";
                // An egreso that already has a MOVIASIENTOMOVI row is skipped, which keeps it from
                // being proposed twice. The caller's condiciones text follows right after this
                // test.
                sql += " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = E.CODEGRESO) = 0 " + condiciones + " \r\n";
                sql += " GROUP BY  E.FECHAEGRESO,  CO.CODPLANCUENTA \r\n";
                sql += " UNION ALL \r\n";
                // Second half of the union: one row per date, holding the same total and posted to
                // the company's CTACAJA account. COLUMNA 2 marks it as the haber line, so each
                // date's debe and haber totals are equal.
                sql += " SELECT  2 AS COLUMNA, E.FECHAEGRESO AS FECHAEGRESO, \r\n";
                sql += " SUM(E.IMPORTE * E.COTIZACION1) AS IMPORTE, \r\n";
                sql += " (SELECT CTACAJA FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA \r\n";
                sql += " FROM PRESTAMOCAJAEGRESO E \r\n";
                sql += " INNER JOIN PRESTAMOCAJACONCEPTO CO ON E.CODCONCEPTO = CO.CODCONCEPTO \r\n";
                sql += " INNER JOIN SUCURSAL SU ON E.CODSUCURSAL = SU.CODSUCURSAL \r\n";
                sql += " WHERE  E.ELIMINADO = 0 AND E.CODEMPRESA = @CODEMPRESA \r\n";
                sql += " AND E.CODPRESTAMOPER IS NULL AND E.CODPRESTAMOASO IS NULL \r\n";
                sql += " AND CO.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND (SELECT CTACAJA FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL \r\n";
                sql += " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = E.CODEGRESO) = 0 " + condiciones + " \r\n";
                sql += " GROUP BY E.FECHAEGRESO \r\n";
                // Sorting by date and then by COLUMNA keeps each date's rows together and puts its
                // debe rows before its haber row. The date-change test in the loop depends on this
                // order.
                sql += " ORDER BY E.FECHAEGRESO, COLUMNA, CODPLANCUENTA \r\n";
                // New codes continue from the highest CODASIENTO and NUMMOVIMIENTO in MOVIASIENTO
                // over all companies. ISNULL makes the first proposal written to an empty table
                // get 1.
                sql += " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) \r\n";
                sql += " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) \r\n";
                // CODSISTEMAS and CODMODULO are looked up once per batch for this company. If no
                // row matches, MAX returns NULL and the headers are inserted with NULL in that
                // column.
                sql += " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @CODEMPRESA) \r\n";
                sql += " SET @CODMODULO = (SELECT MAX(CODMODULO) FROM MODULOS WHERE DESMODULO = 'Egreso' AND CODEMPRESA = @CODEMPRESA) \r\n";
                sql += " OPEN EGRESOSVARIOS \r\n";
                // The first fetch happens before the loop so that @FECHA can start with the first
                // row's date. When there are no rows, @@FETCH_STATUS is not 0, the loop body never
                // runs and @CONTADOR stays 0.
                sql += " FETCH NEXT FROM EGRESOSVARIOS INTO @COLUMNA, @FECHAEGRESO, @IMPORTE, @CODPLANCUENTA \r\n";
                sql += " SET @PRIMERO = 0 \r\n";
                sql += " SET @FECHA = @FECHAEGRESO \r\n";
                // Example: the highest CODASIENTO is 40. On D1 there are egresos for accounts 111
                // (100) and 112 (50), on D2 one for 111 (30), and CTACAJA is 101. The cursor
                // returns D1: 1/111/100, 1/112/50, 2/101/150, then D2: 1/111/30, 2/101/30. Header
                // 41 gets debe 111 100, debe 112 50 and haber 101 150. Header 42 gets debe 111 30
                // and haber 101 30. @CONTADOR ends at 5.
                sql += " WHILE @@FETCH_STATUS = 0 \r\n";
                sql += " BEGIN \r\n";
                // A new date resets @PRIMERO, so the next block opens a new header. @PRIMERO
                // counts the rows handled under the current header.
                sql += " IF @FECHA <> @FECHAEGRESO \r\n";
                sql += " BEGIN \r\n";
                sql += " SET @PRIMERO = 0 \r\n";
                sql += " END \r\n";
                sql += " IF @PRIMERO = 0 \r\n";
                sql += " BEGIN \r\n";
                // Opens a header with the next CODASIENTO and NUMMOVIMIENTO, the egreso date as
                // FECHAASIENTO and CODASIENTOCONTA set to NULL. A NULL CODASIENTOCONTA is what
                // lets TraspasoAContabilidad pick the proposal up later.
                sql += " SET @CODASIENTO = @CODASIENTO + 1 \r\n";
                sql += " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 \r\n";
                sql += " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, \r\n";
                sql += " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) \r\n";
                sql += " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, \r\n";
                sql += " @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, @FECHAEGRESO, @COTIZACION1P, @COTIZACION2P, NULL) \r\n";
                // Detail numbering restarts at 1 for each header. Every line of the header gets
                // the same comment: 'Egresos del ' followed by the date in style 103, which is
                // dd/mm/yyyy.
                sql += " SET @CODDETASIENTO = 1 \r\n";
                sql += " SET @COMENTARIOD = 'Egresos del ' + CONVERT(VARCHAR(10), @FECHAEGRESO, 103) \r\n";
                // Links every egreso of this date that passes the same filters to the new header.
                // The cursor is declared and deallocated inside the header block, so the same name
                // can be declared again for the next date.
                sql += " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR \r\n";
                sql += " SELECT E.CODEGRESO AS CODEGRESO \r\n";
                sql += " FROM PRESTAMOCAJAEGRESO E \r\n";
                sql += " INNER JOIN PRESTAMOCAJACONCEPTO CO ON E.CODCONCEPTO = CO.CODCONCEPTO \r\n";
                sql += " INNER JOIN SUCURSAL SU ON E.CODSUCURSAL = SU.CODSUCURSAL \r\n";
                sql += " WHERE  E.ELIMINADO = 0 AND E.CODEMPRESA = @CODEMPRESA \r\n";
                sql += " AND E.CODPRESTAMOPER IS NULL AND E.CODPRESTAMOASO IS NULL \r\n";
                sql += " AND CO.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND (SELECT CTACAJA FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL \r\n";
                sql += " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = E.CODEGRESO) = 0 " + condiciones + " \r\n";
                // Casting to DATETIME and comparing with the grouped date links exactly the
                // egresos that were summed into this date's rows.
                sql += " AND CAST(E.FECHAEGRESO AS DATETIME) = @FECHAEGRESO \r\n";
                sql += " OPEN CURSORMOVIASIENTOMOVI \r\n";
                sql += " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODEGRESO \r\n";
                sql += " WHILE @@FETCH_STATUS = 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO MOVIASIENTOMOVI(CODEGRESO, CODASIENTO) \r\n";
                sql += " VALUES(@CODEGRESO, @CODASIENTO) \r\n";
                sql += " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODEGRESO \r\n";
                sql += " END \r\n";
                sql += " CLOSE CURSORMOVIASIENTOMOVI \r\n";
                sql += " DEALLOCATE CURSORMOVIASIENTOMOVI \r\n";
                sql += " SET @FECHA = @FECHAEGRESO \r\n";
                sql += " END \r\n";
                // COLUMNA 1 rows become debe lines and the others become haber lines. A row whose
                // IMPORTE is zero, negative or NULL writes no line and does not advance
                // @CODDETASIENTO.
                sql += " IF @COLUMNA = 1 AND @IMPORTE > 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) \r\n";
                sql += " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, @IMPORTE, 0) \r\n";
                sql += " SET @CODDETASIENTO = @CODDETASIENTO + 1 \r\n";
                sql += " END \r\n";
                sql += " IF @COLUMNA <> 1 AND @IMPORTE > 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) \r\n";
                sql += " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, @IMPORTE) \r\n";
                sql += " SET @CODDETASIENTO = @CODDETASIENTO + 1 \r\n";
                sql += " END \r\n";
                sql += " SET @PRIMERO = @PRIMERO + 1 \r\n";
                // Every fetched row adds one, whether or not it wrote a line, so the method
                // returns the number of union rows and not the number of headers.
                sql += " SET @CONTADOR = @CONTADOR + 1 \r\n";
                sql += " FETCH NEXT FROM EGRESOSVARIOS INTO @COLUMNA, @FECHAEGRESO, @IMPORTE, @CODPLANCUENTA \r\n";
                sql += " END \r\n";
                sql += " CLOSE EGRESOSVARIOS \r\n";
                sql += " DEALLOCATE EGRESOSVARIOS \r\n";
                // After the loop, @FECHAEGRESO still holds the last date fetched, because a failed
                // FETCH leaves its INTO variables unchanged. This block links to the last
                // @CODASIENTO any egreso of that date that still has no MOVIASIENTOMOVI row.
                sql += " IF @CONTADOR > 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR \r\n";
                sql += " SELECT E.CODEGRESO AS CODEGRESO \r\n";
                sql += " FROM PRESTAMOCAJAEGRESO E \r\n";
                sql += " INNER JOIN PRESTAMOCAJACONCEPTO CO ON E.CODCONCEPTO = CO.CODCONCEPTO \r\n";
                sql += " INNER JOIN SUCURSAL SU ON E.CODSUCURSAL = SU.CODSUCURSAL \r\n";
                sql += " WHERE  E.ELIMINADO = 0 AND E.CODEMPRESA = @CODEMPRESA \r\n";
                sql += " AND E.CODPRESTAMOPER IS NULL AND E.CODPRESTAMOASO IS NULL \r\n";
                sql += " AND CO.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND (SELECT CTACAJA FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL \r\n";
                sql += " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = E.CODEGRESO) = 0 " + condiciones + " \r\n";
                sql += " AND CAST(E.FECHAEGRESO AS DATETIME) = @FECHAEGRESO \r\n";
                sql += " OPEN CURSORMOVIASIENTOMOVI \r\n";
                sql += " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODEGRESO \r\n";
                sql += " WHILE @@FETCH_STATUS = 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO MOVIASIENTOMOVI(CODEGRESO, CODASIENTO) \r\n";
                sql += " VALUES(@CODEGRESO, @CODASIENTO) \r\n";
                sql += " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODEGRESO \r\n";
                sql += " END \r\n";
                sql += " CLOSE CURSORMOVIASIENTOMOVI \r\n";
                sql += " DEALLOCATE CURSORMOVIASIENTOMOVI \r\n";
                sql += " SET @FECHA = @FECHAEGRESO \r\n";
                sql += " END \r\n";
                // This is the batch's only result set. Cursor fetches into variables and SET
                // statements return none, so the reader's first row is this count.
                sql += " SELECT @CONTADOR AS CONTADOR ";
                // cmd is shared, so parameters left by an earlier call are removed before this
                // batch's single parameter is added.
                cmd.Parameters.Clear();
                cmd.Parameters.AddWithValue("@CANDECIMALESIMPORTEP", (object)canDecimalesImporte ?? DBNull.Value);
                cmd.CommandText = sql;
                // CommandTimeout is measured in seconds.
                cmd.CommandTimeout = 300000;
                dr = cmd.ExecuteReader();
                try
                {
                    // If Read or the conversion throws, the empty catch leaves retorno at 0, and
                    // the reader is still closed in the finally block.
                    dr.Read();
                    retorno = Convert.ToInt64(dr["CONTADOR"]);
                }
                catch (Exception ex)
                { }
                finally
                {
                    dr.Close();
                }
                // A zero count returns without calling Commit, so none of the batch's inserts are
                // committed.
                if (retorno == 0)
                {
                    return 0;
                }
                // The reader has already been closed at this point, which Commit needs on the same
                // connection.
                myTrans.Commit();
                return retorno;
            }
            catch (Exception ex)
            {
                try
                {
                    // Rollback is called with the same name that was given to BeginTransaction.
                    myTrans.Rollback("EgresosVarios");
                }
                catch (Exception ex2)
                {
                    // If Rollback itself fails while the transaction still has a connection, the
                    // method returns 0 without showing anything. When Connection is null the
                    // transaction has already ended, and the original exception is shown instead.
                    if (myTrans.Connection != null)
                    {
                        return 0;
                    }
                }
                // The message box shows the full exception text and waits until the user closes
                // it.
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                return 0;
            }
            finally
            {
                // Runs on every return path, including the early returns inside both the try and
                // the catch.
                ser.Cerrar(ref sqlc);
            }
        }

        /// <summary>
        /// Same flow as EgresosVarios, for PRESTAMOCAJAINGRESOCAB headers and their
        /// PRESTAMOCAJAINGRESODET lines, but with the sides reversed: the company's CTACAJA account
        /// takes the debe and each concept account takes the haber. Links are made per detail line,
        /// as a CODINGRESO and CODINGRESODET pair, so a header whose lines are only partly linked
        /// offers just its unlinked lines. condiciones may use the aliases I, IDE, CO and S and
        /// must be empty or continue the WHERE clause.
        /// </summary>
        public long IngresosVarios(string condiciones, long codMonedaPrincipal, long centroCosto, long codSucursal, string canDecimalesImporte, long codUsuario, long codEmpresa)
        {
            long retorno = 0;
            ser.Abrir(ref sqlc);
            myTrans = sqlc.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "IngresosVarios");
            cmd.Connection = sqlc;
            cmd.Transaction = myTrans;
            dt = new System.Data.DataTable();
            dt = funcion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Microsoft.VisualBasic.DateAndTime.Now.ToShortDateString()).Tables["Table"];
            var cotacion1 = dt.Rows[0]["Cotizacion1venta"].ToString();
            cotacion1 = cotacion1.Replace(".", "");
            cotacion1 = cotacion1.Replace(",", ".");
            var cotizacion2 = dt.Rows[0]["Cotizacion2venta"].ToString();
            cotizacion2 = cotizacion2.Replace(".", "");
            cotizacion2 = cotizacion2.Replace(",", ".");
            try
            {
                sql = "";
                sql = " DECLARE @CODEMPRESA NUMERIC(9) \r\n";
                sql += " DECLARE @CODUSUARIO NUMERIC(9) \r\n";
                sql += " DECLARE @CODSUCURSAL NUMERIC(9) \r\n";
                sql += " DECLARE @CODASIENTO NUMERIC(25) \r\n";
                sql += " DECLARE @CODMODULO NUMERIC(9) \r\n";
                sql += " DECLARE @CODSISTEMAS NUMERIC(9) \r\n";
                sql += " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) \r\n";
                sql += " DECLARE @COTIZACION1P NUMERIC(18,5) \r\n";
                sql += " DECLARE @COTIZACION2P NUMERIC(18,5) \r\n";
                sql += " DECLARE @FECHAASIENTO DATETIME \r\n";
                sql += " DECLARE @CONTADOR NUMERIC(25) \r\n";
                sql += " DECLARE @CONTADORCAN NUMERIC(25) \r\n";
                sql += " DECLARE @CODCENTROCOSTO NUMERIC(9) \r\n";
                sql += " DECLARE @CANDECIMALESIMPORTE NUMERIC(9) \r\n";
                sql += " DECLARE @NUMMOVIMIENTO NUMERIC(18) \r\n";
                sql += " DECLARE @CODINGRESO NUMERIC(25) \r\n";
                sql += " DECLARE @COLUMNA INT \r\n";
                sql += " DECLARE @FECHAINGRESO DATETIME \r\n";
                sql += " DECLARE @IMPORTE NUMERIC(18,5) \r\n";
                sql += " DECLARE @CODPLANCUENTA NUMERIC(25) \r\n";
                sql += " DECLARE @CODDETASIENTO NUMERIC(18) \r\n";
                sql += " DECLARE @FECHAANTERIOR DATETIME \r\n";
                sql += " DECLARE @COMENTARIOD CHAR(80) \r\n";
                sql += " DECLARE @PRIMERO  INT \r\n";
                sql += " DECLARE @FECHA DATETIME \r\n";
                // Holds the detail key, because ingreso links record the detail line as well as
                // the header.
                sql += " DECLARE @CODINGRESODET NUMERIC(18) \r\n";
                sql += " SET @CONTADOR = 0 \r\n";
                sql += " SET @CODSUCURSAL =  " + codSucursal + " \r\n";
                sql += " SET @CODEMPRESA =   " + codEmpresa + " \r\n";
                sql += " SET @CODUSUARIO =    " + codUsuario + " \r\n";
                sql += " SET @CODCENTROCOSTO =   " + centroCosto + " \r\n";
                sql += " SET @CANDECIMALESIMPORTE =  @CANDECIMALESIMPORTEP  \r\n";
                sql += " SET @CODMONEDAPRINCIPAL  = " + codMonedaPrincipal + " \r\n";
                sql += " SET @COTIZACION1P = " + cotacion1 + " \r\n";
                sql += " SET @COTIZACION2P = " + cotizacion2 + " \r\n";
                sql += " DECLARE INGRESOSVARIOS CURSOR STATIC FOR \r\n";
                // COLUMNA 1 here is the CTACAJA debe row, one per date. Each detail amount is
                // multiplied by its header's COTIZACION1.
                sql += " SELECT 1 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, \r\n";
                sql += " SUM( IDE.IMPORTE * I.COTIZACION1) AS IMPORTE, \r\n";
                sql += " (SELECT CTACAJA FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA \r\n";
                sql += " FROM PRESTAMOCAJAINGRESOCAB I \r\n";
                sql += " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO \r\n";
                sql += " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO \r\n";
                sql += " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL \r\n";
                sql += " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA \r\n";
                // Detail lines that carry a CODPRESTAMO are left out.
                sql += " AND IDE.CODPRESTAMO IS NULL \r\n";
                // Detail lines whose concept is the configured CONCEPTOCANCELACION are left out.
                // When the company has no configuration row, ISNULL makes the comparison against
                // 0.
                sql += " AND IDE.CODCONCEPTO <> ISNULL((SELECT CONCEPTOCANCELACION FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA),0) \r\n";
                // A detail line is skipped only when it already has a MOVIASIENTOMOVI row for both
                // its CODINGRESO and its CODINGRESODET.
                sql += " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0  " + condiciones + " \r\n";
                sql += " AND (SELECT CTACAJA FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL \r\n";
                sql += " AND CO.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " GROUP BY I.FECHAINGRESO \r\n";
                sql += " UNION ALL \r\n";
                // COLUMNA 2 rows are the haber lines, one per date and concept account. Because of
                // the sort order they follow the single CTACAJA debe row of their date.
                sql += " SELECT 2 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, \r\n";
                sql += " SUM( IDE.IMPORTE * I.COTIZACION1) AS IMPORTE, \r\n";
                sql += " CO.CODPLANCUENTA AS CODPLANCUENTA \r\n";
                sql += " FROM PRESTAMOCAJAINGRESOCAB I \r\n";
                sql += " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO \r\n";
                sql += " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO \r\n";
                sql += " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL \r\n";
                sql += " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA \r\n";
                sql += " AND IDE.CODPRESTAMO IS NULL \r\n";
                sql += " AND IDE.CODCONCEPTO <> ISNULL((SELECT CONCEPTOCANCELACION FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA),0) \r\n";
                sql += " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0 " + condiciones + " \r\n";
                sql += " AND (SELECT CTACAJA FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL \r\n";
                sql += " AND CO.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " GROUP BY I.FECHAINGRESO, CO.CODPLANCUENTA \r\n";
                sql += " ORDER BY I.FECHAINGRESO, COLUMNA, CODPLANCUENTA \r\n";
                sql += " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) \r\n";
                sql += " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0)  FROM MOVIASIENTO) \r\n";
                sql += " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @CODEMPRESA) \r\n";
                // The module is looked up by the description 'Ingreso'. The Modulos method later
                // shows this name as 'Ingresos Varios'.
                sql += " SET @CODMODULO = (SELECT MAX(CODMODULO) FROM MODULOS WHERE DESMODULO = 'Ingreso' AND CODEMPRESA = @CODEMPRESA) \r\n";
                sql += " OPEN INGRESOSVARIOS \r\n";
                sql += " FETCH NEXT FROM INGRESOSVARIOS INTO @COLUMNA, @FECHAINGRESO, @IMPORTE, @CODPLANCUENTA \r\n";
                sql += " SET @PRIMERO = 0 \r\n";
                sql += " SET @FECHA = @FECHAINGRESO \r\n";
                sql += " WHILE @@FETCH_STATUS = 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " IF @FECHA <> @FECHAINGRESO \r\n";
                sql += " BEGIN \r\n";
                sql += " SET @PRIMERO = 0 \r\n";
                sql += " END \r\n";
                sql += " IF @PRIMERO = 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " SET @CODASIENTO = @CODASIENTO + 1 \r\n";
                sql += " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 \r\n";
                sql += " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, \r\n";
                sql += " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) \r\n";
                sql += " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, \r\n";
                sql += " @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, @FECHAINGRESO, @COTIZACION1P, @COTIZACION2P, NULL) \r\n";
                sql += " SET @CODDETASIENTO = 1 \r\n";
                // Each line's comment is 'Ingresos Varios del ' followed by the date in dd/mm/yyyy
                // form.
                sql += " SET @COMENTARIOD = 'Ingresos Varios del ' + CONVERT(VARCHAR(10), @FECHAINGRESO, 103) \r\n";
                sql += " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR \r\n";
                sql += " SELECT IDE.CODINGRESO AS CODINGRESO, IDE.CODINGRESODET AS CODINGRESODET \r\n";
                sql += " FROM PRESTAMOCAJAINGRESODET IDE \r\n";
                sql += " INNER JOIN PRESTAMOCAJAINGRESOCAB  I ON IDE.CODINGRESO = I.CODINGRESO \r\n";
                sql += " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO \r\n";
                sql += " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL \r\n";
                sql += " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA \r\n";
                sql += " AND IDE.CODPRESTAMO IS NULL \r\n";
                sql += " AND IDE.CODCONCEPTO <> ISNULL((SELECT CONCEPTOCANCELACION FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA),0) \r\n";
                sql += " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0  " + condiciones + " \r\n";
                sql += " AND (SELECT CTACAJA FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL \r\n";
                sql += " AND CO.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND CAST(I.FECHAINGRESO AS DATETIME) = @FECHAINGRESO \r\n";
                // Grouping by the pair returns each detail line once, so each line gets exactly
                // one MOVIASIENTOMOVI row under the new header.
                sql += " GROUP BY IDE.CODINGRESO, IDE.CODINGRESODET \r\n";
                sql += " OPEN CURSORMOVIASIENTOMOVI \r\n";
                sql += " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODINGRESO, @CODINGRESODET \r\n";
                sql += " WHILE @@FETCH_STATUS = 0 \r\n";
                sql += " BEGIN \r\n";
                // Both keys are stored, which matches the per-line test the cursor queries use to
                // skip lines that are already linked.
                sql += " INSERT INTO MOVIASIENTOMOVI(CODINGRESO, CODINGRESODET, CODASIENTO) \r\n";
                sql += " VALUES(@CODINGRESO, @CODINGRESODET, @CODASIENTO) \r\n";
                sql += " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODINGRESO, @CODINGRESODET \r\n";
                sql += " END \r\n";
                sql += " CLOSE CURSORMOVIASIENTOMOVI \r\n";
                sql += " DEALLOCATE CURSORMOVIASIENTOMOVI \r\n";
                sql += " SET @FECHA = @FECHAINGRESO \r\n";
                sql += " END \r\n";
                sql += " IF @COLUMNA = 1 AND @IMPORTE > 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) \r\n";
                sql += " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, @IMPORTE, 0) \r\n";
                sql += " SET @CODDETASIENTO = @CODDETASIENTO + 1 \r\n";
                sql += " END \r\n";
                sql += " IF @COLUMNA <> 1 AND @IMPORTE > 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) \r\n";
                sql += " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, @IMPORTE) \r\n";
                sql += " SET @CODDETASIENTO = @CODDETASIENTO + 1 \r\n";
                sql += " END \r\n";
                sql += " SET @PRIMERO = @PRIMERO + 1 \r\n";
                sql += " SET @CONTADOR = @CONTADOR + 1 \r\n";
                sql += " FETCH NEXT FROM INGRESOSVARIOS INTO @COLUMNA, @FECHAINGRESO, @IMPORTE, @CODPLANCUENTA \r\n";
                sql += " END \r\n";
                sql += " CLOSE INGRESOSVARIOS \r\n";
                sql += " DEALLOCATE INGRESOSVARIOS \r\n";
                // As in EgresosVarios, @FECHAINGRESO still holds the last date fetched, and only
                // detail lines of that date with no link yet are tied to the last header.
                sql += " IF @CONTADOR > 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR \r\n";
                sql += " SELECT IDE.CODINGRESO AS CODINGRESO, IDE.CODINGRESODET AS CODINGRESODET \r\n";
                sql += " FROM PRESTAMOCAJAINGRESODET IDE \r\n";
                sql += " INNER JOIN PRESTAMOCAJAINGRESOCAB  I ON IDE.CODINGRESO = I.CODINGRESO \r\n";
                sql += " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO \r\n";
                sql += " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL \r\n";
                sql += " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA \r\n";
                sql += " AND IDE.CODPRESTAMO IS NULL \r\n";
                sql += " AND IDE.CODCONCEPTO <> ISNULL((SELECT CONCEPTOCANCELACION FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA),0) \r\n";
                sql += " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0  " + condiciones + " \r\n";
                sql += " AND (SELECT CTACAJA FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL \r\n";
                sql += " AND CO.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND CAST(I.FECHAINGRESO AS DATETIME) = @FECHAINGRESO \r\n";
                sql += " GROUP BY IDE.CODINGRESO, IDE.CODINGRESODET \r\n";
                sql += " OPEN CURSORMOVIASIENTOMOVI \r\n";
                sql += " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODINGRESO, @CODINGRESODET \r\n";
                sql += " WHILE @@FETCH_STATUS = 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO MOVIASIENTOMOVI(CODINGRESO, CODINGRESODET, CODASIENTO) \r\n";
                sql += " VALUES(@CODINGRESO, @CODINGRESODET, @CODASIENTO) \r\n";
                sql += " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODINGRESO, @CODINGRESODET \r\n";
                sql += " END \r\n";
                sql += " CLOSE CURSORMOVIASIENTOMOVI \r\n";
                sql += " DEALLOCATE CURSORMOVIASIENTOMOVI \r\n";
                sql += " SET @FECHA = @FECHAINGRESO \r\n";
                sql += " END \r\n";
                sql += " SELECT @CONTADOR AS CONTADOR ";
                cmd.Parameters.Clear();
                cmd.Parameters.AddWithValue("@CANDECIMALESIMPORTEP", (object)canDecimalesImporte ?? DBNull.Value);
                cmd.CommandText = sql;
                cmd.CommandTimeout = 300000;
                dr = cmd.ExecuteReader();
                try
                {
                    dr.Read();
                    retorno = Convert.ToInt64(dr["CONTADOR"]);
                }
                catch (Exception ex)
                { }
                finally
                {
                    dr.Close();
                }
                // A zero count, which also covers a failed read, returns without committing the
                // ingreso proposals.
                if (retorno == 0)
                {
                    return 0;
                }
                myTrans.Commit();
                return retorno;
            }
            catch (Exception ex)
            {
                try
                {
                    myTrans.Rollback("IngresosVarios");
                }
                catch (Exception ex2)
                {
                    if (myTrans.Connection != null)
                    {
                        return 0;
                    }
                }
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                return 0;
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
        }

        /// <summary>
        /// Deletes the company's proposals chosen by condiciones, together with their detail lines
        /// and source links, and returns a status text. condiciones must be empty or continue the
        /// WHERE clause, and it may use the aliases MA, S and SI. Deleting the MOVIASIENTOMOVI
        /// links lets the source egresos, ingresos, debits and credits pass the generators'
        /// not-yet-linked test again, so they can be proposed anew.
        /// </summary>
        public string EliminaPropuestaAsiento(string condiciones, long codEmpresa)
        {
            ser.Abrir(ref sqlc);
            myTrans = sqlc.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "EliminaPropuestaAsiento");
            cmd.Connection = sqlc;
            cmd.Transaction = myTrans;
            try
            {
                sql = "";
                // @ToDelete fixes the set of header codes once, so all three deletes act on the
                // same codes even though the last one removes the rows the filter was run against.
                // Its primary key keeps each code to one row.
                sql = "DECLARE @ToDelete TABLE(CODASIENTO NUMERIC(25) PRIMARY KEY);\r\n";
                sql += "-- 1) Recopilar los asientos a borrar\r\n";
                sql += "INSERT INTO @ToDelete(CODASIENTO)\r\n";
                sql += "SELECT MA.CODASIENTO\r\n";
                sql += "FROM MOVIASIENTO MA\r\n";
                sql += "INNER JOIN SUCURSAL S ON MA.CODSUCURSAL = S.CODSUCURSAL\r\n";
                sql += "INNER JOIN SISTEMAS SI ON MA.CODSISTEMAS = SI.CODSISTEMAS\r\n";
                sql += "WHERE MA.CODEMPRESA = " + codEmpresa.ToString() + " " + condiciones + ";\r\n\r\n";
                sql += "-- 2) Borrar detalles de asiento\r\n";
                // Detail lines and links are deleted before their headers, so no MOVIASIENTODET or
                // MOVIASIENTOMOVI row is left pointing at a removed header.
                sql += "DELETE MD\r\n";
                sql += "FROM MOVIASIENTODET MD\r\n";
                sql += "INNER JOIN @ToDelete td ON MD.CODASIENTO = td.CODASIENTO;\r\n\r\n";
                sql += "-- 3) Borrar movimientos adicionales\r\n";
                sql += "DELETE MM\r\n";
                sql += "FROM MOVIASIENTOMOVI MM\r\n";
                sql += "INNER JOIN @ToDelete td ON MM.CODASIENTO = td.CODASIENTO;\r\n\r\n";
                sql += "-- 4) Borrar el asiento principal\r\n";
                sql += "DELETE MA\r\n";
                sql += "FROM MOVIASIENTO MA\r\n";
                sql += "INNER JOIN @ToDelete td ON MA.CODASIENTO = td.CODASIENTO;";
                cmd.CommandText = sql;
                cmd.CommandTimeout = 300000;
                // ExecuteNonQuery returns the total number of rows affected by all the batch's
                // statements, so 0 means no header matched and the method returns without
                // committing.
                var contador = cmd.ExecuteNonQuery();
                if (contador == 0)
                {
                    return "No existen registros para eliminar";
                }
                // The three deletes are committed together, so they take effect for all matched
                // proposals or for none.
                myTrans.Commit();
                return "Registros Eliminados";
            }
            catch (Exception ex)
            {
                try
                {
                    myTrans.Rollback("EliminaPropuestaAsiento");
                }
                catch (Exception ex2)
                {
                    if (myTrans.Connection != null)
                    {
                        return "Registros no fueron eliminados";
                    }
                }
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                return "Registros no fueron eliminados";
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
        }

        /// <summary>
        /// Posts each proposal of the company that has no CODASIENTOCONTA yet and is chosen by
        /// condiciones. Every proposal becomes one new ASIENTOS entry, its MOVIASIENTODET lines are
        /// copied one to one into DETASIENTO, and the proposal is stamped with the new entry's
        /// code. Returns a status text. condiciones must be empty or continue the WHERE clause, and
        /// it may use the aliases M, S and SI.
        /// </summary>
        public string TraspasoAContabilidad(string condiciones, long codUsuario, long codEmpresa)
        {
            long contador = 0;
            ser.Abrir(ref sqlc);
            myTrans = sqlc.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "TraspasoAContabilidad");
            cmd.Connection = sqlc;
            cmd.Transaction = myTrans;
            try
            {
                sql = "";
                sql = " DECLARE  @CODASIENTO NUMERIC(25), \r\n";
                sql += " @NUMASIENTO NUMERIC(25), \r\n";
                sql += " @CODASIENTOMOVI NUMERIC(25), \r\n";
                sql += " @CODSUCURSAL NUMERIC(9), \r\n";
                sql += " @CODCENTRO NUMERIC(9), \r\n";
                sql += " @CODMONEDA NUMERIC(9), \r\n";
                sql += " @COTIZACION1 NUMERIC(18,5), \r\n";
                sql += " @COTIZACION2 NUMERIC(18,5), \r\n";
                sql += " @FECHAASIENTO DATETIME, \r\n";
                sql += " @CODDETASIENTO NUMERIC(18), \r\n";
                sql += " @CODPLANCUENTA NUMERIC(25), \r\n";
                sql += " @COMENTARIO VARCHAR(80), \r\n";
                sql += " @IMPORTEDEBE NUMERIC(18,5), \r\n";
                sql += " @IMPORTEHABER NUMERIC(18,5), \r\n";
                sql += " @FECHAINI DATETIME, \r\n";
                sql += " @FECHAFIN DATETIME, \r\n";
                sql += " @CODEMPRESA NUMERIC(9), \r\n";
                sql += " @CODUSUARIO NUMERIC(9), \r\n";
                sql += " @CONTADOR NUMERIC(9) \r\n";
                sql += " SET @CONTADOR = 0 \r\n";
                sql += " SET @CODEMPRESA = " + codEmpresa + " \r\n";
                sql += " SET @CODUSUARIO =  " + codUsuario + " \r\n";
                // New entry codes continue from the highest CODASIENTO in the whole ASIENTOS
                // table. NUMASIENTO continues from the highest number dated inside the company's
                // CONPARAMETRO period from INICIO to FIN, so a period with no entries yet starts
                // again at 1.
                sql += " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM ASIENTOS) \r\n";
                // The period bounds are turned into dd/mm/yyyy text with style 103 and converted
                // back when they are assigned to the DATETIME variables.
                sql += " SET @FECHAINI = (SELECT CONVERT(VARCHAR(10),INICIO,103) FROM CONPARAMETRO WHERE CODEMPRESA = @CODEMPRESA) \r\n";
                sql += " SET @FECHAFIN = (SELECT CONVERT(VARCHAR(10),FIN,103) FROM CONPARAMETRO WHERE CODEMPRESA = @CODEMPRESA) \r\n";
                sql += " SET @NUMASIENTO = (SELECT ISNULL(MAX(NUMASIENTO),0) FROM ASIENTOS WHERE FECHAASIENTO >= @FECHAINI AND FECHAASIENTO <= @FECHAFIN) \r\n";
                sql += " DECLARE ASIENTOCABECERA CURSOR  FOR \r\n";
                sql += " SELECT M.CODASIENTO AS CODASIENTO, \r\n";
                sql += " M.CODSUCURSAL AS CODSUCURSAL, \r\n";
                sql += " M.CODCENTRO AS CODCENTRO, \r\n";
                sql += " M.CODMONEDA AS CODMONEDA, \r\n";
                sql += " M.COTIZACION1 AS COTIZACION1, \r\n";
                sql += " M.COTIZACION2 AS COTIZACION2, \r\n";
                sql += " M.FECHAASIENTO AS FECHAASIENTO \r\n";
                sql += " FROM MOVIASIENTO M \r\n";
                sql += " INNER JOIN SUCURSAL S  ON M.CODSUCURSAL = S.CODSUCURSAL \r\n";
                sql += " INNER JOIN SISTEMAS SI ON M.CODSISTEMAS = SI.CODSISTEMAS \r\n";
                // Only proposals with a NULL CODASIENTOCONTA are read. Stamping that column later
                // in the loop keeps a second run from posting the same proposal again.
                sql += " WHERE M.CODEMPRESA = @CODEMPRESA AND M.CODASIENTOCONTA IS NULL " + condiciones + " \r\n";
                sql += " OPEN ASIENTOCABECERA \r\n";
                sql += " FETCH NEXT FROM ASIENTOCABECERA INTO @CODASIENTOMOVI, @CODSUCURSAL, @CODCENTRO, @CODMONEDA, @COTIZACION1, @COTIZACION2, @FECHAASIENTO \r\n";
                sql += " WHILE @@FETCH_STATUS = 0 \r\n";
                sql += " BEGIN \r\n";
                // Example: the highest ASIENTOS code is 500, the highest NUMASIENTO in the period
                // is 40, and proposals 7 and 8 are selected. Entry 501 (number 41) is created for
                // 7 and entry 502 (number 42) for 8. Their CODASIENTOCONTA values become 501 and
                // 502, ULTIMOASIENTO ends at 42, and the count of 2 leads to "Registros
                // traspasados".
                sql += " SET @CONTADOR = @CONTADOR + 1 \r\n";
                sql += " SET @CODASIENTO = @CODASIENTO + 1 \r\n";
                sql += " SET @NUMASIENTO = @NUMASIENTO + 1 \r\n";
                sql += " /*CABECERA DE ASIENTO*/ \r\n";
                sql += " INSERT INTO ASIENTOS(CODASIENTO, CODSUCURSAL, CODCENTRO, NUMASIENTO, CODMONEDA, \r\n";
                sql += " COTIZACION1, COTIZACION2, FECHAASIENTO, CODUSUARIO, CODEMPRESA, FECGRA, \r\n";
                sql += " MARCACIERRE, GENERADO, HISTORICO, ELIMINADO) \r\n";
                sql += " VALUES( @CODASIENTO ,  @CODSUCURSAL,  @CODCENTRO, @NUMASIENTO, @CODMONEDA, \r\n";
                // Every posted entry is written with GENERADO 1 and with MARCACIERRE, HISTORICO
                // and ELIMINADO set to 0.
                sql += " @COTIZACION1, @COTIZACION2, @FECHAASIENTO, @CODUSUARIO, @CODEMPRESA, GETDATE(), 0,1,0,0) \r\n";
                sql += " /*UPDATE EN MOVIASIENTO*/ \r\n";
                // This stamp is the link RevertirAsiento follows from MOVIASIENTO back to
                // ASIENTOS.
                sql += " UPDATE MOVIASIENTO SET CODASIENTOCONTA =  @CODASIENTO \r\n";
                sql += " WHERE CODASIENTO =  @CODASIENTOMOVI  AND CODEMPRESA =  @CODEMPRESA \r\n";
                sql += " /*UPDATE EN CONPARAMETRO*/ \r\n";
                // ULTIMOASIENTO is rewritten for every header, so after the loop it holds the last
                // number given out.
                sql += " UPDATE CONPARAMETRO SET ULTIMOASIENTO =  @NUMASIENTO \r\n";
                sql += " WHERE CODEMPRESA =  @CODEMPRESA \r\n";
                sql += " /*DETALLE DE ASIENTO*/ \r\n";
                // The detail cursor is declared and deallocated for each header, so the same name
                // can be declared again. CODDETASIENTO is copied unchanged, and RTRIM removes
                // trailing blanks before the VARCHAR(80) variable receives the comment.
                sql += " DECLARE ASIENTODETALLE CURSOR  FOR \r\n";
                sql += " SELECT CODDETASIENTO AS CODDETASIENTO, CODPLANCUENTA AS CODPLANCUENTA, \r\n";
                sql += " RTRIM(COMENTARIO) AS COMENTARIO, \r\n";
                sql += " IMPORTEDEBE AS IMPORTEDEBE, \r\n";
                sql += " IMPORTEHABER AS IMPORTEHABER \r\n";
                sql += " FROM MOVIASIENTODET \r\n";
                sql += " WHERE CODASIENTO =  @CODASIENTOMOVI \r\n";
                sql += " OPEN ASIENTODETALLE \r\n";
                sql += " FETCH NEXT FROM ASIENTODETALLE INTO @CODDETASIENTO, @CODPLANCUENTA, @COMENTARIO, @IMPORTEDEBE, @IMPORTEHABER \r\n";
                sql += " WHILE @@FETCH_STATUS = 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO DETASIENTO(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTED, IMPORTEH, ELIMINADO) \r\n";
                sql += " VALUES(@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIO, @IMPORTEDEBE, @IMPORTEHABER, 0) \r\n";
                sql += " FETCH NEXT FROM ASIENTODETALLE INTO @CODDETASIENTO, @CODPLANCUENTA, @COMENTARIO, @IMPORTEDEBE, @IMPORTEHABER \r\n";
                sql += " END \r\n";
                sql += " CLOSE ASIENTODETALLE \r\n";
                sql += " DEALLOCATE ASIENTODETALLE \r\n";
                sql += " FETCH NEXT FROM ASIENTOCABECERA INTO @CODASIENTOMOVI, @CODSUCURSAL, @CODCENTRO, @CODMONEDA, @COTIZACION1, @COTIZACION2, @FECHAASIENTO \r\n";
                sql += " END \r\n";
                sql += " CLOSE ASIENTOCABECERA \r\n";
                sql += " DEALLOCATE ASIENTOCABECERA \r\n";
                sql += " SELECT @CONTADOR AS CONTADOR ";
                cmd.CommandText = sql;
                cmd.CommandTimeout = 300000;
                dr = cmd.ExecuteReader();
                try
                {
                    dr.Read();
                    contador = Convert.ToInt64(dr["CONTADOR"]);
                }
                catch (Exception ex)
                { }
                finally
                {
                    dr.Close();
                }
                // The count is the number of headers posted. Zero, which also covers a failed
                // read, returns without committing.
                if (contador == 0)
                {
                    return "Registros no fueron traspasados";
                }
                myTrans.Commit();
                return "Registros traspasados";
            }
            catch (Exception ex)
            {
                try
                {
                    myTrans.Rollback("TraspasoAContabilidad");
                }
                catch (Exception ex2)
                {
                    if (myTrans.Connection != null)
                    {
                        return "Registros no fueron traspasados";
                    }
                }
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                return "Registros no fueron traspasados";
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
        }

        /// <summary>
        /// Same posting flow as TraspasoAContabilidad, and it even uses the same transaction name.
        /// The difference is that each proposal's detail lines are merged per account before they
        /// are copied: amounts are summed and rounded to whole units, the comment is the largest
        /// trimmed text, and CODDETASIENTO is renumbered from 1. condiciones follows the same rules
        /// and aliases.
        /// </summary>
        public string TraspasoAContabilidadCobroPer(string condiciones, long codUsuario, long codEmpresa)
        {
            long contador = 0;
            ser.Abrir(ref sqlc);
            myTrans = sqlc.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "TraspasoAContabilidad");
            cmd.Connection = sqlc;
            cmd.Transaction = myTrans;
            try
            {
                sql = "";
                sql = " DECLARE  @CODASIENTO NUMERIC(25), \r\n";
                sql += " @NUMASIENTO NUMERIC(25), \r\n";
                sql += " @CODASIENTOMOVI NUMERIC(25), \r\n";
                sql += " @CODSUCURSAL NUMERIC(9), \r\n";
                sql += " @CODCENTRO NUMERIC(9), \r\n";
                sql += " @CODMONEDA NUMERIC(9), \r\n";
                sql += " @COTIZACION1 NUMERIC(18,5), \r\n";
                sql += " @COTIZACION2 NUMERIC(18,5), \r\n";
                sql += " @FECHAASIENTO DATETIME, \r\n";
                sql += " @CODDETASIENTO NUMERIC(18), \r\n";
                sql += " @CODPLANCUENTA NUMERIC(25), \r\n";
                sql += " @COMENTARIO VARCHAR(80), \r\n";
                sql += " @IMPORTEDEBE NUMERIC(18,5), \r\n";
                sql += " @IMPORTEHABER NUMERIC(18,5), \r\n";
                sql += " @FECHAINI DATETIME, \r\n";
                sql += " @FECHAFIN DATETIME, \r\n";
                sql += " @CODEMPRESA NUMERIC(9), \r\n";
                sql += " @CODUSUARIO NUMERIC(9), \r\n";
                sql += " @CONTADOR NUMERIC(9) \r\n";
                sql += " SET @CONTADOR = 0 \r\n";
                sql += " SET @CODEMPRESA = " + codEmpresa + " \r\n";
                sql += " SET @CODUSUARIO =  " + codUsuario + " \r\n";
                sql += " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM ASIENTOS) \r\n";
                sql += " SET @FECHAINI = (SELECT CONVERT(VARCHAR(10),INICIO,103) FROM CONPARAMETRO WHERE CODEMPRESA = @CODEMPRESA) \r\n";
                sql += " SET @FECHAFIN = (SELECT CONVERT(VARCHAR(10),FIN,103) FROM CONPARAMETRO WHERE CODEMPRESA = @CODEMPRESA) \r\n";
                sql += " SET @NUMASIENTO = (SELECT ISNULL(MAX(NUMASIENTO),0) FROM ASIENTOS WHERE FECHAASIENTO >= @FECHAINI AND FECHAASIENTO <= @FECHAFIN) \r\n";
                sql += " DECLARE ASIENTOCABECERA CURSOR  FOR \r\n";
                sql += " SELECT M.CODASIENTO AS CODASIENTO, \r\n";
                sql += " M.CODSUCURSAL AS CODSUCURSAL, \r\n";
                sql += " M.CODCENTRO AS CODCENTRO, \r\n";
                sql += " M.CODMONEDA AS CODMONEDA, \r\n";
                sql += " M.COTIZACION1 AS COTIZACION1, \r\n";
                sql += " M.COTIZACION2 AS COTIZACION2, \r\n";
                sql += " M.FECHAASIENTO AS FECHAASIENTO \r\n";
                sql += " FROM MOVIASIENTO M \r\n";
                sql += " INNER JOIN SUCURSAL S  ON M.CODSUCURSAL = S.CODSUCURSAL \r\n";
                sql += " INNER JOIN SISTEMAS SI ON M.CODSISTEMAS = SI.CODSISTEMAS \r\n";
                sql += " WHERE M.CODEMPRESA = @CODEMPRESA AND M.CODASIENTOCONTA IS NULL " + condiciones + " \r\n";
                sql += " OPEN ASIENTOCABECERA \r\n";
                sql += " FETCH NEXT FROM ASIENTOCABECERA INTO @CODASIENTOMOVI, @CODSUCURSAL, @CODCENTRO, @CODMONEDA, @COTIZACION1, @COTIZACION2, @FECHAASIENTO \r\n";
                sql += " WHILE @@FETCH_STATUS = 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " SET @CONTADOR = @CONTADOR + 1 \r\n";
                sql += " SET @CODASIENTO = @CODASIENTO + 1 \r\n";
                sql += " SET @NUMASIENTO = @NUMASIENTO + 1 \r\n";
                sql += " /*CABECERA DE ASIENTO*/ \r\n";
                sql += " INSERT INTO ASIENTOS(CODASIENTO, CODSUCURSAL, CODCENTRO, NUMASIENTO, CODMONEDA, \r\n";
                sql += " COTIZACION1, COTIZACION2, FECHAASIENTO, CODUSUARIO, CODEMPRESA, FECGRA, \r\n";
                sql += " MARCACIERRE, GENERADO, HISTORICO, ELIMINADO) \r\n";
                sql += " VALUES( @CODASIENTO ,  @CODSUCURSAL,  @CODCENTRO, @NUMASIENTO, @CODMONEDA, \r\n";
                sql += " @COTIZACION1, @COTIZACION2, @FECHAASIENTO, @CODUSUARIO, @CODEMPRESA, GETDATE(), 0,1,0,0) \r\n";
                sql += " /*UPDATE EN MOVIASIENTO*/ \r\n";
                sql += " UPDATE MOVIASIENTO SET CODASIENTOCONTA =  @CODASIENTO \r\n";
                sql += " WHERE CODASIENTO =  @CODASIENTOMOVI  AND CODEMPRESA =  @CODEMPRESA \r\n";
                sql += " /*UPDATE EN CONPARAMETRO*/ \r\n";
                sql += " UPDATE CONPARAMETRO SET ULTIMOASIENTO =  @NUMASIENTO \r\n";
                sql += " WHERE CODEMPRESA =  @CODEMPRESA \r\n";
                sql += " /*DETALLE DE ASIENTO*/ \r\n";
                sql += " DECLARE ASIENTODETALLE CURSOR  FOR \r\n";
                sql += " SELECT ROW_NUMBER()OVER(ORDER BY SUM(IMPORTEDEBE) DESC,CODPLANCUENTA) AS CODDETASIENTO, CODPLANCUENTA AS CODPLANCUENTA, \r\n";
                sql += " MAX(RTRIM(COMENTARIO)) AS COMENTARIO, \r\n";
                sql += " ROUND(SUM(IMPORTEDEBE),0) AS IMPORTEDEBE, \r\n";
                sql += " ROUND(SUM(IMPORTEHABER),0) AS IMPORTEHABER \r\n";
                sql += " FROM MOVIASIENTODET \r\n";
                sql += " WHERE CODASIENTO =  @CODASIENTOMOVI \r\n";
                // Lines are fetched ordered by the rounded debe total and then by account, so they
                // are inserted in nearly the same order as their ROW_NUMBER values.
                sql += " GROUP BY CODASIENTO,CODPLANCUENTA  ORDER BY IMPORTEDEBE DESC, CODPLANCUENTA\r\n";
                sql += " OPEN ASIENTODETALLE \r\n";
                sql += " FETCH NEXT FROM ASIENTODETALLE INTO @CODDETASIENTO, @CODPLANCUENTA, @COMENTARIO, @IMPORTEDEBE, @IMPORTEHABER \r\n";
                sql += " WHILE @@FETCH_STATUS = 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO DETASIENTO(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTED, IMPORTEH, ELIMINADO) \r\n";
                sql += " VALUES(@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIO, @IMPORTEDEBE, @IMPORTEHABER, 0) \r\n";
                sql += " FETCH NEXT FROM ASIENTODETALLE INTO @CODDETASIENTO, @CODPLANCUENTA, @COMENTARIO, @IMPORTEDEBE, @IMPORTEHABER \r\n";
                sql += " END \r\n";
                sql += " CLOSE ASIENTODETALLE \r\n";
                sql += " DEALLOCATE ASIENTODETALLE \r\n";
                sql += " FETCH NEXT FROM ASIENTOCABECERA INTO @CODASIENTOMOVI, @CODSUCURSAL, @CODCENTRO, @CODMONEDA, @COTIZACION1, @COTIZACION2, @FECHAASIENTO \r\n";
                sql += " END \r\n";
                sql += " CLOSE ASIENTOCABECERA \r\n";
                sql += " DEALLOCATE ASIENTOCABECERA \r\n";
                sql += " SELECT @CONTADOR AS CONTADOR ";
                cmd.CommandText = sql;
                cmd.CommandTimeout = 300000;
                dr = cmd.ExecuteReader();
                try
                {
                    dr.Read();
                    contador = Convert.ToInt64(dr["CONTADOR"]);
                }
                catch (Exception ex)
                { }
                finally
                {
                    dr.Close();
                }
                if (contador == 0)
                {
                    // Zero posted headers, or a failed read of the count, returns without
                    // committing.
                    return "Registros no fueron traspasados";
                }
                myTrans.Commit();
                return "Registros traspasados";
            }
            catch (Exception ex)
            {
                try
                {
                    myTrans.Rollback("TraspasoAContabilidad");
                }
                catch (Exception ex2)
                {
                    if (myTrans.Connection != null)
                    {
                        return "Registros no fueron traspasados";
                    }
                }
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                return "Registros no fueron traspasados";
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
        }

        /// <summary>
        /// Removes posted ASIENTOS entries and their DETASIENTO lines, and clears CODASIENTOCONTA
        /// on the proposals that pointed at them, so those proposals count as unposted and can be
        /// posted again. The proposals and their links stay in place. condicionAsiento filters
        /// ASIENTOS under alias A and must be empty or continue the WHERE clause. condiciones comes
        /// right after the joins inside the subquery, which has no WHERE of its own, so it must be
        /// empty or supply that clause; it may use M, MM, S and SI.
        /// </summary>
        public string RevertirAsiento(string condiciones, string condicionAsiento, long codUsuario, long codEmpresa)
        {
            long contador = 0;
            ser.Abrir(ref sqlc);
            myTrans = sqlc.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "RevertirAsiento");
            cmd.Connection = sqlc;
            cmd.Transaction = myTrans;
            try
            {
                sql = "";
                sql = "DECLARE @ToDelete TABLE (CODASIENTO NUMERIC(25) PRIMARY KEY);\r\n";
                sql += "-- 1) Recopilar los asientos a borrar en un solo paso:                                                                   \r\n";
                sql += "INSERT INTO @ToDelete(CODASIENTO)                                                                                        \r\n";
                sql += " SELECT A.CODASIENTO \r\n";
                sql += " FROM ASIENTOS A \r\n";
                sql += " WHERE A.CODEMPRESA = " + codEmpresa + " " + condicionAsiento + " \r\n";
                // The inner join with MOVIASIENTOMOVI limits the candidates to entries whose
                // proposal has at least one source link.
                sql += " AND A.CODASIENTO IN (SELECT M.CODASIENTOCONTA \r\n";
                sql += " FROM MOVIASIENTO M \r\n";
                sql += " INNER JOIN MOVIASIENTOMOVI MM ON M.CODASIENTO = MM.CODASIENTO \r\n";
                sql += " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL \r\n";
                sql += " INNER JOIN SISTEMAS SI ON M.CODSISTEMAS = SI.CODSISTEMAS  \r\n";
                sql += " " + condiciones + " ) \r\n";
                sql += "-- 2) Borrar los detalles:                                                                                               \r\n";
                // Detail lines are deleted first, and the proposal references are cleared before
                // the headers are removed. Because of this order, no DETASIENTO row and no
                // CODASIENTOCONTA value is left pointing at a removed entry.
                sql += "DELETE d                                                                                                                 \r\n";
                sql += "FROM DETASIENTO d                                                                                                        \r\n";
                sql += "JOIN @ToDelete td                                                                                                        \r\n";
                sql += "  ON d.CODASIENTO = td.CODASIENTO;                                                                                       \r\n";
                sql += "                                                                                                                         \r\n";
                sql += "-- 3) Limpiar la referencia en MOVIASIENTO:                                                                              \r\n";
                sql += "UPDATE M                                                                                                                 \r\n";
                sql += "SET CODASIENTOCONTA = NULL                                                                                               \r\n";
                sql += "FROM MOVIASIENTO M                                                                                                       \r\n";
                sql += "JOIN @ToDelete td                                                                                                        \r\n";
                sql += "  ON M.CODASIENTOCONTA = td.CODASIENTO;                                                                                  \r\n";
                sql += "                                                                                                                         \r\n";
                sql += "-- 4) Borrar los asientos:                                                                                               \r\n";
                sql += "DELETE A                                                                                                                 \r\n";
                sql += "FROM ASIENTOS A                                                                                                          \r\n";
                sql += "JOIN @ToDelete td                                                                                                        \r\n";
                sql += "  ON A.CODASIENTO = td.CODASIENTO;\r\n";
                // The count of collected codes is the number of entries reverted, and it is the
                // batch's only result set.
                sql += " SELECT COUNT(CODASIENTO) AS CONTADOR FROM @ToDelete ";
                cmd.CommandText = sql;
                cmd.CommandTimeout = 300000;
                dr = cmd.ExecuteReader();
                try
                {
                    dr.Read();
                    contador = Convert.ToInt64(dr["CONTADOR"]);
                }
                catch (Exception ex)
                {
                    // Unlike the other methods, a failure while reading the count is shown to the
                    // user. contador stays 0 and the method then returns without committing.
                    Microsoft.VisualBasic.Interaction.MsgBox("Error al revertir:" + ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                }
                finally
                {
                    dr.Close();
                }
                if (contador == 0)
                {
                    return "No existen registros a eliminar";
                }
                // The detail deletions, the reference clearing and the header deletions are
                // committed together.
                myTrans.Commit();
                return "Registros eliminados";
            }
            catch (Exception ex)
            {
                try
                {
                    myTrans.Rollback("RevertirAsiento");
                }
                catch (Exception ex2)
                {
                    if (myTrans.Connection != null)
                    {
                        return "Registros no fueron eliminados";
                    }
                }
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                return "Registros no fueron eliminados";
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
        }

        /// <summary>
        /// Returns the company's MODULOS rows that appear in at least one MOVIASIENTO proposal.
        /// 'Ingreso', 'Egreso' and 'Cancelación Anticipada' are replaced by longer display labels,
        /// and all other names are only trimmed. Any exception is caught and the DataSet is
        /// returned as far as it was filled, possibly with no table in it. No transaction is
        /// started here.
        /// </summary>
        public System.Data.DataSet Modulos(long codempresa)
        {
            System.Data.DataSet dtsDatos = new System.Data.DataSet();
            ser.Abrir(ref sqlc);
            da = new SqlDataAdapter();
            sql = "";
            // RTRIM removes padding first, so each LIKE pattern, which contains no wildcards,
            // matches only that exact name.
            sql = "Select Case When  RTRIM(DESMODULO) Like 'Ingreso' THEN 'Ingresos Varios' " +
                    "WHEN RTRIM(DESMODULO) LIKE 'Egreso' THEN 'Egresos Varios' " +
                    "WHEN RTRIM(DESMODULO) LIKE 'Cancelación Anticipada' THEN 'Cancelación Anticipada - Asociación' " +
                    "ELSE RTRIM(DESMODULO) END AS DESMODULO, CODMODULO AS CODMODULO " +
                    "FROM MODULOS " +
                    "WHERE CODMODULO IN (SELECT DISTINCT(CODMODULO) FROM MOVIASIENTO WHERE CODEMPRESA = " + codempresa + ") " +
                    "AND CODEMPRESA = " + codempresa + " ";
            try
            {
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                da = new SqlDataAdapter(cmd);
                da.Fill(dtsDatos);
            }
            catch (Exception ex)
            { }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
            return dtsDatos;
        }

        /// <summary>
        /// Same proposal flow as EgresosVarios, for DEBITOS rows that are not ANULADO, one header
        /// per due date (FECHAVENCIMIENTO). The debit type's account (TIPODEBITO) takes the debe
        /// and the bank account's CODPLANCUENTA the haber, and both sides are grouped by date and
        /// account. Headers use NUMSISTEMAS '5' and the module 'Débito'. condiciones may use D, CB
        /// and TD and must be empty or continue the WHERE clause.
        /// </summary>
        public long DebitosBancarios(string condiciones, long codMonedaPrincipal, long centroCosto, long codSucursal, string canDecimalesImporte, long codUsuario, long codEmpresa)
        {
            long retorno = 0;
            ser.Abrir(ref sqlc);
            myTrans = sqlc.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "DebitosBancarios");
            cmd.Connection = sqlc;
            cmd.Transaction = myTrans;
            dt = new System.Data.DataTable();
            dt = funcion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Microsoft.VisualBasic.DateAndTime.Now.ToShortDateString()).Tables["Table"];
            var cotacion1 = dt.Rows[0]["Cotizacion1venta"].ToString();
            cotacion1 = cotacion1.Replace(".", "");
            cotacion1 = cotacion1.Replace(",", ".");
            var cotizacion2 = dt.Rows[0]["Cotizacion2venta"].ToString();
            cotizacion2 = cotizacion2.Replace(".", "");
            cotizacion2 = cotizacion2.Replace(",", ".");
            try
            {
                sql = "";
                sql = " DECLARE @CODEMPRESA NUMERIC(9) \r\n";
                sql += " DECLARE @CODUSUARIO NUMERIC(9) \r\n";
                sql += " DECLARE @CODSUCURSAL NUMERIC(9) \r\n";
                sql += " DECLARE @CODASIENTO NUMERIC(25) \r\n";
                sql += " DECLARE @CODMODULO NUMERIC(9) \r\n";
                sql += " DECLARE @CODSISTEMAS NUMERIC(9) \r\n";
                sql += " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) \r\n";
                sql += " DECLARE @COTIZACION1P NUMERIC(18,5) \r\n";
                sql += " DECLARE @COTIZACION2P NUMERIC(18,5) \r\n";
                sql += " DECLARE @FECHAASIENTO DATETIME \r\n";
                sql += " DECLARE @CONTADOR NUMERIC(25) \r\n";
                sql += " DECLARE @CODCENTROCOSTO NUMERIC(9) \r\n";
                sql += " DECLARE @CANDECIMALESIMPORTE NUMERIC(9) \r\n";
                sql += " DECLARE @NUMMOVIMIENTO NUMERIC(18) \r\n";
                sql += " DECLARE @CODDEBITO NUMERIC(25) \r\n";
                sql += " DECLARE @COLUMNA INT \r\n";
                sql += " DECLARE @FECHAVENCIMIENTO DATETIME \r\n";
                sql += " DECLARE @IMPORTE NUMERIC(18,5) \r\n";
                sql += " DECLARE @CODPLANCUENTA NUMERIC(25) \r\n";
                sql += " DECLARE @CODDETASIENTO NUMERIC(18) \r\n";
                sql += " DECLARE @FECHAANTERIOR DATETIME \r\n";
                sql += " DECLARE @COMENTARIOD CHAR(80) \r\n";
                sql += " DECLARE @PRIMERO  INT \r\n";
                sql += " DECLARE @FECHA DATETIME \r\n";
                sql += " DECLARE @ASO VARCHAR(80) \r\n";
                sql += " SET @CONTADOR = 0 \r\n";
                sql += " SET @CODSUCURSAL =  " + codSucursal + " \r\n";
                sql += " SET @CODEMPRESA =    " + codEmpresa + " \r\n";
                sql += " SET @CODUSUARIO =     " + codUsuario + " \r\n";
                sql += " SET @CODCENTROCOSTO =   " + centroCosto + " \r\n";
                sql += " SET @CANDECIMALESIMPORTE =  @CANDECIMALESIMPORTEP \r\n";
                sql += " SET @CODMONEDAPRINCIPAL  = " + codMonedaPrincipal + " \r\n";
                sql += " SET @COTIZACION1P =  " + cotacion1 + " \r\n";
                sql += " SET @COTIZACION2P =  " + cotizacion2 + " \r\n";
                sql += " DECLARE DEBITOSBANCARIOS CURSOR STATIC FOR \r\n";
                sql += " /*DEBE*/ \r\n";
                // MAX(D.FECHAVENCIMIENTO) equals the grouped date, because that column is in the
                // GROUP BY. The bank account join matches on both CODBANCO and NUMCUENTA.
                sql += " SELECT 1 AS COLUMNA, MAX(D.FECHAVENCIMIENTO) AS FECHAVENCIMIENTO, \r\n";
                sql += " SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTE, \r\n";
                sql += " MAX(TD.CODPLANCUENTA) AS CODPLANCUENTA \r\n";
                sql += " FROM DEBITOS D \r\n";
                sql += " INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA \r\n";
                sql += " INNER JOIN TIPODEBITO TD  ON  D.CODTIPODEBITO = TD.CODTIPODEBITO \r\n";
                sql += " WHERE CB.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND TD.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND D.CODEMPRESA = @CODEMPRESA \r\n";
                // A debit that already has a MOVIASIENTOMOVI row under CODDEBITO is skipped, and
                // the caller's condiciones text follows right after this test.
                sql += " AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0  " + condiciones + " \r\n";
                sql += " AND D.ANULADO = 0 \r\n";
                sql += " GROUP BY D.FECHAVENCIMIENTO, TD.CODPLANCUENTA \r\n";
                sql += " UNION ALL \r\n";
                sql += " /*HABER*/ \r\n";
                sql += " SELECT 2 AS COLUMNA, MAX(D.FECHAVENCIMIENTO) AS FECHAVENCIMIENTO, \r\n";
                sql += " SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTE, \r\n";
                sql += " MAX(CB.CODPLANCUENTA) AS CODPLANCUENTA \r\n";
                sql += " FROM DEBITOS D \r\n";
                sql += " INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA \r\n";
                sql += " INNER JOIN TIPODEBITO TD  ON  D.CODTIPODEBITO = TD.CODTIPODEBITO \r\n";
                sql += " WHERE CB.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND TD.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND D.CODEMPRESA =  @CODEMPRESA \r\n";
                sql += " AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " + condiciones + " \r\n";
                sql += " AND D.ANULADO = 0 \r\n";
                sql += " GROUP BY D.FECHAVENCIMIENTO, CB.CODPLANCUENTA \r\n";
                sql += " ORDER BY FECHAVENCIMIENTO, COLUMNA, CODPLANCUENTA \r\n";
                sql += " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) \r\n";
                sql += " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) \r\n";
                sql += " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '5' AND CODEMPRESA = @CODEMPRESA) \r\n";
                sql += " SET @CODMODULO = (SELECT MAX(CODMODULO) FROM MODULOS WHERE DESMODULO = 'Débito' AND CODEMPRESA = @CODEMPRESA) \r\n";
                sql += " OPEN DEBITOSBANCARIOS \r\n";
                sql += " FETCH NEXT FROM DEBITOSBANCARIOS INTO @COLUMNA, @FECHAVENCIMIENTO, @IMPORTE, @CODPLANCUENTA \r\n";
                sql += " SET @PRIMERO = 0 \r\n";
                sql += " SET @FECHA = @FECHAVENCIMIENTO \r\n";
                sql += " WHILE @@FETCH_STATUS = 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " IF @FECHA <> @FECHAVENCIMIENTO \r\n";
                sql += " BEGIN \r\n";
                sql += " SET @PRIMERO = 0 \r\n";
                sql += " END \r\n";
                sql += " IF @PRIMERO = 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " SET @CODASIENTO = @CODASIENTO + 1 \r\n";
                sql += " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 \r\n";
                sql += " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, \r\n";
                sql += " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) \r\n";
                sql += " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, \r\n";
                sql += " @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, @FECHAVENCIMIENTO, @COTIZACION1P, @COTIZACION2P, NULL) \r\n";
                sql += " SET @CODDETASIENTO = 1 \r\n";
                // Each line's comment is 'Débitos Bancarios del ' followed by the due date in
                // dd/mm/yyyy form.
                sql += " SET @COMENTARIOD = 'Débitos Bancarios del ' + CONVERT(VARCHAR(10), @FECHAVENCIMIENTO, 103) \r\n";
                sql += " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR \r\n";
                sql += " SELECT D.CODDEBITO AS CODDEBITO \r\n";
                sql += " FROM DEBITOS D \r\n";
                sql += " INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA \r\n";
                sql += " INNER JOIN TIPODEBITO TD  ON  D.CODTIPODEBITO = TD.CODTIPODEBITO \r\n";
                sql += " WHERE CB.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND TD.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND D.CODEMPRESA =  @CODEMPRESA \r\n";
                sql += " AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0  " + condiciones + " \r\n";
                sql += " AND D.ANULADO = 0 \r\n";
                sql += " AND CAST(D.FECHAVENCIMIENTO AS DATETIME) = @FECHAVENCIMIENTO \r\n";
                sql += " OPEN CURSORMOVIASIENTOMOVI \r\n";
                sql += " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODDEBITO \r\n";
                sql += " WHILE @@FETCH_STATUS = 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO MOVIASIENTOMOVI(CODDEBITO, CODASIENTO) \r\n";
                sql += " VALUES(@CODDEBITO, @CODASIENTO) \r\n";
                sql += " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODDEBITO \r\n";
                sql += " END \r\n";
                sql += " CLOSE CURSORMOVIASIENTOMOVI \r\n";
                sql += " DEALLOCATE CURSORMOVIASIENTOMOVI \r\n";
                sql += " SET @FECHA = @FECHAVENCIMIENTO \r\n";
                sql += " END \r\n";
                // Unlike the egreso and ingreso loops, the haber insert sits in the ELSE of the
                // debe test, so it has no amount test of its own.
                sql += " IF @COLUMNA = 1 AND @IMPORTE > 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) \r\n";
                sql += " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, @IMPORTE, 0) \r\n";
                sql += " SET @CODDETASIENTO = @CODDETASIENTO + 1 \r\n";
                sql += " END \r\n";
                sql += " ELSE \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) \r\n";
                sql += " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, @IMPORTE) \r\n";
                sql += " SET @CODDETASIENTO = @CODDETASIENTO + 1 \r\n";
                sql += " END \r\n";
                sql += " SET @PRIMERO = @PRIMERO + 1 \r\n";
                sql += " SET @CONTADOR = @CONTADOR + 1 \r\n";
                sql += " FETCH NEXT FROM DEBITOSBANCARIOS INTO @COLUMNA, @FECHAVENCIMIENTO, @IMPORTE, @CODPLANCUENTA \r\n";
                sql += " END \r\n";
                sql += " CLOSE DEBITOSBANCARIOS \r\n";
                sql += " DEALLOCATE DEBITOSBANCARIOS \r\n";
                // Links to the last header any debit of the last due date that still has no
                // MOVIASIENTOMOVI row.
                sql += " IF @CONTADOR > 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR \r\n";
                sql += " SELECT D.CODDEBITO AS CODDEBITO \r\n";
                sql += " FROM DEBITOS D \r\n";
                sql += " INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA \r\n";
                sql += " INNER JOIN TIPODEBITO TD  ON  D.CODTIPODEBITO = TD.CODTIPODEBITO \r\n";
                sql += " WHERE CB.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND TD.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND D.CODEMPRESA =  @CODEMPRESA \r\n";
                sql += " AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0  " + condiciones + " \r\n";
                sql += " AND D.ANULADO = 0 \r\n";
                sql += " AND CAST(D.FECHAVENCIMIENTO AS DATETIME) = @FECHAVENCIMIENTO \r\n";
                sql += " OPEN CURSORMOVIASIENTOMOVI \r\n";
                sql += " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODDEBITO \r\n";
                sql += " WHILE @@FETCH_STATUS = 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO MOVIASIENTOMOVI(CODDEBITO, CODASIENTO) \r\n";
                sql += " VALUES(@CODDEBITO, @CODASIENTO) \r\n";
                sql += " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODDEBITO \r\n";
                sql += " END \r\n";
                sql += " CLOSE CURSORMOVIASIENTOMOVI \r\n";
                sql += " DEALLOCATE CURSORMOVIASIENTOMOVI \r\n";
                sql += " SET @FECHA = @FECHAVENCIMIENTO \r\n";
                sql += " END \r\n";
                sql += " SELECT @CONTADOR AS CONTADOR ";
                cmd.Parameters.Clear();
                cmd.Parameters.AddWithValue("@CANDECIMALESIMPORTEP", (object)canDecimalesImporte ?? DBNull.Value);
                cmd.CommandText = sql;
                cmd.CommandTimeout = 300000;
                dr = cmd.ExecuteReader();
                try
                {
                    dr.Read();
                    retorno = Convert.ToInt64(dr["CONTADOR"]);
                }
                catch (Exception ex)
                { }
                finally
                {
                    dr.Close();
                }
                if (retorno == 0)
                {
                    return 0;
                }
                myTrans.Commit();
                return retorno;
            }
            catch (Exception ex)
            {
                try
                {
                    myTrans.Rollback("DebitosBancarios");
                }
                catch (Exception ex2)
                {
                    if (myTrans.Connection != null)
                    {
                        return 0;
                    }
                }
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                return 0;
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
        }

        #region CREDITOS BANCARIOS
        /// <summary>
        /// Same proposal flow for CREDITOS, one header per FECHA. The bank account takes the debe
        /// and the credit type's account (TIPOCREDITO) the haber, with the module 'Crédito' and
        /// NUMSISTEMAS '5'. condiciones may use C, CB and TC and must be empty or continue the
        /// WHERE clause.
        /// </summary>
        public long CreditosBancarios(string condiciones, long codMonedaPrincipal, long centroCosto, long codSucursal, string canDecimalesImporte, long codUsuario, long codEmpresa)
        {
            long retorno = 0;
            ser.Abrir(ref sqlc);
            myTrans = sqlc.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "CreditosBancarios");
            cmd.Connection = sqlc;
            cmd.Transaction = myTrans;
            dt = new System.Data.DataTable();
            dt = funcion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Microsoft.VisualBasic.DateAndTime.Now.ToShortDateString()).Tables["Table"];
            var cotacion1 = dt.Rows[0]["Cotizacion1venta"].ToString();
            cotacion1 = cotacion1.Replace(".", "");
            cotacion1 = cotacion1.Replace(",", ".");
            var cotizacion2 = dt.Rows[0]["Cotizacion2venta"].ToString();
            cotizacion2 = cotizacion2.Replace(".", "");
            cotizacion2 = cotizacion2.Replace(",", ".");
            try
            {
                sql = "";
                sql = " DECLARE @CODEMPRESA NUMERIC(9) \r\n";
                sql += " DECLARE @CODUSUARIO NUMERIC(9) \r\n";
                sql += " DECLARE @CODSUCURSAL NUMERIC(9) \r\n";
                sql += " DECLARE @CODASIENTO NUMERIC(25) \r\n";
                sql += " DECLARE @CODMODULO NUMERIC(9) \r\n";
                sql += " DECLARE @CODSISTEMAS NUMERIC(9) \r\n";
                sql += " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) \r\n";
                sql += " DECLARE @COTIZACION1P NUMERIC(18,5) \r\n";
                sql += " DECLARE @COTIZACION2P NUMERIC(18,5) \r\n";
                sql += " DECLARE @FECHAASIENTO DATETIME \r\n";
                sql += " DECLARE @CONTADOR NUMERIC(25) \r\n";
                sql += " DECLARE @CODCENTROCOSTO NUMERIC(9) \r\n";
                sql += " DECLARE @CANDECIMALESIMPORTE NUMERIC(9) \r\n";
                sql += " DECLARE @NUMMOVIMIENTO NUMERIC(18) \r\n";
                sql += " DECLARE @CODCREDITO NUMERIC(25) \r\n";
                sql += " DECLARE @COLUMNA INT \r\n";
                sql += " DECLARE @FECHACREDITO DATETIME \r\n";
                sql += " DECLARE @IMPORTE NUMERIC(18,5) \r\n";
                sql += " DECLARE @CODPLANCUENTA NUMERIC(25) \r\n";
                sql += " DECLARE @CODDETASIENTO NUMERIC(18) \r\n";
                sql += " DECLARE @FECHAANTERIOR DATETIME \r\n";
                sql += " DECLARE @COMENTARIOD CHAR(80) \r\n";
                sql += " DECLARE @PRIMERO  INT \r\n";
                sql += " DECLARE @FECHA DATETIME \r\n";
                sql += " DECLARE @ASO VARCHAR(80) \r\n";
                sql += " SET @CONTADOR = 0 \r\n";
                sql += " SET @CODSUCURSAL =  " + codSucursal + " \r\n";
                sql += " SET @CODEMPRESA =   " + codEmpresa + " \r\n";
                sql += " SET @CODUSUARIO =    " + codUsuario + " \r\n";
                sql += " SET @CODCENTROCOSTO =  " + centroCosto + " \r\n";
                sql += " SET @CANDECIMALESIMPORTE = @CANDECIMALESIMPORTEP \r\n";
                sql += " SET @CODMONEDAPRINCIPAL  = " + codMonedaPrincipal + " \r\n";
                sql += " SET @COTIZACION1P =  " + cotacion1 + " \r\n";
                sql += " SET @COTIZACION2P =  " + cotizacion2 + " \r\n";
                sql += " DECLARE CREDITOSBANCARIOS CURSOR STATIC FOR \r\n";
                sql += " /*DEBE*/ \r\n";
                sql += " SELECT 1 AS COLUMNA, MAX(C.FECHA) AS FECHACREDITO, \r\n";
                // Both the cheque amount and the cash amount are converted with each credit's
                // COTIZACION1 and added together. For example, IMPORTE 1000 and EFECTIVO 200 at
                // rate 2 give 2000 + 400 = 2400.
                sql += " SUM(C.IMPORTE * C.COTIZACION1)  +  SUM(C.EFECTIVO * C.COTIZACION1) AS IMPORTE, \r\n";
                sql += " MAX(CB.CODPLANCUENTA) AS CODPLANCUENTA \r\n";
                sql += " FROM CREDITOS C \r\n";
                sql += " INNER JOIN CUENTABANCARIA CB ON C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA \r\n";
                sql += " INNER JOIN TIPOCREDITO TC  ON  C.CODTIPOCREDITO = TC.CODTIPOCREDITO \r\n";
                sql += " WHERE CB.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND TC.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND C.CODEMPRESA =  @CODEMPRESA \r\n";
                sql += " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0  " + condiciones + " \r\n";
                sql += " GROUP BY C.FECHA, CB.CODPLANCUENTA \r\n";
                sql += " UNION ALL \r\n";
                sql += " /*HABER*/ \r\n";
                sql += " SELECT 2 AS COLUMNA, MAX(C.FECHA) AS FECHACREDITO, \r\n";
                sql += " SUM(C.IMPORTE * C.COTIZACION1)  +  SUM(C.EFECTIVO * C.COTIZACION1) AS IMPORTE, \r\n";
                sql += " MAX(TC.CODPLANCUENTA) AS CODPLANCUENTA \r\n";
                sql += " FROM CREDITOS C \r\n";
                sql += " INNER JOIN CUENTABANCARIA CB ON C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA \r\n";
                sql += " INNER JOIN TIPOCREDITO TC  ON  C.CODTIPOCREDITO = TC.CODTIPOCREDITO \r\n";
                sql += " WHERE CB.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND TC.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND C.CODEMPRESA =  @CODEMPRESA \r\n";
                sql += " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " + condiciones + " \r\n";
                sql += " GROUP BY C.FECHA, TC.CODPLANCUENTA \r\n";
                sql += " ORDER BY FECHACREDITO, COLUMNA, CODPLANCUENTA \r\n";
                sql += " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) \r\n";
                sql += " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) \r\n";
                sql += " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '5' AND CODEMPRESA = @CODEMPRESA) \r\n";
                sql += " SET @CODMODULO = (SELECT MAX(CODMODULO) FROM MODULOS WHERE DESMODULO = 'Crédito' AND CODEMPRESA = @CODEMPRESA) \r\n";
                sql += " OPEN CREDITOSBANCARIOS \r\n";
                sql += " FETCH NEXT FROM CREDITOSBANCARIOS INTO @COLUMNA, @FECHACREDITO, @IMPORTE, @CODPLANCUENTA \r\n";
                sql += " SET @PRIMERO = 0 \r\n";
                sql += " SET @FECHA = @FECHACREDITO \r\n";
                sql += " WHILE @@FETCH_STATUS = 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " IF @FECHA <> @FECHACREDITO \r\n";
                sql += " BEGIN \r\n";
                sql += " SET @PRIMERO = 0 \r\n";
                sql += " END \r\n";
                sql += " IF @PRIMERO = 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " SET @CODASIENTO = @CODASIENTO + 1 \r\n";
                sql += " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 \r\n";
                sql += " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, \r\n";
                sql += " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) \r\n";
                sql += " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, \r\n";
                sql += " @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, @FECHACREDITO, @COTIZACION1P, @COTIZACION2P, NULL) \r\n";
                sql += " SET @CODDETASIENTO = 1 \r\n";
                // Each line's comment is 'Créditos Bancarios del ' followed by the credit date in
                // dd/mm/yyyy form.
                sql += " SET @COMENTARIOD = 'Créditos Bancarios del ' + CONVERT(VARCHAR(10), @FECHACREDITO, 103) \r\n";
                sql += " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR \r\n";
                sql += " SELECT C.CODCREDITO AS CODCREDITO \r\n";
                sql += " FROM CREDITOS C \r\n";
                sql += " INNER JOIN CUENTABANCARIA CB ON C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA \r\n";
                sql += " INNER JOIN TIPOCREDITO TC  ON  C.CODTIPOCREDITO = TC.CODTIPOCREDITO \r\n";
                sql += " WHERE CB.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND TC.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND C.CODEMPRESA =  @CODEMPRESA \r\n";
                sql += " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " + condiciones + " \r\n";
                sql += " AND CAST(C.FECHA AS DATETIME) = @FECHACREDITO \r\n";
                sql += " OPEN CURSORMOVIASIENTOMOVI \r\n";
                sql += " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCREDITO \r\n";
                sql += " WHILE @@FETCH_STATUS = 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO MOVIASIENTOMOVI(CODCREDITO, CODASIENTO) \r\n";
                sql += " VALUES(@CODCREDITO, @CODASIENTO) \r\n";
                sql += " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCREDITO \r\n";
                sql += " END \r\n";
                sql += " CLOSE CURSORMOVIASIENTOMOVI \r\n";
                sql += " DEALLOCATE CURSORMOVIASIENTOMOVI \r\n";
                sql += " SET @FECHA = @FECHACREDITO \r\n";
                sql += " END \r\n";
                sql += " IF @COLUMNA = 1 AND @IMPORTE > 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) \r\n";
                sql += " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, @IMPORTE, 0) \r\n";
                sql += " SET @CODDETASIENTO = @CODDETASIENTO + 1 \r\n";
                sql += " END \r\n";
                // As in DebitosBancarios, every row that is not a positive COLUMNA 1 row goes to
                // this haber branch.
                sql += " ELSE \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) \r\n";
                sql += " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, @IMPORTE) \r\n";
                sql += " SET @CODDETASIENTO = @CODDETASIENTO + 1 \r\n";
                sql += " END \r\n";
                sql += " SET @PRIMERO = @PRIMERO + 1 \r\n";
                sql += " SET @CONTADOR = @CONTADOR + 1 \r\n";
                sql += " FETCH NEXT FROM CREDITOSBANCARIOS INTO @COLUMNA, @FECHACREDITO, @IMPORTE, @CODPLANCUENTA \r\n";
                sql += " END \r\n";
                sql += " CLOSE CREDITOSBANCARIOS \r\n";
                sql += " DEALLOCATE CREDITOSBANCARIOS \r\n";
                // Links to the last header any credit of the last date that still has no
                // MOVIASIENTOMOVI row.
                sql += " IF @CONTADOR > 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR \r\n";
                sql += " SELECT C.CODCREDITO AS CODCREDITO \r\n";
                sql += " FROM CREDITOS C \r\n";
                sql += " INNER JOIN CUENTABANCARIA CB ON C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA \r\n";
                sql += " INNER JOIN TIPOCREDITO TC  ON  C.CODTIPOCREDITO = TC.CODTIPOCREDITO \r\n";
                sql += " WHERE CB.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND TC.CODPLANCUENTA IS NOT NULL \r\n";
                sql += " AND C.CODEMPRESA = @CODEMPRESA \r\n";
                sql += " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " + condiciones + " \r\n";
                sql += " AND CAST(C.FECHA AS DATETIME) = @FECHACREDITO \r\n";
                sql += " OPEN CURSORMOVIASIENTOMOVI \r\n";
                sql += " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCREDITO \r\n";
                sql += " WHILE @@FETCH_STATUS = 0 \r\n";
                sql += " BEGIN \r\n";
                sql += " INSERT INTO MOVIASIENTOMOVI(CODCREDITO, CODASIENTO) \r\n";
                sql += " VALUES(@CODCREDITO, @CODASIENTO) \r\n";
                sql += " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCREDITO \r\n";
                sql += " END \r\n";
                sql += " CLOSE CURSORMOVIASIENTOMOVI \r\n";
                sql += " DEALLOCATE CURSORMOVIASIENTOMOVI \r\n";
                sql += " SET @FECHA = @FECHACREDITO \r\n";
                sql += " END \r\n";
                sql += " SELECT @CONTADOR AS CONTADOR ";
                cmd.Parameters.Clear();
                cmd.Parameters.AddWithValue("@CANDECIMALESIMPORTEP", (object)canDecimalesImporte ?? DBNull.Value);
                cmd.CommandText = sql;
                cmd.CommandTimeout = 300000;
                dr = cmd.ExecuteReader();
                try
                {
                    dr.Read();
                    retorno = Convert.ToInt64(dr["CONTADOR"]);
                }
                catch (Exception ex)
                { }
                finally
                {
                    dr.Close();
                }
                if (retorno == 0)
                {
                    return 0;
                }
                myTrans.Commit();
                return retorno;
            }
            catch (Exception ex)
            {
                try
                {
                    myTrans.Rollback("CreditosBancarios");
                }
                catch (Exception ex2)
                {
                    if (myTrans.Connection != null)
                    {
                        return 0;
                    }
                }
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                return 0;
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
        }
        #endregion

        #region COMPRAS PROVEEDORES
        /// <summary>
        /// Deletes purchase integration rows, meaning CONCOMPRAS and their CONCOMPRASDETALLE lines,
        /// that have a CODCOMPRA but no CODASIENTO. Only rows whose COMPRAS record belongs to the
        /// company, has ESTADO 5 and matches condiciones are affected. Rows that already carry a
        /// CODASIENTO are never touched. condiciones follows the company test and may use the
        /// aliases C and S. Returns a status text.
        /// </summary>
        public string EliminarIntegracionComprasProveedores(long empCodigo, string condiciones)
        {
            // A new BD.ABD replaces the field, and this Abrir overload returns the open connection
            // into cnn; sqlc plays no part here.
            ser = new BD.ABD();
            cnn = ser.Abrir();
            sql = "";
            // The IF EXISTS guard covers only the DELETE that follows it, because a T-SQL IF
            // without BEGIN and END governs a single statement; the CONCOMPRAS delete always runs.
            // Detail rows are deleted first, because the second delete removes the CONCOMPRAS rows
            // the first one uses to select them.
            sql = " if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[CONCOMPRASDETALLE]') and OBJECTPROPERTY(id, N'IsUserTable') = 1) \r\n DELETE FROM CONCOMPRASDETALLE \r\n WHERE CODCONCOMPRA \r\n IN (SELECT CODCONCOMPRA FROM CONCOMPRAS \r\n WHERE CODCOMPRA IS NOT NULL \r\n AND CODASIENTO IS NULL \r\n AND CODCOMPRA IN  ( SELECT C.CODCOMPRA FROM COMPRAS C \r\n INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL \r\n WHERE C.ESTADO  = 5 AND C.CODEMPRESA =   " + empCodigo + " " + condiciones + " ))";
            sql += " DELETE FROM CONCOMPRAS \r\n WHERE CODCOMPRA IS NOT NULL \r\n AND CODASIENTO IS NULL \r\n AND CODCOMPRA IN \r\n ( SELECT C.CODCOMPRA FROM COMPRAS C \r\n INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL \r\n WHERE C.ESTADO  = 5 AND C.CODEMPRESA =   " + empCodigo + " " + condiciones + ") ";
            int retorno;
            try
            {
                // The transaction begins inside the try and is committed as soon as the batch
                // succeeds, whatever the row count.
                myTrans = cnn.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "EliminarIntegComprasProv");
                cmd.Connection = cnn;
                cmd.Transaction = myTrans;
                cmd.CommandText = sql;
                cmd.CommandTimeout = 300000;
                // The result adds up the rows affected by every statement. For example, three
                // detail rows and one header give 4.
                retorno = cmd.ExecuteNonQuery();
                myTrans.Commit();
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                try
                {
                    myTrans.Rollback("EliminarIntegComprasProv");
                }
                catch (SqlException e)
                {
                    if (myTrans.Connection != null)
                    {
                        return "Registros no fueron eliminados!";
                    }
                }
                return "Registros no fueron eliminados!";
            }
            finally
            {
                ser.Cerrar(ref cnn);
            }
            // retorno is always set by the time this runs, because every catch path returns. Any
            // positive total, detail rows included, is reported as success.
            if (retorno > 0)
                return " Registros eliminados correctamente";
            else
                return "No existen Registros para eliminar";
        }

        /// <summary>
        /// Same as EliminarIntegracionComprasProveedores, but for COMPRAS whose ESTADO is NULL and
        /// with no check that CONCOMPRASDETALLE exists. Before the CONCOMPRAS rows are deleted,
        /// COMPRAS.CODCONCOMPRA values that point at them are set to NULL, so no purchase keeps a
        /// reference to a removed row.
        /// </summary>
        public string EliminarIntegracionComprasStock(long empCodigo, string condiciones)
        {
            ser = new BD.ABD();
            cnn = ser.Abrir();
            sql = "";
            // The order is: delete the detail lines, clear the purchase references, then delete
            // the CONCOMPRAS rows. Each step selects by the CONCOMPRAS rows that the last step
            // removes.
            sql = " DELETE FROM CONCOMPRASDETALLE \r\n WHERE CODCONCOMPRA \r\n IN (SELECT CODCONCOMPRA FROM CONCOMPRAS \r\n WHERE CODCOMPRA IS NOT NULL \r\n AND CODASIENTO IS NULL \r\n AND CODCOMPRA IN  (SELECT C.CODCOMPRA FROM COMPRAS C \r\n INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL \r\n WHERE C.ESTADO IS NULL AND C.CODEMPRESA =   " + empCodigo + "  " + condiciones + " )) \r\n UPDATE COMPRAS SET CODCONCOMPRA = NULL WHERE CODCONCOMPRA IN( SELECT CODCONCOMPRA FROM CONCOMPRAS \r\n WHERE CODCOMPRA IS NOT NULL \r\n AND CODASIENTO IS NULL \r\n AND CODCOMPRA IN \r\n ( SELECT C.CODCOMPRA FROM COMPRAS C \r\n INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL \r\n WHERE C.ESTADO  IS NULL AND C.CODEMPRESA =  " + empCodigo + "  " + condiciones + " ))";
            sql += "\r\n DELETE FROM CONCOMPRAS \r\n WHERE CODCOMPRA IS NOT NULL \r\n AND CODASIENTO IS NULL \r\n AND CODCOMPRA IN \r\n ( SELECT C.CODCOMPRA FROM COMPRAS C \r\n INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL \r\n WHERE C.ESTADO IS NULL AND C.CODEMPRESA =  " + empCodigo + "  " + condiciones + " )";
            int retorno;
            try
            {
                myTrans = cnn.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "EliminarIntegComprasStock");
                cmd.Connection = cnn;
                cmd.Transaction = myTrans;
                cmd.CommandText = sql;
                cmd.CommandTimeout = 300000;
                // This total also includes the COMPRAS rows whose reference was cleared.
                retorno = cmd.ExecuteNonQuery();
                myTrans.Commit();
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                try
                {
                    myTrans.Rollback("EliminarIntegComprasStock");
                }
                catch (SqlException e)
                {
                    if (myTrans.Connection != null)
                    {
                        return "Registros no fueron eliminados!";
                    }
                }
                return "Registros no fueron eliminados!";
            }
            finally
            {
                ser.Cerrar(ref cnn);
            }
            if (retorno > 0)
                return " Registros eliminados correctamente";
            else
                return "No existen Registros para eliminar";
        }
        #endregion

        #region VENTAS CLIENTES
        /// <summary>
        /// Deletes sale integration rows, meaning CONVENTAS and CONVENTASDETALLE, that have a
        /// CODVENTA but no CODASIENTO. Only rows whose VENTAS record belongs to the company, has an
        /// ESTADO other than 0, has no VENTASDETALLE rows and matches condiciones are affected;
        /// condiciones may use the aliases V and S. This method's catch returns the failure text
        /// without showing the exception.
        /// </summary>
        public string EliminarIntegracionVentasClientes(long empCodigo, string condiciones)
        {
            ser = new BD.ABD();
            cnn = ser.Abrir();
            sql = "";
            // Detail lines are deleted first, while the CONVENTAS rows they are selected by still
            // exist.
            sql = " DELETE FROM CONVENTASDETALLE \r\n WHERE CODCONVENTAS \r\n IN (SELECT CODCONVENTAS FROM CONVENTAS \r\n WHERE CODVENTA IS NOT NULL \r\n AND CODASIENTO IS NULL \r\n AND CODVENTA IN  ( SELECT V.CODVENTA FROM VENTAS V \r\n INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL \r\n WHERE V.ESTADO <> 0  AND (SELECT COUNT(CODVENTA) FROM VENTASDETALLE WHERE CODVENTA = V.CODVENTA ) = 0 \r\n AND V.CODEMPRESA =  " + empCodigo + " " + condiciones + " ))";
            sql += " DELETE FROM CONVENTAS \r\n WHERE CODVENTA IS NOT NULL \r\n AND CODASIENTO IS NULL \r\n AND CODVENTA IN \r\n ( SELECT V.CODVENTA FROM VENTAS V \r\n INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL \r\n WHERE V.ESTADO  <> 0  AND (SELECT COUNT(CODVENTA) FROM VENTASDETALLE WHERE CODVENTA = V.CODVENTA ) = 0  \r\n AND V.CODEMPRESA =     " + empCodigo + " " + condiciones + " ) ";
            int retorno;
            try
            {
                myTrans = cnn.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "EliminarIntegVentasCli");
                cmd.Connection = cnn;
                cmd.Transaction = myTrans;
                cmd.CommandText = sql;
                cmd.CommandTimeout = 300000;
                retorno = cmd.ExecuteNonQuery();
                myTrans.Commit();
            }
            catch (Exception ex)
            {
                try
                {
                    myTrans.Rollback("EliminarIntegVentasCli");
                }
                catch (SqlException e)
                {
                    if (myTrans.Connection != null)
                    {
                        return "Registros no fueron eliminados!";
                    }
                }
                return "Registros no fueron eliminados!";
            }
            finally
            {
                ser.Cerrar(ref cnn);
            }
            if (retorno > 0)
                return " Registros eliminados correctamente";
            else
                return "No existen Registros para eliminar";
        }

        /// <summary>
        /// Same deletion for CONVENTAS rows whose CODVENTA refers to PRESTAMOVENTAS records of the
        /// company that have an ESTADO other than 5 and at least one PRESTAMOVENTASDETALLE row;
        /// condiciones may use V and S.
        /// </summary>
        public string EliminarIntegracionVentasStock(long empCodigo, string condiciones)
        {
            ser = new BD.ABD();
            cnn = ser.Abrir();
            sql = "";
            sql = " DELETE FROM CONVENTASDETALLE \r\n WHERE CODCONVENTAS \r\n IN (SELECT CODCONVENTAS FROM CONVENTAS \r\n WHERE CODVENTA IS NOT NULL \r\n AND CODASIENTO IS NULL \r\n AND CODVENTA IN  ( SELECT V.CODVENTA FROM PRESTAMOVENTAS V \r\n INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL \r\n WHERE V.ESTADO  <> 5  AND (SELECT COUNT(CODVENTA) FROM PRESTAMOVENTASDETALLE WHERE CODVENTA = V.CODVENTA ) <> 0 \r\n AND V.CODEMPRESA =     " + empCodigo + " " + condiciones + " )) ";
            sql += " DELETE FROM CONVENTAS \r\n WHERE CODVENTA IS NOT NULL \r\n AND CODASIENTO IS NULL \r\n AND CODVENTA IN \r\n ( SELECT V.CODVENTA FROM PRESTAMOVENTAS V \r\n INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL \r\n WHERE V.ESTADO <> 5  AND (SELECT COUNT(CODVENTA) FROM PRESTAMOVENTASDETALLE WHERE CODVENTA = V.CODVENTA ) <> 0 \r\n AND V.CODEMPRESA =     " + empCodigo + " " + condiciones + " ) ";
            int retorno;
            try
            {
                myTrans = cnn.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "EliminarIntegVentasStock");
                cmd.Connection = cnn;
                cmd.Transaction = myTrans;
                cmd.CommandText = sql;
                cmd.CommandTimeout = 300000;
                // The count covers both deletes, and any positive total is reported as success.
                retorno = cmd.ExecuteNonQuery();
                myTrans.Commit();
            }
            catch (Exception ex)
            {
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                try
                {
                    myTrans.Rollback("EliminarIntegVentasStock");
                }
                catch (SqlException e)
                {
                    if (myTrans.Connection != null)
                    {
                        return "Registros no fueron eliminados!";
                    }
                }
                return "Registros no fueron eliminados!";
            }
            finally
            {
                ser.Cerrar(ref cnn);
            }
            if (retorno > 0)
                return " Registros eliminados correctamente";
            else
                return "No existen Registros para eliminar";
        }
        #endregion


    }
}
