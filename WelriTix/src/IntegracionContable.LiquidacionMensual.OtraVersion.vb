Imports BD
Imports System.Data.SqlClient
Imports Funcion

Namespace WelriTix
Partial Public Class IntegracionContable

#Region "Funciones Privadas"

#Region "Liquidacion Mensual"

    ''' <summary>
    ''' Creates one accounting entry per calendar month of pending bank payroll rows and returns a
    ''' message for the user. Today's quotation is read first and embedded in a single T-SQL batch,
    ''' which writes headers, detail lines and links inside one transaction and ends by selecting
    ''' how many months it posted. condicionesLiquidacion is pasted as-is into four WHERE clauses
    ''' between fixed AND conditions, so it must be empty or start with AND to keep those conditions
    ''' in force.
    ''' </summary>
    Public Function LiquidacionMensual(ByVal codEmpresa As Long, _
                                       ByVal codUsuario As Long, _
                                       ByVal CodModulo As Long, _
                                       ByVal candecimalesimporte As Integer, _
                                       ByVal codMonedaPrincipal As Long, _
                                       ByVal CodSucursal As Long, _
                                       ByVal CodCentroCosto As Long, _
                                       ByVal condicionesLiquidacion As String, _
                                       ByVal Tipo As Byte) As String

        ' Receives the batch's CONTADOR, the count of monthly entries created; 0 selects the
        ' "nothing to integrate" message.
        Dim contador As Long
        dt = New DataTable

        ' The quotation is requested for today's date as short-date text, and the first row of the
        ' returned "Table" is read. This runs before the Try, so a missing row reaches the caller
        ' as an exception rather than as the error message.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

        ' The sell quotation is handled as text: dots are removed as thousands separators and the
        ' comma becomes the decimal point, giving a literal T-SQL accepts, e.g. "1.234,56" →
        ' "1234,56" → "1234.56". The text must therefore use a comma for decimals.
        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' Same normalisation for the second quotation. Both values only set @COTIZACION1P and
        ' @COTIZACION2P; the header quotations come from the payroll rows themselves.
        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' The STATIC outer cursor yields one row per year and month of FECHAHASTA from type-1
        ' LIQUIDACIONBANCO rows whose department has a CUENTASUELDOAPAGAR, whose bank account has
        ' a CODPLANCUENTA and that have no MOVIASIENTOMOVI link yet; that link test makes a rerun
        ' skip months already posted. Being STATIC, its rows are fixed when opened, so links
        ' written inside the loop do not change them. @CODASIENTO and @NUMMOVIMIENTO start at MAX
        ' + 1 of MOVIASIENTO and rise by one per month: with a current maximum of 40, two months
        ' get 41 and 42.
        sql = "" _
        & " DECLARE @CODLIQUIDACION NUMERIC(18), @CODEMPLEADO NUMERIC(18), @CODMONEDA NUMERIC(18) " _
        & " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " _
        & " DECLARE @FECHADESDE DATETIME, @FECHAHASTA DATETIME " _
        & " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " _
        & " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " _
        & " DECLARE @CENTROCOSTO NUMERIC(18), @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " _
        & " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " _
        & " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " _
        & " DECLARE @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18) " _
        & " DECLARE @CODSISTEMAS NUMERIC(18), @CODMODULO NUMERIC(18) " _
        & " DECLARE @CODDETASIENTO NUMERIC(18), @CUENTA NUMERIC(18), @IMPORTE NUMERIC(18,5), @CONTADOR NUMERIC(18) " _
        & " DECLARE @ORDEN INT, @SUCURSAL NUMERIC(9), @MES INT " _
        & " SET @CONTADOR = 0 " _
        & " SET @EMPRESA =  " & codEmpresa & " " _
        & " SET @USUARIO =  " & codUsuario & " " _
        & " SET @CENTROCOSTO = " & CodCentroCosto & " " _
        & " SET @CANDECIMALESIMPORTE = " & candecimalesimporte & " " _
        & " SET @MONEDAPRINCIPAL = " & codMonedaPrincipal & " " _
        & " SET @COTIZACION1P =  " & cotizacion1 & " " _
        & " SET @COTIZACION2P =  " & cotizacion2 & " " _
        & " /*LIQUIDACION MENSUAL*/ " _
        & " DECLARE CURSORLIQUIDACION CURSOR STATIC FOR " _
        & " SELECT CAST(MAX(L.FECHADESDE) AS DATETIME) AS FECHADESDE, " _
        & " CAST(MAX(L.FECHAHASTA) AS DATETIME) AS FECHAHASTA, " _
        & " MAX(L.CODMONEDA) AS CODMONEDA, " _
        & " MAX(L.COTIZACION1) AS COTIZACION1, MAX(L.COTIZACION2) AS COTIZACION2, " _
        & " MONTH(L.FECHAHASTA) AS MES " _
        & " FROM LIQUIDACIONBANCO L " _
        & " INNER JOIN EMPLEADO E ON L.CODEMPLEADO = E.CODEMPLEADO " _
        & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " _
        & " INNER JOIN CUENTABANCARIA CB ON L.CODBANCO = CB.CODBANCO AND L.NUMCUENTA = CB.NUMCUENTA " _
        & " WHERE L.CODEMPRESA = @EMPRESA " _
        & " AND L.TIPO = 1 " _
        & " " & condicionesLiquidacion & " " _
        & " AND D.CUENTASUELDOAPAGAR IS NOT NULL " _
        & " AND CB.CODPLANCUENTA IS NOT NULL " _
        & " AND (SELECT COUNT(MA.CODLIQUIDACION) FROM MOVIASIENTOMOVI MA WHERE MA.CODLIQUIDACION = L.CODLIQUIDACION AND MA.CODEMPLEADOLIQ = L.CODEMPLEADO) = 0 " _
        & " GROUP BY YEAR(FECHAHASTA), MONTH(FECHAHASTA) " _
        & " ORDER BY FECHAHASTA " _
        & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " _
        & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " _
        & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '11' AND CODEMPRESA = @EMPRESA) " _
        & " SET @CODMODULO = " & CodModulo & " " _
        & " SET @SUCURSAL = (SELECT CODSUCURSAL FROM SUCURSAL WHERE NUMSUCURSAL = '1101' AND CODEMPRESA = @EMPRESA) " _
        & " OPEN CURSORLIQUIDACION " _
        & " FETCH NEXT FROM CURSORLIQUIDACION INTO @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2, @MES " _
        & " WHILE @@FETCH_STATUS = 0 " _
        & " BEGIN " _
        & " SET @CONTADOR = @CONTADOR + 1 " _
        & " /*MOVIASIENTO*/ " _
        & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " _
        & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " _
        & " VALUES(@CODASIENTO,@SUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " _
        & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@CODMONEDA,@FECHAHASTA,@COTIZACION1,@COTIZACION2) " _
        & " SET @CODDETASIENTO = 0 " _
        & " SET @COMENTARIOD = SUBSTRING('Liquidación Mensual de ' + DATENAME(MONTH,@FECHAHASTA),1,80) " _
        & " SET @COMENTARIOH = SUBSTRING('Liquidación Mensual de ' + DATENAME(MONTH,@FECHAHASTA),1,80) " _
        & " DECLARE CURSORDETALLE CURSOR STATIC FOR " _
        & " /*Debe*/ /*Sueldo a Pagar*/ " _
        & " SELECT 1 AS ORDEN, D.CUENTASUELDOAPAGAR AS CUENTA, " _
        & " SUM(L.IMPORTE * L.COTIZACION1) AS IMPORTE " _
        & " FROM LIQUIDACIONBANCO L " _
        & " INNER JOIN EMPLEADO E ON L.CODEMPLEADO = E.CODEMPLEADO " _
        & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " _
        & " INNER JOIN CUENTABANCARIA CB ON L.CODBANCO = CB.CODBANCO AND L.NUMCUENTA = CB.NUMCUENTA " _
        & " WHERE MONTH(L.FECHAHASTA) = " _
        & " @MES AND YEAR(L.FECHAHASTA) = YEAR(@FECHAHASTA) AND L.CODEMPRESA = @EMPRESA " _
        & " AND L.TIPO = 1 " _
        & " " & condicionesLiquidacion & " " _
        & " AND D.CUENTASUELDOAPAGAR IS NOT NULL " _
        & " AND CB.CODPLANCUENTA IS NOT NULL " _
        & " AND (SELECT COUNT(MA.CODLIQUIDACION) FROM MOVIASIENTOMOVI MA WHERE MA.CODLIQUIDACION = L.CODLIQUIDACION AND MA.CODEMPLEADOLIQ = L.CODEMPLEADO) = 0 " _
        & " GROUP BY D.CUENTASUELDOAPAGAR " _
        & " UNION ALL " _
        & " /*Haber*/ /* Cuenta Bancaria*/ " _
        & " SELECT 2 AS ORDEN, CB.CODPLANCUENTA AS CUENTA, " _
        & " SUM(L.IMPORTE * L.COTIZACION1) AS IMPORTE " _
        & " FROM LIQUIDACIONBANCO L " _
        & " INNER JOIN EMPLEADO E ON L.CODEMPLEADO = E.CODEMPLEADO " _
        & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " _
        & " INNER JOIN CUENTABANCARIA CB ON L.CODBANCO = CB.CODBANCO AND L.NUMCUENTA = CB.NUMCUENTA " _
        & " WHERE MONTH(L.FECHAHASTA) = " _
        & " @MES AND YEAR(L.FECHAHASTA) = YEAR(@FECHAHASTA) AND L.CODEMPRESA = @EMPRESA " _
        & " AND L.TIPO = 1 " _
        & " " & condicionesLiquidacion & " " _
        & " AND D.CUENTASUELDOAPAGAR IS NOT NULL " _
        & " AND CB.CODPLANCUENTA IS NOT NULL " _
        & " AND (SELECT COUNT(MA.CODLIQUIDACION) FROM MOVIASIENTOMOVI MA WHERE MA.CODLIQUIDACION = L.CODLIQUIDACION AND MA.CODEMPLEADOLIQ = L.CODEMPLEADO) = 0 " _
        & " GROUP BY CB.CODPLANCUENTA " _
        & " ORDER BY ORDEN " _
        & " OPEN CURSORDETALLE " _
        & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " _
        & " WHILE @@FETCH_STATUS = 0 " _
        & " BEGIN " _
        & " IF @ORDEN = 1 " _
        & " BEGIN " _
        & " SET @CODDETASIENTO = @CODDETASIENTO + 1 "

        ' Debit rows (ORDEN 1) sum IMPORTE * COTIZACION1 per department CUENTASUELDOAPAGAR, and
        ' credit rows (ORDEN 2) sum the same rows per bank CODPLANCUENTA, so both sides match. For
        ' example, two employees of one department paid 1,000 and 500 from one bank account give a
        ' 1,500 debit and a 1,500 credit. The links are written after the detail cursor because
        ' every detail query excludes linked rows; linking first would empty the sums. Each cursor
        ' is deallocated inside the loop so its name can be declared again next month.
        sql = sql _
        & " /*MoviAsientoDet Debe */ " _
        & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " _
        & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, @IMPORTE, 0) " _
        & " END " _
        & " ELSE " _
        & " BEGIN " _
        & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " _
        & " /*MoviAsientoDet Haber */ " _
        & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " _
        & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, @IMPORTE) " _
        & " END " _
        & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " _
        & " END " _
        & " CLOSE CURSORDETALLE " _
        & " DEALLOCATE CURSORDETALLE " _
        & " DECLARE CURSORMOVIASIENTOMOVI CURSOR " _
        & " FOR " _
        & " SELECT L.CODLIQUIDACION AS CODLIQUIDACION, L.CODEMPLEADO " _
        & " FROM LIQUIDACIONBANCO L " _
        & " INNER JOIN EMPLEADO E ON L.CODEMPLEADO = E.CODEMPLEADO " _
        & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " _
        & " INNER JOIN CUENTABANCARIA CB ON L.CODBANCO = CB.CODBANCO AND L.NUMCUENTA = CB.NUMCUENTA " _
        & " WHERE MONTH(L.FECHAHASTA) = @MES AND YEAR(L.FECHAHASTA) = YEAR(@FECHAHASTA) AND L.CODEMPRESA = @EMPRESA " _
        & " AND L.TIPO = 1 " _
        & " " & condicionesLiquidacion & " " _
        & " AND D.CUENTASUELDOAPAGAR IS NOT NULL " _
        & " AND CB.CODPLANCUENTA IS NOT NULL " _
        & " AND (SELECT COUNT(MA.CODLIQUIDACION) FROM MOVIASIENTOMOVI MA WHERE MA.CODLIQUIDACION = L.CODLIQUIDACION AND MA.CODEMPLEADOLIQ = L.CODEMPLEADO) = 0 " _
        & " OPEN CURSORMOVIASIENTOMOVI " _
        & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODLIQUIDACION, @CODEMPLEADO " _
        & " WHILE @@FETCH_STATUS = 0 " _
        & " BEGIN " _
        & " INSERT INTO MOVIASIENTOMOVI(CODLIQUIDACION, CODEMPLEADOLIQ, CODASIENTO) " _
        & " VALUES(@CODLIQUIDACION, @CODEMPLEADO, @CODASIENTO) " _
        & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODLIQUIDACION, @CODEMPLEADO " _
        & " END " _
        & " CLOSE CURSORMOVIASIENTOMOVI " _
        & " DEALLOCATE CURSORMOVIASIENTOMOVI " _
        & " SET @CODASIENTO = @CODASIENTO + 1 " _
        & " FETCH NEXT FROM CURSORLIQUIDACION INTO @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2, @MES " _
        & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " _
        & " END " _
        & " CLOSE CURSORLIQUIDACION " _
        & " DEALLOCATE CURSORLIQUIDACION " _
        & " SELECT @CONTADOR AS CONTADOR "

        Try

            ser = New ABD
            cnn = New SqlConnection

            ' The connection in use is the one returned by ser.Abrir, and that same reference goes
            ' to ser.Cerrar in the Finally.
            cnn = ser.Abrir
            ' Every header, detail line and link of all months commits or rolls back together. The
            ' name given here is the one passed to Rollback below.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "LiquidacionMensual")
            cmd.Connection = cnn
            ' The command has to carry the transaction, because SqlClient refuses to run a command
            ' on a connection whose pending local transaction is not assigned to it.
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout counts seconds, so 300000 allows about 83 hours (300000 / 3600) for
            ' the whole batch.
            cmd.CommandTimeout = 300000
            ' The batch's one result set is the final SELECT @CONTADOR; every other statement
            ' assigns variables or writes rows.
            dr = cmd.ExecuteReader()

            Dim mensaje As String = ""

            Try
                dr.Read()
                contador = dr.Item("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                ' The reader must be closed before Commit, since SqlClient does not commit while a
                ' reader is still open on the connection.
                dr.Close()
            End Try

            ' Zero means no pending month matched the filters; the transaction is still committed,
            ' with nothing written.
            If contador = 0 Then
                mensaje = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion only chooses the wording: with it set, 3 months posted give
                ' "Se han Integrado 3 Comprobantes...".
                If detalleDevolucion Then
                    mensaje = "Se han Integrado " & contador & " Comprobantes..."
                Else
                    mensaje = "Registros Generados..."
                End If
            End If

            myTrans.Commit()

            Return mensaje

        Catch ex As Exception
            ' The full exception text is shown in a modal box before the rollback is attempted, so
            ' the transaction stays open while the box is on screen.
            MsgBox(ex.ToString)
            Try
                ' Rolling back by name undoes every entry of this run. When no transaction was
                ' begun in this call, the rollback itself can throw, and the inner Catch absorbs
                ' that.
                myTrans.Rollback("LiquidacionMensual")
            Catch ex2 As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            ' Every failure inside the Try ends with this text, so the caller receives a message
            ' string instead of an exception.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs after each Return above, on success and on error, handing the connection from
            ' Abrir to Cerrar.
            ser.Cerrar(cnn)
        End Try

    End Function

#End Region

#End Region

End Class
End Namespace
