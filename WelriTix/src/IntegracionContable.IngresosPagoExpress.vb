Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable


#Region "Propiedades "

#Region "  Atributos "

#End Region

#End Region



    'Devuelve mensaje de la cantidad de comprobantes generados
#Region " IngresosPagoExpress "

    ''' <summary>
    ''' Builds one large T-SQL batch and runs it. For each cash income with TIPOINGRESO = 1 that has
    ''' no MOVIASIENTOMOVI link yet, the batch writes one MOVIASIENTO header, one link row, debit
    ''' lines per payment-form account and credit lines per TIPOEGRESO account. It returns a message
    ''' based on the number of incomes it processed.
    ''' </summary>
    Function IngresosPagoExpressHasta17112022(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, _
                                  ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, _
                                 ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesCobranzas As String, ByVal Tipo As Byte) As String

        'Cotizaciones

        dt = New DataTable

        ' Gets the selling rates for the principal currency at the current date. The code expects
        ' at least one row in the returned table, because it reads row 0 directly.
        dt = sentFuncion.Moneda_Cotizacion(CLng(codEmpresa), CLng(codMonedaPrincipal), Now.ToShortDateString).Tables("Table")


        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        ' Turns text formatted with dot thousands and comma decimals into a T-SQL numeric literal,
        ' for example "1.234,50" → "1234,50" → "1234.50". The dots must be removed first, or the
        ' new decimal point would also be deleted.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")

        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        sql = ""
        sql = " DECLARE @CODINGRESO NUMERIC(18),@CODMONEDA NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CODSUCURSAL NUMERIC(5), @CODCLIENTE NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHAINGRESO DATETIME, @FECHAPROCESO DATETIME " & vbCrLf
        sql = sql & " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf
        sql = sql & " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18), @CENTROCOSTO NUMERIC(9) " & vbCrLf
        sql = sql & " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf
        sql = sql & " DECLARE @CODASIENTO NUMERIC(18), @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf
        sql = sql & " DECLARE @CUENTAHABER  NUMERIC(18), @CUENTADEBE NUMERIC(18), @ORDENFECHA DATETIME " & vbCrLf
        sql = sql & " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CODSISTEMAS NUMERIC(18) " & vbCrLf
        sql = sql & " DECLARE @CODMODULO NUMERIC(18), @CODDETASIENTO NUMERIC(18), @IMPORTEDEBE NUMERIC(18,5), @IMPORTEHABER NUMERIC(18,5), @CLIENTE VARCHAR(80) " & vbCrLf
        sql = sql & " DECLARE @CONTADOR NUMERIC(18),@TIPOASIENTO INT, @DESTIPOEGRESO VARCHAR(100) " & vbCrLf
        sql = sql & " SET @CONTADOR = 0 " & vbCrLf
        ' The VB values are written into the SQL text as literals, so the numeric arguments become
        ' constants of the batch.
        sql = sql & " SET @EMPRESA = " & codEmpresa & " " & vbCrLf
        sql = sql & " SET @USUARIO = " & codUsuario & " " & vbCrLf
        sql = sql & " SET @CANDECIMALESIMPORTE = " & candecimalesimporte & " " & vbCrLf
        sql = sql & " SET @MONEDAPRINCIPAL = " & codMonedaPrincipal & " " & vbCrLf
        sql = sql & " SET @COTIZACION1P =  " & cotizacion1 & " " & vbCrLf
        sql = sql & " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf
        ''Ingresos
        sql = sql & " /*CAJA INGRESOS*/ " & vbCrLf
        ' A STATIC cursor works on a snapshot of the rows, so the MOVIASIENTOMOVI inserts made
        ' inside the loop do not change which incomes are visited.
        sql = sql & " DECLARE CURSORINGRESOS CURSOR STATIC FOR " & vbCrLf
        sql = sql & " SELECT (CI.CODINGRESO) AS CODINGRESO, " & vbCrLf
        sql = sql & " SU.CODSUCURSAL AS CODSUCURSAL, " & vbCrLf
        sql = sql & " CAST(CI.FECINGRESO AS DATE) AS FECHAINGRESO, CAST(CI.FECHAPROCESO AS DATE) AS FECHAPROCESO, " & vbCrLf
        sql = sql & " CAST((CI.FECINGRESO) AS DATETIME) AS ORDENFECHA, '' AS CLIENTE, " & vbCrLf
        sql = sql & " 0 AS TIPOASIENTO, RTRIM(TE.DESTIPOEGRESO) AS DESTIPOEGRESO " & vbCrLf
        sql = sql & " FROM CAJAINGRESOS CI " & vbCrLf
        sql = sql & " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CI.CODFORCOBRO " & vbCrLf
        sql = sql & " INNER JOIN TIPOEGRESO TE ON TE.CODTIPOEGRESO = CI.CODTIPOEGRESO " & vbCrLf
        sql = sql & " INNER JOIN CAJA CA ON CA.NUMCAJA = CI.NUMCAJA " & vbCrLf
        sql = sql & " INNER JOIN SUCURSAL SU ON CA.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf
        sql = sql & " WHERE CI.CODEMPRESA = @EMPRESA AND CI.TIPOINGRESO = 1 " & vbCrLf
        ' condicionesCobranzas is inserted unchanged into the WHERE clause, so it must begin with
        ' AND and may use the aliases CI, TF, TE, CA and SU.
        sql = sql & " AND TF.CODPLANCUENTA IS NOT NULL " & condicionesCobranzas & " " & vbCrLf
        sql = sql & " AND TE.CODPLANCUENTA IS NOT NULL " & vbCrLf
        ' Incomes that already have a link row are skipped, so running the integration again does
        ' not create duplicate entries for them.
        sql = sql & " AND NOT EXISTS (SELECT MA.CODASIENTO FROM MOVIASIENTOMOVI MA WHERE MA.CODINGRESO = CI.CODINGRESO) " & vbCrLf
        sql = sql & " ORDER BY ORDENFECHA " & vbCrLf
        ' Both numbers are taken once as MAX+1 before the loop and then increased by one for each
        ' income. For example, if MAX(CODASIENTO) is 41, the first income gets 42 and the second
        ' gets 43.
        sql = sql & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf
        sql = sql & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf
        sql = sql & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '8' AND CODEMPRESA = @EMPRESA) " & vbCrLf
        sql = sql & " SET @CODMODULO = " & CodModulo & " " & vbCrLf
        ''INICIO DEL CURSOR PRINCIPAL
        sql = sql & " OPEN CURSORINGRESOS " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORINGRESOS INTO @CODINGRESO, @CODSUCURSAL, @FECHAINGRESO, @FECHAPROCESO, @ORDENFECHA, @CLIENTE, @TIPOASIENTO, @DESTIPOEGRESO " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        ' Takes the highest CODCENTRO of the income's branch. The value is NULL when that branch
        ' has no cost centre.
        sql = sql & " SET @CENTROCOSTO = (SELECT MAX(CODCENTRO) FROM CENTROCOSTO WHERE CODSUCURSAL = @CODSUCURSAL) " & vbCrLf
        sql = sql & " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf
        sql = sql & " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf
        sql = sql & " SET @CANDECIMALES = 0 " & vbCrLf
        ' Resets the line counter for each header, so the detail lines of every entry are numbered
        ' from 1.
        sql = sql & " SET @CODDETASIENTO = 0 " & vbCrLf
        ' The comment is cut to 80 characters, for example the TIPOEGRESO description followed by
        ' " Nº: " and the income code.
        sql = sql & " SET @COMENTARIOD = SUBSTRING(@DESTIPOEGRESO + ' Nº: ' + CONVERT(VARCHAR, @CODINGRESO), 1, 80) " & vbCrLf
        sql = sql & " SET @COMENTARIOH = SUBSTRING(@DESTIPOEGRESO + ' Nº: ' + CONVERT(VARCHAR, @CODINGRESO), 1, 80) " & vbCrLf
        sql = sql & " /*MOVIASIENTO*/ " & vbCrLf
        sql = sql & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf
        sql = sql & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, TIPO) " & vbCrLf
        sql = sql & " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf
        ' The entry date is the income date (FECINGRESO cast to DATE). The currency is the
        ' principal one, and the rates are the ones obtained in VB above.
        sql = sql & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHAINGRESO,@COTIZACION1P,@COTIZACION2P, @TIPOASIENTO) " & vbCrLf
        sql = sql & " /*MOVIASIENTOMOVI*/ " & vbCrLf
        sql = sql & " INSERT INTO MOVIASIENTOMOVI(CODINGRESO, CODASIENTO) " & vbCrLf
        sql = sql & " VALUES(@CODINGRESO, @CODASIENTO) " & vbCrLf
        ''INICIO SEGUNDO CURSOR DEBE
        sql = sql & " /* Cursor Detalle DEBE */ " & vbCrLf
        sql = sql & " DECLARE CURSORDETALLEDEBE CURSOR STATIC FOR " & vbCrLf
        ' Debit lines are grouped by the payment-form account, with IMPORTE*COTIZACION1 summed
        ' over the income's rows. For example, IMPORTE 100 with COTIZACION1 2 gives 200.
        sql = sql & " SELECT TC.CODPLANCUENTA AS CUENTADEBE, SUM(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEDEBE " & vbCrLf
        sql = sql & " FROM CAJAINGRESOS CI " & vbCrLf
        sql = sql & " INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = CI.CODFORCOBRO " & vbCrLf
        sql = sql & " WHERE CI.CODINGRESO = @CODINGRESO " & vbCrLf
        sql = sql & " GROUP BY TC.CODPLANCUENTA " & vbCrLf
        sql = sql & " OPEN CURSORDETALLEDEBE " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLEDEBE INTO @CUENTADEBE, @IMPORTEDEBE " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " /*MOVIASIENTODET*/ " & vbCrLf
        sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf
        sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf
        sql = sql & " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADEBE, @COMENTARIOH, @IMPORTEDEBE, 0) " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLEDEBE INTO @CUENTADEBE, @IMPORTEDEBE " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORDETALLEDEBE " & vbCrLf
        sql = sql & " DEALLOCATE CURSORDETALLEDEBE " & vbCrLf
        ''FIN SEGUNDO CURSOR DEBE
        ''INICIO TERCER CURSOR HABER
        sql = sql & " /* Cursor Detalle HABER */ " & vbCrLf
        ' The credit side sums the same IMPORTE*COTIZACION1 over the same CAJAINGRESOS rows, only
        ' grouped by the TIPOEGRESO account, so the credit total equals the debit total.
        sql = sql & " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf
        sql = sql & " SELECT TE.CODPLANCUENTA AS CUENTAHABER, " & vbCrLf
        sql = sql & " SUM(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEHABER " & vbCrLf
        sql = sql & " FROM CAJAINGRESOS CI " & vbCrLf
        sql = sql & " INNER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO  = TE.CODTIPOEGRESO " & vbCrLf
        sql = sql & " WHERE CI.CODINGRESO = @CODINGRESO " & vbCrLf
        sql = sql & " GROUP BY TE.CODPLANCUENTA " & vbCrLf
        sql = sql & " OPEN CURSORDETALLE " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAHABER, @IMPORTEHABER " & vbCrLf
        sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
        sql = sql & " BEGIN " & vbCrLf
        sql = sql & " /*MOVIASIENTODET*/ " & vbCrLf
        sql = sql & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf
        sql = sql & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf
        sql = sql & " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTAHABER, @COMENTARIOH, 0, @IMPORTEHABER) " & vbCrLf
        sql = sql & " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAHABER, @IMPORTEHABER " & vbCrLf
        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORDETALLE " & vbCrLf
        sql = sql & " DEALLOCATE CURSORDETALLE " & vbCrLf
        ''FIN TERCER CURSOR HABER
        sql = sql & " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf

        sql = sql & " FETCH NEXT FROM CURSORINGRESOS INTO @CODINGRESO, @CODSUCURSAL, @FECHAINGRESO, @FECHAPROCESO, @ORDENFECHA, @CLIENTE, @TIPOASIENTO, @DESTIPOEGRESO " & vbCrLf
        ' Both CODASIENTO and NUMMOVIMIENTO advance once per income, so each header gets its own
        ' pair of numbers.
        sql = sql & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf

        sql = sql & " END " & vbCrLf
        sql = sql & " CLOSE CURSORINGRESOS " & vbCrLf
        sql = sql & " DEALLOCATE CURSORINGRESOS " & vbCrLf
        ' This final SELECT is the only result the VB code reads, and it gives the count of
        ' incomes processed.
        sql = sql & " SELECT @CONTADOR AS CONTADOR "

        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()
            ' All headers and lines of the run are committed together or rolled back together.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionIngresos")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is measured in seconds.
            cmd.CommandTimeout = 300000

            dr = cmd.ExecuteReader
            Dim msg As String = ""
            Dim contador As Long
            Try
                Try
                    ' The result of Read is not checked. CONTADOR is taken from the first row of
                    ' the result.
                    dr.Read()
                    contador = dr("CONTADOR")

                Catch ex As Exception
                    Throw
                End Try
            Finally
                ' The reader is closed before Commit, because the connection stays busy while a
                ' reader is open.
                dr.Close()
            End Try
            If contador = 0 Then
                msg = "No existen comprobantes para la integración!"
            ElseIf detalleDevolucion = True Then
                msg = "Se han Integrado " & contador & " Comprobantes..."
            Else
                msg = "Registros Generados..."
            End If

            myTrans.Commit()
            Return msg

        Catch ex As Exception
            ' Shows the full exception to the user and then returns a generic message instead of
            ' throwing.
            MsgBox(ex.ToString)
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionIngresos")
            Catch ex1 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Closes the connection on every path, after the return value has already been chosen.
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Leaves the integration work to the stored procedure P_MovimientosPagoExpress. It prepares
    ''' the same rate literals and then maps the optional date and branch filters to SQL parameters.
    ''' The count message and transaction handling match the function above.
    ''' </summary>
    Function IngresosPagoExpress(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal numsistemas As String, ByVal candecimalesimporte As String, ByVal codMonedaPrincipal As Long, _
                                 ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesCobranzas As String, ByVal Tipo As Byte, ByVal SucDesde As String, ByVal SucHasta As String, _
                                 ByVal FecDesde As String, ByVal FecHasta As String) As String

        'Cotizaciones

        dt = New DataTable

        dt = sentFuncion.Moneda_Cotizacion(CLng(codEmpresa), CLng(codMonedaPrincipal), Now.ToShortDateString).Tables("Table")


        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")

        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")
        ' An empty filter becomes the marker "NULL". It is used only to choose DBNull when the
        ' parameters are bound below.
        If FecDesde = "" Then FecDesde = "NULL"
        If FecHasta = "" Then FecHasta = "NULL"
        If SucDesde = "" Then SucDesde = "NULL"
        If SucHasta = "" Then SucHasta = "NULL"
        sql = ""
        ' The numeric arguments and rates are written into the text. System number, dates and
        ' branches are passed as parameters, and the last argument is an empty string.
        sql = " EXEC [dbo].[P_MovimientosPagoExpress]  " & codEmpresa & "," & codUsuario & ", " & codMonedaPrincipal & ", " & cotizacion1 & ", " & cotizacion2 & ",  @NUMSISTEMAS, " & CodModulo & ",  @FECDESDE, " & vbCrLf
        sql = sql & " @FECHASTA, " & vbCrLf
        sql = sql & " @SUCDESDE , " & vbCrLf
        sql = sql & " @SUCHASTA , " & vbCrLf
        sql = sql & "'';"

        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir()
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionIngresos")
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' cmd is shared, so parameters left over from an earlier call are removed before new
            ' ones are added.
            cmd.Parameters.Clear()
            ' A Nothing numsistemas is sent as an empty string.
            cmd.Parameters.AddWithValue("@NUMSISTEMAS", If(numsistemas, ""))
            ' Appending " 00:00:00" to FecDesde and " 23:59:59" to FecHasta makes the range cover
            ' both end days completely.
            cmd.Parameters.AddWithValue("@FECDESDE", If(FecDesde = "NULL", CObj(DBNull.Value), CObj(FecDesde & " 00:00:00")))
            cmd.Parameters.AddWithValue("@FECHASTA", If(FecHasta = "NULL", CObj(DBNull.Value), CObj(FecHasta & " 23:59:59")))
            cmd.Parameters.AddWithValue("@SUCDESDE", If(SucDesde = "NULL", CObj(DBNull.Value), CObj(SucDesde)))
            cmd.Parameters.AddWithValue("@SUCHASTA", If(SucHasta = "NULL", CObj(DBNull.Value), CObj(SucHasta)))
            cmd.CommandTimeout = 300000

            dr = cmd.ExecuteReader
            Dim msg As String = ""
            Dim contador As Long
            Try
                Try
                    dr.Read()
                    ' The procedure is expected to return a first result set that has a CONTADOR
                    ' column.
                    contador = dr("CONTADOR")

                Catch ex As Exception
                    Throw
                End Try
            Finally
                dr.Close()
            End Try
            If contador = 0 Then
                msg = "No existen comprobantes para la integración!"
            ElseIf detalleDevolucion = True Then
                msg = "Se han Integrado " & contador & " Comprobantes..."
            Else
                msg = "Registros Generados..."
            End If

            myTrans.Commit()
            Return msg

        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionIngresos")
            Catch ex1 As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            End Try

            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

        Finally
            ' Parameters are cleared again so they do not carry over to the next use of the shared
            ' command.
            If cmd IsNot Nothing Then cmd.Parameters.Clear()
            ser.Cerrar(cnn)
        End Try


    End Function

#End Region


End Class
End Namespace
