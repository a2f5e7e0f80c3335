Imports System.Data
Imports System.Data.SqlClient
Imports Funcion

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Turns deposit credits (CREDITOS) of one company that have no MOVIASIENTOMOVI row yet into
    ''' accounting entries. Each entry is a MOVIASIENTO header with MOVIASIENTODET debe and haber
    ''' lines, plus MOVIASIENTOMOVI rows linking each credit to its entry. Tipo 1 makes one entry
    ''' per credit and Tipo 2 one entry per credit date; for any other value sql stays empty. A
    ''' credit is taken only if its bank account (CB) and its credit type (TC) both have a plan
    ''' account. condicionesDepositos is pasted verbatim into each WHERE, so it must be empty or
    ''' start with AND, and it may use only the aliases C, CB and TC.
    ''' </summary>
    Public Function Depositos_Anterior(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesDepositos As String, ByVal Tipo As Byte) As String
        dt = New DataTable
        ' The quote row for the principal currency at today's date is read before the Try. A
        ' failing lookup, or an empty table where Rows(0) throws, therefore reaches the caller
        ' directly, before any connection or transaction exists.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' The quotes are spliced into the script as T-SQL numeric literals, so their text is
        ' normalised in two steps. Thousands dots are dropped first, then the decimal comma
        ' becomes a point: "1.234,50" becomes "1234,50" and then "1234.50". The order matters,
        ' because replacing the comma first would let the next step delete the new decimal point.
        cotizacion1 = dt.Rows(0)("Cotizacion1venta")
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' The second quote gets the same treatment. Through @COTIZACION1P and @COTIZACION2P, both
        ' quotes end up in COTIZACION1 and COTIZACION2 of every header.
        cotizacion2 = dt.Rows(0)("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' Both scripts end with SELECT @CONTADOR, the number of entries created, which the reader
        ' below turns into the returned message.
        sql = ""
        If Tipo = 1 Then
            ' @CODASIENTO and @NUMMOVIMIENTO start at the MAX over all of MOVIASIENTO (0 when
            ' empty) and are raised before each insert, so numbering continues from the last
            ' stored entry. Rows come ordered by date and then deposit number, so entry numbers
            ' follow that order. A credit's amount is (IMPORTE + EFECTIVO) × its own COTIZACION1,
            ' rounded to whole units: IMPORTE 100.40, EFECTIVO 50 and quote 1 give 150.40. That
            ' posts as 150 debe on the bank account's plan account and 150 haber on the credit
            ' type's. The MOVIASIENTOMOVI insert is what makes the COUNT(...) = 0 filter skip this
            ' credit in later runs.
            sql = " DECLARE @CODCREDITO NUMERIC(18), @CUENTADEBE NUMERIC(25), @CUENTAHABER NUMERIC(25), @FECHA DATETIME, " & _
                  " @IMPORTE NUMERIC(18,5), @NUMDEPOSITO NUMERIC(18) " & _
                  " DECLARE @CODEMPRESA NUMERIC(9), @COLUMNA INT, @CODANTERIOR NUMERIC(18), @CODSUCURSAL NUMERIC(9), " & _
                  " @CODMONEDAP NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5), " & _
                  " @CENTROCOSTO NUMERIC(9), @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CONTADOR NUMERIC(18), " & _
                  " @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODDETASIENTO INT, @COMENTARIO VARCHAR(80) " & _
                  " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5) " & _
                  " SET @CODEMPRESA = " & codEmpresa & " " & _
                  " SET @CODUSUARIO = " & codUsuario & " " & _
                  " SET @CENTROCOSTO = " & CodCentroCosto & " " & _
                  " SET @CODMONEDAP = " & codMonedaPrincipal & " " & _
                  " SET @COTIZACION1P =  " & cotizacion1 & "  " & _
                  " SET @COTIZACION2P = " & cotizacion2 & " " & _
                  " SET @CONTADOR = 0 " & _
                  " SET @CODANTERIOR = 0 " & _
                  " /*MOVIASIENTO*/ " & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '4' AND CODEMPRESA = @CODEMPRESA) " & _
                  " SET @CODSUCURSAL = (SELECT MAX(CODSUCURSAL) FROM SUCURSAL WHERE NUMSUCURSAL = '1101' AND CODEMPRESA = @CODEMPRESA) " & _
                  " SET @CODMODULO = " & CodModulo & " " & _
                  " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR " & _
                  " /*CREDITOS*/ " & _
                  " SELECT MAX(C.CODCREDITO) AS CODCREDITO, " & _
                  " SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTE, " & _
                  " MAX(CB.CODPLANCUENTA) AS CUENTADEBE, " & _
                  " MAX(TC.CODPLANCUENTA) AS CUENTAHABER, " & _
                  " MAX(C.NUMDEPOSITO) AS NUMDEPOSITO, " & _
                  " CAST(MAX(C.FECHA) AS DATETIME) AS ORDENFECHA " & _
                  " FROM CREDITOS C " & _
                  " INNER JOIN CUENTABANCARIA CB ON C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA " & _
                  " INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & _
                  " WHERE CB.CODPLANCUENTA IS NOT NULL " & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & _
                  " AND C.CODEMPRESA = " & " @CODEMPRESA " & _
                  " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & _
                  " " & condicionesDepositos & " " & _
                  " GROUP BY C.CODCREDITO " & _
                  " ORDER BY ORDENFECHA, NUMDEPOSITO " & _
                  " OPEN CURSORMOVIASIENTO " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTO INTO @CODCREDITO, @IMPORTE, @CUENTADEBE, @CUENTAHABER, @NUMDEPOSITO, @FECHA " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " IF  @CODANTERIOR <> @CODCREDITO " & _
                  " BEGIN " & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
                  " SET @CODDETASIENTO = 0 " & _
                  " SET @CONTADOR = @CONTADOR + 1 " & _
                  " SET @COMENTARIO = 'Depósito Nº: ' + RTRIM(@NUMDEPOSITO) " & _
                  " SET @CODANTERIOR = @CODCREDITO " & _
                  " SET @SUMADEBE = 0 " & _
                  " SET @SUMAHABER = 0 " & _
                  " SET @DIFERENCIA = 0 " & _
                  " /*MOVIASIENTO*/ " & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                  " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHA, @COTIZACION1P, @COTIZACION2P) " & _
                  " /*MOVIASIENTOMOVI*/ " & _
                  " INSERT INTO MOVIASIENTOMOVI(CODCREDITO, CODASIENTO) " & _
                  " VALUES (@CODCREDITO, @CODASIENTO) " & _
                  " END " & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                  " /*MOVIASIENTODET - Debe*/ " & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTADEBE, @COMENTARIO, ROUND(@IMPORTE,0), 0) " & _
                  " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                  " /*MOVIASIENTODET - Haber*/ " & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTAHABER, @COMENTARIO, 0,  ROUND(@IMPORTE,0)) " & _
                  " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTO INTO @CODCREDITO, @IMPORTE, @CUENTADEBE, @CUENTAHABER, @NUMDEPOSITO, @FECHA " & _
                  " IF  @CODANTERIOR <> @CODCREDITO " & _
                  " BEGIN " & _
                  " SET @DIFERENCIA = ABS(@SUMADEBE - @SUMAHABER) " & _
                  " IF @SUMADEBE > @SUMAHABER " & _
                  " BEGIN " & _
                  " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & _
                  " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & _
                  " END " & _
                  " IF @SUMAHABER > @SUMADEBE " & _
                  " BEGIN " & _
                  " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & _
                  " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & _
                  " END " & _
                  " END " & _
                  " END " & _
                  " CLOSE CURSORMOVIASIENTO " & _
                  " DEALLOCATE CURSORMOVIASIENTO " & _
                  " SELECT @CONTADOR AS CONTADOR "

        ElseIf Tipo = 2 Then 'Se integra por fecha y cuentas
            ' Tipo 2 makes one entry per distinct C.FECHA, dated with that date and commented
            ' "Depósitos del dd/mm/yyyy". CURSORDETALLE adds one debe line per bank plan account,
            ' then (ORDER BY TIPO) one haber line per credit-type plan account, each a group sum
            ' rounded to whole units. The rounding gap goes onto the last line: debe 100.40 +
            ' 50.40 rounds to 100 + 50 = 150 and haber 150.80 to 151, so that haber line also gets
            ' IMPORTEDEBE 1. Credits are linked only after the detail lines, because the detail
            ' queries still need them to pass the COUNT(...) = 0 filter. The outer cursor is
            ' STATIC, so those links leave its rows unchanged.
            sql = " DECLARE @CODCREDITO NUMERIC(18), @CUENTA NUMERIC(25), @FECHA DATETIME, " & _
                  " @IMPORTE NUMERIC(18,5), @NUMDEPOSITO NUMERIC(18), @TIPO NUMERIC " & _
                  " DECLARE @CODEMPRESA NUMERIC(9), @COLUMNA INT, @CODANTERIOR NUMERIC(18), @CODSUCURSAL NUMERIC(9), " & _
                  " @CODMONEDAP NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5), " & _
                  " @CENTROCOSTO NUMERIC(9), @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CONTADOR NUMERIC(18), " & _
                  " @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODDETASIENTO INT, @COMENTARIO VARCHAR(80) " & _
                  " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5), @FECHADEPOSITO DATETIME " & _
                  " SET @CODEMPRESA = " & codEmpresa & " " & _
                  " SET @CODUSUARIO =  " & codUsuario & " " & _
                  " SET @CENTROCOSTO =  " & CodCentroCosto & " " & _
                  " SET @CODMONEDAP =  " & codMonedaPrincipal & " " & _
                  " SET @COTIZACION1P =  " & cotizacion1 & " " & _
                  " SET @COTIZACION2P =  " & cotizacion2 & " " & _
                  " SET @CONTADOR = 0 " & _
                  " SET @CODANTERIOR = 0 " & _
                  " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR " & _
                  " SELECT CAST(C.FECHA AS DATETIME) AS ORDENFECHA, " & _
                  " CAST(CONVERT(VARCHAR(10),MAX(C.FECHA), 103) AS DATETIME) AS FECHA " & _
                  " FROM CREDITOS C " & _
                  " INNER JOIN CUENTABANCARIA CB ON C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA " & _
                  " INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & _
                  " WHERE CB.CODPLANCUENTA IS NOT NULL " & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & _
                  " AND C.CODEMPRESA =  @CODEMPRESA " & _
                  " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & _
                  " " & condicionesDepositos & " " & _
                  " GROUP BY C.FECHA " & _
                  " ORDER BY ORDENFECHA " & _
                  " OPEN CURSORMOVIASIENTO " & _
                  " /*MOVIASIENTO*/ " & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '4' AND CODEMPRESA = @CODEMPRESA) " & _
                  " SET @CODSUCURSAL = (SELECT MAX(CODSUCURSAL) FROM SUCURSAL WHERE NUMSUCURSAL = '1101' AND CODEMPRESA = @CODEMPRESA) " & _
                  " SET @CODMODULO =  " & CodModulo & " " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTO INTO @FECHADEPOSITO, @FECHA " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
                  " SET @CODDETASIENTO = 0 " & _
                  " SET @CONTADOR = @CONTADOR + 1 " & _
                  " SET @COMENTARIO = 'Depósitos del ' + CONVERT(VARCHAR(10),@FECHADEPOSITO,103) " & _
                  " SET @SUMADEBE = 0 " & _
                  " SET @SUMAHABER = 0 " & _
                  " SET @DIFERENCIA = 0 " & _
                  " /*MOVIASIENTO*/ " & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                  " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHADEPOSITO, @COTIZACION1P, @COTIZACION2P) " & _
                  " DECLARE CURSORDETALLE CURSOR STATIC FOR " & _
                  " /*DEBE*/ " & _
                  " SELECT 0 AS TIPO, SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTE, " & _
                  " CB.CODPLANCUENTA AS CUENTADEBE " & _
                  " FROM CREDITOS C " & _
                  " INNER JOIN CUENTABANCARIA CB ON C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA " & _
                  " INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & _
                  " WHERE CB.CODPLANCUENTA IS NOT NULL " & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & _
                  " AND C.CODEMPRESA =  @CODEMPRESA " & _
                  " AND CAST(C.FECHA AS DATETIME) = CAST(@FECHA AS DATETIME) " & _
                  " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & _
                  " " & condicionesDepositos & " " & _
                  " GROUP BY CB.CODPLANCUENTA " & _
                  " UNION ALL /*Haber*/ " & _
                  " SELECT 1 AS TIPO, SUM((C.IMPORTE * C.COTIZACION1) + (C.EFECTIVO * C.COTIZACION1)) AS IMPORTE, " & _
                  " TC.CODPLANCUENTA AS CUENTAHABER " & _
                  " FROM CREDITOS C " & _
                  " INNER JOIN CUENTABANCARIA CB ON C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA " & _
                  " INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & _
                  " WHERE CB.CODPLANCUENTA IS NOT NULL " & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & _
                  " AND C.CODEMPRESA =  @CODEMPRESA " & _
                  " AND CAST(C.FECHA AS DATETIME) = CAST(@FECHA AS DATETIME) " & _
                  " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & _
                  " " & condicionesDepositos & " " & _
                  " GROUP BY TC.CODPLANCUENTA " & _
                  " ORDER BY TIPO " & _
                  " OPEN CURSORDETALLE " & _
                  " FETCH NEXT FROM CURSORDETALLE INTO @TIPO, @IMPORTE, @CUENTA " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " IF @TIPO = 0 " & _
                  " BEGIN " & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                  " /*MOVIASIENTODET - Debe*/ " & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIO, ROUND(@IMPORTE,0), 0) " & _
                  " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & _
                  " END " & _
                  " ELSE " & _
                  " BEGIN " & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                  " /*MOVIASIENTODET - Haber*/ " & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIO, 0,  ROUND(@IMPORTE,0)) " & _
                  " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & _
                  " END " & _
                  " FETCH NEXT FROM CURSORDETALLE INTO @TIPO, @IMPORTE, @CUENTA " & _
                  " END " & _
                  " CLOSE CURSORDETALLE " & _
                  " DEALLOCATE CURSORDETALLE " & _
                  " SET @DIFERENCIA = ABS(@SUMADEBE - @SUMAHABER) " & _
                  " IF @SUMADEBE > @SUMAHABER " & _
                  " BEGIN " & _
                  " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & _
                  " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & _
                  " END " & _
                  " IF @SUMAHABER > @SUMADEBE " & _
                  " BEGIN " & _
                  " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & _
                  " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO " & _
                  " END " & _
                  " DECLARE CURSORMOVIASIENTOMOVI CURSOR " & _
                  " FOR " & _
                  " SELECT DISTINCT C.CODCREDITO AS CODCREDITO " & _
                  " FROM CREDITOS C " & _
                  " INNER JOIN CUENTABANCARIA CB ON C.CODBANCO = CB.CODBANCO AND C.NUMCUENTA = CB.NUMCUENTA " & _
                  " INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & _
                  " WHERE CB.CODPLANCUENTA IS NOT NULL " & _
                  " AND TC.CODPLANCUENTA IS NOT NULL " & _
                  " AND C.CODEMPRESA =  @CODEMPRESA " & _
                  " AND CAST(C.FECHA AS DATETIME) = CAST(@FECHA AS DATETIME) " & _
                  " AND (SELECT COUNT(M.CODCREDITO) FROM MOVIASIENTOMOVI M WHERE M.CODCREDITO = C.CODCREDITO) = 0 " & _
                  " " & condicionesDepositos & " " & _
                  " OPEN CURSORMOVIASIENTOMOVI " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCREDITO " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " INSERT INTO MOVIASIENTOMOVI(CODCREDITO, CODASIENTO) " & _
                  " VALUES(@CODCREDITO, @CODASIENTO) " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCREDITO " & _
                  " END " & _
                  " CLOSE CURSORMOVIASIENTOMOVI " & _
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTO INTO @FECHADEPOSITO, @FECHA " & _
                  " END " & _
                  " CLOSE CURSORMOVIASIENTO " & _
                  " DEALLOCATE CURSORMOVIASIENTO " & _
                  " SELECT @CONTADOR AS CONTADOR "
        End If
        Try
            ' ser, cnn, myTrans, cmd and dr are class fields, also used by DevolucionesDeCompras.
            ' ser.Abrir supplies the connection, and ser.Cerrar(cnn) in the outer Finally runs on
            ' every exit.
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' Everything the script writes runs in one ReadCommitted transaction named
            ' "Depositos". A Rollback by that name removes headers, lines and links together,
            ' leaving the credits unlinked for the next run.
            myTrans = cnn.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "Depositos")
            ' SqlClient requires a command on a connection with a pending transaction to carry
            ' that transaction, so both properties are set before the batch runs.
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is in seconds; 300000 gives the cursor loops over 83 hours before the
            ' client stops waiting.
            cmd.CommandTimeout = 300000
            ' INSERT, SET and cursor statements send no rows, so the first result set the reader
            ' sees is the closing SELECT @CONTADOR.
            dr = cmd.ExecuteReader
            Dim results As String = ""
            Dim CantRegistros As Long
            Try
                ' The inner Try makes sure the reader is closed in every case before Commit or
                ' Rollback use the same connection; its Catch only rethrows to the outer handler.
                dr.Read()
                ' CONTADOR is the number of entries created: credits in Tipo 1, dates in Tipo 2.
                CantRegistros = dr("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                dr.Close()
            End Try
            ' Zero means no credit passed the filters, so nothing was inserted; Commit below still
            ' runs.
            If CantRegistros = CLng(0) Then
                results = "No existen comprobantes para la integración!"
            ElseIf detalleDevolucion Then
                ' detalleDevolucion is a class flag that picks the message with the count over the
                ' generic one.
                results = "Se han Integrado " & CantRegistros & " Comprobantes..."
            Else
                results = "Registros Generados..."
            End If
            ' Commit follows the closed reader. If Commit throws, the outer Catch attempts the
            ' rollback and returns the error text instead of results.
            myTrans.Commit()
            Return results
        Catch ex As Exception
            ' The full exception text is shown to the user before the rollback is tried.
            MsgBox(ex.ToString)
            Try
                ' If Rollback itself throws, the nested Catch returns the error text when the
                ' transaction and its connection are still set. Otherwise control drops to the
                ' same text below, so every failure yields the one string.
                myTrans.Rollback("Depositos")
            Catch exr As Exception
                If Not (myTrans Is Nothing OrElse myTrans.Connection Is Nothing) Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs after any of the Returns above, on success and on failure alike.
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
End Namespace
