Imports System.Data.SqlClient
Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Generates accounting entries for customer collections that have not been integrated yet. It
    ''' builds one T-SQL batch as a string, runs it inside a single snapshot transaction, and turns
    ''' the number of entries created into a Spanish status message. Inside the batch, collections
    ''' are grouped by payment form and split into debit rows on each form's account and credit rows
    ''' on the customer's account. The rows are then merged per account and written as one
    ''' MOVIASIENTO header per collection, with its MOVIASIENTODET lines. Today's main-currency
    ''' quotes are read first because they are spliced into the batch as numeric literals, and
    ''' condicionesCobranzas is appended verbatim to both collection queries' WHERE clauses, so it
    ''' must be empty or begin with AND.
    ''' </summary>
    Public Function CobrosAClientes(ByVal codEmpresa As Long,ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesCobranzas As String, ByVal Tipo As Byte) As String

        'CANTIDAD DE REGISTROS
        Dim contador As Long

        'CONTADORES
        Dim ua As Long, ub As Long, uc As Long, ud As Long

        ' The quote lookup passes today's date formatted with the current culture's short date
        ' pattern. Rows(0) below throws if no quote comes back for that date, and because this
        ' runs before the Try, that exception leaves the function without any rollback or message.
        dt = New DataTable
        'obtengo las cotizaciones de la moneda principal
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' Only the first returned row is used; its first sell quote becomes the @COTIZACION1P
        ' literal stored on every generated header.
        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        ' Dots are removed before commas become dots, which turns a comma-decimal string into a
        ' SQL numeric literal: "1.234,50" becomes "1234,50" and then "1234.50". Swapping the two
        ' Replace calls would delete the decimal point as well and give "123450".
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' The second sell quote gets the same normalization and is stored on every header as
        ' @COTIZACION2P.
        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' The batch works in stages over two table variables. CURSORDEBE and CURSORHABER read the
        ' same groups, one per CODCOBRANZA and CODFORCOBRO, into @TABLAPORFORMA. Debit rows go in
        ' as ORDEN 1 on the payment form's account, and credit rows as ORDEN 2 on the customer's
        ' account. Payments are converted with their own COTIZACION1 and receipt totals with
        ' COTIZACION1MR. DEBEDETALLE sums debit rows that share an account. HABERDETALLE folds
        ' credit rows into one per collection, capped at the receipt: receipt 1000 paid 300 + 800
        ' gives 1000, while a lone 600 payment gives 600.
        sql = ""
        ' A collection qualifies only when its customer and its payment form both have an account,
        ' its voucher type has COBROS = 1 and NCREDITO = 0, it belongs to @CODEMPRESA, and no
        ' MOVIASIENTOMOVI row references it yet. Since the final loop writes that link, a later
        ' run skips what was integrated. Debit CASE example: receipt 1000, paid 300 cash and 1200
        ' by 'CHE'. The check group is not the whole collection, so the second branch gives 1000 -
        ' 300 = 700, and the debits total 1000. A single cash group of 1200 is capped at 1000 by
        ' the first branch.
        sql = " DECLARE @TABLA TABLE(ORDEN INT, IMPORTECOBRO NUMERIC(18,5), IMPORTERECIBO NUMERIC(18,5), " & _
              " COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
              " RECIBOMENOSCOBRO NUMERIC(18,5), " & _
              " SUMATODO NUMERIC(18,5), " & _
              " SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
              " SUMACHEQUE NUMERIC(18,5), " & _
              " CUENTAFORMA NUMERIC(25), " & _
              " CODCOBRANZA NUMERIC(18), " & _
              " NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
              " FECHACOBRO DATETIME, " & _
              " CODSUCURSAL NUMERIC(9), " & _
              " NUMSUCURSAL CHAR(5), " & _
              " CUENTACONTABLE NUMERIC(25), CLIENTE VARCHAR(80)) " & vbCrLf & _
              " DECLARE @IMPORTECOBRO NUMERIC(18,5), @IMPORTERECIBO NUMERIC(18,5) , " & _
              " @COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
              " @RECIBOMENOSCOBRO NUMERIC(18,5), " & _
              " @SUMATODO NUMERIC(18,5), " & _
              " @SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
              " @SUMACHEQUE NUMERIC(18,5), " & _
              " @CUENTAFORMA NUMERIC(25), " & _
              " @CODCOBRANZA NUMERIC(18), " & _
              " @NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
              " @FECHACOBRO DATETIME, " & _
              " @CODSUCURSAL NUMERIC(9), " & _
              " @CODSUCURSALPERTENECE NUMERIC(9), " & _
              " @NUMSUCURSAL CHAR(5), " & _
              " @CUENTACONTABLE NUMERIC(25), " & _
              " @NUMFORCOBRO CHAR(5) " & vbCrLf & _
              " DECLARE @TABLAPORFORMA TABLE(ORDEN INT, IMPORTECOBRO NUMERIC(18,5), " & vbCrLf & _
              " IMPORTERECIBO NUMERIC(18,5), " & _
              " COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
              " RECIBOMENOSCOBRO NUMERIC(18,5), " & _
              " SUMATODO NUMERIC(18,5), " & _
              " SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
              " SUMACHEQUE NUMERIC(18,5), " & _
              " CUENTAFORMA NUMERIC(25), " & _
              " CODCOBRANZA NUMERIC(18), " & _
              " NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
              " FECHACOBRO DATETIME, " & _
              " CODSUCURSAL NUMERIC(9), " & _
              " NUMSUCURSAL CHAR(5), " & _
              " CUENTACONTABLE NUMERIC(25), " & _
              " NUMFORCOBRO CHAR(5),CLIENTE VARCHAR(80)) " & vbCrLf & _
              " DECLARE @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), " & vbCrLf & _
              " @CODSISTEMAS NUMERIC(9), " & _
              " @CODMODULO NUMERIC(9) " & vbCrLf & _
              " DECLARE @COMENTARIO VARCHAR(80), @CONTADOR NUMERIC(18), " & _
              " @CODDETASIENTO NUMERIC(9), @CODANTERIOR NUMERIC(18) " & vbCrLf & _
              " DECLARE @CODMONEDAP NUMERIC(9), @COTIZACION1P  NUMERIC(18,5), @COTIZACION2P  NUMERIC(18,5) " & vbCrLf & _
              " DEClARE @CODEMPRESA NUMERIC(9), @CODUSUARIO NUMERIC(9), @IMPORTE NUMERIC(18,5), @ORDEN INT, " & _
              "@CENTROCOSTO NUMERIC(9) " & vbCrLf & _
              " DECLARE @CLIENTE VARCHAR(80), @COBROSA INT, @COBROSB INT, @TIPOASIENTO INT " & vbCrLf & _
              " SET @CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
              " SET @CODUSUARIO = " & codUsuario & " " & vbCrLf & _
              " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbCrLf & _
              " SET @CODMONEDAP = " & codMonedaPrincipal & " " & vbCrLf & _
              " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
              " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf & _
              " SET @CONTADOR = 0 " & vbCrLf & _
              " SET @CODANTERIOR = 0 " & vbCrLf & _
              " DECLARE CURSORDEBE CURSOR STATIC FOR " & vbCrLf & _
              " SELECT  CASE WHEN SUM(CO.IMPORTECOBRO * CO.COTIZACION1) > MAX(CO.IMPORTERECIBO * " & _
              " CO.COTIZACION1MR) " & vbCrLf & _
              " AND (SELECT SUM(IMPORTECOBRO * COTIZACION1) FROM COBRANZAS WHERE CODCOBRANZA = CO.CODCOBRANZA) = " & _
              " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) " & vbCrLf & _
              " THEN MAX(CO.IMPORTERECIBO * COTIZACION1MR) " & vbCrLf & _
              " WHEN SUM(CO.IMPORTECOBRO * CO.COTIZACION1) >= MAX(CO.IMPORTERECIBO  * " & _
              " CO.COTIZACION1MR) " & vbCrLf & _
              " AND MAX(TC.NUMFORCOBRO) = 'CHE' " & vbCrLf & _
              " THEN  MAX(CO.IMPORTERECIBO  *  CO.COTIZACION1MR) - " & vbCrLf & _
              " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
              " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
              " WHERE TF.NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) " & vbCrLf & _
              " ELSE  SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS IMPORTECOBRO, " & vbCrLf & _
              " MAX(CO.IMPORTERECIBO *  CO.COTIZACION1MR) AS IMPORTERECIBO, " & vbCrLf & _
              " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) - MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR) AS COBROMENOSRECIBO, " & _
              vbCrLf & _
              " MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR ) - SUM(CO.IMPORTECOBRO * CO.COTIZACION1) " & _
              "AS RECIBOMENOSCOBRO, " & vbCrLf & _
              " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & vbCrLf & _
              " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
              " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
              " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & vbCrLf & _
              " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
              " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
              " WHERE NUMFORCOBRO = 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMACHEQUE, " & vbCrLf & _
              " MAX(C.CODPLANCUENTA) AS CUENTAFORMA, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & vbCrLf & _
              " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CAST(MAX(CO.FECHACOBRO) AS DATETIME)  AS FECHACOBRO, " & _
              vbCrLf & _
              " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & vbCrLf & _
              " MAX(TC.CODPLANCUENTA) AS CUENTACONTABLE, MAX(TC.NUMFORCOBRO) AS  NUNFORCOBRO, " & vbCrLf & _
              " RTRIM(MAX(C.APELLIDO)) + ' ' + RTRIM(MAX(C.NOMBRE)) AS CLIENTE " & vbCrLf & _
              " FROM COBRANZAS CO " & vbCrLf & _
              " INNER JOIN CLIENTES C ON CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
              " INNER JOIN TIPOFORMACOBRO TC ON CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON CO.CODSUCURSAL =  SU.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE T ON CO.CODCOMPROBANTE =  T.CODCOMPROBANTE " & vbCrLf & _
              " WHERE C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND CO.CODCOMPROBANTE IS NOT NULL " & vbCrLf & _
              " AND CO.NUMCOMPROBANTE IS NOT NULL " & vbCrLf & _
              " AND T.COBROS = 1 " & vbCrLf & _
              " AND T.NCREDITO = 0 " & vbCrLf & _
              " AND CO.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
              " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & vbCrLf & _
              " " & condicionesCobranzas & " " & vbCrLf & _
              " GROUP BY CO.CODCOBRANZA, CO.CODFORCOBRO " & vbCrLf & _
              " ORDER BY CO.CODCOBRANZA, CO.CODFORCOBRO " & vbCrLf & _
              " OPEN CURSORDEBE " & vbCrLf & _
              " FETCH NEXT FROM CURSORDEBE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
              "@RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
              "@CODCOBRANZA, @NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @NUMFORCOBRO, @CLIENTE " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              "  INSERT @TABLAPORFORMA (ORDEN, IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & _
              "RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & _
              "CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE, NUMFORCOBRO, CLIENTE ) " & vbCrLf & _
              "  VALUES(1, @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
              "@RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
              "@CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @NUMFORCOBRO, @CLIENTE) " & vbCrLf & _
              "  FETCH NEXT FROM CURSORDEBE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
              "@RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & _
              "@CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @NUMFORCOBRO,@CLIENTE " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORDEBE " & vbCrLf & _
              " DEALLOCATE CURSORDEBE " & vbCrLf & _
              " /*Debe Detalle*/ " & vbCrLf & _
              " DECLARE DEBEDETALLE CURSOR STATIC FOR " & vbCrLf & _
              " SELECT SUM(IMPORTECOBRO), MAX(IMPORTERECIBO), MAX(COBROMENOSRECIBO), " & vbCrLf & _
              " MAX(RECIBOMENOSCOBRO), MAX(SUMATODO), MAX(SUMATODOSINCHEQUE), MAX(SUMACHEQUE), MAX(CUENTAFORMA), " & vbCrLf & _
              " MAX(CODCOBRANZA), MAX(NUMCOMPROBANTE), MAX(FECHACOBRO), MAX(CODSUCURSAL), MAX(NUMSUCURSAL), CUENTACONTABLE, " & vbCrLf & _
              " MAX(CLIENTE) " & vbCrLf & _
              " FROM @TABLAPORFORMA  WHERE ORDEN = 1 " & vbCrLf & _
              " GROUP BY CODCOBRANZA, CUENTACONTABLE " & vbCrLf & _
              " ORDER BY CODCOBRANZA, CUENTACONTABLE " & vbCrLf & _
              " OPEN DEBEDETALLE " & vbCrLf & _
              " FETCH NEXT FROM DEBEDETALLE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
              "@RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
              "@CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              "  INSERT @TABLA (ORDEN, IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
              "RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
              "CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE, CLIENTE) " & vbCrLf & _
              "  VALUES(1, @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
              "@RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
              "@CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE) " & vbCrLf & _
              "  FETCH NEXT FROM DEBEDETALLE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
              "@RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
              "@CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE DEBEDETALLE " & vbCrLf & _
              " DEALLOCATE DEBEDETALLE " & vbCrLf & _
              " /*Haber*/ " & vbCrLf & _
              " DECLARE CURSORHABER CURSOR STATIC FOR " & vbCrLf & _
              " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTECOBRO, " & vbCrLf & _
              " MAX(CO.IMPORTERECIBO *  CO.COTIZACION1MR) AS IMPORTERECIBO, " & vbCrLf & _
              " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) - MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR) AS COBROMENOSRECIBO, " & _
              vbCrLf & _
              " MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR ) - SUM(CO.IMPORTECOBRO * CO.COTIZACION1) " & _
              " AS RECIBOMENOSCOBRO, " & vbCrLf & _
              " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & vbCrLf & _
              " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
              " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
              " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & vbCrLf & _
              " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
              " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
              " WHERE NUMFORCOBRO = 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMACHEQUE, " & vbCrLf & _
              " MAX(C.CODPLANCUENTA) AS CUENTAFORMA, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & vbCrLf & _
              " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CAST(MAX(CO.FECHACOBRO)  AS DATETIME) AS FECHACOBRO, " & vbCrLf & _
              " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & vbCrLf & _
              " MAX(C.CODPLANCUENTA) AS CUENTACONTABLE, " & vbCrLf & _
              " RTRIM(MAX(C.APELLIDO)) + ' ' + RTRIM(MAX(C.NOMBRE)) AS CLIENTE " & vbCrLf & _
              " FROM COBRANZAS CO " & vbCrLf & _
              " INNER JOIN CLIENTES C ON CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
              " INNER JOIN TIPOFORMACOBRO TC ON CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
              " INNER JOIN SUCURSAL SU ON CO.CODSUCURSAL =  SU.CODSUCURSAL " & vbCrLf & _
              " INNER JOIN TIPOCOMPROBANTE T ON CO.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
              " WHERE C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND TC.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
              " AND CO.CODCOMPROBANTE IS NOT NULL " & vbCrLf & _
              " AND CO.NUMCOMPROBANTE IS NOT NULL " & vbCrLf & _
              " AND T.COBROS = 1 " & vbCrLf & _
              " AND T.NCREDITO = 0 " & vbCrLf & _
              " AND CO.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
              " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & vbCrLf & _
              " " & condicionesCobranzas & " " & vbCrLf & _
              " GROUP BY CO.CODCOBRANZA, CO.CODFORCOBRO " & vbCrLf & _
              " ORDER BY CODCOBRANZA, CO.CODFORCOBRO " & vbCrLf & _
              " OPEN CURSORHABER " & vbCrLf & _
              " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
              "@RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
              "@CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              "  INSERT @TABLAPORFORMA (ORDEN, IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
              "RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
              "CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE, CLIENTE) " & vbCrLf & _
              "  VALUES(2, @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
              "@RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
              "@CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE) " & vbCrLf & _
              "  FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & _
              "@RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
              "@CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORHABER " & vbCrLf & _
              " DEALLOCATE CURSORHABER " & vbCrLf & _
              " /* Haber Detalle */ " & vbCrLf & _
              " DECLARE HABERDETALLE CURSOR STATIC FOR " & vbCrLf & _
              " SELECT  CASE WHEN SUM(IMPORTECOBRO) > MAX(IMPORTERECIBO) " & vbCrLf & _
              " THEN MAX(IMPORTERECIBO) " & vbCrLf & _
              " WHEN SUM(IMPORTERECIBO) > MAX(IMPORTECOBRO) " & vbCrLf & _
              " THEN MAX(IMPORTERECIBO) -  (MAX(IMPORTERECIBO) - SUM(IMPORTECOBRO)) " & vbCrLf & _
              " ELSE MAX(IMPORTERECIBO) END AS IMPORTECOBRO, MAX(IMPORTERECIBO), MAX(COBROMENOSRECIBO), " & vbCrLf & _
              "MAX(RECIBOMENOSCOBRO), MAX(SUMATODO), MAX(SUMATODOSINCHEQUE), MAX(SUMACHEQUE), MAX(CUENTAFORMA), " & vbCrLf & _
              "MAX(CODCOBRANZA), MAX(NUMCOMPROBANTE), MAX(FECHACOBRO), MAX(CODSUCURSAL), MAX(NUMSUCURSAL), MAX(CUENTACONTABLE), MAX(CLIENTE) " & vbCrLf & _
              " FROM @TABLAPORFORMA  WHERE ORDEN = 2 GROUP BY CODCOBRANZA " & vbCrLf & _
              " OPEN HABERDETALLE " & vbCrLf & _
              " FETCH NEXT FROM HABERDETALLE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
              "@RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
              "@CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE,@CLIENTE " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              "  INSERT @TABLA (ORDEN, IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
              "RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
              "CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE,CLIENTE  ) " & vbCrLf & _
              "  VALUES(2,@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
              "@RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
              "@CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE ) " & vbCrLf & _
              "  FETCH NEXT FROM HABERDETALLE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
              "@RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
              "@CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE , @CLIENTE " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE HABERDETALLE " & vbCrLf & _
              " DEALLOCATE HABERDETALLE " & vbCrLf & _
              " /*MOVIASIENTO*/ " & vbCrLf & _
              " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
              " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
              " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
              " SET @CODMODULO = " & CodModulo & " " & vbCrLf & _
              " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR " & vbCrLf & _
              " SELECT MAX(T.ORDEN) AS ORDEN, SUM(ROUND(T.IMPORTECOBRO,0)) AS IMPORTEREAL, " & vbCrLf & _
              " T.CODCOBRANZA AS CODCOBRANZA, MAX(T.NUMCOMPROBANTE) AS NUMCOMPROBANTE, " & vbCrLf & _
              " MAX(T.FECHACOBRO) AS FECHACOBRO, MAX(T.CODSUCURSAL) AS CODSUCURSAL, T.CUENTACONTABLE  AS CUENTACONTABLE, " & vbCrLf & _
              " MAX(T.CLIENTE) AS CLIENTE, " & vbCrLf & _
              " 0 AS COBROSB " & vbCrLf & _
              " FROM @TABLA T " & vbCrLf & _
              " WHERE T.ORDEN = 1 GROUP BY T.CODCOBRANZA, T.CUENTACONTABLE "
        ' The UNION ALL branch adds the credit rows. Amounts are rounded to whole units, and the
        ' ORDER BY (date, collection, voucher, ORDEN) covers both branches. In the loop, a new
        ' CODCOBRANZA opens an entry: asiento and movement numbers continue from the MOVIASIENTO
        ' maximums, the line counter restarts and @CONTADOR grows. The cost center comes from the
        ' branch, else its parent branch, else 0, replacing the value passed in. The header takes
        ' @FECHACOBRO as its date. A collection whose rows were not consecutive would get a second
        ' entry.
        sql = sql & " UNION ALL " & vbCrLf & _
              " SELECT MAX(T.ORDEN) AS ORDEN, SUM(ROUND(T.IMPORTECOBRO,0)) AS IMPORTEREAL, " & vbCrLf & _
              " T.CODCOBRANZA AS CODCOBRANZA, MAX(T.NUMCOMPROBANTE) AS MAXCOMPROBANTE, " & vbCrLf & _
              " MAX(T.FECHACOBRO) AS FECHACOBRO, MAX(T.CODSUCURSAL) AS CODSUCURSAL, T.CUENTACONTABLE AS CUENTACONTABLE, " & vbCrLf & _
              " MAX(T.CLIENTE) AS CLIENTE, " & vbCrLf & _
              " 0 AS COBROSB " & vbCrLf & _
              " FROM @TABLA T " & vbCrLf & _
              " WHERE T.ORDEN = 2 GROUP BY T.CODCOBRANZA, T.CUENTACONTABLE " & vbCrLf & _
              " ORDER BY FECHACOBRO, CODCOBRANZA, NUMCOMPROBANTE, ORDEN, CUENTACONTABLE " & vbCrLf & _
              " OPEN CURSORMOVIASIENTO " & vbCrLf & _
              " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @IMPORTE, @CODCOBRANZA, @NUMCOMPROBANTE, " & vbCrLf & _
              "@FECHACOBRO, @CODSUCURSAL, @CUENTACONTABLE, @CLIENTE, @COBROSB " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              "  IF  @CODANTERIOR <> @CODCOBRANZA " & vbCrLf & _
              "  BEGIN " & vbCrLf & _
              "   SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
              "   SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
              "   SET @CODDETASIENTO = 0 " & vbCrLf & _
              "   SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
              "   SET @COMENTARIO = SUBSTRING('Rec.Nº: ' + RTRIM(@NUMCOMPROBANTE) + ' - ' + " & _
              "RTRIM(@CLIENTE),1,80) " & vbCrLf & _
              "   SET @CODANTERIOR = @CODCOBRANZA " & vbCrLf & _
              "   SET @TIPOASIENTO = 0 " & vbCrLf & _
              "   SET @CENTROCOSTO = (SELECT ISNULL(MAX(CODCENTRO),0) FROM CENTROCOSTO WHERE " & _
              "CODSUCURSAL = @CODSUCURSAL) " & vbCrLf & _
              "   IF  @CENTROCOSTO = 0 " & vbCrLf & _
              "   BEGIN " & vbCrLf & _
              "    SET @CODSUCURSALPERTENECE = (SELECT ISNULL(MAX(CODSUCURSALPERTENECE),0) " & _
              "FROM SUCURSAL WHERE CODSUCURSAL = @CODSUCURSAL) " & vbCrLf & _
              "    SET @CENTROCOSTO = (SELECT ISNULL(MAX(CODCENTRO),0) FROM CENTROCOSTO WHERE " & _
              "CODSUCURSAL = @CODSUCURSALPERTENECE) " & vbCrLf & _
              "   END " & vbCrLf & _
              "   /*MOVIASIENTO*/ " & vbCrLf & _
              "   INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
              "CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, TIPO) " & vbCrLf & _
              "   VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, " & _
              "@CODEMPRESA, " & vbCrLf & _
              "@CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHACOBRO, @COTIZACION1P, @COTIZACION2P, @TIPOASIENTO) " & vbCrLf & _
              "  " & vbCrLf & _
              "    /*MOVIASIENTOMOVI*/ " & vbCrLf & _
              "   INSERT INTO MOVIASIENTOMOVI(CODCOBRANZA, CODASIENTO) " & vbCrLf & _
              "   VALUES (@CODCOBRANZA, @CODASIENTO) " & vbCrLf & _
              "            " & vbCrLf & _
              "  END " & vbCrLf & _
              "  IF  @ORDEN = 1 " & vbCrLf & _
              "  BEGIN " & vbCrLf & _
              "   SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              "   /*MOVIASIENTODET*/ " & vbCrLf & _
              "   INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              "   VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, @IMPORTE, 0) " & vbCrLf & _
              "  END " & vbCrLf & _
              "  ELSE " & vbCrLf & _
              "  BEGIN " & vbCrLf & _
              "   SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              "   /*MOVIASIENTODET*/ " & vbCrLf & _
              "   INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              "   VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, 0, @IMPORTE) " & vbCrLf & _
              "  END " & vbCrLf & _
              "  FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @IMPORTE, @CODCOBRANZA, @NUMCOMPROBANTE, " & vbCrLf & _
              "@FECHACOBRO, @CODSUCURSAL, @CUENTACONTABLE, @CLIENTE, @COBROSB " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORMOVIASIENTO " & vbCrLf & _
              " DEALLOCATE CURSORMOVIASIENTO " & vbCrLf & _
              " SELECT @CONTADOR AS CONTADOR "

        ' Opening the connection, running the batch, reading the count and committing all sit in
        ' this Try. A failure at any of these steps goes to the rollback path below, and Finally
        ' closes the connection either way.
        Try
            ' BD.ABD supplies the connection. Abrir must hand it back already open, because
            ' BeginTransaction on a closed SqlConnection throws.
            ser = New BD.ABD
            ' The empty SqlConnection created here is replaced by the one Abrir returns on the
            ' next line.
            cnn = New SqlConnection
            cnn = ser.Abrir()
            ' Snapshot isolation gives the whole batch a consistent view of COBRANZAS and
            ' MOVIASIENTO while it reads the maximum codes and inserts. The database must allow
            ' snapshot isolation, or the statements fail. The name IntegracionCobros is reused by
            ' the Rollback call below.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionCobros")
            ' SqlClient refuses to run a command on a connection with a pending transaction unless
            ' the command's Transaction is that same transaction, so both properties are set
            ' together.
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            ' The SQL goes out as a single text batch with no parameters; the company, user,
            ' quotes, module and condicionesCobranzas are already embedded in it as text.
            cmd.CommandText = sql
            ' CommandTimeout is in seconds: 5 * 5 * 12000 = 300000 seconds, about 83 hours, so the
            ' client practically never cuts off the long cursor batch.
            cmd.CommandTimeout = 5 * 5 * 12000
            ' The DECLARE, SET, FETCH and INSERT statements return no result sets, so the only one
            ' the reader sees is the final SELECT @CONTADOR.
            dr = cmd.ExecuteReader
            ' Each branch below assigns this message before it is returned.
            Dim msjDevolucion As String = ""
            Try
                ' A SELECT of a variable always yields exactly one row, so the first Read lands on
                ' it. CONTADOR is the number of entries created, one per integrated collection.
                dr.Read()
                ' CONTADOR comes back as NUMERIC(18) and is converted implicitly to Long.
                contador = dr.Item("CONTADOR")
            Catch ex As Exception
                ' Rethrowing keeps the original exception, so the outer Catch shows it and rolls
                ' the whole batch back; this Finally still closes the reader first.
                Throw
            Finally
                ' The reader has to be closed before Commit, because SqlClient allows no other
                ' operation on the connection while a reader is open.
                dr.Close()
            End Try
            ' Zero means no collection passed the filters, so nothing was inserted, and the commit
            ' that follows changes nothing.
            If contador = 0 Then
                msjDevolucion = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion is not a parameter, so its value comes from the instance. It
                ' decides whether the count appears in the text, for example "Se han Integrado 12
                ' Comprobantes...", or only the generic message.
                If detalleDevolucion Then
                    msjDevolucion = "Se han Integrado " & contador & " Comprobantes..."
                Else
                    msjDevolucion = "Registros Generados..."
                End If
            End If
            ' Commit makes the headers, detail lines and MOVIASIENTOMOVI links permanent together.
            ' Any failure before this point leaves none of them, so the collections stay pending
            ' for the next run.
            myTrans.Commit()
            Return msjDevolucion
        Catch ex As Exception
            ' The full exception text, stack trace included, is shown in a modal message box
            ' before the rollback is attempted, so execution waits on the user here with the
            ' transaction still open.
            MsgBox(ex.ToString)
            Try
                ' Rollback uses the same name that was given to BeginTransaction.
                If myTrans IsNot Nothing Then myTrans.Rollback("IntegracionCobros")
            Catch exSql As Exception
                ' If the rollback itself throws while the transaction is still bound to a
                ' connection, the error text is returned at once. Otherwise control falls through
                ' to the return after this inner Try.
                If myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Catch exRb As Exception
            Finally
            End Try
            ' Callers get this fixed text on any failure, so the exception details reach the user
            ' only through the message box above.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on both the success and failure paths, after the return value has already been
            ' decided, and hands the connection back to BD.ABD for closing.
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
End Namespace
