Imports System.Data.SqlClient
Imports GarnoVio
Imports SentLibroCompra
Imports SentParametros

Namespace WelriTix
Partial Public Class IntegracionContable

#Region "ATRIBUTOS"

#End Region

#Region "TRANSACCIONES"

    ''' <summary>
    ''' Posts sales whose ESTADO is 5 and that have no CONVENTAS row yet, using the exempt, taxed
    ''' and tax totals stored on VENTAS instead of recomputing them from the details. Each sale gets
    ''' a CONVENTAS header whose IMPORTEGRABADA is taxed plus tax and whose base is the taxed total.
    ''' It also gets a debit line on the client's account for exempt and for taxed plus tax, a copy
    ''' of its MAGICIVA rows under the new CODCONVENTAS, and one credit line per MAGICIVA row with a
    ''' matching IVA row. An exempt credit line is added when the exempt total is not 0.
    ''' </summary>
    Public Function VentasSistClientes(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal candecimalesimporte As Integer, _
                                       ByVal codCentroCosto As Long, ByVal CondicionesVentas As String) As String

        Dim sentLibVentas As New LibroVenta

        ' CondicionesVentas is appended right after the CONVENTAS check, so it must be empty or
        ' begin with AND. The inner join to TIPOCLIENTE also drops sales whose client has no
        ' matching type. Lines are numbered from 1 with the debit first. The MAGICIVA copy is an
        ' INSERT ... SELECT without a column list, so it depends on the table's column order:
        ' CODIVA, IMPORTE and IMPUESTO land in positions 1, 2 and 5, with @CODCONVENTAS in
        ' position 4 and NULL elsewhere.
        sql = ""
        ' @NUMVENTA continues the CONVENTAS numbering inside the company's period. It is 1 plus
        ' the largest NUMVENTA, read as a number, among entries dated between CONPARAMETRO's
        ' inicio and fin; with no such entries or no CONPARAMETRO row it is 1. @CODCONVENTAS
        ' starts at the overall MAX and is raised at the top of each iteration, so a MAX of 40
        ' gives 41 and 42 to two sales. Credits go to CUENTAVENTAGRAVADA for IMPORTE minus
        ' IMPUESTO of each tax row, and to CUENTAVENTAEXENTA for the exempt total. Both account
        ' variables read the same parameter, so TIPOCLIENTE '99' only chooses which variable is
        ' written.
        sql = " DECLARE @CODCONVENTAS NUMERIC(18), @CODVENTA NUMERIC(18), @NUMVENTA NUMERIC(18), @CODUSUARIO NUMERIC(9), " & vbCrLf & _
              " @CODEMPRESA NUMERIC(9), @CODCOMPROBANTE NUMERIC(9), @CODSUCURSAL NUMERIC(9), @CODMONEDA NUMERIC(9), " & vbCrLf & _
              " @CODCLIENTE NUMERIC(18), @NUMCOMPROBANTE CHAR(30), @FECCOMPROBANTE DATETIME, " & vbCrLf & _
              " @EXENTA NUMERIC(18,5), @GRAVADA NUMERIC(18,5), @IVA NUMERIC(18,5), @COTIZACION1 NUMERIC(18,5), " & vbCrLf & _
              " @COTIZACION2 NUMERIC(18,5), @BASEIMPONIBLE NUMERIC(18,5), @CODCENTRO NUMERIC(9), @ANULADO INT, @TIENEIVA INT, " & vbCrLf & _
              " @CUENTADEBE NUMERIC(25), @CLIENTE VARCHAR(300), @CONTADOR INT, @CONLINEA INT, @TIPOCLIENTE CHAR(5), @COMENTARIO CHAR(300), " & vbCrLf & _
              " @CUENTAVENTACREDITOPUBLICO NUMERIC(25), @CUENTAVENTACREDITOPRIVADO  NUMERIC(25), @TIPOASIENTO INT, @IMPUTAIVA TINYINT, @IMPUTAIRE TINYINT, @IMPUTAIRP_RSP TINYINT, @NOIMPUTA TINYINT " & vbCrLf & _
              " SET @CODEMPRESA = " & codEmpresa & "  " & vbCrLf & _
              " SET @CODUSUARIO = " & codUsuario & " " & vbCrLf & _
              " SET @CODCENTRO = " & codCentroCosto & " " & vbCrLf & _
              " SET @CONTADOR = 0 " & vbCrLf & _
              " " & vbCrLf & _
              " declare @Inicio char(30), @Fin char(20) " & vbCrLf & _
              " set @Inicio = (select pa.inicio from conparametro pa where codempresa = @CODEMPRESA) " & vbCrLf & _
              " set @Fin    = (select pa.fin from conparametro pa where codempresa = @CODEMPRESA)   " & vbCrLf & _
              " SET @NUMVENTA = (SELECT ISNULL(MAX(CONVERT(NUMERIC,NUMVENTA)), 0) + 1 AS MAXIMO FROM CONVENTAS " & vbCrLf & _
              " WHERE CODEMPRESA = @CODEMPRESA AND FECCOMPROBANTE BETWEEN @Inicio AND @Fin) " & vbCrLf & _
              " " & vbCrLf & _
              " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR " & vbCrLf & _
              " SELECT V.CODVENTA AS CODVENTA, V.NUMVENTA AS NUMCOMPROBANTE, V.CODMONEDA AS CODMONEDA, " & vbCrLf & _
              " V.CODSUCURSAL AS CODSUCURSAL, V.CODCLIENTE AS CODCLIENTE, V.CODCOMPROBANTE AS CODCOMPROBANTE, " & vbCrLf & _
              " V.FECHAVENTA AS FECHAVENTA,  CL.CODPLANCUENTA AS CUENTADEBE, " & vbCrLf & _
              " TOTALEXENTA AS IMPORTEEXENTA, TOTALGRAVADA IMPORTEGRAVADA, TOTALIVA AS IMPORTEIVA, " & vbCrLf & _
              " CASE  WHEN V.ESTADO <> 1 THEN 0  ELSE 1  END AS ANULADO, V.COTIZACION1 AS COTIZACION1, V.COTIZACION2 AS COTIZACION2, " & vbCrLf & _
              " (SELECT COUNT(MI.CODVENTA) FROM MAGICIVA MI WHERE MI.CODVENTA = V.CODVENTA) AS TIENEIVA, " & vbCrLf & _
              " RTRIM (CL.APELLIDO)+ ' ' + RTRIM(CL.NOMBRE) + ' ; ' + LTRIM(RTRIM(CL.NUMCLIENTE)) AS CLIENTE, TCL.NUMTIPOCLIENTE  AS TIPOCLIENTE, " & vbCrLf & _
              " 0 AS TIPOASIENTO, ISNULL(V.IMPUTAIVA,0) AS IMPUTAIVA, ISNULL(V.IMPUTAIRE,0) AS IMPUTAIRE, ISNULL(V.IMPUTAIRP_RSP,0) AS IMPUTAIRP_RSP, ISNULL(V.NOIMPUTA,0) AS NOIMPUTA " & vbCrLf & _
              " FROM VENTAS V " & vbCrLf & _
              " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
              " INNER JOIN TIPOCLIENTE TCL ON TCL.CODTIPOCLIENTE = CL.CODTIPOCLIENTE " & vbCrLf & _
              " WHERE V.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
              " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND V.ESTADO = 5 " & vbCrLf & _
              " AND (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA ) = 0 " & vbCrLf & _
              " " & CondicionesVentas & " " & vbCrLf & _
              " ORDER BY V.FECHAVENTA, NUMVENTA " & vbCrLf & _
              " SET @CODCONVENTAS = ISNULL((SELECT MAX(CODCONVENTAS) FROM CONVENTAS),0) " & vbCrLf & _
              " OPEN CURSORMOVIASIENTO " & vbCrLf & _
              " FETCH NEXT FROM CURSORMOVIASIENTO INTO @CODVENTA, @NUMCOMPROBANTE, @CODMONEDA, @CODSUCURSAL, @CODCLIENTE, " & vbCrLf & _
              " @CODCOMPROBANTE, @FECCOMPROBANTE, @CUENTADEBE, @EXENTA, @GRAVADA, @IVA, @ANULADO, @COTIZACION1, @COTIZACION2, " & vbCrLf & _
              " @TIENEIVA, @CLIENTE, @TIPOCLIENTE, @TIPOASIENTO, @IMPUTAIVA, @IMPUTAIRE, @IMPUTAIRP_RSP, @NOIMPUTA " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODCONVENTAS = @CODCONVENTAS + 1 " & vbCrLf & _
              " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
              " SET @CONLINEA = 1 " & vbCrLf & _
              " SET @COMENTARIO = SUBSTRING('Fac. Nº: ' + RTRIM(@NUMCOMPROBANTE) + ' - ' + @CLIENTE, 1,300) " & vbCrLf & _
              " /*CONVENTAS*/ " & vbCrLf & _
              " INSERT INTO CONVENTAS(CODCONVENTAS, CODVENTA, NUMVENTA, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
              " CODCOMPROBANTE, CODSUCURSAL, CODMONEDA, CODCLIENTE, NUMCOMPROBANTE, FECCOMPROBANTE, " & vbCrLf & _
              " TIPOIVA, IMPORTEEXENTA, IMPORTERETENCION, IMPORTEGRABADA, IMPORTEIVA, COTIZACION1, COTIZACION2, FECGRA, " & vbCrLf & _
              " IMPORTEBASEIMPO, CODCENTRO, DESDETICKET, HASTATICKET, ANULADO, ACCION, MODALIDADPAGO, TIPODOCUMENTO, TIPOTRANSACCION, IMPUTAIVA, IMPUTAIRE, IMPUTAIRP_RSP, NOIMPUTA) " & vbCrLf & _
              " VALUES(@CODCONVENTAS, @CODVENTA, @NUMVENTA, @CODUSUARIO, @CODEMPRESA, @CODCOMPROBANTE, @CODSUCURSAL, @CODMONEDA, " & vbCrLf & _
              " @CODCLIENTE, @NUMCOMPROBANTE, @FECCOMPROBANTE, 0, @EXENTA, 0, @GRAVADA + @IVA, @IVA, @COTIZACION1, @COTIZACION2, GETDATE(), " & vbCrLf & _
              " @GRAVADA, @CODCENTRO, 0, 0, @ANULADO, 0,20,1,1, @IMPUTAIVA, @IMPUTAIRE, @IMPUTAIRP_RSP, @NOIMPUTA) " & vbCrLf & _
              " /*CONVENTASDETALLE - Debe */ " & vbCrLf & _
              " INSERT INTO CONVENTASDETALLE(CODCONVENTAS, CONLINEA, CODPLANCUENTA, IMPORTEEXENTO, IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf & _
              " VALUES (@CODCONVENTAS, @CONLINEA, @CUENTADEBE, @EXENTA, @GRAVADA + @IVA, 0, @COMENTARIO) " & vbCrLf & _
              " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf & _
              " /*Magic Iva*/ " & vbCrLf & _
              " INSERT INTO MAGICIVA SELECT CODIVA, IMPORTE, NULL, @CODCONVENTAS, IMPUESTO, NULL, NULL, NULL " & vbCrLf & _
              " FROM MAGICIVA WHERE CODVENTA = @CODVENTA " & vbCrLf & _
              " /*CONVENTASDETALLE - Haber*/ " & vbCrLf & _
              " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
              " SELECT (SELECT CUENTAVENTAGRAVADA FROM CONPARAMETRO WHERE CODEMPRESA = @CODEMPRESA), " & vbCrLf & _
              " (SELECT CUENTAVENTAGRAVADA FROM CONPARAMETRO WHERE CODEMPRESA = @CODEMPRESA),  M.IMPORTE - M.IMPUESTO " & vbCrLf & _
              " FROM MAGICIVA M " & vbCrLf & _
              " INNER JOIN IVA I ON I.CODIVA = M.CODIVA " & vbCrLf & _
              " WHERE CODVENTA = @CODVENTA " & vbCrLf & _
              " OPEN CURSORDETALLE " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAVENTACREDITOPUBLICO, @CUENTAVENTACREDITOPRIVADO, @GRAVADA " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " IF @TIPOCLIENTE = '99' /*Cliente - Publico*/ " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " INSERT INTO CONVENTASDETALLE(CODCONVENTAS, CONLINEA, CODPLANCUENTA, IMPORTEEXENTO, IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf & _
              " VALUES (@CODCONVENTAS, @CONLINEA, @CUENTAVENTACREDITOPUBLICO, 0, @GRAVADA, 1, @COMENTARIO) " & vbCrLf & _
              " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf & _
              " END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " INSERT INTO CONVENTASDETALLE(CODCONVENTAS, CONLINEA, CODPLANCUENTA, IMPORTEEXENTO, IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf & _
              " VALUES (@CODCONVENTAS, @CONLINEA, @CUENTAVENTACREDITOPRIVADO, 0, @GRAVADA, 1, @COMENTARIO) " & vbCrLf & _
              " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf & _
              " END " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLE INTO @CUENTAVENTACREDITOPUBLICO, @CUENTAVENTACREDITOPRIVADO, @GRAVADA " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORDETALLE " & vbCrLf & _
              " DEALLOCATE CURSORDETALLE " & vbCrLf & _
              " IF @TIPOCLIENTE = '99' AND @EXENTA <> 0  /*Cliente - Publico*/ " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CUENTAVENTACREDITOPUBLICO = (SELECT CUENTAVENTAEXENTA FROM CONPARAMETRO WHERE CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
              " INSERT INTO CONVENTASDETALLE(CODCONVENTAS, CONLINEA, CODPLANCUENTA, IMPORTEEXENTO, IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf & _
              " VALUES (@CODCONVENTAS, @CONLINEA, @CUENTAVENTACREDITOPUBLICO, @EXENTA, 0, 1, @COMENTARIO) " & vbCrLf & _
              " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf & _
              " END " & vbCrLf & _
              " IF @TIPOCLIENTE <> '99' AND @EXENTA <> 0  /*Cliente - Publico*/ " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CUENTAVENTACREDITOPRIVADO = (SELECT CUENTAVENTAEXENTA FROM CONPARAMETRO WHERE CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
              " INSERT INTO CONVENTASDETALLE(CODCONVENTAS, CONLINEA, CODPLANCUENTA, IMPORTEEXENTO, IMPORTENETOGRAVADO, TIPOMOVIMIENTO, COMENTARIO) " & vbCrLf & _
              " VALUES (@CODCONVENTAS, @CONLINEA, @CUENTAVENTACREDITOPRIVADO, @EXENTA, 0, 1, @COMENTARIO) " & vbCrLf & _
              " SET @CONLINEA = @CONLINEA + 1 " & vbCrLf & _
              " END " & vbCrLf & _
              " SET @NUMVENTA = @NUMVENTA + 1 " & vbCrLf & _
              " FETCH NEXT FROM CURSORMOVIASIENTO INTO @CODVENTA, @NUMCOMPROBANTE, @CODMONEDA, @CODSUCURSAL, @CODCLIENTE, " & vbCrLf & _
              " @CODCOMPROBANTE, @FECCOMPROBANTE, @CUENTADEBE, @EXENTA, @GRAVADA, @IVA, @ANULADO, @COTIZACION1, @COTIZACION2, " & vbCrLf & _
              " @TIENEIVA, @CLIENTE, @TIPOCLIENTE, @TIPOASIENTO, @IMPUTAIVA, @IMPUTAIRE, @IMPUTAIRP_RSP, @NOIMPUTA " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORMOVIASIENTO " & vbCrLf & _
              " DEALLOCATE CURSORMOVIASIENTO " & vbCrLf & _
              " SELECT @CONTADOR AS CONTADOR "

        ' The batch runs on the class's shared connection, command and transaction members, so all
        ' sales of one call commit or roll back together.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir

            ' The transaction name must match the one given to Rollback below, and snapshot
            ' isolation has to be allowed on the database.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegVentasClientes")

            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' Timeout in seconds, ten times the value the other integration methods use.
            cmd.CommandTimeout = 3000000
            dr = cmd.ExecuteReader

            Dim lSalida As Long
            Dim sRetorno As String = ""

            Try
                dr.Read()
                ' CLng throws on a null CONTADOR, and reading without a row throws too; either way
                ' the outer Catch rolls back.
                lSalida = CLng(dr("CONTADOR"))
            Catch ex As Exception
                Throw
            Finally
                ' Closed on every path so the connection is free for the Commit or Rollback.
                dr.Close()
            End Try

            ' Zero means no sale matched; the transaction is still committed with nothing
            ' inserted.
            If lSalida = 0 Then
                sRetorno = "No existen comprobantes para la integración!"

            ElseIf lSalida = 1 Then
                sRetorno = "Se ha Integrado 1 Comprobante ..."

            Else
                sRetorno = "Se han Integrado " + CStr(lSalida) + " Comprobantes..."

            End If
            ' Committed only after the count has been read successfully.
            myTrans.Commit()
            Return sRetorno
        Catch ex As Exception
            ' Shows the full exception text and blocks until dismissed, then the rollback is
            ' attempted.
            MsgBox(ex.ToString)
            Try
                ' A failing rollback is swallowed, and both of the following branches return the
                ' same error text.
                myTrans.Rollback("IntegVentasClientes")
            Catch exRoll As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Releases the connection on success and failure alike.
            ser.Cerrar(cnn)
        End Try
    End Function

#Region "TRANSACCION - DIFERENCIA DE CAMBIO PAGOS"

    ''' <summary>
    ''' Creates one journal entry in MOVIASIENTO per cash purchase (MODALIDADPAGO 0) whose total,
    ''' valued at the purchase's COTIZACION1, differs from the sum of its payments, each valued at
    ''' its own COTIZACION1. It links the purchase to the entry through MOVIASIENTOMOVI. That link
    ''' is also a selection filter, so a purchase is posted at most once across runs. The entry is
    ''' dated on the purchase's FECHAPROCESO but carries the principal currency and today's quotes
    ''' for it.
    ''' </summary>
    Public Function DiferenciaCambioComprasContado(ByVal codEmpresa As Long, ByVal codUsuario As Long, _
                                                ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, _
                                                ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesCompras As String, ByVal Tipo As Byte) As String

        dt = New DataTable
        ' dt is a class member. The quote row for codMonedaPrincipal on today's date must exist,
        ' because Rows(0) is read before the Try; a missing row throws straight to the caller with
        ' no message box and no transaction started.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        cotizacion1 = CStr(dt.Rows(0).Item("Cotizacion1venta"))
        ' The quote becomes a SQL numeric literal by dropping '.' group separators and then
        ' turning ',' into the decimal point, so 1.234,56 becomes 1234.56. This relies on the text
        ' using ',' as its decimal separator.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' Same conversion for the second quote.
        cotizacion2 = CStr(dt.Rows(0).Item("Cotizacion2venta"))
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' condicionesCompras sits between the MODALIDADPAGO and TIPOCOMPROBANTE filters, so it
        ' must be empty or start with AND. A purchase with no COMPRASFORMAPAGO rows yields a null
        ' SUM, the <> test is not true, and the purchase is skipped. Nothing at all is selected
        ' when CONFIGURACION has no nonzero CUEDIFCAMPAGO for the company.
        sql = ""
        ' The difference is total times COTIZACION1 minus the sum of each payment times its
        ' COTIZACION1, rounded to 0 decimals and posted as an absolute value in a balanced
        ' two-line entry. Example: a total of 100 at 7000 gives 700000; against payments of 100 at
        ' 7100, or 710000, that is -10000, so the exchange account is debited 10000 and the
        ' document type's account credited. A positive difference swaps the sides. CODASIENTO and
        ' NUMMOVIMIENTO start at their MOVIASIENTO maxima plus 1 and grow by 1 per purchase.
        ' CODDETASIENTO restarts at 1 in each entry.
        sql = " DECLARE @CODCOMPRA NUMERIC(18), @CODSUCURSAL NUMERIC(5), @EMPRESA NUMERIC(9), @USUARIO NUMERIC(9), " & vbCrLf & _
              " @CENTROCOSTO NUMERIC(9), @FECHAPAGO DATETIME, @NUMTIPOCOMPRO CHAR(5), @NUMERO VARCHAR(30), @PROVEEDOR VARCHAR(100), " & vbCrLf & _
              " @NUMCOMPRA VARCHAR(30), @IMPORTE NUMERIC(18,5), @DIFERENCIA NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @CODASIENTO NUMERIC(18), @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf & _
              " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CODSISTEMAS NUMERIC(18) " & vbCrLf & _
              " DECLARE @CODMODULO NUMERIC(18), @CODDETASIENTO NUMERIC(18) " & vbCrLf & _
              " DECLARE @CONTADOR NUMERIC(18), @CUENTADIFCAMBIO NUMERIC(25), @CODPLANCUENTAPROVEEDOR NUMERIC(25), @TIPOASIENTO INT, " & vbCrLf & _
              " @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5) " & vbCrLf & _
              " SET @CONTADOR = 0 " & vbCrLf & _
              " SET @EMPRESA = " & codEmpresa & " " & vbCrLf & _
              " SET @USUARIO =  " & codUsuario & " " & vbCrLf & _
              " SET @MONEDAPRINCIPAL = " & codMonedaPrincipal & " " & vbCrLf & _
              " SET @COTIZACION1P = " & cotizacion1 & " " & vbCrLf & _
              " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf & _
              " SET @CENTROCOSTO =  " & CodCentroCosto & " " & vbCrLf & _
              " DECLARE CURSORDIFERENCIA CURSOR STATIC FOR " & vbCrLf & _
              " SELECT C.CODCOMPRA, C.CODSUCURSAL AS CODSUCURSAL, " & vbCrLf & _
              " C.FECHAPROCESO AS FECHAPAGO, " & vbCrLf & _
              " RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, C.NUMCOMPRA AS NUMERO, " & vbCrLf & _
              " RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE) AS PROVEEDOR, " & vbCrLf & _
              " RTRIM(C.NUMCOMPRA) AS NUMCOMPRA, ISNULL(C.TOTALCOMPRA,0) AS IMPORTE, " & vbCrLf & _
              " ISNULL(C.TOTALCOMPRA,0) * C.COTIZACION1 - " & vbCrLf & _
              " (SELECT SUM(CFP.IMPORTE * CFP.COTIZACION1) FROM COMPRASFORMAPAGO CFP WHERE CFP.CODCOMPRA = C.CODCOMPRA) AS DIFCAMBIO, " & vbCrLf & _
              " (SELECT CUEDIFCAMPAGO FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) AS CUENTADIFCAMBIO, " & vbCrLf & _
              " TC.CODPLANCUENTA AS CODPLANCUENTA, 0 AS TIPOASIENTO " & vbCrLf & _
              " FROM COMPRAS C " & vbCrLf & _
              " INNER JOIN PROVEEDOR PR ON  PR.CODPROVEEDOR = C.CODPROVEEDOR " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON C.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
              " WHERE C.CODEMPRESA = @EMPRESA " & vbCrLf & _
              " AND C.MODALIDADPAGO = 0 " & vbCrLf & _
              " " & condicionesCompras & " " & vbCrLf & _
              " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND ISNULL(C.TOTALCOMPRA,0) * C.COTIZACION1 <> " & vbCrLf & _
              " (SELECT SUM(CFP.IMPORTE * CFP.COTIZACION1) FROM COMPRASFORMAPAGO CFP WHERE CFP.CODCOMPRA = C.CODCOMPRA) " & vbCrLf & _
              " AND ISNULL((SELECT CUEDIFCAMPAGO FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA),0) <> 0 " & vbCrLf & _
              " AND ISNULL((SELECT COUNT(MA.CODCOMPRA) FROM MOVIASIENTOMOVI MA WHERE MA.CODCOMPRA = C.CODCOMPRA),0) = 0 " & vbCrLf & _
              " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
              " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
              " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '7' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " SET @CODMODULO =  " & CodModulo & " " & vbCrLf & _
              " OPEN CURSORDIFERENCIA " & vbCrLf & _
              " FETCH NEXT FROM CURSORDIFERENCIA INTO @CODCOMPRA, @CODSUCURSAL, @FECHAPAGO, @NUMTIPOCOMPRO, @NUMERO, @PROVEEDOR, " & vbCrLf & _
              " @NUMCOMPRA, @IMPORTE, @DIFERENCIA, @CUENTADIFCAMBIO, @CODPLANCUENTAPROVEEDOR, @TIPOASIENTO " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
              " SET @CODDETASIENTO = 0 " & vbCrLf & _
              " SET @COMENTARIOD = SUBSTRING('Dif. Cambio F.Nº: ' + @NUMCOMPRA, 1, 80) " & vbCrLf & _
              " SET @COMENTARIOH = SUBSTRING('Dif. Cambio F.Nº: ' + @NUMCOMPRA, 1, 80) " & vbCrLf & _
              " /*MOVIASIENTO*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
              " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, TIPO) " & vbCrLf & _
              " VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
              " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHAPAGO,@COTIZACION1P,@COTIZACION2P, @TIPOASIENTO) " & vbCrLf & _
              " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTOMOVI(CODCOMPRA, CODASIENTO) " & vbCrLf & _
              " VALUES(@CODCOMPRA, @CODASIENTO) " & vbCrLf & _
              " IF @DIFERENCIA < 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " /*MOVIASIENTODET*/ " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADIFCAMBIO, @COMENTARIOH, ABS(ROUND(@DIFERENCIA,0)), 0) " & vbCrLf & _
              " /*MOVIASIENTODET*/ " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTAPROVEEDOR, @COMENTARIOH, 0, ABS(ROUND(@DIFERENCIA,0))) " & vbCrLf & _
              " END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " /*MOVIASIENTODET*/ " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTAPROVEEDOR, @COMENTARIOH, ABS(ROUND(@DIFERENCIA,0)), 0) " & vbCrLf & _
              " /*MOVIASIENTODET*/ " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADIFCAMBIO, @COMENTARIOH, 0, ABS(ROUND(@DIFERENCIA,0))) " & vbCrLf & _
              " END " & vbCrLf & _
              " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
              " FETCH NEXT FROM CURSORDIFERENCIA INTO @CODCOMPRA, @CODSUCURSAL, @FECHAPAGO, @NUMTIPOCOMPRO, @NUMERO, @PROVEEDOR, " & vbCrLf & _
              " @NUMCOMPRA, @IMPORTE, @DIFERENCIA, @CUENTADIFCAMBIO, @CODPLANCUENTAPROVEEDOR, @TIPOASIENTO " & vbCrLf & _
              " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORDIFERENCIA " & vbCrLf & _
              " DEALLOCATE CURSORDIFERENCIA " & vbCrLf & _
              " SELECT @CONTADOR AS CONTADOR "

        ' The quotes and CodModulo are already spliced into the script. From here on the run
        ' mirrors the sales methods, with its own transaction name.
        Try
            ser = New BD.ABD
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' This name is the one Rollback must use below.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "DifCambioPagos")

            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.CommandTimeout = 300000
            dr = cmd.ExecuteReader

            Dim lSalida As Long
            Dim sRetorno As String = ""

            Try
                dr.Read()
                ' A null or missing count throws here and the outer Catch rolls back every entry.
                lSalida = CLng(dr("CONTADOR"))
            Catch ex As Exception
                Throw
            Finally
                dr.Close()
            End Try

            ' 0 means no purchase had a difference left to post.
            If lSalida = 0 Then
                sRetorno = "No existen comprobantes para la integración!"
            ElseIf detalleDevolucion = True Then
                sRetorno = "Se han Integrado " + CStr(lSalida) + " Comprobantes..."
            Else
                sRetorno = "Registros Generados..."
            End If
            ' Entries are committed only after the count was read.
            myTrans.Commit()
            Return sRetorno
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' Uses the name given to BeginTransaction. A failure here is swallowed, and the
                ' same error text is returned either way.
                myTrans.Rollback("DifCambioPagos")
            Catch exRoll As Exception
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Releases the connection whichever path returned.
            ser.Cerrar(cnn)
        End Try

    End Function

#End Region

#End Region

End Class
End Namespace
