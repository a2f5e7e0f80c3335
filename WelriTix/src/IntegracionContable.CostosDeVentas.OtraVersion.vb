Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable
    ''' <summary>
    ''' Posts cost of sales from sales that are not yet linked to any journal entry. It runs one
    ''' T-SQL batch inside a named ReadCommitted transaction and returns a text for the user instead
    ''' of throwing. condicionesCostos is pasted verbatim after the company filter in every sales
    ''' query of the batch, so it must be empty or a fragment starting with AND. The other arguments
    ''' are concatenated as numeric literals, and the rates become decimal literals after the
    ''' conversion below.
    ''' </summary>
    Public Function CostosDeVentas(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesCostos As String, ByVal Tipo As Byte) As String

        ' Receives @CONTADOR from the batch: the number of grouped account rows the main cursor
        ' fetched. This includes rows whose rounded amount was zero and that wrote no detail line.
        Dim contador As Long
        dt = New DataTable
        ' Rates are looked up for today's date, not for the sales' dates. They only fill the
        ' header columns COTIZACION1 and COTIZACION2, while line amounts use each sale's stored
        ' V.COTIZACION1. An empty result makes Rows(0) throw here, outside the Try, so the caller
        ' gets the exception rather than the error message.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        cotizacion1 = dt.Rows(0)("Cotizacion1venta")
        ' Rates come with a dot as thousands separator and a comma as decimal mark. Removing dots
        ' first and then turning the comma into a dot gives a SQL numeric literal: "1.234,56"
        ' becomes "1234,56" and then "1234.56". Reversing the two steps would delete the decimal
        ' point.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        cotizacion2 = dt.Rows(0)("Cotizacion2venta")
        ' Same two-step normalisation as above; the result is spliced into @COTIZACION2P.
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")
        ' The batch's main cursor takes sales of the company with ESTADO 0, no MOVIASIENTOMOVI
        ' link and products that have both accounts, and returns rows per year, month and account.
        ' COLUMNA 1 sums quantity × average cost × sale rate under CUENTACOSTO, and COLUMNA 2 sums
        ' the same amount under CUENTAMERCADERIA. MES is year × 100 + month, so ordering by MES,
        ' COLUMNA, CODPLANCUENTA keeps months chronological and puts every debit row of a month
        ' before its credit rows. The link check also makes a rerun skip sales already integrated.
        sql = ""
        ' Whenever month or year changes (@PRIMERO back to 0), the loop opens a new header with
        ' CODASIENTO and NUMMOVIMIENTO one above the table maxima. Its date is the month's last
        ' day from FNULTIMODIAMES, written as d/m/yyyy and cast, so it relies on a day-first
        ' session date format. Every qualifying sale of that month is then linked to the header.
        ' COLUMNA 1 rows become debit lines and COLUMNA 2 rows credit lines, each rounded to whole
        ' units and skipped when that rounds to 0. @CODSUCURSAL is replaced by the branch numbered
        ' '1101' before any header is written.
        sql = " DECLARE @CODEMPRESA NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODSUCURSAL NUMERIC(9) " & _
              " DECLARE @CODASIENTO NUMERIC(25), @CODMODULO NUMERIC(9), @CODSISTEMAS NUMERIC(9) " & _
              " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5) " & _
              " DECLARE @FECHAASIENTO VARCHAR(10), @CONTADOR NUMERIC(25), @CODCENTROCOSTO NUMERIC(9) " & _
              " DECLARE @CANDECIMALESIMPORTE NUMERIC(9), @NUMMOVIMIENTO NUMERIC(18) " & _
              " DECLARE @COLUMNA NUMERIC(9), @CODVENTA NUMERIC(18), @CODVEN NUMERIC(18), @NUMVENTA NUMERIC(18) " & _
              " DECLARE @FECHAVENTA DATETIME, @CODMONEDA NUMERIC(9), @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & _
              " DECLARE @IMPORTE NUMERIC(18,5), @CODPLANCUENTA NUMERIC(25) " & _
              " DECLARE @PRIMERO NUMERIC(9), @FECHA DATETIME, @CODDETASIENTO NUMERIC(18) " & _
              " DECLARE @COMENTARIOD VARCHAR(80), @MES INT, @ANO INT, @ORDENMES INT, @ULTIMODIA INT, @DESSUCURSALPERTENECE VARCHAR(80), @SUCURSALPERTENECE NUMERIC(9) " & _
              " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & _
              " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & _
              " SET @CONTADOR = 0 " & _
              " SET @CODEMPRESA =  " & codEmpresa & _
              " SET @CODUSUARIO =  " & codUsuario & _
              " SET @CODCENTROCOSTO =  " & CodCentroCosto & _
              " SET @CANDECIMALESIMPORTE = " & candecimalesimporte & _
              " SET @CODMONEDAPRINCIPAL =   " & codMonedaPrincipal & _
              " SET @COTIZACION1P =   " & cotizacion1 & _
              " SET @COTIZACION2P =   " & cotizacion2 & _
              " SET @CODSUCURSAL =  " & CodSucursal & _
              " DECLARE CURSORCOSTOS CURSOR " & _
              " FOR " & _
              " SELECT 1 AS COLUMNA, MAX(V.CODVENTA) AS CODVENTA, " & _
              " RTRIM(MAX(V.NUMVENTA)) AS NUMVENTA, CAST(MAX(V.FECHAVENTA) AS DATETIME) AS FECHAVENTA, " & _
              " MAX(V.CODMONEDA) AS CODMONEDA, SUM(VD.CANTIDADVENTA * VD.COSTOPROMEDIO * V.COTIZACION1) AS IMPORTE, " & _
              " P.CUENTACOSTO AS CODPLANCUENTA, YEAR(MAX(V.FECHAVENTA)) * 100 + MONTH(MAX(V.FECHAVENTA)) AS MES " & _
              " FROM VENTAS V " & _
              " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & _
              " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " & _
              " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & _
              " WHERE V.CODEMPRESA = @CODEMPRESA " & condicionesCostos & _
              " AND P.CUENTAMERCADERIA IS NOT NULL " & _
              " AND P.CUENTACOSTO IS NOT NULL " & _
              " AND V.ESTADO = 0 " & _
              " AND ISNULL((SELECT (M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA),0) = 0 " & _
              " /*AND (SELECT COUNT(PR.CODPRODUCTO) FROM VENTASDETALLE D INNER JOIN PRODUCTOS PR ON D.CODPRODUCTO = PR.CODPRODUCTO " & _
              " WHERE D.CODVENTA = V.CODVENTA AND (PR.CUENTAMERCADERIA IS NULL OR PR.CUENTACOSTO IS NULL)) = 0 */" & _
              " GROUP BY YEAR(V.FECHAVENTA), MONTH(V.FECHAVENTA), P.CUENTACOSTO " & _
              " UNION ALL " & _
              " SELECT 2 AS COLUMNA, MAX(V.CODVENTA) AS CODVENTA, " & _
              " RTRIM(MAX(V.NUMVENTA)) AS NUMVENTA, CAST(MAX(V.FECHAVENTA) AS DATETIME) AS FECHAVENTA, " & _
              " MAX(V.CODMONEDA) AS CODMONEDA, SUM(VD.CANTIDADVENTA * VD.COSTOPROMEDIO * V.COTIZACION1) AS IMPORTE, " & _
              " P.CUENTAMERCADERIA AS CODPLANCUENTA, YEAR(MAX(V.FECHAVENTA)) * 100 + MONTH(MAX(V.FECHAVENTA)) AS MES " & _
              " FROM VENTAS V " & _
              " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & _
              " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " & _
              " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & _
              " WHERE V.CODEMPRESA = @CODEMPRESA " & condicionesCostos & _
              " AND P.CUENTAMERCADERIA IS NOT NULL " & _
              " AND P.CUENTACOSTO IS NOT NULL " & _
              " AND V.ESTADO = 0 " & _
              " AND ISNULL((SELECT (M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA),0) = 0 " & _
              " /*AND (SELECT COUNT(PR.CODPRODUCTO) FROM VENTASDETALLE D INNER JOIN PRODUCTOS PR ON D.CODPRODUCTO = PR.CODPRODUCTO " & _
              " WHERE D.CODVENTA = V.CODVENTA AND (PR.CUENTAMERCADERIA IS NULL OR PR.CUENTACOSTO IS NULL)) = 0 */" & _
              " GROUP BY YEAR(V.FECHAVENTA), MONTH(V.FECHAVENTA), P.CUENTAMERCADERIA " & _
              " ORDER BY MES, COLUMNA, CODPLANCUENTA " & _
              " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & _
              " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & _
              " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " & _
              " SET @CODMODULO =  " & CodModulo & "  SET @CODSUCURSAL = (SELECT MAX(CODSUCURSAL) FROM SUCURSAL WHERE NUMSUCURSAL = '1101' AND CODEMPRESA = @CODEMPRESA) " & _
              " OPEN CURSORCOSTOS " & _
              " FETCH NEXT FROM CURSORCOSTOS INTO @COLUMNA, @CODVENTA, @NUMVENTA, @FECHAVENTA, @CODMONEDA, @IMPORTE, @CODPLANCUENTA, @ORDENMES " & _
              " SET @PRIMERO = 0 " & _
              " SET @SUMADEBE = 0 " & _
              " SET @SUMAHABER = 0 " & _
              " SET @DIFERENCIA = 0 " & _
              " SET @MES = MONTH(@FECHAVENTA) " & _
              " SET @ANO = YEAR(@FECHAVENTA) " & _
              " WHILE @@FETCH_STATUS = 0 " & _
              " BEGIN " & _
              " IF @MES <> MONTH(@FECHAVENTA) OR @ANO <> YEAR(@FECHAVENTA) " & _
              " BEGIN " & _
              " SET @PRIMERO = 0 " & _
              " IF @SUMADEBE > @SUMAHABER " & _
              " BEGIN " & _
              " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & _
              " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & _
              " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & _
              " END " & _
              " IF @SUMADEBE < @SUMAHABER " & _
              " BEGIN " & _
              " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & _
              " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & _
              " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & _
              " END " & _
              " SET @SUMADEBE = 0 " & _
              " SET @SUMAHABER = 0 " & _
              " SET @DIFERENCIA = 0 " & _
              " END " & _
              " IF @PRIMERO = 0 " & _
              " BEGIN " & _
              " SET @CODASIENTO = @CODASIENTO + 1 " & _
              " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
              " SET @ULTIMODIA = DBO.FNULTIMODIAMES(MONTH(@FECHAVENTA),YEAR(@FECHAVENTA)) " & _
              " SET @FECHAASIENTO = CONVERT(VARCHAR, @ULTIMODIA) + '/' + CONVERT(VARCHAR, MONTH(@FECHAVENTA)) + '/' + CONVERT(VARCHAR, YEAR(@FECHAVENTA)) " & _
              " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
              " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) " & _
              " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & _
              " @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, CAST(@FECHAASIENTO AS DATETIME), @COTIZACION1P, @COTIZACION2P, NULL) " & _
              " SET @CODDETASIENTO = 1 " & _
              " SET @COMENTARIOD = 'Costos de Ventas de '  + DATENAME(MONTH, @FECHAVENTA) " & _
              " SET @MES = MONTH(@FECHAVENTA) " & _
              " DECLARE CURSORMOVIASIENTOMOVI CURSOR " & _
              " FOR " & _
              " SELECT  DISTINCT V.CODVENTA AS CODVENTA " & _
              " FROM VENTAS V " & _
              " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & _
              " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " & _
              " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & _
              " WHERE V.CODEMPRESA = @CODEMPRESA " & condicionesCostos & _
              " AND P.CUENTAMERCADERIA IS NOT NULL " & _
              " AND P.CUENTACOSTO IS NOT NULL " & _
              " AND MONTH(V.FECHAVENTA) = @MES AND YEAR(V.FECHAVENTA) = YEAR(@FECHAVENTA) " & _
              " AND V.ESTADO = 0 " & _
              " AND ISNULL((SELECT (M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA),0) = 0 " & _
              " /*AND (SELECT COUNT(PR.CODPRODUCTO) FROM VENTASDETALLE D INNER JOIN PRODUCTOS PR ON D.CODPRODUCTO = PR.CODPRODUCTO " & _
              " WHERE D.CODVENTA = V.CODVENTA AND (PR.CUENTAMERCADERIA IS NULL OR PR.CUENTACOSTO IS NULL)) = 0 */" & _
              " OPEN CURSORMOVIASIENTOMOVI " & _
              " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODVEN " & _
              " WHILE @@FETCH_STATUS = 0 " & _
              " BEGIN " & _
              " INSERT INTO MOVIASIENTOMOVI(CODVENTA, CODASIENTO) " & _
              " VALUES(@CODVEN, @CODASIENTO) " & _
              " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODVEN " & _
              " END " & _
              " CLOSE CURSORMOVIASIENTOMOVI " & _
              " DEALLOCATE CURSORMOVIASIENTOMOVI " & _
              " SET @MES = MONTH(@FECHAVENTA) " & _
              " SET @ANO = YEAR(@FECHAVENTA) " & _
              " END " & _
              " IF @COLUMNA = 1 " & _
              " AND ROUND(@IMPORTE,0) > 0 " & _
              " BEGIN " & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
              " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & _
              " SET @ULTIMALINEADEBE = @CODDETASIENTO " & _
              " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
              " END " & _
              " IF @COLUMNA = 2 " & _
              " AND ROUND(@IMPORTE,0) > 0 " & _
              " BEGIN " & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
              " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, ROUND(@IMPORTE,0)) " & _
              " SET @ULTIMALINEAHABER = @CODDETASIENTO " & _
              " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
              " END " & _
              " SET @PRIMERO = @PRIMERO + 1 " & _
              " SET @CONTADOR = @CONTADOR + 1 " & _
              " FETCH NEXT FROM CURSORCOSTOS INTO @COLUMNA, @CODVENTA, @NUMVENTA, @FECHAVENTA, @CODMONEDA, @IMPORTE, @CODPLANCUENTA, @ORDENMES " & _
              " END " & _
              " CLOSE CURSORCOSTOS " & _
              " DEALLOCATE CURSORCOSTOS " & _
              " IF @CONTADOR > 0 " & _
              " BEGIN " & _
              " IF @SUMADEBE > @SUMAHABER " & _
              " BEGIN " & _
              " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & _
              " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & _
              " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & _
              " END " & _
              " IF @SUMADEBE < @SUMAHABER " & _
              " BEGIN " & _
              " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & _
              " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & _
              " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & _
              " END " & _
              " SET @SUMADEBE = 0 " & _
              " SET @SUMAHABER = 0 " & _
              " SET @DIFERENCIA = 0 " & _
              " DECLARE CURSORMOVIASIENTOMOVI CURSOR " & _
              " FOR " & _
              " SELECT  DISTINCT V.CODVENTA AS CODVENTA " & _
              " FROM VENTAS V " & _
              " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " & _
              " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " & _
              " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & _
              " WHERE V.CODEMPRESA = @CODEMPRESA " & condicionesCostos & _
              " AND P.CUENTAMERCADERIA IS NOT NULL " & _
              " AND P.CUENTACOSTO IS NOT NULL " & _
              " AND MONTH(V.FECHAVENTA) = @MES AND YEAR(V.FECHAVENTA) = @ANO " & _
              " AND V.ESTADO = 0 " & _
              " AND ISNULL((SELECT (M.CODVENTA) FROM MOVIASIENTOMOVI M WHERE M.CODVENTA = V.CODVENTA),0) = 0 " & _
              " /*AND (SELECT COUNT(PR.CODPRODUCTO) FROM VENTASDETALLE D INNER JOIN PRODUCTOS PR ON D.CODPRODUCTO = PR.CODPRODUCTO " & _
              " WHERE D.CODVENTA = V.CODVENTA AND (PR.CUENTAMERCADERIA IS NULL OR PR.CUENTACOSTO IS NULL)) = 0 */" & _
              " OPEN CURSORMOVIASIENTOMOVI " & _
              " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODVEN " & _
              " WHILE @@FETCH_STATUS = 0 " & _
              " BEGIN " & _
              " INSERT INTO MOVIASIENTOMOVI(CODVENTA, CODASIENTO) " & _
              " VALUES(@CODVEN, @CODASIENTO) " & _
              " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODVEN " & _
              " END " & _
              " CLOSE CURSORMOVIASIENTOMOVI " & _
              " DEALLOCATE CURSORMOVIASIENTOMOVI " & _
              " END " & _
              " SELECT @CONTADOR AS CONTADOR "

        ' Cleared first so that the Catch never rolls back a transaction left in this shared field
        ' when opening the connection fails.
        myTrans = Nothing
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            ' ser.Abrir supplies the connection actually used; the New SqlConnection above is
            ' replaced at once, and the Finally hands the returned one to ser.Cerrar.
            cnn = ser.Abrir()
            ' Every insert and update of the batch runs inside this transaction, so rolling it
            ' back undoes all rows the batch wrote. The name is reused by Rollback below.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionCostoVenta")
            cmd.Connection = cnn
            ' cmd is a shared field; SqlClient rejects a command on a connection with a pending
            ' local transaction unless its Transaction is set to that transaction.
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is in seconds; the large value keeps the client from abandoning the
            ' cursor loops while they run over many months.
            cmd.CommandTimeout = 300000
            ' Runs the whole batch. After the loop, if any row was fetched, the batch balances the
            ' last entry the same way and links any sale of the last month still unlinked. It then
            ' ends with SELECT @CONTADOR.
            dr = cmd.ExecuteReader

            Dim mensaje As String = ""

            Try
                ' The final SELECT is the batch's only result set, because INSERT and UPDATE
                ' statements report row counts rather than rows, so the first Read lands on it.
                dr.Read()
                contador = dr("CONTADOR")
            Catch ex As Exception
                ' Rethrown so the outer Catch rolls back; the Finally still closes the reader
                ' first.
                Throw
            Finally
                ' The reader must be closed before Commit, since SqlClient will not commit while a
                ' data reader is open on the connection.
                dr.Close()
            End Try

            ' Zero means the cursor fetched nothing, so the batch's final block was skipped and
            ' nothing was written; the empty transaction is still committed.
            If contador = 0 Then
                mensaje = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion only chooses between showing the count and a generic text; the
                ' count is of grouped account rows, not of individual receipts.
                If detalleDevolucion Then
                    mensaje = "Se han Integrado " & contador & " Comprobantes..."
                Else
                    mensaje = "Registros Generados..."
                End If
            End If

            ' Commit comes only after the count is read and the reader closed, so headers, lines
            ' and sale links become visible together.
            myTrans.Commit()
            Return mensaje
        Catch ex As Exception
            ' The full exception is shown in a message box, so a failure needs a user to dismiss
            ' it; the caller only sees the generic text below.
            MsgBox(ex.ToString)
            Try
                ' Rolls back by the name given at BeginTransaction; if the connection never
                ' opened, myTrans is still Nothing from the reset above and this is skipped.
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionCostoVenta")
            Catch ex1 As Exception
                ' After a failed rollback both branches return the same text, so the caller cannot
                ' tell whether the rollback succeeded.
                If myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on every path, including the Returns above, so the connection obtained from
            ' ser.Abrir always reaches ser.Cerrar.
            ser.Cerrar(cnn)
        End Try

    End Function
End Class
End Namespace
