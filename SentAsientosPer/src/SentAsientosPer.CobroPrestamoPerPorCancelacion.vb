Imports System.Data.SqlClient
Imports Funcion
Imports BD

Partial Public Class SentAsientosPer


#Region "COBRO DE PRÉSTAMOS PERSONAL "

    ''' <summary>
    ''' Posts accounting entries for loan cash receipts whose detail concept equals the company's
    ''' configured cancellation concept (PRESTAMOCONFIGURACION.CONCEPTOCANCELACION) and that are not
    ''' yet linked in MOVIASIENTOMOVI. It writes one entry per receipt date, made of a MOVIASIENTO
    ''' header, MOVIASIENTODET lines and MOVIASIENTOMOVI link rows. Everything runs as one T-SQL
    ''' batch inside a named transaction. It returns the batch's row count after a commit, or 0 when
    ''' nothing qualified or any step failed, and failures are shown in a message box rather than
    ''' thrown. condiciones is spliced verbatim into every WHERE clause, so it must be empty or
    ''' begin with a connector such as AND.
    ''' </summary>
    Public Function CobroPrestamoPerPorCancelacion(ByVal condiciones As String, ByVal codMonedaPrincipal As Long, ByVal centroCosto As Long, ByVal codSucursal As Long, ByVal canDecimalesImporte As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Long
        ' BeginTransaction on the next line needs sqlc open, so ser.Abrir must open it. sqlc, cmd,
        ' myTrans, dt, dr and sql are not local, and the other method of this class opens, uses
        ' and closes the same ones, so calls must not overlap.
        ser.Abrir(sqlc)
        ' The transaction name given here is passed again to Rollback in the handler below, so
        ' both strings must stay identical.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "CobroPorCancelacion")
        ' The command is bound to both the connection and the transaction, because ADO.NET refuses
        ' to execute a command without its transaction on a connection that has a pending local
        ' transaction.
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        ' bandera is the result: 0 when nothing was posted or an error occurred, otherwise the
        ' count the batch returns.
        Dim bandera As Long
        Try
            dt = New DataTable
            ' Reads today's quotation of the principal currency and uses only the first row of the
            ' "Table" table. An empty result makes Rows(0) throw, and the outer Catch turns that
            ' into a message and a 0 result.
            dt = funcion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now().ToShortDateString).Tables("Table")
            ' The quotation's text is turned into a SQL numeric literal by dropping "." and then
            ' making "," the decimal point, e.g. "1.234,56" becomes "1234.56". The text must
            ' therefore use "." only for grouping and "," only for decimals.
            Dim cotizacionPrincipal1 As String = dt.Rows(0).Item("Cotizacion1venta")
            cotizacionPrincipal1 = cotizacionPrincipal1.Replace(".", "")
            cotizacionPrincipal1 = cotizacionPrincipal1.Replace(",", ".")
            ' Same conversion for the second sale quotation. Both literals end up in @COTIZACION1P
            ' and @COTIZACION2P on every header this batch inserts.
            Dim cotizacionPrincipal2 As String = dt.Rows(0).Item("Cotizacion2venta")
            cotizacionPrincipal2 = cotizacionPrincipal2.Replace(".", "")
            cotizacionPrincipal2 = cotizacionPrincipal2.Replace(",", ".")
            ' The batch's static cursor yields, for each receipt date, one COLUMNA 1 row per
            ' concept account with SUM(IMPORTE * COTIZACION1). It also yields one COLUMNA 2 row
            ' with that date's total against the configured CTACREDITOAUTILIZAR account, and all
            ' rows are ordered by date, column and account. Because COLUMNA 2 groups only by date
            ' under the same filters, its amount equals the sum of that date's COLUMNA 1 rows. For
            ' example, accounts 101 at 300 and 205 at 200 give a COLUMNA 2 row of 500.
            sql = ""
            sql = " DECLARE @CODEMPRESA NUMERIC(9) " + vbCrLf +
                  " DECLARE @CODUSUARIO NUMERIC(9) " + vbCrLf +
                  " DECLARE @CODSUCURSAL NUMERIC(9) " + vbCrLf +
                  " DECLARE @CODASIENTO NUMERIC(25) " + vbCrLf +
                  " DECLARE @CODMODULO NUMERIC(9) " + vbCrLf +
                  " DECLARE @CODSISTEMAS NUMERIC(9) " + vbCrLf +
                  " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) " + vbCrLf +
                  " DECLARE @COTIZACION1P NUMERIC(18,5) " + vbCrLf +
                  " DECLARE @COTIZACION2P NUMERIC(18,5) " + vbCrLf +
                  " DECLARE @FECHAASIENTO DATETIME " + vbCrLf +
                  " DECLARE @CONTADOR NUMERIC(25) " + vbCrLf +
                  " DECLARE @CODCENTROCOSTO NUMERIC(9) " + vbCrLf +
                  " DECLARE @CANDECIMALESIMPORTE NUMERIC(9) " + vbCrLf +
                  " DECLARE @NUMMOVIMIENTO NUMERIC(18) " + vbCrLf +
                  " DECLARE @CODINGRESO NUMERIC(25) " + vbCrLf +
                  " DECLARE @COLUMNA INT " + vbCrLf +
                  " DECLARE @FECHAINGRESO DATETIME " + vbCrLf +
                  " DECLARE @IMPORTE NUMERIC(18,5) " + vbCrLf +
                  " DECLARE @CODPLANCUENTA NUMERIC(25) " + vbCrLf +
                  " DECLARE @CODDETASIENTO NUMERIC(18) " + vbCrLf +
                  " DECLARE @FECHAANTERIOR DATETIME " + vbCrLf +
                  " DECLARE @COMENTARIOD CHAR(80) " + vbCrLf +
                  " DECLARE @PRIMERO  INT " + vbCrLf +
                  " DECLARE @FECHA DATETIME " + vbCrLf +
                  " DECLARE @CODINGRESODET NUMERIC(18) " + vbCrLf +
                  " SET @CONTADOR = 0 " + vbCrLf +
                  " SET @CODSUCURSAL  = " & codSucursal & " " + vbCrLf +
                  " SET @CODEMPRESA =   " & codEmpresa & " " + vbCrLf +
                  " SET @CODUSUARIO =   " & codUsuario & " " + vbCrLf +
                  " SET @CODCENTROCOSTO =   " & centroCosto & " " + vbCrLf +
                  " SET @CANDECIMALESIMPORTE =  @PCANDECIMALESIMPORTE " + vbCrLf +
                  " SET @CODMONEDAPRINCIPAL  = " & codMonedaPrincipal & " " + vbCrLf +
                  " SET @COTIZACION1P = " & cotizacionPrincipal1 & " " + vbCrLf +
                  " SET @COTIZACION2P = " & cotizacionPrincipal2 & " " + vbCrLf +
                  " /* INGRESO POR CANCELACIONANTICIPADA */" + vbCrLf +
                  " DECLARE COBROPORCANCELACION CURSOR STATIC FOR " + vbCrLf +
                  " SELECT 1 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " + vbCrLf +
                  " SUM(I.IMPORTE * I.COTIZACION1) AS IMPORTE, " + vbCrLf +
                  " CO.CODPLANCUENTA AS CODPLANCUENTA " + vbCrLf +
                  " FROM PRESTAMOCAJAINGRESOCAB I " + vbCrLf +
                  " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " + vbCrLf +
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " + vbCrLf +
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " + vbCrLf +
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " + vbCrLf +
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET ) = 0 " & condiciones & " " + vbCrLf +
                  " AND CO.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  " AND (SELECT CTACREDITOAUTILIZAR  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " + vbCrLf +
                  " AND IDE.CODCONCEPTO = (SELECT CONCEPTOCANCELACION  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) " + vbCrLf +
                  " GROUP BY I.FECHAINGRESO, CO.CODPLANCUENTA " + vbCrLf +
                  " UNION ALL " + vbCrLf +
                  " SELECT 2 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " + vbCrLf +
                  " SUM(I.IMPORTE * I.COTIZACION1) AS IMPORTE, " + vbCrLf +
                  " (SELECT CTACREDITOAUTILIZAR  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " + vbCrLf +
                  " FROM PRESTAMOCAJAINGRESOCAB I " + vbCrLf +
                  " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " + vbCrLf +
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " + vbCrLf +
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " + vbCrLf +
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " + vbCrLf +
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET ) = 0  " & condiciones & "  " + vbCrLf +
                  " AND CO.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  " AND (SELECT CTACREDITOAUTILIZAR  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " + vbCrLf +
                  " AND IDE.CODCONCEPTO = (SELECT CONCEPTOCANCELACION  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) " + vbCrLf +
                  " GROUP BY I.FECHAINGRESO " + vbCrLf +
                  " ORDER BY I.FECHAINGRESO, COLUMNA, CODPLANCUENTA " + vbCrLf +
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " + vbCrLf +
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0)  FROM MOVIASIENTO) " + vbCrLf +
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @CODEMPRESA) " + vbCrLf +
                  " SET @CODMODULO = (SELECT MAX(CODMODULO) FROM MODULOS WHERE DESMODULO = 'Cobros por Cancelación Anticipada' AND CODEMPRESA = @CODEMPRESA) " + vbCrLf +
                  " OPEN COBROPORCANCELACION " + vbCrLf +
                  " FETCH NEXT FROM COBROPORCANCELACION INTO @COLUMNA, @FECHAINGRESO, @IMPORTE, @CODPLANCUENTA " + vbCrLf +
                  " SET @PRIMERO = 0 " + vbCrLf +
                  " SET @FECHA = @FECHAINGRESO " + vbCrLf +
                  " WHILE @@FETCH_STATUS = 0 " + vbCrLf +
                  " BEGIN " + vbCrLf +
                  " IF @FECHA <> @FECHAINGRESO " + vbCrLf +
                  " BEGIN " + vbCrLf +
                  " SET @PRIMERO = 0 " + vbCrLf +
                  " END " + vbCrLf +
                  " IF @PRIMERO = 0 " + vbCrLf +
                  " BEGIN " + vbCrLf +
                  " SET @CODASIENTO = @CODASIENTO + 1 " + vbCrLf +
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " + vbCrLf +
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " + vbCrLf +
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) " + vbCrLf +
                  " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " + vbCrLf +
                  " @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, @FECHAINGRESO, @COTIZACION1P, @COTIZACION2P, NULL) " + vbCrLf +
                  " SET @CODDETASIENTO = 1 " + vbCrLf +
                  " SET @COMENTARIOD = 'Saldo de Cancelación Anticipada del ' + CONVERT(VARCHAR(10), @FECHAINGRESO, 103) " + vbCrLf +
                  " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " + vbCrLf +
                  " SELECT IDE.CODINGRESO AS CODINGRESO, IDE.CODINGRESODET AS CODINGRESODET " + vbCrLf +
                  " FROM PRESTAMOCAJAINGRESODET IDE " + vbCrLf +
                  " INNER JOIN PRESTAMOCAJAINGRESOCAB I ON IDE.CODINGRESO = I.CODINGRESO " + vbCrLf +
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " + vbCrLf +
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " + vbCrLf +
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " + vbCrLf +
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET  ) = 0  " & condiciones & "  " + vbCrLf +
                  " AND CO.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  " AND (SELECT CTACREDITOAUTILIZAR  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " + vbCrLf +
                  " AND IDE.CODCONCEPTO = (SELECT CONCEPTOCANCELACION  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) " + vbCrLf +
                  " AND CAST(I.FECHAINGRESO AS DATETIME) = @FECHAINGRESO " + vbCrLf +
                  " GROUP BY IDE.CODINGRESO, IDE.CODINGRESODET " + vbCrLf +
                  " OPEN CURSORMOVIASIENTOMOVI " + vbCrLf +
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODINGRESO, @CODINGRESODET " + vbCrLf +
                  " WHILE @@FETCH_STATUS = 0 " + vbCrLf +
                  " BEGIN " + vbCrLf +
                  " INSERT INTO MOVIASIENTOMOVI(CODINGRESO, CODINGRESODET, CODASIENTO) " + vbCrLf +
                  " VALUES(@CODINGRESO, @CODINGRESODET, @CODASIENTO) " + vbCrLf +
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODINGRESO, @CODINGRESODET " + vbCrLf +
                  " END " + vbCrLf +
                  " CLOSE CURSORMOVIASIENTOMOVI " + vbCrLf +
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " + vbCrLf +
                  " SET @FECHA = @FECHAINGRESO " + vbCrLf +
                  " END " + vbCrLf +
                  " IF @COLUMNA = 1 AND @IMPORTE > 0 " + vbCrLf +
                  " BEGIN " + vbCrLf +
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " + vbCrLf +
                  " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, @IMPORTE, 0) " + vbCrLf +
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " + vbCrLf +
                  " END " + vbCrLf +
                  " IF @COLUMNA <> 1 AND @IMPORTE > 0 " + vbCrLf +
                  " BEGIN " + vbCrLf +
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " + vbCrLf +
                  " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, @IMPORTE) " + vbCrLf +
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " + vbCrLf +
                  " END " + vbCrLf +
                  " SET @PRIMERO = @PRIMERO + 1 " + vbCrLf +
                  " SET @CONTADOR = @CONTADOR + 1 " + vbCrLf +
                  " FETCH NEXT FROM COBROPORCANCELACION INTO @COLUMNA, @FECHAINGRESO, @IMPORTE, @CODPLANCUENTA " + vbCrLf +
                  " END " + vbCrLf +
                  " CLOSE COBROPORCANCELACION " + vbCrLf +
                  " DEALLOCATE COBROPORCANCELACION " + vbCrLf +
                  " IF @CONTADOR > 0 " + vbCrLf +
                  " BEGIN " + vbCrLf +
                  " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " + vbCrLf +
                  " SELECT IDE.CODINGRESO AS CODINGRESO, IDE.CODINGRESODET AS CODINGRESODET " + vbCrLf +
                  " FROM PRESTAMOCAJAINGRESODET IDE " + vbCrLf +
                  " INNER JOIN PRESTAMOCAJAINGRESOCAB I ON IDE.CODINGRESO = I.CODINGRESO " + vbCrLf +
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " + vbCrLf +
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " + vbCrLf +
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " + vbCrLf +
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET ) = 0 " & condiciones & " " + vbCrLf +
                  " AND CO.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  " AND (SELECT CTACREDITOAUTILIZAR  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " + vbCrLf +
                  " AND IDE.CODCONCEPTO = (SELECT CONCEPTOCANCELACION  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) " + vbCrLf +
                  " AND CAST(I.FECHAINGRESO AS DATETIME) = @FECHAINGRESO " + vbCrLf +
                  " GROUP BY IDE.CODINGRESO, IDE.CODINGRESODET " + vbCrLf +
                  " OPEN CURSORMOVIASIENTOMOVI " + vbCrLf +
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODINGRESO, @CODINGRESODET " + vbCrLf +
                  " WHILE @@FETCH_STATUS = 0 " + vbCrLf +
                  " BEGIN " + vbCrLf +
                  " INSERT INTO MOVIASIENTOMOVI(CODINGRESO, CODINGRESODET, CODASIENTO) " + vbCrLf +
                  " VALUES(@CODINGRESO, @CODINGRESODET, @CODASIENTO) " + vbCrLf +
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODINGRESO, @CODINGRESODET " + vbCrLf +
                  " END " + vbCrLf +
                  " CLOSE CURSORMOVIASIENTOMOVI " + vbCrLf +
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " + vbCrLf +
                  " SET @FECHA = @FECHAINGRESO " + vbCrLf +
                  " END  " + vbCrLf +
                  " " + vbCrLf +
                  " SELECT  @CONTADOR AS CONTADOR"

            ' Only @PCANDECIMALESIMPORTE travels as a parameter, and every other value is
            ' concatenated as text. Clearing first removes parameters left on the shared cmd by
            ' earlier calls.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@PCANDECIMALESIMPORTE", canDecimalesImporte)
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so the client waits a very long time for the cursor
            ' batch before giving up.
            cmd.CommandTimeout = 300000
            ' After the main loop, if any row was fetched the batch repeats the linking step for
            ' the last fetched date. Details already linked fail the COUNT = 0 test, so no link is
            ' written twice. The batch's only result set is the final SELECT of @CONTADOR.
            dr = cmd.ExecuteReader
            Dim cantidad As Long
            Try
                dr.Read()
                ' @CONTADOR counts fetched cursor rows, including rows with an amount of 0 or less
                ' that produced no line; it does not count entries. One date with two accounts
                ' gives 3.
                cantidad = dr("CONTADOR")
            Catch ex As Exception
                ' Rethrowing hands the error to the outer handler for rollback. The Finally below
                ' closes the reader before that handler runs.
                Throw
            Finally
                dr.Close()
            End Try
            ' A zero count means no receipt qualified. No Commit is issued, and ser.Cerrar in
            ' Finally still runs.
            If cantidad = 0 Then
                bandera = 0
            Else
                ' Commit happens only here, after the reader is closed, so every header, line and
                ' link of the batch becomes durable together.
                myTrans.Commit()
                bandera = cantidad
            End If
        Catch ex As Exception
            Try
                ' Rolls back the transaction by the name it was begun with, undoing every insert
                ' of the batch.
                myTrans.Rollback("CobroPorCancelacion")
            Catch
                ' When the rollback itself fails while the transaction still has a connection, the
                ' error is shown and 0 returned at once. The Finally block still closes the
                ' connection.
                If myTrans.Connection IsNot Nothing Then
                    MsgBox(ex.ToString)
                    bandera = 0
                    Return bandera
                End If
            End Try
            ' Otherwise the original error is shown and 0 returned, so a caller cannot tell a
            ' failure from an empty run by the result alone.
            MsgBox(ex.ToString)

            bandera = 0
        Finally
            ' Runs on every path, including the early Return inside the handler.
            ser.Cerrar(sqlc)
        End Try
        Return bandera
    End Function

#End Region


End Class
