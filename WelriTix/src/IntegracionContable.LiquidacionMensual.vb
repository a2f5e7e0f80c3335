Imports System.Data.SqlClient
Imports BD.ABD
Imports Funcion.Funcion
Namespace WelriTix
Partial Public Class IntegracionContable
    ''' <summary>
    ''' Posts one accounting entry per calendar month of pending type-1 LIQUIDACIONBANCO rows and
    ''' returns a status text. The quotation is fetched and embedded first, then one T-SQL batch
    ''' does all inserts under a snapshot transaction, and its final count selects the message.
    ''' condicionesLiquidacion is copied into four WHERE clauses after "AND L.TIPO = 1", so it must
    ''' be empty or begin with AND.
    ''' </summary>
    Public Function LiquidacionMensual(ByVal codEmpresa As Long, ByVal codUsuario As Long, _
    ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, _
    ByVal CodCentroCosto As Long, ByVal condicionesLiquidacion As String, ByVal Tipo As Byte) As String

        ' Carries the message to the single Return at the end; only the rollback-failure branch
        ' returns earlier.
        Dim r As String
        ' Months posted, as reported by the batch's CONTADOR.
        Dim contador As Long
        dt = New DataTable

        ' Asks for today's quotation with the date as short-date text. Rows(0) is read outside the
        ' Try, so an empty result raises to the caller.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

        ' Dots are treated as thousands separators and the comma as the decimal one, e.g.
        ' "3.950,75" → "3950,75" → "3950.75", the form T-SQL accepts as a numeric literal.
        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")

        ' The second quotation gets the same treatment. Both only set @COTIZACION1P and
        ' @COTIZACION2P, while the headers use the quotations stored on the payroll rows.
        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' The batch groups pending rows by year and month of FECHAHASTA. A row is pending while no
        ' MOVIASIENTOMOVI row carries its CODLIQUIDACION and CODEMPLEADO, and it also needs a
        ' department salary account and a bank plan account. Each month's header takes the latest
        ' FECHAHASTA as FECHAASIENTO, plus the MAX of currency and quotations in that month.
        ' @SUCURSAL is the company's SUCURSAL row with NUMSUCURSAL '001', or NULL when none
        ' exists.
        sql = ""
        ' Each fragment ends with vbCrLf, so the batch keeps one statement per line. Per month,
        ' debits sum IMPORTE * COTIZACION1 per CUENTASUELDOAPAGAR and credits sum the same rows
        ' per bank CODPLANCUENTA, so both sides match; e.g. 800 and 1,200 at quotation 1 give a
        ' 2,000 debit and a 2,000 credit. ORDER BY ORDEN puts debit lines first, numbered from 1.
        ' The MOVIASIENTOMOVI links come after the detail cursor because the detail queries
        ' exclude linked rows. @CODASIENTO and @NUMMOVIMIENTO start at MAX + 1 and grow by one per
        ' month.
        sql = " DECLARE @CODLIQUIDACION NUMERIC(18), @CODEMPLEADO NUMERIC(18), @CODMONEDA NUMERIC(18) " & vbCrLf & _
        " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf & _
        " DECLARE @FECHADESDE DATETIME, @FECHAHASTA DATETIME " & vbCrLf & _
        " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
        " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf & _
        " DECLARE @CENTROCOSTO NUMERIC(18), @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf & _
        " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbCrLf & _
        " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf & _
        " DECLARE @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf & _
        " DECLARE @CODSISTEMAS NUMERIC(18), @CODMODULO NUMERIC(18) " & vbCrLf & _
        " DECLARE @CODDETASIENTO NUMERIC(18), @CUENTA NUMERIC(18), @IMPORTE NUMERIC(18,5), @CONTADOR NUMERIC(18) " & vbCrLf & _
        " DECLARE @ORDEN INT, @SUCURSAL NUMERIC(9), @MES INT " & vbCrLf & _
        " SET @CONTADOR = 0 " & vbCrLf & _
        " SET @EMPRESA =  " & codEmpresa & " " & vbCrLf & _
        " SET @USUARIO =  " & codUsuario & " " & vbCrLf & _
        " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbCrLf & _
        " SET @CANDECIMALESIMPORTE = " & candecimalesimporte & " " & vbCrLf & _
        " SET @MONEDAPRINCIPAL = " & codMonedaPrincipal & " " & vbCrLf & _
        " SET @COTIZACION1P =  " & cotizacion1 & " " & vbCrLf & _
        " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf & _
        " /*LIQUIDACION MENSUAL*/ " & vbCrLf & _
        " DECLARE CURSORLIQUIDACION CURSOR STATIC FOR " & vbCrLf & _
        " SELECT CAST(MAX(L.FECHADESDE) AS DATETIME) AS FECHADESDE, " & vbCrLf & _
        " CAST(MAX(L.FECHAHASTA) AS DATETIME) AS FECHAHASTA, " & vbCrLf & _
        " MAX(L.CODMONEDA) AS CODMONEDA, " & vbCrLf & _
        " MAX(L.COTIZACION1) AS COTIZACION1, MAX(L.COTIZACION2) AS COTIZACION2, " & vbCrLf & _
        " MONTH(L.FECHAHASTA) AS MES " & vbCrLf & _
        " FROM LIQUIDACIONBANCO L " & vbCrLf & _
        " INNER JOIN EMPLEADO E ON L.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf & _
        " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf & _
        " INNER JOIN CUENTABANCARIA CB ON L.CODBANCO = CB.CODBANCO AND L.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
        " WHERE L.CODEMPRESA = @EMPRESA " & vbCrLf & _
        " AND L.TIPO = 1 " & vbCrLf & _
        " " & condicionesLiquidacion & " " & vbCrLf & _
        " AND D.CUENTASUELDOAPAGAR IS NOT NULL " & vbCrLf & _
        " AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        " AND (SELECT COUNT(MA.CODLIQUIDACION) FROM MOVIASIENTOMOVI MA WHERE MA.CODLIQUIDACION = L.CODLIQUIDACION AND MA.CODEMPLEADOLIQ = L.CODEMPLEADO) = 0 " & vbCrLf & _
        " GROUP BY YEAR(FECHAHASTA), MONTH(FECHAHASTA) " & vbCrLf & _
        " ORDER BY FECHAHASTA " & vbCrLf & _
        " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
        " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
        " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '11' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
        " SET @CODMODULO = " & CodModulo & " " & vbCrLf & _
        " SET @SUCURSAL = (SELECT CODSUCURSAL FROM SUCURSAL WHERE NUMSUCURSAL = '001' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
        " OPEN CURSORLIQUIDACION " & vbCrLf & _
        " FETCH NEXT FROM CURSORLIQUIDACION INTO @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2, @MES " & vbCrLf & _
        " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
        " BEGIN " & vbCrLf & _
        " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
        " /*MOVIASIENTO*/ " & vbCrLf & _
        " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
        " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
        " VALUES(@CODASIENTO,@SUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
        " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@CODMONEDA,@FECHAHASTA,@COTIZACION1,@COTIZACION2) " & vbCrLf & _
        " SET @CODDETASIENTO = 0 " & vbCrLf & _
        " SET @COMENTARIOD = SUBSTRING('Liquidación Mensual de ' + DATENAME(MONTH,@FECHAHASTA),1,80) " & vbCrLf & _
        " SET @COMENTARIOH = SUBSTRING('Liquidación Mensual de ' + DATENAME(MONTH,@FECHAHASTA),1,80) " & vbCrLf & _
        " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
        " /*Debe*/ /*Sueldo a Pagar*/ " & vbCrLf & _
        " SELECT 1 AS ORDEN, D.CUENTASUELDOAPAGAR AS CUENTA, " & vbCrLf & _
        " SUM(L.IMPORTE * L.COTIZACION1) AS IMPORTE " & vbCrLf & _
        " FROM LIQUIDACIONBANCO L " & vbCrLf & _
        " INNER JOIN EMPLEADO E ON L.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf & _
        " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf & _
        " INNER JOIN CUENTABANCARIA CB ON L.CODBANCO = CB.CODBANCO AND L.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
        " WHERE MONTH(L.FECHAHASTA) =  @MES AND YEAR(L.FECHAHASTA) = YEAR(@FECHAHASTA) AND L.CODEMPRESA = @EMPRESA " & vbCrLf & _
        " AND L.TIPO = 1 " & vbCrLf & _
        " " & condicionesLiquidacion & " " & vbCrLf & _
        " AND D.CUENTASUELDOAPAGAR IS NOT NULL " & vbCrLf & _
        " AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        " AND (SELECT COUNT(MA.CODLIQUIDACION) FROM MOVIASIENTOMOVI MA WHERE MA.CODLIQUIDACION = L.CODLIQUIDACION AND MA.CODEMPLEADOLIQ = L.CODEMPLEADO) = 0 " & vbCrLf & _
        " GROUP BY D.CUENTASUELDOAPAGAR " & vbCrLf & _
        " UNION ALL " & vbCrLf & _
        " /*Haber*/ /* Cuenta Bancaria*/ " & vbCrLf & _
        " SELECT 2 AS ORDEN, CB.CODPLANCUENTA AS CUENTA, " & vbCrLf & _
        " SUM(L.IMPORTE * L.COTIZACION1) AS IMPORTE " & vbCrLf & _
        " FROM LIQUIDACIONBANCO L " & vbCrLf & _
        " INNER JOIN EMPLEADO E ON L.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf & _
        " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf & _
        " INNER JOIN CUENTABANCARIA CB ON L.CODBANCO = CB.CODBANCO AND L.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
        " WHERE MONTH(L.FECHAHASTA) =  @MES AND YEAR(L.FECHAHASTA) = YEAR(@FECHAHASTA) AND L.CODEMPRESA = @EMPRESA " & vbCrLf & _
        " AND L.TIPO = 1 " & vbCrLf & _
        " " & condicionesLiquidacion & " " & vbCrLf & _
        " AND D.CUENTASUELDOAPAGAR IS NOT NULL " & vbCrLf & _
        " AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        " AND (SELECT COUNT(MA.CODLIQUIDACION) FROM MOVIASIENTOMOVI MA WHERE MA.CODLIQUIDACION = L.CODLIQUIDACION AND MA.CODEMPLEADOLIQ = L.CODEMPLEADO) = 0 " & vbCrLf & _
        " GROUP BY CB.CODPLANCUENTA " & vbCrLf & _
        " ORDER BY ORDEN " & vbCrLf & _
        " OPEN CURSORDETALLE " & vbCrLf & _
        " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf & _
        " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
        " BEGIN " & vbCrLf & _
        " IF @ORDEN = 1 " & vbCrLf & _
        " BEGIN " & vbCrLf & _
        " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
        " /*MoviAsientoDet Debe */ " & vbCrLf & _
        " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
        " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, @IMPORTE, 0) " & vbCrLf & _
        " END " & vbCrLf & _
        " ELSE " & vbCrLf & _
        " BEGIN " & vbCrLf & _
        " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
        " /*MoviAsientoDet Haber */ " & vbCrLf & _
        " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
        " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, @IMPORTE) " & vbCrLf & _
        " END " & vbCrLf & _
        " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf & _
        " END " & vbCrLf & _
        " CLOSE CURSORDETALLE " & vbCrLf & _
        " DEALLOCATE CURSORDETALLE " & vbCrLf & _
        " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf & _
        " SELECT L.CODLIQUIDACION AS CODLIQUIDACION, L.CODEMPLEADO " & vbCrLf & _
        " FROM LIQUIDACIONBANCO L " & vbCrLf & _
        " INNER JOIN EMPLEADO E ON L.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf & _
        " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf & _
        " INNER JOIN CUENTABANCARIA CB ON L.CODBANCO = CB.CODBANCO AND L.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
        " WHERE MONTH(L.FECHAHASTA) = @MES AND YEAR(L.FECHAHASTA) = YEAR(@FECHAHASTA) AND L.CODEMPRESA = @EMPRESA " & vbCrLf & _
        " AND L.TIPO = 1 " & vbCrLf & _
        " " & condicionesLiquidacion & " " & vbCrLf & _
        " AND D.CUENTASUELDOAPAGAR IS NOT NULL " & vbCrLf & _
        " AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
        " AND (SELECT COUNT(MA.CODLIQUIDACION) FROM MOVIASIENTOMOVI MA WHERE MA.CODLIQUIDACION = L.CODLIQUIDACION AND MA.CODEMPLEADOLIQ = L.CODEMPLEADO) = 0 " & vbCrLf & _
        " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
        " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODLIQUIDACION, @CODEMPLEADO " & vbCrLf & _
        " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
        " BEGIN " & vbCrLf & _
        " INSERT INTO MOVIASIENTOMOVI(CODLIQUIDACION, CODEMPLEADOLIQ, CODASIENTO) " & vbCrLf & _
        " VALUES(@CODLIQUIDACION, @CODEMPLEADO, @CODASIENTO) " & vbCrLf & _
        " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODLIQUIDACION, @CODEMPLEADO " & vbCrLf & _
        " END " & vbCrLf & _
        " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
        " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
        " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
        " FETCH NEXT FROM CURSORLIQUIDACION INTO @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2, @MES " & vbCrLf & _
        " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
        " END " & vbCrLf & _
        " CLOSE CURSORLIQUIDACION " & vbCrLf & _
        " DEALLOCATE CURSORLIQUIDACION " & vbCrLf & _
        " SELECT @CONTADOR AS CONTADOR "

        Try
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            ' Only the connection returned by ser.Abrir is used, and that reference is handed to
            ' ser.Cerrar in the Finally.
            cnn = ser.Abrir
            ' Snapshot isolation works only when the database allows it; otherwise the first data
            ' access in the batch fails and the handler returns the error text. Reads inside see
            ' data as committed when the transaction first reads, MAX(CODASIENTO) included.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "LiquidacionMensual")

            cmd.Connection = cnn
            ' The transaction must be set on the command, because SqlClient rejects commands on a
            ' connection whose pending local transaction is not assigned to them.
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' 300000 seconds is about 83 hours for the whole batch.
            cmd.CommandTimeout = 300000
            ' The only result set produced is SELECT @CONTADOR at the end of the batch.
            dr = cmd.ExecuteReader
            Dim msg As String = ""
            Try
                dr.Read()
                ' Count of months posted, converted from NUMERIC(18) to Long.
                contador = dr("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                ' Closing the reader here is needed before Commit, which cannot run while a reader
                ' is open on the connection.
                dr.Close()
            End Try

            ' Zero means no month matched; the commit below then writes nothing.
            If contador = 0 Then
                msg = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion only picks the wording, e.g. 2 months give "Se han Integrado 2
                ' Comprobantes...".
                If Me.detalleDevolucion Then
                    msg = "Se han Integrado " & contador & " Comprobantes..."
                Else
                    msg = "Registros Generados..."
                End If
            End If
            myTrans.Commit()
            r = msg
        Catch ex As Exception
            ' The exception is shown in a modal box while the transaction is still open, before
            ' the rollback.
            MsgBox(ex.ToString)
            Try
                ' Undoes all months of this run. If no transaction was begun in this call, this
                ' can throw, and the inner Catch handles it.
                myTrans.Rollback("LiquidacionMensual")
            Catch ex2 As Exception
                ' Both branches yield the same text; this one only returns early from inside the
                ' Catch.
                If myTrans IsNot Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    r = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Return r
                End If
            Finally
            End Try
            r = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on every exit from the Try, so the connection obtained from Abrir is handed to
            ' Cerrar after success and failure alike.
            ser.Cerrar(cnn)
        End Try

        ' Either the status message or, for a failure inside the Try, the error text.
        Return r
    End Function
End Class
End Namespace
