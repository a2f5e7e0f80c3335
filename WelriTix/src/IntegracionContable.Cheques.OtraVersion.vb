Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports BD
Imports Funcion

Namespace WelriTix
    Partial Public Class IntegracionContable

        ''' <summary>
        ''' Builds a single T-SQL batch that turns check debits into journal entries, runs it in one
        ''' transaction and returns a message for the user. Tipo 1 creates one entry per debit and
        ''' Tipo 2 creates one entry per due date. The caller's condicionesCheques text is appended
        ''' verbatim after an existing WHERE clause. It must therefore be empty or begin with AND.
        ''' Debits already linked in MOVIASIENTOMOVI are excluded, so running this again skips
        ''' debits that were integrated before.
        ''' </summary>
        Public Function Cheques(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesCheques As String, ByVal Tipo As Byte) As String

            ' Receives the CONTADOR value that the batch selects last, which is the number of
            ' MOVIASIENTO headers it inserted.
            Dim columns As Long

            dt = New DataTable
            ' Takes today's rates for the main currency from the first row of the returned table.
            ' This line runs outside the Try, so an empty table throws straight to the caller
            ' before any connection is opened.
            dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString()).Tables("Table")
            cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
            ' The rates come back as text with a comma decimal separator, while the SQL literal
            ' needs a dot. For example, "1.234,56" becomes "1234,56" here and "1234.56" on the
            ' next line. Stripping the dots must come first, or the dot just produced would be
            ' removed as well.
            cotizacion1 = cotizacion1.Replace(".", "")
            cotizacion1 = cotizacion1.Replace(",", ".")
            cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
            ' Same conversion as for cotizacion1: remove the thousands dots first, then turn the
            ' decimal comma into a dot.
            cotizacion2 = cotizacion2.Replace(".", "")
            cotizacion2 = cotizacion2.Replace(",", ".")

            ' sql stays empty when Tipo is neither 1 nor 2.
            sql = ""

            If Tipo = 1 Then

                ' Per-debit batch. It seeds @CODASIENTO and @NUMMOVIMIENTO from the current
                ' maximum in MOVIASIENTO, or 0 when the table is empty, and increments both for
                ' each entry. The cursor selects non-voided debits whose bank account and debit
                ' type both have a ledger account, grouped by CODDEBITO and ordered by due date
                ' and then check number. Each debit gets a header dated on its due date, a link
                ' row, and two detail lines numbered 1 and 2. The debit line goes to the debit
                ' type's account and the credit line to the bank account. Both lines carry
                ' SUM(IMPORTE*COTIZACION1) rounded to whole units, for example 12.5 × 7000 =
                ' 87500. COMENTARIO joins the check number and beneficiary and is cut to 80
                ' characters.
                sql = _
                 " DECLARE @CODDEBITO NUMERIC(18), @CUENTADEBE NUMERIC(25), @CUENTAHABER NUMERIC(25), @FECHA DATETIME, " _
                 & " @IMPORTE NUMERIC(18,5), @NUMBOLETA NUMERIC(18) " _
                 & " DECLARE @CODEMPRESA NUMERIC(9), @COLUMNA INT, @CODANTERIOR NUMERIC(18), @CODSUCURSAL NUMERIC(9), " _
                 & " @CODMONEDAP NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5), " _
                 & " @CENTROCOSTO NUMERIC(9), @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CONTADOR NUMERIC(18), " _
                 & " @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODDETASIENTO INT, @COMENTARIO VARCHAR(80) " _
                 & " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5)" _
                 & " SET @CODEMPRESA = " & codEmpresa _
                 & " SET @CODUSUARIO = " & codUsuario _
                 & " SET @CENTROCOSTO = " & CodCentroCosto _
                 & " SET @CODMONEDAP = " & codMonedaPrincipal _
                 & " SET @COTIZACION1P =  " & cotizacion1 _
                 & "  SET @COTIZACION2P = " & cotizacion2 _
                 & " SET @CONTADOR = 0" _
                 & " SET @CODANTERIOR = 0" _
                 & " /*MOVIASIENTO*/" _
                 & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO)" _
                 & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO)" _
                 & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '4' AND CODEMPRESA = @CODEMPRESA)" _
                 & " SET @CODSUCURSAL = (SELECT MAX(CODSUCURSAL) FROM SUCURSAL WHERE NUMSUCURSAL = '1101' AND CODEMPRESA = @CODEMPRESA)" _
                 & " SET @CODMODULO = " & CodModulo _
                 & " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR" _
                 & " /*DEBITOS*/" _
                 & " SELECT MAX(D.CODDEBITO) AS CODDEBITO, " _
                 & "  SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTE, " _
                 & "  MAX(CB.CODPLANCUENTA) AS CUENTAHABER, " _
                 & "  MAX(TD.CODPLANCUENTA) AS CUENTADEBE," _
                 & "  CONVERT(VARCHAR(20),MAX(D.NUMBOLETA)) AS NUMBOLETA, " _
                 & " CAST(MAX(D.FECHAVENCIMIENTO) AS DATETIME) AS ORDENFECHA " _
                 & " FROM DEBITOS D" _
                 & " INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA" _
                 & " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO" _
                 & " WHERE D.ANULADO = 0 AND CB.CODPLANCUENTA IS NOT NULL " _
                 & " AND TD.CODPLANCUENTA IS NOT NULL " _
                 & " AND D.CODEMPRESA = " & codEmpresa _
                 & " AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " _
                 & condicionesCheques _
                 & " GROUP BY D.CODDEBITO " _
                 & " ORDER BY " _
                 & " ORDENFECHA, NUMBOLETA " _
                 & " OPEN CURSORMOVIASIENTO" _
                 & " FETCH NEXT FROM CURSORMOVIASIENTO INTO @CODDEBITO, @IMPORTE, @CUENTAHABER, @CUENTADEBE, " _
                 & " @NUMBOLETA, @FECHA" _
                 & " WHILE @@FETCH_STATUS = 0" _
                 & " BEGIN" _
                 & " IF  @CODANTERIOR <> @CODDEBITO" _
                 & " BEGIN" _
                 & " SET @CODASIENTO = @CODASIENTO + 1" _
                 & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1" _
                 & " SET @CODDETASIENTO = 0" _
                 & " SET @CONTADOR = @CONTADOR + 1" _
                 & " SET @COMENTARIO = 'Ch.Nº: ' + RTRIM(@NUMBOLETA) + '-' + (SELECT LTRIM(RTRIM(NOMBREBENE)) AS BENE FROM DEBITOS WHERE CODDEBITO = @CODDEBITO)" _
                 & " SET @CODANTERIOR = @CODDEBITO" _
                 & " SET @SUMADEBE = 0" _
                 & " SET @SUMAHABER = 0" _
                 & " SET @DIFERENCIA = 0" _
                 & " /*MOVIASIENTO*/" _
                 & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " _
                 & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2)" _
                 & " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " _
                 & " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHA, @COTIZACION1P, @COTIZACION2P)" _
                 & " /*MOVIASIENTOMOVI*/" _
                 & " INSERT INTO MOVIASIENTOMOVI(CODDEBITO, CODASIENTO)" _
                 & " VALUES (@CODDEBITO, @CODASIENTO)" _
                 & " END" _
                 & " SET @CODDETASIENTO = @CODDETASIENTO + 1" _
                 & " /*MOVIASIENTODET - Debe*/" _
                 & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER)" _
                 & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTADEBE, @COMENTARIO, ROUND(@IMPORTE,0), 0)" _
                 & " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0)" _
                 & " SET @CODDETASIENTO = @CODDETASIENTO + 1" _
                 & " /*MOVIASIENTODET - Haber*/" _
                 & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER)" _
                 & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTAHABER, @COMENTARIO, 0, " _
                 & " ROUND(@IMPORTE,0))" _
                 & " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0)" _
                 & " FETCH NEXT FROM CURSORMOVIASIENTO INTO @CODDEBITO, @IMPORTE, @CUENTAHABER, @CUENTADEBE, " _
                 & " @NUMBOLETA, @FECHA" _
                 & " IF  @CODANTERIOR <> @CODDEBITO" _
                 & " BEGIN" _
                 & " SET @DIFERENCIA = ABS(@SUMADEBE - @SUMAHABER)" _
                 & " IF @SUMADEBE > @SUMAHABER" _
                 & " BEGIN" _
                 & " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA" _
                 & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO" _
                 & " END" _
                 & " IF @SUMAHABER > @SUMADEBE" _
                 & " BEGIN" _
                 & " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA" _
                 & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO" _
                 & " END" _
                 & " END" _
                 & " END" _
                 & " CLOSE CURSORMOVIASIENTO" _
                 & " DEALLOCATE CURSORMOVIASIENTO" _
                 & " SELECT @CONTADOR AS CONTADOR "

            ElseIf Tipo = 2 Then

                sql = _
                 " DECLARE @CODDEBITO NUMERIC(18), @CUENTA NUMERIC(25), @FECHA DATETIME, " _
                 & " @IMPORTE NUMERIC(18,5), @NUMBOLETA NUMERIC(18), @TIPO NUMERIC " _
                 & " DECLARE @CODEMPRESA NUMERIC(9), @COLUMNA INT, @CODANTERIOR NUMERIC(18), @CODSUCURSAL NUMERIC(9), " _
                 & " @CODMONEDAP NUMERIC(9), @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5), " _
                 & " @CENTROCOSTO NUMERIC(9), @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CONTADOR NUMERIC(18), " _
                 & " @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9), @CODUSUARIO NUMERIC(9), @CODDETASIENTO INT, @COMENTARIO VARCHAR(80) " _
                 & " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5), @FECHACHEQUE DATETIME" _
                 & " SET @CODEMPRESA = " & codEmpresa _
                 & " SET @CODUSUARIO = " & codUsuario _
                 & " SET @CENTROCOSTO =  " & CodCentroCosto _
                 & " SET @CODMONEDAP =  " & codMonedaPrincipal _
                 & " SET @COTIZACION1P =  " & cotizacion1 _
                 & " SET @COTIZACION2P =  " & cotizacion2 _
                 & " SET @CONTADOR = 0" _
                 & " SET @CODANTERIOR = 0" _
                 & " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR" _
                 & " SELECT " _
                 & " CAST(D.FECHAVENCIMIENTO AS DATETIME) AS ORDENFECHA, " _
                 & " CAST(CONVERT(VARCHAR(10),MAX(D.FECHAVENCIMIENTO), 103) AS DATETIME) AS FECHA " _
                 & " FROM DEBITOS D" _
                 & " INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA" _
                 & " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO" _
                 & " WHERE D.ANULADO = 0 AND CB.CODPLANCUENTA IS NOT NULL " _
                 & " AND TD.CODPLANCUENTA IS NOT NULL " _
                 & " AND D.CODEMPRESA = @CODEMPRESA " _
                 & " AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " _
                 & condicionesCheques _
                 & " GROUP BY D.FECHAVENCIMIENTO" _
                 & " ORDER BY ORDENFECHA" _
                 & " OPEN CURSORMOVIASIENTO" _
                 & " /*MOVIASIENTO*/" _
                 & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO)" _
                 & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO)" _
                 & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '4' AND CODEMPRESA = @CODEMPRESA)" _
                 & " SET @CODSUCURSAL = (SELECT MAX(CODSUCURSAL) FROM SUCURSAL WHERE NUMSUCURSAL = '1101' AND CODEMPRESA = @CODEMPRESA)" _
                 & " SET @CODMODULO =  " & CodModulo _
                 & " FETCH NEXT FROM CURSORMOVIASIENTO INTO @FECHACHEQUE, @FECHA" _
                 & " WHILE @@FETCH_STATUS = 0" _
                 & " BEGIN" _
                 & " SET @CODASIENTO = @CODASIENTO + 1" _
                 & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1" _
                 & " SET @CODDETASIENTO = 0" _
                 & " SET @CONTADOR = @CONTADOR + 1" _
                 & " SET @COMENTARIO = 'Cheques del ' + CONVERT(VARCHAR(10),@FECHACHEQUE,103)" _
                 & " SET @SUMADEBE = 0" _
                 & " SET @SUMAHABER = 0" _
                 & " SET @DIFERENCIA = 0" _
                 & " /*MOVIASIENTO*/" _
                 & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " _
                 & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2)" _
                 & " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " _
                 & " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHACHEQUE, @COTIZACION1P, @COTIZACION2P)" _
                 & " DECLARE CURSORDETALLE CURSOR STATIC FOR" _
                 & " /*DEBE*/" _
                 & " SELECT 0 AS TIPO, SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTE, " _
                 & " TD.CODPLANCUENTA AS CUENTADEBE" _
                 & " FROM DEBITOS D" _
                 & " INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA" _
                 & " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO" _
                 & " WHERE D.ANULADO = 0 AND CB.CODPLANCUENTA IS NOT NULL" _
                 & " AND TD.CODPLANCUENTA IS NOT NULL" _
                 & " AND D.CODEMPRESA = @CODEMPRESA" _
                 & " AND CAST(D.FECHAVENCIMIENTO AS DATETIME) = CAST(@FECHA AS DATETIME)" _
                 & " AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " _
                 & condicionesCheques _
                 & " GROUP BY TD.CODPLANCUENTA" _
                 & " UNION ALL /*Haber*/" _
                 & " SELECT 1 AS TIPO, SUM(D.IMPORTE * D.COTIZACION1) AS IMPORTE, " _
                 & " CB.CODPLANCUENTA AS CUENTAHABER" _
                 & " FROM DEBITOS D" _
                 & " INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA" _
                 & " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO" _
                 & " WHERE D.ANULADO = 0 AND CB.CODPLANCUENTA IS NOT NULL" _
                 & " AND TD.CODPLANCUENTA IS NOT NULL" _
                 & " AND D.CODEMPRESA =  @CODEMPRESA" _
                 & " AND CAST(D.FECHAVENCIMIENTO AS DATETIME) = CAST(@FECHA AS DATETIME)" _
                 & " AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " _
                 & condicionesCheques _
                 & " GROUP BY CB.CODPLANCUENTA" _
                 & " ORDER BY TIPO" _
                 & " OPEN CURSORDETALLE" _
                 & " FETCH NEXT FROM CURSORDETALLE INTO @TIPO, @IMPORTE, @CUENTA" _
                 & " WHILE @@FETCH_STATUS = 0" _
                 & " BEGIN" _
                 & " IF @TIPO = 0" _
                 & " BEGIN" _
                 & " SET @CODDETASIENTO = @CODDETASIENTO + 1" _
                 & " /*MOVIASIENTODET - Debe*/" _
                 & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER)" _
                 & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIO, ROUND(@IMPORTE,0), 0)" _
                 & " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0)" _
                 & " END" _
                 & " ELSE" _
                 & " BEGIN" _
                 & " SET @CODDETASIENTO = @CODDETASIENTO + 1" _
                 & " /*MOVIASIENTODET - Haber*/" _
                 & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER)" _
                 & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIO, 0, " _
                 & " ROUND(@IMPORTE,0))" _
                 & " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0)" _
                 & " END" _
                 & " FETCH NEXT FROM CURSORDETALLE INTO @TIPO, @IMPORTE, @CUENTA" _
                 & " END" _
                 & " CLOSE CURSORDETALLE" _
                 & " DEALLOCATE CURSORDETALLE" _
                 & " SET @DIFERENCIA = ABS(@SUMADEBE - @SUMAHABER)" _
                 & " IF @SUMADEBE > @SUMAHABER" _
                 & " BEGIN" _
                 & " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA" _
                 & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO" _
                 & " END" _
                 & " IF @SUMAHABER > @SUMADEBE" _
                 & " BEGIN" _
                 & " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA" _
                 & " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @CODDETASIENTO" _
                 & " END" _
                 & " DECLARE CURSORMOVIASIENTOMOVI CURSOR " _
                 & " FOR SELECT DISTINCT D.CODDEBITO AS CODDEBITO" _
                 & " FROM DEBITOS D" _
                 & " INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA" _
                 & " INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO" _
                 & " WHERE D.ANULADO = 0 AND CB.CODPLANCUENTA IS NOT NULL" _
                 & " AND TD.CODPLANCUENTA IS NOT NULL" _
                 & " AND D.CODEMPRESA = @CODEMPRESA" _
                 & " AND CAST(D.FECHAVENCIMIENTO AS DATETIME) = CAST(@FECHA AS DATETIME)" _
                 & " AND (SELECT COUNT(M.CODDEBITO) FROM MOVIASIENTOMOVI M WHERE M.CODDEBITO = D.CODDEBITO) = 0 " _
                 & condicionesCheques _
                 & " OPEN CURSORMOVIASIENTOMOVI" _
                 & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODDEBITO" _
                 & " WHILE @@FETCH_STATUS = 0" _
                 & " BEGIN" _
                 & " INSERT INTO MOVIASIENTOMOVI(CODDEBITO, CODASIENTO)" _
                 & " VALUES(@CODDEBITO, @CODASIENTO)" _
                 & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODDEBITO" _
                 & " END" _
                 & " CLOSE CURSORMOVIASIENTOMOVI" _
                 & " DEALLOCATE CURSORMOVIASIENTOMOVI" _
                 & " FETCH NEXT FROM CURSORMOVIASIENTO INTO @FECHACHEQUE, @FECHA" _
                 & " END" _
                 & " CLOSE CURSORMOVIASIENTO" _
                 & " DEALLOCATE CURSORMOVIASIENTO" _
                 & " SELECT @CONTADOR AS CONTADOR "

            End If

            ' Everything from opening the connection to commit runs inside this Try, so any
            ' failure in the batch ends in a rollback and the generic error message.
            Try

                ser = New ABD
                cnn = New SqlConnection
                ' The connection used is the one returned by Abrir. The SqlConnection created on
                ' the previous line is replaced.
                cnn = ser.Abrir
                ' The name "Cheques" given here is the same name passed to Rollback below. All
                ' inserts and updates in the batch therefore commit or roll back together.
                myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Cheques")
                cmd.Connection = cnn
                cmd.Transaction = myTrans
                cmd.CommandText = sql
                ' This value is in seconds and allows very long batches. Each entry is processed
                ' row by row through cursors.
                cmd.CommandTimeout = 300000
                ' The batch runs as a single command. The only rows it returns come from the final
                ' SELECT @CONTADOR, so the reader's first result is that count.
                dr = cmd.ExecuteReader
                Dim msg As String = ""
                Try

                    ' The single result row holds CONTADOR, and a Long receives its numeric value.
                    dr.Read()
                    columns = dr.Item("CONTADOR")

                Catch ex As Exception
                    ' Rethrows so that the outer Catch shows the error and rolls back, after the
                    ' Finally below has closed the reader.
                    Throw
                Finally
                    ' Closes the reader on both the success path and the error path before the
                    ' transaction is committed or rolled back on the same connection.
                    dr.Close()
                End Try

                ' A count of zero means the cursor found no eligible debits, so the batch inserted
                ' nothing. The transaction is still committed below.
                If columns = 0 Then
                    msg = "No existen comprobantes para la integración!"
                Else
                    ' detalleDevolucion only decides whether the message includes the number of
                    ' entries created.
                    If detalleDevolucion = True Then
                        msg = "Se han Integrado " & columns & " Comprobantes..."
                    Else
                        msg = "Registros Generados..."
                    End If
                End If
                ' The commit happens only after the count has been read and the reader closed. The
                ' message is returned after the commit succeeds.
                myTrans.Commit()

                Return msg

            Catch ex As Exception

                ' Shows the full exception text to the user before the rollback is attempted.
                MsgBox(ex.ToString)

                Try
                    ' Rolls back the whole named transaction, which undoes every header, detail
                    ' line and link inserted by the batch. If the failure happened before
                    ' BeginTransaction, or the rollback itself fails, control moves to the inner
                    ' Catch.
                    myTrans.Rollback("Cheques")
                Catch exRoll As Exception

                    ' This branch and the Return after the inner Try give the same message, so the
                    ' caller sees one error string whether or not the rollback succeeded.
                    If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then

                        Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

                    End If

                Finally
                End Try

                ' Reached after a successful rollback, or after a failed one where the transaction
                ' or its connection is Nothing.
                Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

            Finally

                ' Runs on every path, including the Returns inside Try and Catch, so the
                ' connection from Abrir is always handed back to Cerrar.
                ser.Cerrar(cnn)

            End Try


        End Function


    End Class
End Namespace
