Imports System.Data.SqlClient
Imports BD.BD
Imports Funcion.Funcion
Imports GarnoVio
Imports SentLibroCompra
Imports SentParametros
Imports System.Data
Namespace WelriTix
Partial Public Class IntegracionContable

#Region "LiquidacionAnticipo"
    ''' <summary>
    ''' Posts one accounting entry per month of unlinked type 2 bank liquidations. Each entry has a
    ''' MOVIASIENTO header, a debit line per advance account and a credit line per bank ledger
    ''' account, followed by MOVIASIENTOMOVI links that keep those liquidations out of later runs.
    ''' Debits and credits are both SUM(IMPORTE * COTIZACION1) over the same rows, so each entry
    ''' balances. condicionesLiquidacion is spliced after L.TIPO = 2 in every query, so it must be
    ''' empty or start with AND and use only the aliases L, E, D and CB.
    ''' </summary>
    Public Function LiquidacionAnticipo(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, _
                                        ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, _
                                        ByVal condicionesLiquidacion As String, ByVal Tipo As Byte) As String
        ' Number of monthly entries created, read from the batch's final SELECT.
        Dim CantidadRegistros As Long

        dt = New DataTable
        ' Today's selling rates of the main currency. Only row 0 of the table named Table is used,
        ' so an empty result throws here, before any SQL runs.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' Dots are removed before the comma becomes a dot, turning 12.345,6 into 12345,6 and then
        ' 12345.6, a literal SQL Server accepts. The reverse order would also remove the decimal
        ' point.
        cotizacion1 = CStr(dt.Rows(0).Item("Cotizacion1venta"))
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' Same normalization for the second rate, spliced into @COTIZACION2P.
        cotizacion2 = CStr(dt.Rows(0).Item("Cotizacion2venta"))
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' Entry and movement numbers start at the current maximum plus one and rise per month:
        ' MAX(CODASIENTO) 40 gives 41, then 42. The STATIC outer cursor groups by year and month
        ' of FECHAHASTA and orders by the latest date, so months post oldest first and links
        ' inserted in the loop do not alter it. Because @FECHAHASTA is the month's latest date,
        ' YEAR(@FECHAHASTA) is the group's year. Detail rows are read before links are written
        ' since both filter on liquidations missing from MOVIASIENTOMOVI.
        sql = ""
        'Para el Anticipo de Sueldo
        sql = " DECLARE @CODLIQUIDACION NUMERIC(18), @CODEMPLEADO NUMERIC(18), @CODMONEDA NUMERIC(18) " & vbCrLf &
              " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf &
              " DECLARE @FECHADESDE DATETIME, @FECHAHASTA DATETIME " & vbCrLf &
              " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf &
              " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf & _
              " DECLARE @CENTROCOSTO NUMERIC(18), @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf &
              " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbCrLf &
              " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf &
              " DECLARE @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf &
              " DECLARE @CODSISTEMAS NUMERIC(18), @CODMODULO NUMERIC(18) " & vbCrLf &
              " DECLARE @CODDETASIENTO NUMERIC(18), @CUENTA NUMERIC(18), @IMPORTE NUMERIC(18,5), @CONTADOR NUMERIC(18) " & vbCrLf & _
              " DECLARE @ORDEN INT, @SUCURSAL NUMERIC(9), @MES INT " & vbCrLf & _
              " SET @CONTADOR = 0 " & vbCrLf &
              " SET @EMPRESA = " & codEmpresa & " " & vbCrLf & _
              " SET @USUARIO =    " & codUsuario & " " & vbCrLf & _
              " SET @CENTROCOSTO =   " & CodCentroCosto & " " & vbCrLf & _
              " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & vbCrLf & _
              " SET @MONEDAPRINCIPAL = " & codMonedaPrincipal & " " & vbCrLf & _
              " SET @COTIZACION1P =   " & cotizacion1 & " " & vbCrLf & _
              " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf & _
              " /*LIQUIDACION DE ANTICIPO*/ " & vbCrLf &
              " DECLARE CURSORLIQUIDACION CURSOR STATIC FOR " & vbCrLf &
              " SELECT CAST(MAX(L.FECHADESDE) AS DATETIME) AS FECHADESDE, " & vbCrLf &
              " CAST(MAX(L.FECHAHASTA) AS DATETIME) AS FECHAHASTA, " & vbCrLf &
              " MAX(L.CODMONEDA) AS CODMONEDA, " & vbCrLf &
              " MAX(L.COTIZACION1) AS COTIZACION1, MAX(L.COTIZACION2) AS COTIZACION2, " & vbCrLf &
              " MONTH(L.FECHAHASTA) AS MES " & vbCrLf &
              " FROM LIQUIDACIONBANCO L " & vbCrLf &
              " INNER JOIN EMPLEADO E ON L.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf & _
              " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf & _
              " INNER JOIN CUENTABANCARIA CB ON L.CODBANCO = CB.CODBANCO AND L.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
              " WHERE L.CODEMPRESA = @EMPRESA " & vbCrLf & _
              " AND L.TIPO = 2 " & vbCrLf & _
              " " & condicionesLiquidacion & " " & vbCrLf & _
              " AND D.CUENTAANTICIPOSUELDO IS NOT NULL " & vbCrLf & _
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
              " SET @COMENTARIOD = SUBSTRING('Liquidación de Anticipo de ' + DATENAME(MONTH,@FECHAHASTA),1,80) " & vbCrLf & _
              " SET @COMENTARIOH = SUBSTRING('Liquidación de Anticipo de ' + DATENAME(MONTH,@FECHAHASTA),1,80) " & vbCrLf & _
              " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
              " /*Debe*/ /*Anticipo de Sueldo*/ " & vbCrLf &
              " SELECT 1 AS ORDEN, D.CUENTAANTICIPOSUELDO AS CUENTA, " & vbCrLf &
              " SUM(L.IMPORTE * L.COTIZACION1) AS IMPORTE " & vbCrLf &
              " FROM LIQUIDACIONBANCO L " & vbCrLf &
              " INNER JOIN EMPLEADO E ON L.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf & _
              " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf & _
              " INNER JOIN CUENTABANCARIA CB ON L.CODBANCO = CB.CODBANCO AND L.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
              " WHERE MONTH(L.FECHAHASTA) =  @MES AND YEAR(L.FECHAHASTA) = YEAR(@FECHAHASTA) AND L.CODEMPRESA = @EMPRESA " & vbCrLf & _
              " AND L.TIPO = 2 " & vbCrLf & _
              " " & condicionesLiquidacion & " " & vbCrLf & _
              " AND D.CUENTAANTICIPOSUELDO IS NOT NULL " & vbCrLf & _
              " AND CB.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND (SELECT COUNT(MA.CODLIQUIDACION) FROM MOVIASIENTOMOVI MA WHERE MA.CODLIQUIDACION = L.CODLIQUIDACION AND MA.CODEMPLEADOLIQ = L.CODEMPLEADO) = 0 " & vbCrLf & _
              " GROUP BY D.CUENTAANTICIPOSUELDO " & vbCrLf & _
              " UNION ALL " & vbCrLf & _
              " /*Haber*/ /* Cuenta Bancaria*/ " & vbCrLf &
              " SELECT 2 AS ORDEN, CB.CODPLANCUENTA AS CUENTA, " & vbCrLf &
              " SUM(L.IMPORTE * L.COTIZACION1) AS IMPORTE " & vbCrLf &
              " FROM LIQUIDACIONBANCO L " & vbCrLf &
              " INNER JOIN EMPLEADO E ON L.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf & _
              " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf & _
              " INNER JOIN CUENTABANCARIA CB ON L.CODBANCO = CB.CODBANCO AND L.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
              " WHERE MONTH(L.FECHAHASTA) =  @MES AND YEAR(L.FECHAHASTA) = YEAR(@FECHAHASTA) AND L.CODEMPRESA = @EMPRESA " & vbCrLf & _
              " AND L.TIPO = 2 " & vbCrLf & _
              " " & condicionesLiquidacion & " " & vbCrLf & _
              " AND D.CUENTAANTICIPOSUELDO IS NOT NULL " & vbCrLf & _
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
              " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf &
              " SELECT L.CODLIQUIDACION AS CODLIQUIDACION, L.CODEMPLEADO " & vbCrLf &
              " FROM LIQUIDACIONBANCO L " & vbCrLf &
              " INNER JOIN EMPLEADO E ON L.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf & _
              " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " & vbCrLf & _
              " INNER JOIN CUENTABANCARIA CB ON L.CODBANCO = CB.CODBANCO AND L.NUMCUENTA = CB.NUMCUENTA " & vbCrLf & _
              " WHERE MONTH(L.FECHAHASTA) = @MES AND YEAR(L.FECHAHASTA) = YEAR(@FECHAHASTA) AND L.CODEMPRESA = @EMPRESA " & vbCrLf & _
              " AND L.TIPO = 2 " & vbCrLf & _
              " " & condicionesLiquidacion & " " & vbCrLf & _
              " AND D.CUENTAANTICIPOSUELDO IS NOT NULL " & vbCrLf & _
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
            ' The connection used is the one ser.Abrir returns, and the outer Finally passes it to
            ' ser.Cerrar on every exit path.
            cnn = ser.Abrir()
            ' The batch fails unless the database allows snapshot isolation, and that failure
            ' lands in the Catch below. Under snapshot, the batch reads data as of its start while
            ' all its inserts commit or roll back together.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "LiquidacionAnticipo")
            ' SqlClient rejects a command on a connection with a pending transaction unless the
            ' command's Transaction is set.
            cmd.Connection = cnn
            cmd.Transaction = myTrans

            'Ejecutamos 
            cmd.CommandText = sql
            ' CommandTimeout is read in seconds, so this allows 300000 seconds.
            cmd.CommandTimeout = 300000
            ' The only result set the batch returns is the final SELECT @CONTADOR.
            dr = cmd.ExecuteReader()
            Dim validarComprobante As String = ""
            Try
                ' One Read reaches the CONTADOR row. A failure is shown and rethrown so the outer
                ' Catch rolls everything back.
                dr.Read()
                CantidadRegistros = CLng(dr("CONTADOR"))
            Catch ex As Exception
                MsgBox(ex.ToString)
                Throw
            Finally
                ' Closed on both paths, since the connection cannot commit or roll back with a
                ' reader still open.
                dr.Close()
            End Try

            ' Zero means no month qualified and nothing was inserted; the transaction is still
            ' committed.
            If CantidadRegistros = 0 Then
                validarComprobante = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion only chooses whether the entry count is shown.
                If detalleDevolucion = True Then
                    'Se mostrará la cantidad de comprobantes generados
                    validarComprobante = "Se han Integrado " & CantidadRegistros & " Comprobantes..."
                Else
                    validarComprobante = "Registros Generados..." 'No se mostrará la cantidad
                End If
            End If

            ' Commit runs after the reader is closed, so the message is returned only for a
            ' committed batch.
            myTrans.Commit()
            Return validarComprobante


        Catch ex As Exception
            ' Any failure from connecting through commit is shown to the user, then the named
            ' transaction is rolled back.
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("LiquidacionAnticipo")
            Catch ex1 As Exception
                ' If Rollback throws, the same text is returned whether or not the transaction
                ' still has a connection, so this path ends with a message rather than an
                ' exception.
                If myTrans IsNot Nothing AndAlso myTrans.Connection() IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs after each Return above, closing the connection from ser.Abrir.
            ser.Cerrar(cnn)
        End Try

    End Function

#End Region

End Class
End Namespace
