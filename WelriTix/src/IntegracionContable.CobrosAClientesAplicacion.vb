Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable

    ' Funcion para Efectivizar los Cobros 
    Public Function CobrosAClientesAplicacion(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesCobranzas As String, ByVal Tipo As Byte) As String
        ' Number of journal entry headers the batch created, taken from its closing SELECT of
        ' @CONTADOR. Under Tipo 1 there is one per application; otherwise there is one per
        ' collection date. Zero means the posting loop never ran, and the value decides which
        ' message is returned.
        Dim CantComprobantes As Long
        ' dt receives the first table of the DataSet returned by the rate lookup on the next line,
        ' and only its row 0 is read.
        dt = New DataTable
        ' Fetches the main currency's rates for today, passing the date as text in the current
        ' culture's short date format. The two rates read below are stamped on every MOVIASIENTO
        ' header the batch writes, as COTIZACION1 and COTIZACION2. The posted amounts are
        ' converted with each application's own COTIZACION1REC instead.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' Only the first row is used, so a rate row for today must exist. With an empty table
        ' Rows(0) throws before the Try further down is entered, so the exception goes straight to
        ' the caller. No message box is shown, and no transaction has been opened yet, so there is
        ' nothing to roll back.
        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        ' The rate text becomes a SQL numeric literal because it is concatenated straight into the
        ' batch. Dots are dropped as grouping marks first, then the comma becomes the decimal
        ' point: "1.234,56" goes to "1234,56" and then to "1234.56". Doing the two steps the other
        ' way round would give "1.234.56" and then "123456", a hundredfold difference.
        cotizacion1 = cotizacion1.Replace(".", "")
        ' After this step the text holds at most one dot, the decimal point, so it has to arrive
        ' with a comma as its decimal separator. It is then pasted unquoted into the SET of a
        ' NUMERIC(18,5) variable in the batch.
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' Second rate, normalised with the same two replacements in the same order. It ends up in
        ' @COTIZACION2P and then in each header's COTIZACION2 column, and it plays no part in any
        ' amount.
        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        ' Same grouping-mark removal as for the first rate: "3.500,25" becomes "3500,25".
        cotizacion2 = cotizacion2.Replace(".", "")
        ' The comma then turns into the decimal point, giving "3500.25".
        cotizacion2 = cotizacion2.Replace(",", ".")
        ' Both batches stage in two passes before posting. CURSORDEBE and CURSORHABER read receipt
        ' applications of this company, on receipt types with COBROS = 1, whose
        ' CODAPLICACION/CODAFECTADA pair has no MOVIASIENTOMOVI row yet. condicionesCobranzas is
        ' pasted in after those conditions as SQL text, so it must be empty or continue the WHERE
        ' clause, for example starting with AND. Each amount is SUM(IMPMONCOBRO * COTIZACION1REC)
        ' for that pair within the collection. Debit rows (ORDEN 1) take the client's
        ' CODPLANCTAANTICIPO and credit rows (ORDEN 2) the client's CODPLANCUENTA. Tipo 1 picks
        ' the first batch; any other value, not only 2, picks the second.
        sql = ""

        ' Tipo 1 = Recibo Simple
        If Tipo = 1 Then
            ' Here staging also groups by application date, and DEBEDETALLE and HABERDETALLE sum
            ' SUMATODO per application, affected document, account and date into @TABLA.
            ' CURSORMOVIASIENTO sorts by date, receipt number, application, affected document and
            ' ORDEN. Whenever CODAPLICACION differs from @CODANTERIOR, which starts at 0, it
            ' writes a new MOVIASIENTO header, links that application's pairs in MOVIASIENTOMOVI
            ' and restarts CODDETASIENTO. Example: sorted rows for applications 7, 7, 9 give
            ' @CONTADOR = 2 and detail numbers 1, 2, then 1. Amounts are rounded to whole units
            ' before summing, so 10.4 + 10.4 posts 20.
            sql = " DECLARE @TABLA TABLE(ORDEN INT, SUMATODO NUMERIC(18,5), CUENTAFORMA NUMERIC(25),  CODAPLICACION NUMERIC(18),  NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                  " FECHACOBRO DATETIME,  CODSUCURSAL NUMERIC(9),  NUMSUCURSAL CHAR(5),  CUENTACONTABLE NUMERIC(25), CLIENTE VARCHAR(80), CODAFECTADA NUMERIC(18)) " & vbCrLf & _
                  " DECLARE @SUMATODO NUMERIC(18,5), @CUENTAFORMA NUMERIC(25), @CODAPLICACION NUMERIC(18), @NUMCOMPROBANTE CHAR(20),  @CODAFECTADA NUMERIC(18), " & vbCrLf & _
                  " @FECHACOBRO DATETIME, @CODSUCURSAL NUMERIC(9), @NUMSUCURSAL CHAR(5), @CUENTACONTABLE NUMERIC(25), @NUMFORCOBRO CHAR(5) " & vbCrLf & _
                  " DECLARE @TABLAPORFORMA TABLE(ORDEN INT, SUMATODO NUMERIC(18,5), CUENTAFORMA NUMERIC(25), CODAPLICACION NUMERIC(18), NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                  " FECHACOBRO DATETIME, CODSUCURSAL NUMERIC(9), NUMSUCURSAL CHAR(5), CUENTACONTABLE NUMERIC(25), NUMFORCOBRO CHAR(5),CLIENTE VARCHAR(80), CODAFECTADA NUMERIC(18)) " & vbCrLf & _
                  " DECLARE @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @COMENTARIO VARCHAR(80), @CONTADOR NUMERIC(18), @CODDETASIENTO NUMERIC(9), @CODANTERIOR NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODMONEDAP NUMERIC(9), @COTIZACION1P  NUMERIC(18,5), @COTIZACION2P  NUMERIC(18,5) " & vbCrLf & _
                  " DEClARE @CODEMPRESA NUMERIC(9), @CODUSUARIO NUMERIC(9), @IMPORTE NUMERIC(18,5), @ORDEN INT, @CENTROCOSTO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CLIENTE VARCHAR(80) " & vbCrLf & _
                  " SET @CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                  " SET @CODUSUARIO = " & codUsuario & " " & vbCrLf & _
                  " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbCrLf & _
                  " SET @CODMONEDAP = " & codMonedaPrincipal & " " & vbCrLf & _
                  " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
                  " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf & _
                  " SET @CONTADOR = 0 " & vbCrLf & _
                  " SET @CODANTERIOR = 0 " & vbCrLf & _
                  " DECLARE CURSORDEBE CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT  /*SUM(AR.IMPMONCOBRO * AR.COTIZACION1REC) AS IMPORTE, */" & vbCrLf & _
                  " (select SUM(ARi.IMPMONCOBRO * ARi.COTIZACION1REC) from APLICACIONRECIBO ari  where ari.CODCOBRANZA = co.CODCOBRANZA and ari.CODAPLICACION = AR.CODAPLICACION and ari.codafectada = ar.codafectada) AS IMPORTE,    MAX(C.CODPLANCTAANTICIPO) AS CUENTAFORMA, MAX(AR.CODAPLICACION) AS CODAPLICACION, " & vbCrLf & _
                  " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CAST(MAX(AR.FECHAAPLICACION) AS DATETIME)  AS FECHACOBRO, " & vbCrLf & _
                  " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & vbCrLf & _
                  " MAX(TC.CODPLANCUENTA) AS CUENTACONTABLE, MAX(TC.NUMFORCOBRO) AS  NUNFORCOBRO, " & vbCrLf & _
                  " RTRIM(MAX(C.APELLIDO)) + ' ' + RTRIM(MAX(C.NOMBRE)) AS CLIENTE, AR.CODAFECTADA " & vbCrLf & _
                  " FROM COBRANZAS CO " & vbCrLf & _
                  " INNER JOIN CLIENTES C ON CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                  " LEFT OUTER JOIN TIPOFORMACOBRO TC ON CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN SUCURSAL SU ON CO.CODSUCURSAL =  SU.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE T ON CO.CODCOMPROBANTE =  T.CODCOMPROBANTE " & vbCrLf & _
                  " INNER JOIN APLICACIONRECIBO AR ON AR.CODCOBRANZA = CO.CODCOBRANZA " & vbCrLf & _
                  " WHERE C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " /* AND TC.CODPLANCUENTA IS NOT NULL */" & vbCrLf & _
                  " AND CO.CODCOMPROBANTE IS NOT NULL " & vbCrLf & _
                  " AND CO.NUMCOMPROBANTE IS NOT NULL " & vbCrLf & _
                  " AND T.COBROS = 1 " & vbCrLf & _
                  " AND CO.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODAPLICACIONC) FROM MOVIASIENTOMOVI M WHERE M.CODAPLICACIONC = AR.CODAPLICACION AND M.CODAFECTADA = AR.CODAFECTADA) = 0  " & vbCrLf & _
                  " " & condicionesCobranzas & " " & vbCrLf & _
                  " GROUP BY CO.CODCOBRANZA, AR.CODAPLICACION, AR.CODAFECTADA, ar.fechaaplicacion  /*, CO.CODFORCOBRO, CO.tiPCOBRO, AR.CODAPLICACION */" & vbCrLf & _
                  " ORDER BY CO.CODCOBRANZA, AR.CODAPLICACION, AR.CODAFECTADA, ar.fechaaplicacion  /*, CO.CODFORCOBRO */" & vbCrLf & _
                  "      " & vbCrLf & _
                  " OPEN CURSORDEBE " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDEBE INTO @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION, @NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @NUMFORCOBRO, @CLIENTE, @CODAFECTADA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLAPORFORMA (ORDEN, SUMATODO, CUENTAFORMA, " & vbCrLf & _
                  " CODAPLICACION, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE, NUMFORCOBRO, CLIENTE, CODAFECTADA ) " & vbCrLf & _
                  " VALUES(1, @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @NUMFORCOBRO, @CLIENTE, @CODAFECTADA) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDEBE INTO @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION, @NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @NUMFORCOBRO,@CLIENTE, @CODAFECTADA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORDEBE " & vbCrLf & _
                  " DEALLOCATE CURSORDEBE " & vbCrLf & _
                  " /*Debe Detalle*/ " & vbCrLf & _
                  " DECLARE DEBEDETALLE CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT SUM(SUMATODO), MAX(CUENTAFORMA), " & vbCrLf & _
                  " MAX(CODAPLICACION), MAX(NUMCOMPROBANTE), MAX(FECHACOBRO), MAX(CODSUCURSAL), MAX(NUMSUCURSAL), CUENTACONTABLE, " & vbCrLf & _
                  " MAX(CLIENTE), MAX(CODAFECTADA) " & vbCrLf & _
                  " FROM @TABLAPORFORMA  WHERE ORDEN = 1 " & vbCrLf & _
                  " GROUP BY CODAPLICACION, CODAFECTADA, CUENTACONTABLE, FECHACOBRO " & vbCrLf & _
                  " ORDER BY  CODAPLICACION, CODAFECTADA, CUENTACONTABLE, FECHACOBRO " & vbCrLf & _
                  " OPEN DEBEDETALLE " & vbCrLf & _
                  " FETCH NEXT FROM DEBEDETALLE INTO @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CODAFECTADA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLA (ORDEN, SUMATODO, CUENTAFORMA, " & vbCrLf & _
                  " CODAPLICACION, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE, CLIENTE, CODAFECTADA) " & vbCrLf & _
                  " VALUES(1, @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CODAFECTADA) " & vbCrLf & _
                  " FETCH NEXT FROM DEBEDETALLE INTO @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CODAFECTADA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE DEBEDETALLE " & vbCrLf & _
                  " DEALLOCATE DEBEDETALLE " & vbCrLf & _
                  " /*Haber*/ " & vbCrLf & _
                  " DECLARE CURSORHABER CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT /*SUM(AR.IMPMONCOBRO *  AR.COTIZACION1REC) AS IMPORTE, */" & vbCrLf & _
                  " (select SUM(ARi.IMPMONCOBRO * ARi.COTIZACION1REC) from APLICACIONRECIBO ari  where ari.CODCOBRANZA = co.CODCOBRANZA and ari.CODAPLICACION = AR.CODAPLICACION and ari.codafectada = ar.codafectada) AS IMPORTE,   MAX(C.CODPLANCUENTA) AS CUENTAFORMA, MAX(AR.CODAPLICACION) AS CODAPLICACION, " & vbCrLf & _
                  " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CAST(MAX(AR.FECHAAPLICACION)  AS DATETIME) AS FECHACOBRO, " & vbCrLf & _
                  " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & vbCrLf & _
                  " MAX(C.CODPLANCUENTA) AS CUENTACONTABLE, " & vbCrLf & _
                  " RTRIM(MAX(C.APELLIDO)) + ' ' + RTRIM(MAX(C.NOMBRE)) AS CLIENTE, AR.CODAFECTADA " & vbCrLf & _
                  " FROM COBRANZAS CO " & vbCrLf & _
                  " INNER JOIN CLIENTES C ON CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                  " LEFT OUTER JOIN TIPOFORMACOBRO TC ON CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN SUCURSAL SU ON CO.CODSUCURSAL =  SU.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE T ON CO.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
                  " INNER JOIN APLICACIONRECIBO AR ON AR.CODCOBRANZA = CO.CODCOBRANZA " & vbCrLf & _
                  " WHERE C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " /* AND TC.CODPLANCUENTA IS NOT NULL */ " & vbCrLf & _
                  " AND CO.CODCOMPROBANTE IS NOT NULL " & vbCrLf & _
                  " AND CO.NUMCOMPROBANTE IS NOT NULL " & vbCrLf & _
                  " AND T.COBROS = 1 " & vbCrLf & _
                  " AND CO.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODAPLICACIONC) FROM MOVIASIENTOMOVI M WHERE M.CODAPLICACIONC = AR.CODAPLICACION and M.CODAFECTADA = AR.CODAFECTADA) = 0 " & vbCrLf & _
                  " " & condicionesCobranzas & " " & vbCrLf & _
                  " GROUP BY CO.CODCOBRANZA, AR.CODAPLICACION, AR.CODAFECTADA, ar.fechaaplicacion  /*, CO.CODFORCOBRO, co.tipcobro */" & vbCrLf & _
                  " ORDER BY codaplicacion, AR.CODAFECTADA, ar.fechaaplicacion   /*, CO.CODFORCOBRO */" & vbCrLf & _
                  " OPEN CURSORHABER " & vbCrLf & _
                  " FETCH NEXT FROM CURSORHABER INTO @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CODAFECTADA  " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLAPORFORMA (ORDEN, SUMATODO, CUENTAFORMA, " & vbCrLf & _
                  " CODAPLICACION, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE, CLIENTE, CODAFECTADA) " & vbCrLf & _
                  " VALUES(2, @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION, @NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CODAFECTADA) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORHABER INTO @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION, @NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CODAFECTADA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORHABER " & vbCrLf & _
                  " DEALLOCATE CURSORHABER " & vbCrLf & _
                  " /* Haber Detalle */ " & vbCrLf & _
                  " DECLARE HABERDETALLE CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT SUM(SUMATODO), MAX(CUENTAFORMA), " & vbCrLf & _
                  " MAX(CODAPLICACION), MAX(NUMCOMPROBANTE), MAX(FECHACOBRO), MAX(CODSUCURSAL), MAX(NUMSUCURSAL), MAX(CUENTACONTABLE), MAX(CLIENTE), MAX(CODAFECTADA) " & vbCrLf & _
                  " FROM @TABLAPORFORMA  WHERE ORDEN = 2  /*GROUP BY CODAPLICACION, CODAFECTADA */" & vbCrLf & _
                  " GROUP BY CODAPLICACION, CODAFECTADA, CUENTACONTABLE, fechacobro " & vbCrLf & _
                  " ORDER BY CODAPLICACION, CODAFECTADA, CUENTACONTABLE, fechacobro " & vbCrLf & _
                  "" & _
                  " OPEN HABERDETALLE " & vbCrLf & _
                  " FETCH NEXT FROM HABERDETALLE INTO @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE,@CLIENTE, @CODAFECTADA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLA (ORDEN, SUMATODO, CUENTAFORMA, " & vbCrLf & _
                  " CODAPLICACION, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE,CLIENTE, CODAFECTADA  ) " & vbCrLf & _
                  " VALUES(2, @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION, @NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CODAFECTADA ) " & vbCrLf & _
                  " FETCH NEXT FROM HABERDETALLE INTO @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE , @CLIENTE, @CODAFECTADA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE HABERDETALLE " & vbCrLf & _
                  " DEALLOCATE HABERDETALLE " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
                  " SET @CODMODULO = " & CodModulo & " " & vbCrLf & _
                  "" & _
                  " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT MAX(ORDEN) AS ORDEN, SUM(ROUND(SUMATODO,0)) AS IMPORTEREAL, " & vbCrLf & _
                  " CODAPLICACION AS CODAPLICACION, MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, " & vbCrLf & _
                  " MAX(FECHACOBRO) AS FECHACOBRO, MAX(CODSUCURSAL) AS CODSUCURSAL, CUENTACONTABLE  AS CUENTACONTABLE, " & vbCrLf & _
                  " MAX(CLIENTE) AS CLIENTE, CUENTAFORMA AS CUENTAFORMA, max(CODAFECTADA) as CODAFECTADA " & vbCrLf & _
                  " FROM @TABLA WHERE ORDEN = 1 GROUP BY CODAPLICACION, CUENTAFORMA, CUENTACONTABLE, fechacobro " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT MAX(ORDEN) AS ORDEN, SUM(ROUND(SUMATODO,0)) AS IMPORTEREAL, " & vbCrLf & _
                  " CODAPLICACION AS CODAPLICACION, MAX(NUMCOMPROBANTE) AS MAXCOMPROBANTE, " & vbCrLf & _
                  " MAX(FECHACOBRO) AS FECHACOBRO, MAX(CODSUCURSAL) AS CODSUCURSAL, CUENTACONTABLE AS CUENTACONTABLE, " & vbCrLf & _
                  " MAX(CLIENTE) AS CLIENTE, CUENTAFORMA AS CUCODSUCURSALENTAFORMA, max(CODAFECTADA) as CODAFECTADA  " & vbCrLf & _
                  " FROM @TABLA WHERE ORDEN = 2 GROUP BY CODAPLICACION, CUENTACONTABLE, CUENTAFORMA, fechacobro " & vbCrLf & _
                  " ORDER BY FECHACOBRO, NUMCOMPROBANTE, CODAPLICACION, CODAFECTADA, ORDEN, CUENTACONTABLE " & vbCrLf & _
                  "" & _
                  " OPEN CURSORMOVIASIENTO " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @IMPORTE, @CODAPLICACION, @NUMCOMPROBANTE, " & vbCrLf & _
                  " @FECHACOBRO, @CODSUCURSAL, @CUENTACONTABLE, @CLIENTE,  @CUENTAFORMA, @CODAFECTADA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " IF  @CODANTERIOR <> @CODAPLIcACION  " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " SET @CODDETASIENTO = 0 " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " SET @COMENTARIO = SUBSTRING('Aplicacion de Cobro Rec.Nº: ' + RTRIM(@NUMCOMPROBANTE) + ' - ' + RTRIM(@CLIENTE),1,80) " & vbCrLf & _
                  " SET @CODANTERIOR = @CODAPLIcACION " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                  " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHACOBRO, @COTIZACION1P, @COTIZACION2P) " & vbCrLf & _
                  " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODAPLICACIONC, CODASIENTO, CODAFECTADA) " & vbCrLf & _
                  " SELECT DISTINCT CODAPLICACION, @CODASIENTO, CODAFECTADA FROM @TABLA WHERE CODAPLICACION = @CODAPLICACION " & vbCrLf & _
                  " END " & vbCrLf & _
                  " IF  @ORDEN = 1 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTODET*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTAFORMA, @COMENTARIO, @IMPORTE, 0) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " ELSE " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTODET*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, 0, @IMPORTE) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @IMPORTE, @CODAPLICACION, @NUMCOMPROBANTE, " & vbCrLf & _
                  " @FECHACOBRO, @CODSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CUENTAFORMA,  @CODAFECTADA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTO " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTO " & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "
        Else

            ' Tipo 2 = Recibo Resumido
            sql = " DECLARE @TABLA TABLE(ORDEN INT, SUMATODO NUMERIC(18,5), CUENTAFORMA NUMERIC(25),  CODaplicacion NUMERIC(18),  NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                  " FECHACOBRO DATETIME,  CODSUCURSAL NUMERIC(9),  NUMSUCURSAL CHAR(5),  CUENTACONTABLE NUMERIC(25), CLIENTE VARCHAR(80), CODAFECTADA NUMERIC(18)) " & vbCrLf & _
                  " DECLARE @SUMATODO NUMERIC(18,5), @CUENTAFORMA NUMERIC(25), @CODAPLICACION NUMERIC(18), @NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                  " @FECHACOBRO DATETIME, @CODSUCURSAL NUMERIC(9), @NUMSUCURSAL CHAR(5), @CUENTACONTABLE NUMERIC(25), @NUMFORCOBRO CHAR(5), @CODAFECTADA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @TABLAPORFORMA TABLE(ORDEN INT, SUMATODO NUMERIC(18,5), CUENTAFORMA NUMERIC(25), CODAPLICACION NUMERIC(18), NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                  " FECHACOBRO DATETIME, CODSUCURSAL NUMERIC(9), NUMSUCURSAL CHAR(5), CUENTACONTABLE NUMERIC(25), NUMFORCOBRO CHAR(5),CLIENTE VARCHAR(80), CODAFECTADA NUMERIC(18)) " & vbCrLf & _
                  " DECLARE @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @COMENTARIO VARCHAR(80), @CONTADOR NUMERIC(18), @CODDETASIENTO NUMERIC(9), @CODANTERIOR NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODMONEDAP NUMERIC(9), @COTIZACION1P  NUMERIC(18,5), @COTIZACION2P  NUMERIC(18,5) " & vbCrLf & _
                  " DEClARE @CODEMPRESA NUMERIC(9), @CODUSUARIO NUMERIC(9), @IMPORTE NUMERIC(18,5), @ORDEN INT, @CENTROCOSTO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CLIENTE VARCHAR(80), @FECHAANTERIOR AS DATETIME, @SUCURSAL NUMERIC(9) " & vbCrLf & _
                  " SET @CODEMPRESA =  " & codEmpresa & " " & vbCrLf & _
                  " SET @CODUSUARIO =  " & codUsuario & " " & vbCrLf & _
                  " SET @CENTROCOSTO =  " & CodCentroCosto & " " & vbCrLf & _
                  " SET @CODMONEDAP =  " & codMonedaPrincipal & " " & vbCrLf & _
                  " SET @COTIZACION1P =  " & cotizacion1 & " " & vbCrLf & _
                  " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf & _
                  " SET @CONTADOR = 0 " & vbCrLf & _
                  " SET @CODANTERIOR = 0 " & vbCrLf & _
                  " DECLARE CURSORDEBE CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT  /*SUM(AR.IMPMONCOBRO * AR.COTIZACION1REC) AS IMPORTE,  */ " & vbCrLf & _
                  " (select SUM(ARi.IMPMONCOBRO * ARi.COTIZACION1REC) from APLICACIONRECIBO ari  where ari.CODCOBRANZA = max(co.CODCOBRANZA) AND ari.codaplicacion = ar.codaplicacion AND ARI.CODAFECTADA = AR.CODAFECTADA) AS IMPORTE,   MAX(C.CODPLANCTAANTICIPO) AS CUENTAFORMA, MAX(AR.CODAPLIcACION) AS CODAPLIcACION, " & vbCrLf & _
                  " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CAST(MAX(AR.FECHAAPLICACION) AS DATETIME)  AS FECHACOBRO, " & vbCrLf & _
                  " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & vbCrLf & _
                  " MAX(TC.CODPLANCUENTA) AS CUENTACONTABLE, MAX(TC.NUMFORCOBRO) AS  NUNFORCOBRO, " & vbCrLf & _
                  " RTRIM(MAX(C.APELLIDO)) + ' ' + RTRIM(MAX(C.NOMBRE)) AS CLIENTE, AR.CODAFECTADA  " & vbCrLf & _
                  " FROM COBRANZAS CO " & vbCrLf & _
                  " INNER JOIN CLIENTES C ON CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                  " LEFT OUTER JOIN TIPOFORMACOBRO TC ON CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN SUCURSAL SU ON CO.CODSUCURSAL =  SU.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE T ON CO.CODCOMPROBANTE =  T.CODCOMPROBANTE " & vbCrLf & _
                  " INNER JOIN APLICACIONRECIBO AR ON AR.CODCOBRANZA = CO.CODCOBRANZA " & vbCrLf & _
                  " WHERE C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " /*AND TC.CODPLANCUENTA IS NOT NULL */" & vbCrLf & _
                  " AND CO.CODCOMPROBANTE IS NOT NULL " & vbCrLf & _
                  " AND CO.NUMCOMPROBANTE IS NOT NULL " & vbCrLf & _
                  " AND T.COBROS = 1 " & vbCrLf & _
                  " AND CO.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODAPLICACIONC) FROM MOVIASIENTOMOVI M WHERE M.CODAPLICACIONC = AR.CODAPLICACION AND M.CODAFECTADA = AR.CODAFECTADA) = 0 " & vbCrLf & _
                  " " & condicionesCobranzas & " " & vbCrLf & _
                  " GROUP BY CO.CODCOBRANZA, AR.CODAPLICACION, AR.CODAFECTADA  /*, CO.CODFORCOBRO, CO.CODCOBRANZA */" & vbCrLf & _
                  " ORDER BY AR.CODAPLICACION, AR.CODAFECTADA  /*, CO.CODFORCOBRO */" & vbCrLf & _
                  " OPEN CURSORDEBE " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDEBE INTO @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION, @NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @NUMFORCOBRO, @CLIENTE, @CODAFECTADA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLAPORFORMA (ORDEN, SUMATODO, CUENTAFORMA, " & vbCrLf & _
                  " CODAPLICACION, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE, NUMFORCOBRO, CLIENTE, CODAFECTADA ) " & vbCrLf & _
                  " VALUES(1, @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @NUMFORCOBRO, @CLIENTE, @CODAFECTADA) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDEBE INTO @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @NUMFORCOBRO,@CLIENTE, @CODAFECTADA" & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORDEBE " & vbCrLf & _
                  " DEALLOCATE CURSORDEBE " & vbCrLf & _
                  " /*Debe Detalle*/ " & vbCrLf & _
                  " DECLARE DEBEDETALLE CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT MAX(SUMATODO), MAX(CUENTAFORMA), " & vbCrLf & _
                  " MAX(CODAPLICACION), MAX(NUMCOMPROBANTE), MAX(FECHACOBRO), MAX(CODSUCURSAL), MAX(NUMSUCURSAL), CUENTACONTABLE, " & vbCrLf & _
                  " MAX(CLIENTE), MAX(CODAFECTADA) " & vbCrLf & _
                  " FROM @TABLAPORFORMA  WHERE ORDEN = 1 " & vbCrLf & _
                  " GROUP BY CODAPLICACION, CODAFECTADA, CUENTACONTABLE " & vbCrLf & _
                  " ORDER BY CODAPLICACION, CODAFECTADA, CUENTACONTABLE " & vbCrLf & _
                  " OPEN DEBEDETALLE " & vbCrLf & _
                  " FETCH NEXT FROM DEBEDETALLE INTO @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CODAFECTADA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLA (ORDEN, SUMATODO, CUENTAFORMA, " & vbCrLf & _
                  " CODAPLICACION, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE, CLIENTE, CODAFECTADA) " & vbCrLf & _
                  " VALUES(1, @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CODAFECTADA) " & vbCrLf & _
                  " FETCH NEXT FROM DEBEDETALLE INTO @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CODAFECTADA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE DEBEDETALLE " & vbCrLf & _
                  " DEALLOCATE DEBEDETALLE " & vbCrLf & _
                  " /*Haber*/ " & vbCrLf & _
                  " DECLARE CURSORHABER CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT  /*SUM(AR.IMPMONCOBRO * AR.COTIZACION1REC) AS IMPORTE, */" & vbCrLf & _
                  " (select SUM(ARi.IMPMONCOBRO * ARi.COTIZACION1REC) from APLICACIONRECIBO ari  where ari.CODCOBRANZA = max(co.CODCOBRANZA) AND ari.codaplicacion = ar.codaplicacion and ari.codafectada = ar.codafectada) AS IMPORTE,  MAX(C.CODPLANCUENTA) AS CUENTAFORMA, MAX(AR.CODAPLICACION) AS CODAPLICACION, " & vbCrLf & _
                  " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CAST(MAX(AR.FECHAAPLICACION)  AS DATETIME) AS FECHACOBRO, " & vbCrLf & _
                  " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & vbCrLf & _
                  " MAX(C.CODPLANCUENTA) AS CUENTACONTABLE, " & vbCrLf & _
                  " RTRIM(MAX(C.APELLIDO)) + ' ' + RTRIM(MAX(C.NOMBRE)) AS CLIENTE, MAX(CODAFECTADA) AS CODAFECTADA " & vbCrLf & _
                  " FROM COBRANZAS CO " & vbCrLf & _
                  " INNER JOIN CLIENTES C ON CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                  " LEFT OUTER JOIN TIPOFORMACOBRO TC ON CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN SUCURSAL SU ON CO.CODSUCURSAL =  SU.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE T ON CO.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
                  " INNER JOIN APLICACIONRECIBO AR ON AR.CODCOBRANZA = CO.CODCOBRANZA " & vbCrLf & _
                  " WHERE C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " /*AND TC.CODPLANCUENTA IS NOT NULL */" & vbCrLf & _
                  " AND CO.CODCOMPROBANTE IS NOT NULL " & vbCrLf & _
                  " AND CO.NUMCOMPROBANTE IS NOT NULL " & vbCrLf & _
                  " AND T.COBROS = 1 " & vbCrLf & _
                  " AND CO.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODAPLICACIONC) FROM MOVIASIENTOMOVI M WHERE M.CODAPLICACIONC = AR.CODAPLICACION AND M.CODAFECTADA = AR.CODAFECTADA) = 0  " & vbCrLf & _
                  " " & condicionesCobranzas & " " & vbCrLf & _
                  " GROUP BY CO.CODCOBRANZA, AR.CODAPLICACION, AR.CODAFECTADA  /*CO.CODCOBRANZA */  /*, CO.CODFORCOBRO, AR.CODAPLICACION*/" & vbCrLf & _
                  " ORDER BY CODAPLICACION, AR.CODAFECTADA    /*, CO.CODFORCOBRO */" & vbCrLf & _
                  " OPEN CURSORHABER " & vbCrLf & _
                  " FETCH NEXT FROM CURSORHABER INTO @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION, @NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CODAFECTADA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLAPORFORMA (ORDEN, SUMATODO, CUENTAFORMA, " & vbCrLf & _
                  " CODAPLICACION, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE, CLIENTE, CODAFECTADA) " & vbCrLf & _
                  " VALUES(2, @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CODAFECTADA) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORHABER INTO @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION, @NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CODAFECTADA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORHABER " & vbCrLf & _
                  " DEALLOCATE CURSORHABER " & vbCrLf & _
                  " /* Haber Detalle */ " & vbCrLf & _
                  " DECLARE HABERDETALLE CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT  MAX(SUMATODO), MAX(CUENTAFORMA), " & vbCrLf & _
                  " MAX(CODAPLICACION), MAX(NUMCOMPROBANTE), MAX(FECHACOBRO), MAX(CODSUCURSAL), MAX(NUMSUCURSAL), MAX(CUENTACONTABLE), MAX(CLIENTE), MAX(CODAFECTADA) " & vbCrLf & _
                  " FROM @TABLAPORFORMA  WHERE ORDEN = 2   /*  GROUP BY CODAPLICACION */ " & vbCrLf & _
                  " GROUP BY CODAPLICACION, CODAFECTADA, CUENTAFORMA " & vbCrLf & _
                  " ORDER BY CODAPLICACION, CODAFECTADA, CUENTAFORMA " & vbCrLf & _
                  "  /******** */ " & vbCrLf & _
                  " OPEN HABERDETALLE " & vbCrLf & _
                  " FETCH NEXT FROM HABERDETALLE INTO @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION, @NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE,@CLIENTE, @CODAFECTADA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLA (ORDEN, SUMATODO, CUENTAFORMA, " & vbCrLf & _
                  " CODAPLICACION, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE,CLIENTE, CODAFECTADA ) " & vbCrLf & _
                  " VALUES(2, @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CODAFECTADA ) " & vbCrLf & _
                  " FETCH NEXT FROM HABERDETALLE INTO @SUMATODO, @CUENTAFORMA, " & vbCrLf & _
                  " @CODAPLICACION,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE , @CLIENTE, @CODAFECTADA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE HABERDETALLE " & vbCrLf & _
                  " DEALLOCATE HABERDETALLE " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
                  " SET @CODMODULO =  " & CodModulo & " " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT MAX(ORDEN) AS ORDEN, SUM(ROUND(SUMATODO,0)) AS IMPORTEREAL, " & vbCrLf & _
                  " MAX(CODAPLICACION) AS CODAPLICACION, MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, " & vbCrLf & _
                  " MAX(FECHACOBRO) AS FECHACOBRO, MAX(CODSUCURSAL) AS CODSUCURSAL, CUENTACONTABLE  AS CUENTACONTABLE, " & vbCrLf & _
                  " MAX(CLIENTE) AS CLIENTE, MAX(CUENTAFORMA)  " & vbCrLf & _
                  " FROM @TABLA WHERE ORDEN = 1 " & vbCrLf & _
                  " GROUP BY FECHACOBRO, CUENTACONTABLE, CUENTAFORMA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT MAX(ORDEN) AS ORDEN, SUM(ROUND(SUMATODO,0)) AS IMPORTEREAL, " & vbCrLf & _
                  " MAX(CODAPLICACION) AS CODAPLICACION, MAX(NUMCOMPROBANTE) AS MAXCOMPROBANTE, " & vbCrLf & _
                  " MAX(FECHACOBRO) AS FECHACOBRO, MAX(CODSUCURSAL) AS CODSUCURSAL, CUENTACONTABLE AS CUENTACONTABLE, " & vbCrLf & _
                  " MAX(CLIENTE) AS CLIENTE, MAX(CUENTAFORMA) " & vbCrLf & _
                  " FROM @TABLA WHERE ORDEN = 2 " & vbCrLf & _
                  " GROUP BY FECHACOBRO, CUENTACONTABLE " & vbCrLf & _
                  " ORDER BY FECHACOBRO, ORDEN, CUENTACONTABLE " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTO " & vbCrLf & _
                  " SET @FECHAANTERIOR = '01/01/1900' " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @IMPORTE, @CODAPLICACION, @NUMCOMPROBANTE, " & vbCrLf & _
                  " @FECHACOBRO, @CODSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CUENTAFORMA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " IF  @FECHAANTERIOR <> @FECHACOBRO " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " SET @CODDETASIENTO = 0 " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " SET @COMENTARIO = SUBSTRING('Aplicacion de Cobros del ' + CONVERT(VARCHAR(10), @FECHACOBRO,103),1,80) " & vbCrLf & _
                  " SET @FECHAANTERIOR = @FECHACOBRO " & vbCrLf & _
                  " SET @SUCURSAL = (SELECT MAX(CODSUCURSAL) FROM SUCURSAL WHERE NUMSUCURSAL = '01') " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                  " VALUES(@CODASIENTO, @SUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHACOBRO, @COTIZACION1P, @COTIZACION2P) " & vbCrLf & _
                  " /*Movi Asiento Movi*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT DISTINCT CODAPLICACION, CODAFECTADA  " & vbCrLf & _
                  " FROM @TABLA " & vbCrLf & _
                  " WHERE FECHACOBRO = @FECHACOBRO " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODAPLICACION, @CODAFECTADA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODAPLICACIONC, CODASIENTO, CODAFECTADA) " & vbCrLf & _
                  " VALUES (@CODAPLICACION, @CODASIENTO, @CODAFECTADA) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODAPLICACION, @CODAFECTADA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " END " & vbCrLf & _
                  " IF  @ORDEN = 1 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTODET*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTAFORMA, @COMENTARIO, @IMPORTE, 0) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " ELSE " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTODET*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, 0, @IMPORTE) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @IMPORTE, @CODAPLICACION, @NUMCOMPROBANTE, " & vbCrLf & _
                  " @FECHACOBRO, @CODSUCURSAL, @CUENTACONTABLE, @CLIENTE, @CUENTAFORMA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTO " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTO " & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "
        End If

        ' Everything from opening the connection to reading the count sits in this Try. Any
        ' failure there, including a SQL error raised inside the batch, is shown, rolled back and
        ' turned into a fixed error string instead of reaching the caller.
        Try
            ' The database helper is created fresh on each call and used twice: Abrir below to
            ' obtain the connection, and Cerrar in the Finally to release it.
            ser = New BD.ABD
            cnn = New SqlConnection
            ' The connection Abrir returns has to be open already, since BeginTransaction is
            ' called on it next and a closed SqlConnection rejects that call.
            cnn = ser.Abrir
            ' Opens a ReadCommitted transaction named "IntegracionCobros". Every MOVIASIENTO
            ' header, MOVIASIENTODET line and MOVIASIENTOMOVI link the batch writes belongs to it,
            ' so a failure part-way through the cursor loops leaves none of them behind once
            ' Rollback runs. The handler passes the same name to Rollback.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionCobros")
            ' cmd is not created here, so its connection, transaction, text and timeout are all
            ' assigned below, replacing whatever an earlier use left on it.
            cmd.Connection = cnn
            ' SqlCommand requires its Transaction to match the pending local transaction on its
            ' connection; without this assignment ExecuteReader would throw.
            cmd.Transaction = myTrans
            ' The batch goes as a single command text, so its variables, table variables and
            ' cursors exist only for this execution. In both branches header numbers continue from
            ' MAX(CODASIENTO) and MAX(NUMMOVIMIENTO) of MOVIASIENTO, plus one per header, so with
            ' an empty table the first header is 1. Each posting row adds one MOVIASIENTODET line,
            ' numbered 1, 2, 3 within its header. ORDEN 1 puts its amount in IMPORTEDEBE on
            ' CUENTAFORMA, and ORDEN 2 puts it in IMPORTEHABER on CUENTACONTABLE.
            cmd.CommandText = sql
            ' CommandTimeout is measured in seconds, so 300000 allows about 83 hours. The batch
            ' walks every pending application through its cursors one after another, which on a
            ' large selection can take far longer than the 30-second default.
            cmd.CommandTimeout = 300000
            ' Executes the chosen batch. In the Else batch, staging ignores the application date
            ' and DEBEDETALLE and HABERDETALLE keep MAX(SUMATODO) per group. Posting then sums per
            ' date and account, and a header opens whenever FECHACOBRO differs from
            ' @FECHAANTERIOR, which is seeded with 1 January 1900 so that any later first date
            ' opens one. Each such header takes the branch whose NUMSUCURSAL is '01' instead of
            ' the row's branch, a comment with the date as dd/mm/yyyy, and a MOVIASIENTOMOVI link
            ' for every application staged on that date. Example: applications on two dates give
            ' @CONTADOR = 2.
            dr = cmd.ExecuteReader
            ' Filled once the count is known, and returned only when the commit succeeds.
            Dim mensajes As String = ""
            ' This inner Try exists so that the reader is closed whatever happens while reading;
            ' errors are rethrown unchanged to the outer handler.
            Try
                ' The batch's only result set is its final SELECT @CONTADOR, which yields one row
                ' even when nothing was posted, so one Read positions on it. DECLARE CURSOR, FETCH
                ' ... INTO and INSERT return no rows to the reader.
                dr.Read()
                ' The NUMERIC(18) counter converts to Long. It counts headers, not detail lines:
                ' three applications under Tipo 1 give 3 however many MOVIASIENTODET rows were
                ' written, and under the other branch, applications spread over two dates give 2.
                CantComprobantes = dr("CONTADOR")
            Catch ex As Exception
                ' Rethrow keeps the original exception and stack trace for the outer Catch, which
                ' shows it and rolls back.
                Throw
            Finally
                ' The reader has to be closed before the transaction can be committed or rolled
                ' back on this connection. Closing it here covers both the normal path and the
                ' rethrow.
                dr.Close()
            End Try
            ' A zero count means no application passed the filters, so the batch wrote no
            ' permanent rows; the commit below still runs and simply has nothing to keep.
            If CantComprobantes = 0 Then
                mensajes = "No existen comprobantes para la integración!"
            ElseIf detalleDevolucion Then
                ' detalleDevolucion only chooses the wording. When it is set, a count of 5 yields
                ' "Se han Integrado 5 Comprobantes..."; when it is not, the count is left out and
                ' a fixed text is returned.
                mensajes = "Se han Integrado " & CantComprobantes & " Comprobantes..."
            Else
                ' Used for any nonzero count when detalleDevolucion is not set.
                mensajes = "Registros Generados..."
            End If
            ' Commit comes only after the reader is closed and the count is read. From here on the
            ' MOVIASIENTOMOVI links exist, so both batches' filters skip these application and
            ' affected-document pairs on later runs, and they are not posted twice by this method.
            myTrans.Commit()
            ' Only the success path returns from here; every failure leaves through the Catch
            ' below, and the Finally runs in both cases.
            Return mensajes
        Catch ex As Exception
            ' Shows the full exception text, stack trace included, in a modal message box before
            ' rolling back. On failure this method waits for the user, and the transaction stays
            ' open until the box is dismissed.
            MsgBox(ex.ToString)
            ' Rollback gets its own Try because it can throw as well, for example when no
            ' transaction was begun on this call or the transaction has already completed.
            Try
                ' Rolling back by the name given to BeginTransaction undoes every header, detail
                ' line and link the batch inserted. The affected applications stay unlinked and
                ' are picked up again by the next run.
                myTrans.Rollback("IntegracionCobros")
            Catch err As Exception
                ' SqlTransaction.Connection becomes Nothing once the transaction has been
                ' committed or rolled back, so this test separates a still-live transaction from a
                ' finished or missing one. Both outcomes return the same message, here or after
                ' the Try.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    ' Returned when the rollback failed while the transaction still had a
                    ' connection; the text matches the one after the Try, so callers see the same
                    ' result either way.
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            ' Reached after a successful rollback, or after a failed one on a transaction that had
            ' already completed. Callers get this fixed text, and the exception detail is visible
            ' only in the message box above.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs after every Return above, on success or error, so the connection from Abrir is
            ' handed to Cerrar in all cases. It relies on ser having been created by the first
            ' statement of the Try.
            ser.Cerrar(cnn)
        End Try
    End Function


End Class
End Namespace
