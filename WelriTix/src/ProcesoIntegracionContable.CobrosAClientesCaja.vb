Imports System.Data.SqlClient

Namespace WelriTix
Partial Public Class ProcesoIntegracionContable

#Region "Cobros a Clientes Caja"

    ''' <summary>
    ''' Builds and runs one T-SQL batch that turns qualifying COBRANZAS rows into accounting entries
    ''' (MOVIASIENTO headers, MOVIASIENTODET debit and credit lines, MOVIASIENTOMOVI links), then
    ''' returns a message for the user. codEmpresa, codUsuario, CodModulo, CodCentroCosto and
    ''' codMonedaPrincipal go into every new header. CodSucursal only feeds the audit description.
    ''' condicionesCobranzas is extra filter text, and Tipo picks the grouping: 1 gives one entry
    ''' per collection, any other value one entry per FECHACOBRO. Database failures come back as
    ''' text; a failure in the rate lookup before the Try block reaches the caller as an exception.
    ''' </summary>
    Function CobrosAClientesCaja(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesCobranzas As String, ByVal Tipo As Byte) As String

        ' dt is not declared in this method, so it is state of the class; each call replaces its
        ' contents with the rate table fetched on the next line.
        dt = New DataTable
        ' Fetches the main currency's rates for today's date, passed as Now.ToShortDateString text
        ' in the current culture, and keeps the DataSet's "Table". Only row 0 is read below. If
        ' the table has no rows, the next line throws, and because that happens outside the Try
        ' block the exception goes to the caller instead of becoming an error message.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' CStr gives the rate's text, which may carry grouping and decimal separators. It has to
        ' become a literal T-SQL can parse, because it is pasted unquoted into the script as the
        ' value of @COTIZACION1P.
        cotizacion1 = CStr(dt.Rows(0).Item("Cotizacion1venta"))
        ' Strips the '.' characters first, so that in text such as 1.234,56 the grouping marks go
        ' before the comma is touched; in the other order the new decimal point would be deleted
        ' as well.
        cotizacion1 = cotizacion1.Replace(".", "")
        ' Turns the remaining ',' into the '.' T-SQL expects: 1.234,56 becomes 1234,56 and then
        ' 1234.56. A rate with no separators, such as 850, passes through unchanged.
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' Second rate from the same row. Like cotizacion1, it ends up in the script as
        ' @COTIZACION2P, stored on every new MOVIASIENTO row, and it is also passed as text to the
        ' audit entry.
        cotizacion2 = CStr(dt.Rows(0).Item("Cotizacion2venta"))
        ' Removing the dots must come before the comma rewrite, for the same reason as with
        ' cotizacion1.
        cotizacion2 = cotizacion2.Replace(".", "")
        ' The result is concatenated into SET @COTIZACION2P. Text that is not a valid number makes
        ' the batch fail inside the Try block, which then attempts the rollback and returns the
        ' generic error message.
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' Receives the script's final CONTADOR value. @CONTADOR grows by one each time a
        ' MOVIASIENTO header is inserted, so it counts entries, not lines. With Tipo 1 that equals
        ' the number of collections integrated; otherwise it equals the number of distinct
        ' FECHACOBRO values. Zero means no COBRANZAS row passed the filters.
        Dim registros As Long
        ' Both scripts work in three stages. First, @TABLAPORFORMA gets one debit row (ORDEN 1)
        ' and one credit row (ORDEN 2) per collection and CODFORCOBRO group. Next, debits are
        ' merged into @TABLA per collection and cash account, and credits into one row per
        ' collection. Finally a cursor walks @TABLA and writes headers and lines. Every cursor is
        ' STATIC, so its rows are a snapshot, and each is closed and deallocated so its name is
        ' free for the next declaration.
        sql = ""

        ' Tipo 1 groups the final cursor by CODCOBRANZA and account and orders it by FECHACOBRO,
        ' NUMCOMPROBANTE, ORDEN and account, so each entry's debits come before its credits. A new
        ' header starts whenever CODCOBRANZA differs from @CODANTERIOR, which starts at 0. It
        ' takes the collection's CODSUCURSAL and FECHACOBRO, a comment 'Rec.Nº: ' plus
        ' comprobante, ' - ' and client name cut to 80 characters, and one MOVIASIENTOMOVI link.
        ' Any other Tipo takes the Else script.
        If Tipo = 1 Then
            ' Amounts are multiplied by each row's COTIZACION1 or, for IMPORTERECIBO,
            ' COTIZACION1MR before comparing. Debits go to the CUENTACAJA account for the
            ' collection's NUMCAJA and CODFORCOBRO and are capped at IMPORTERECIBO. For example,
            ' 'CHE' 1,200 plus another form at 300 against 1,000 gives a 'CHE' debit of 1,000 −
            ' 300 = 700 and leaves the other at 300; a lone form of 1,050 gives 1,000. Credits use
            ' CODPLANCUENTA for TIPCOBRO '1' and CODPLANCTAANTICIPO for '0'. HABERDETALLE merges
            ' them per collection: 1,000 here, because 1,500 exceeds the receipt, or the plain
            ' total when smaller.
            sql = " DECLARE @TABLA TABLE(ORDEN INT, IMPORTECOBRO NUMERIC(18,5), IMPORTERECIBO NUMERIC(18,5),  COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
                  " RECIBOMENOSCOBRO NUMERIC(18,5),  SUMATODO NUMERIC(18,5),  SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                  " SUMACHEQUE NUMERIC(18,5),  CUENTAFORMA NUMERIC(25),  CODCOBRANZA NUMERIC(18),  NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                  " FECHACOBRO DATETIME,  CODSUCURSAL NUMERIC(9),  NUMSUCURSAL CHAR(5),  CUENTACONTABLE NUMERIC(25), CLIENTE VARCHAR(80)) " & vbCrLf & _
                  " DECLARE @IMPORTECOBRO NUMERIC(18,5), @IMPORTERECIBO NUMERIC(18,5) , @COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
                  " @RECIBOMENOSCOBRO NUMERIC(18,5), @SUMATODO NUMERIC(18,5), @SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                  " @SUMACHEQUE NUMERIC(18,5), @CUENTAFORMA NUMERIC(25), @CODCOBRANZA NUMERIC(18), @NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                  " @FECHACOBRO DATETIME, @CODSUCURSAL NUMERIC(9), @NUMSUCURSAL CHAR(5), @CUENTACONTABLE NUMERIC(25), @NUMFORCOBRO CHAR(5) " & vbCrLf & _
                  " DECLARE @TABLAPORFORMA TABLE(ORDEN INT, IMPORTECOBRO NUMERIC(18,5), IMPORTERECIBO NUMERIC(18,5), COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
                  " RECIBOMENOSCOBRO NUMERIC(18,5), SUMATODO NUMERIC(18,5), SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                  " SUMACHEQUE NUMERIC(18,5), CUENTAFORMA NUMERIC(25), CODCOBRANZA NUMERIC(18), NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                  " FECHACOBRO DATETIME, CODSUCURSAL NUMERIC(9), NUMSUCURSAL CHAR(5), CUENTACONTABLE NUMERIC(25), NUMFORCOBRO CHAR(5),CLIENTE VARCHAR(80)) " & vbCrLf & _
                  " DECLARE @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @COMENTARIO VARCHAR(80), @CONTADOR NUMERIC(18), @CODDETASIENTO NUMERIC(9), @CODANTERIOR NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODMONEDAP NUMERIC(9), @COTIZACION1P  NUMERIC(18,5), @COTIZACION2P  NUMERIC(18,5) " & vbCrLf & _
                  " DEClARE @CODEMPRESA NUMERIC(9), @CODUSUARIO NUMERIC(9), @IMPORTE NUMERIC(18,5), @ORDEN INT, @CENTROCOSTO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CLIENTE VARCHAR(80) " & vbCrLf & _
                  " SET @CODEMPRESA = " & CStr(codEmpresa) & " " & vbCrLf & _
                  " SET @CODUSUARIO = " & CStr(codUsuario) & " " & vbCrLf & _
                  " SET @CENTROCOSTO = " & CStr(CodCentroCosto) & " " & vbCrLf & _
                  " SET @CODMONEDAP = " & CStr(codMonedaPrincipal) & " " & vbCrLf & _
                  " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
                  " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf & _
                  " SET @CONTADOR = 0 " & vbCrLf & _
                  " SET @CODANTERIOR = 0 " & vbCrLf & _
                  " DECLARE CURSORDEBE CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT  CASE WHEN SUM(CO.IMPORTECOBRO * CO.COTIZACION1) > MAX(CO.IMPORTERECIBO *  CO.COTIZACION1MR) " & vbCrLf & _
                  " AND (SELECT SUM(IMPORTECOBRO * COTIZACION1) FROM COBRANZAS WHERE CODCOBRANZA = CO.CODCOBRANZA) =  SUM(CO.IMPORTECOBRO * CO.COTIZACION1) " & vbCrLf & _
                  " THEN MAX(CO.IMPORTERECIBO * COTIZACION1MR) " & vbCrLf & _
                  " WHEN SUM(CO.IMPORTECOBRO * CO.COTIZACION1) >= MAX(CO.IMPORTERECIBO  *  CO.COTIZACION1MR) " & vbCrLf & _
                  " AND MAX(TC.NUMFORCOBRO) = 'CHE' " & vbCrLf & _
                  " THEN  MAX(CO.IMPORTERECIBO  *  CO.COTIZACION1MR) - " & vbCrLf & _
                  " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                  " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                  " WHERE TF.NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) " & vbCrLf & _
                  " ELSE  SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS IMPORTECOBRO, " & vbCrLf & _
                  " MAX(CO.IMPORTERECIBO *  CO.COTIZACION1MR) AS IMPORTERECIBO, " & vbCrLf & _
                  " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) - MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR) AS COBROMENOSRECIBO, " & vbCrLf & _
                  " MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR ) - SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS RECIBOMENOSCOBRO, " & vbCrLf & _
                  " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & vbCrLf & _
                  " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                  " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                  " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & vbCrLf & _
                  " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                  " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                  " WHERE NUMFORCOBRO = 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMACHEQUE, " & vbCrLf & _
                  " MAX(C.CODPLANCUENTA) AS CUENTAFORMA, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & vbCrLf & _
                  " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CAST(MAX(CO.FECHACOBRO) AS DATETIME)  AS FECHACOBRO, " & vbCrLf & _
                  " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & vbCrLf & _
                  "" & vbCrLf & _
                  " (SELECT MAX(CC.CODPLANCUENTA) from CAJAFACTURASCREDITO FCC " & vbCrLf & _
                  " INNER JOIN CAJAINGRESOS CI ON FCC.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                  " INNER JOIN CAJA C ON C.NUMCAJA = CI.NUMCAJA " & vbCrLf & _
                  " LEFT OUTER JOIN CUENTACAJA CC ON CC.NUMCAJA = CI.NUMCAJA AND CC.CODFORCOBRO = CO.CODFORCOBRO " & vbCrLf & _
                  " where FCC.CODCOBRANZA = CO.CODCOBRANZA AND FCC.CODFORCOBRO=CO.CODFORCOBRO) AS CUENTACONTABLE, " & vbCrLf & _
                  "" & vbCrLf & _
                  " MAX(TC.NUMFORCOBRO) AS  NUNFORCOBRO, " & vbCrLf & _
                  " RTRIM(MAX(C.APELLIDO)) + ' ' + RTRIM(MAX(C.NOMBRE)) AS CLIENTE " & vbCrLf & _
                  " FROM COBRANZAS CO " & vbCrLf & _
                  " INNER JOIN CLIENTES C ON CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN TIPOFORMACOBRO TC ON CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN SUCURSAL SU ON CO.CODSUCURSAL =  SU.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE T ON CO.CODCOMPROBANTE =  T.CODCOMPROBANTE " & vbCrLf & _
                  " WHERE C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND C.CODPLANCTAANTICIPO IS NOT NULL " & vbCrLf & _
                  " AND CO.CODCOMPROBANTE IS NOT NULL " & vbCrLf & _
                  " AND CO.NUMCOMPROBANTE IS NOT NULL " & vbCrLf & _
                  " AND T.COBROS = 1 " & vbCrLf & _
                  " AND CO.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & vbCrLf & _
                  " " & condicionesCobranzas.Replace("FECHA", "CO.FECHACOBRO") & " " & vbCrLf & _
                  "" & vbCrLf & _
                  " and " & vbCrLf & _
                  "(SELECT count(distinct fcc.codforcobro) from CAJAFACTURASCREDITO FCC " & vbCrLf & _
                  "INNER JOIN CAJAINGRESOS CI ON FCC.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                  "INNER JOIN CAJA C ON C.NUMCAJA = CI.NUMCAJA " & vbCrLf & _
                  "LEFT OUTER JOIN CUENTACAJA CC ON CC.NUMCAJA = CI.NUMCAJA AND CC.CODFORCOBRO = fcc.CODFORCOBRO " & vbCrLf & _
                  "where FCC.CODCOBRANZA = CO.CODCOBRANZA " & vbCrLf & _
                  "and cc.codplancuenta is not null) " & vbCrLf & _
                  "= " & vbCrLf & _
                  "(SELECT count(distinct fcc.codforcobro) from CAJAFACTURASCREDITO FCC " & vbCrLf & _
                  "INNER JOIN CAJAINGRESOS CI ON FCC.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                  "INNER JOIN CAJA C ON C.NUMCAJA = CI.NUMCAJA " & vbCrLf & _
                  "LEFT OUTER JOIN CUENTACAJA CC ON CC.NUMCAJA = CI.NUMCAJA AND CC.CODFORCOBRO = fcc.CODFORCOBRO " & vbCrLf & _
                  "where FCC.CODCOBRANZA = CO.CODCOBRANZA ) " & vbCrLf & _
                  " AND (SELECT COUNT(fcc.CODCOBRANZA) FROM cajafacturascredito fcc WHERE fcc.CODCOBRANZA = CO.CODCOBRANZA and codingreso is not null) >= 1 " & vbCrLf & _
                  " GROUP BY CO.CODCOBRANZA, CO.CODFORCOBRO " & vbCrLf & _
                  " ORDER BY CO.CODCOBRANZA, CO.CODFORCOBRO " & vbCrLf & _
                  "      " & vbCrLf & _
                  " OPEN CURSORDEBE " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDEBE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA, @NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @NUMFORCOBRO, @CLIENTE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLAPORFORMA (ORDEN, IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
                  " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
                  " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE, NUMFORCOBRO, CLIENTE ) " & vbCrLf & _
                  " VALUES(1, @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @NUMFORCOBRO, @CLIENTE) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDEBE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @NUMFORCOBRO,@CLIENTE " & vbCrLf & _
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
                  " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLA (ORDEN, IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
                  " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
                  " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE, CLIENTE) " & vbCrLf & _
                  " VALUES(1, @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE) " & vbCrLf & _
                  " FETCH NEXT FROM DEBEDETALLE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE DEBEDETALLE " & vbCrLf & _
                  " DEALLOCATE DEBEDETALLE " & vbCrLf & _
                  " /*Haber*/ " & vbCrLf & _
                  " DECLARE CURSORHABER CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTECOBRO, " & vbCrLf & _
                  " MAX(CO.IMPORTERECIBO *  CO.COTIZACION1MR) AS IMPORTERECIBO, " & vbCrLf & _
                  " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) - MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR) AS COBROMENOSRECIBO, " & vbCrLf & _
                  " MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR ) - SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS RECIBOMENOSCOBRO, " & vbCrLf & _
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
                  " case (co.tipcobro) when '1' then MAX(C.CODPLANCUENTA) when '0' then MAX(C.CODPLANCTAANTICIPO) end AS CUENTACONTABLE, " & vbCrLf & _
                  " RTRIM(MAX(C.APELLIDO)) + ' ' + RTRIM(MAX(C.NOMBRE)) AS CLIENTE " & vbCrLf & _
                  " FROM COBRANZAS CO " & vbCrLf & _
                  " INNER JOIN CLIENTES C ON CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN TIPOFORMACOBRO TC ON CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN SUCURSAL SU ON CO.CODSUCURSAL =  SU.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE T ON CO.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
                  " WHERE C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND C.CODPLANCTAANTICIPO IS NOT NULL " & vbCrLf & _
                  " AND CO.CODCOMPROBANTE IS NOT NULL " & vbCrLf & _
                  " AND CO.NUMCOMPROBANTE IS NOT NULL " & vbCrLf & _
                  " AND T.COBROS = 1 " & vbCrLf & _
                  " AND CO.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & vbCrLf & _
                  " " & condicionesCobranzas.Replace("FECHA", "CO.FECHACOBRO") & " " & vbCrLf & _
                  "" & vbCrLf & _
                  " and " & vbCrLf & _
                  "(SELECT count(distinct fcc.codforcobro) from CAJAFACTURASCREDITO FCC  " & vbCrLf & _
                  "INNER JOIN CAJAINGRESOS CI ON FCC.CODINGRESO = CI.CODINGRESO  " & vbCrLf & _
                  "INNER JOIN CAJA C ON C.NUMCAJA = CI.NUMCAJA  " & vbCrLf & _
                  "LEFT OUTER JOIN CUENTACAJA CC ON CC.NUMCAJA = CI.NUMCAJA AND CC.CODFORCOBRO = fcc.CODFORCOBRO  " & vbCrLf & _
                  "where FCC.CODCOBRANZA = CO.CODCOBRANZA  " & vbCrLf & _
                  "and cc.codplancuenta is not null) " & vbCrLf & _
                  "= " & vbCrLf & _
                  "(SELECT count(distinct fcc.codforcobro) from CAJAFACTURASCREDITO FCC " & vbCrLf & _
                  "INNER JOIN CAJAINGRESOS CI ON FCC.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                  "INNER JOIN CAJA C ON C.NUMCAJA = CI.NUMCAJA " & vbCrLf & _
                  "LEFT OUTER JOIN CUENTACAJA CC ON CC.NUMCAJA = CI.NUMCAJA AND CC.CODFORCOBRO = fcc.CODFORCOBRO " & vbCrLf & _
                  "where FCC.CODCOBRANZA = CO.CODCOBRANZA ) " & vbCrLf & _
                  " AND (SELECT COUNT(fcc.CODCOBRANZA) FROM cajafacturascredito fcc WHERE fcc.CODCOBRANZA = CO.CODCOBRANZA and codingreso is not null) >= 1 " & vbCrLf & _
                  " GROUP BY CO.CODCOBRANZA, CO.CODFORCOBRO, co.tipcobro " & vbCrLf & _
                  " ORDER BY CODCOBRANZA, CO.CODFORCOBRO " & vbCrLf & _
                  " OPEN CURSORHABER " & vbCrLf & _
                  " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLAPORFORMA (ORDEN, IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
                  " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
                  " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE, CLIENTE) " & vbCrLf & _
                  " VALUES(2, @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE " & vbCrLf & _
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
                  " MAX(RECIBOMENOSCOBRO), MAX(SUMATODO), MAX(SUMATODOSINCHEQUE), MAX(SUMACHEQUE), MAX(CUENTAFORMA), " & vbCrLf & _
                  " MAX(CODCOBRANZA), MAX(NUMCOMPROBANTE), MAX(FECHACOBRO), MAX(CODSUCURSAL), MAX(NUMSUCURSAL), MAX(CUENTACONTABLE), MAX(CLIENTE) " & vbCrLf & _
                  " FROM @TABLAPORFORMA  WHERE ORDEN = 2 GROUP BY CODCOBRANZA " & vbCrLf & _
                  " OPEN HABERDETALLE " & vbCrLf & _
                  " FETCH NEXT FROM HABERDETALLE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE,@CLIENTE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLA (ORDEN, IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
                  " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
                  " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE,CLIENTE  ) " & vbCrLf & _
                  " VALUES(2,@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE ) " & vbCrLf & _
                  " FETCH NEXT FROM HABERDETALLE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE , @CLIENTE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE HABERDETALLE " & vbCrLf & _
                  " DEALLOCATE HABERDETALLE " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
                  " SET @CODMODULO = " & CStr(CodModulo) & " " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT MAX(ORDEN) AS ORDEN, SUM(ROUND(IMPORTECOBRO,0)) AS IMPORTEREAL, " & vbCrLf & _
                  " CODCOBRANZA AS CODCOBRANZA, MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, " & vbCrLf & _
                  " MAX(FECHACOBRO) AS FECHACOBRO, MAX(CODSUCURSAL) AS CODSUCURSAL, CUENTACONTABLE  AS CUENTACONTABLE, " & vbCrLf & _
                  " MAX(CLIENTE) AS CLIENTE " & vbCrLf & _
                  " FROM @TABLA WHERE ORDEN = 1 GROUP BY CODCOBRANZA, CUENTACONTABLE " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT MAX(ORDEN) AS ORDEN, SUM(ROUND(IMPORTECOBRO,0)) AS IMPORTEREAL, " & vbCrLf & _
                  " CODCOBRANZA AS CODCOBRANZA, MAX(NUMCOMPROBANTE) AS MAXCOMPROBANTE, " & vbCrLf & _
                  " MAX(FECHACOBRO) AS FECHACOBRO, MAX(CODSUCURSAL) AS CODSUCURSAL, CUENTACONTABLE AS CUENTACONTABLE, " & vbCrLf & _
                  " MAX(CLIENTE) AS CLIENTE " & vbCrLf & _
                  " FROM @TABLA WHERE ORDEN = 2 GROUP BY CODCOBRANZA, CUENTACONTABLE " & vbCrLf & _
                  " ORDER BY FECHACOBRO, NUMCOMPROBANTE, ORDEN, CUENTACONTABLE " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTO " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @IMPORTE, @CODCOBRANZA, @NUMCOMPROBANTE, " & vbCrLf & _
                  " @FECHACOBRO, @CODSUCURSAL, @CUENTACONTABLE, @CLIENTE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " IF  @CODANTERIOR <> @CODCOBRANZA " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " SET @CODDETASIENTO = 0 " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " SET @COMENTARIO = SUBSTRING('Rec.Nº: ' + RTRIM(@NUMCOMPROBANTE) + ' - ' + RTRIM(@CLIENTE),1,80) " & vbCrLf & _
                  " SET @CODANTERIOR = @CODCOBRANZA " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                  " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHACOBRO, @COTIZACION1P, @COTIZACION2P) " & vbCrLf & _
                  " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODCOBRANZA, CODASIENTO) " & vbCrLf & _
                  " VALUES (@CODCOBRANZA, @CODASIENTO) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " IF  @ORDEN = 1 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTODET*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, @IMPORTE, 0) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " ELSE " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTODET*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, 0, @IMPORTE) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @IMPORTE, @CODCOBRANZA, @NUMCOMPROBANTE, " & vbCrLf & _
                  " @FECHACOBRO, @CODSUCURSAL, @CUENTACONTABLE, @CLIENTE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTO " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTO " & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "

        Else

            ' Uses the same filters and amount rules as the Tipo 1 script, with two differences.
            ' CUENTAFORMA follows TIPCOBRO on both sides. The final cursor groups @TABLA by
            ' FECHACOBRO and account, so each date gets one entry whose lines merge all that
            ' date's collections. @FECHAANTERIOR starts at '01/01/1900', so the first row always
            ' opens an entry. The comment is 'Cobros del ' plus the date as dd/mm/yyyy.
            ' CODSUCURSAL is the SUCURSAL row numbered '01', or '1101' if there is none. A nested
            ' cursor links every distinct collection of that date in MOVIASIENTOMOVI.
            sql = " DECLARE @TABLA TABLE(ORDEN INT, IMPORTECOBRO NUMERIC(18,5), IMPORTERECIBO NUMERIC(18,5),  COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
                  " RECIBOMENOSCOBRO NUMERIC(18,5),  SUMATODO NUMERIC(18,5),  SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                  " SUMACHEQUE NUMERIC(18,5),  CUENTAFORMA NUMERIC(25),  CODCOBRANZA NUMERIC(18),  NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                  " FECHACOBRO DATETIME,  CODSUCURSAL NUMERIC(9),  NUMSUCURSAL CHAR(5),  CUENTACONTABLE NUMERIC(25), CLIENTE VARCHAR(80)) " & vbCrLf & _
                  " DECLARE @IMPORTECOBRO NUMERIC(18,5), @IMPORTERECIBO NUMERIC(18,5) , @COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
                  " @RECIBOMENOSCOBRO NUMERIC(18,5), @SUMATODO NUMERIC(18,5), @SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                  " @SUMACHEQUE NUMERIC(18,5), @CUENTAFORMA NUMERIC(25), @CODCOBRANZA NUMERIC(18), @NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                  " @FECHACOBRO DATETIME, @CODSUCURSAL NUMERIC(9), @NUMSUCURSAL CHAR(5), @CUENTACONTABLE NUMERIC(25), @NUMFORCOBRO CHAR(5) " & vbCrLf & _
                  " DECLARE @TABLAPORFORMA TABLE(ORDEN INT, IMPORTECOBRO NUMERIC(18,5), IMPORTERECIBO NUMERIC(18,5), COBROMENOSRECIBO NUMERIC(18,5), " & vbCrLf & _
                  " RECIBOMENOSCOBRO NUMERIC(18,5), SUMATODO NUMERIC(18,5), SUMATODOSINCHEQUE NUMERIC(18,5), " & vbCrLf & _
                  " SUMACHEQUE NUMERIC(18,5), CUENTAFORMA NUMERIC(25), CODCOBRANZA NUMERIC(18), NUMCOMPROBANTE CHAR(20), " & vbCrLf & _
                  " FECHACOBRO DATETIME, CODSUCURSAL NUMERIC(9), NUMSUCURSAL CHAR(5), CUENTACONTABLE NUMERIC(25), NUMFORCOBRO CHAR(5),CLIENTE VARCHAR(80)) " & vbCrLf & _
                  " DECLARE @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CODSISTEMAS NUMERIC(9), @CODMODULO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @COMENTARIO VARCHAR(80), @CONTADOR NUMERIC(18), @CODDETASIENTO NUMERIC(9), @CODANTERIOR NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODMONEDAP NUMERIC(9), @COTIZACION1P  NUMERIC(18,5), @COTIZACION2P  NUMERIC(18,5) " & vbCrLf & _
                  " DEClARE @CODEMPRESA NUMERIC(9), @CODUSUARIO NUMERIC(9), @IMPORTE NUMERIC(18,5), @ORDEN INT, @CENTROCOSTO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CLIENTE VARCHAR(80), @FECHAANTERIOR AS DATETIME, @SUCURSAL NUMERIC(9) " & vbCrLf & _
                  " SET @CODEMPRESA =  " & CStr(codEmpresa) & " " & vbCrLf & _
                  " SET @CODUSUARIO =  " & CStr(codUsuario) & " " & vbCrLf & _
                  " SET @CENTROCOSTO =  " & CStr(CodCentroCosto) & " " & vbCrLf & _
                  " SET @CODMONEDAP =  " & CStr(codMonedaPrincipal) & " " & vbCrLf & _
                  " SET @COTIZACION1P =  " & cotizacion1 & " " & vbCrLf & _
                  " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf & _
                  " SET @CONTADOR = 0 " & vbCrLf & _
                  " SET @CODANTERIOR = 0 " & vbCrLf & _
                  " DECLARE CURSORDEBE CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT  CASE WHEN SUM(CO.IMPORTECOBRO * CO.COTIZACION1) > MAX(CO.IMPORTERECIBO *  CO.COTIZACION1MR) " & vbCrLf & _
                  " AND (SELECT SUM(IMPORTECOBRO * COTIZACION1) FROM COBRANZAS WHERE CODCOBRANZA = CO.CODCOBRANZA) =  SUM(CO.IMPORTECOBRO * CO.COTIZACION1) " & vbCrLf & _
                  " THEN MAX(CO.IMPORTERECIBO * COTIZACION1MR) " & vbCrLf & _
                  " WHEN SUM(CO.IMPORTECOBRO * CO.COTIZACION1) >= MAX(CO.IMPORTERECIBO  *  CO.COTIZACION1MR) " & vbCrLf & _
                  " AND MAX(TC.NUMFORCOBRO) = 'CHE' " & vbCrLf & _
                  " THEN  MAX(CO.IMPORTERECIBO  *  CO.COTIZACION1MR) - " & vbCrLf & _
                  " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                  " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                  " WHERE TF.NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) " & vbCrLf & _
                  " ELSE  SUM(CO.IMPORTECOBRO * CO.COTIZACION1) END AS IMPORTECOBRO, " & vbCrLf & _
                  " MAX(CO.IMPORTERECIBO *  CO.COTIZACION1MR) AS IMPORTERECIBO, " & vbCrLf & _
                  " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) - MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR) AS COBROMENOSRECIBO, " & vbCrLf & _
                  " MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR ) - SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS RECIBOMENOSCOBRO, " & vbCrLf & _
                  " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & vbCrLf & _
                  " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                  " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                  " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & vbCrLf & _
                  " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                  " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                  " WHERE NUMFORCOBRO = 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMACHEQUE, " & vbCrLf & _
                  " CASE (CO.tiPCOBRO) when '1' THEN MAX(C.CODPLANCUENTA) WHEN '0' THEN MAX(C.CODPLANCTAANTICIPO) END AS CUENTAFORMA, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & vbCrLf & _
                  " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CAST(MAX(CO.FECHACOBRO) AS DATETIME)  AS FECHACOBRO, " & vbCrLf & _
                  " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & vbCrLf & _
                  "" & vbCrLf & _
                  " (SELECT MAX(CC.CODPLANCUENTA) from CAJAFACTURASCREDITO FCC " & vbCrLf & _
                  " INNER JOIN CAJAINGRESOS CI ON FCC.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                  " INNER JOIN CAJA C ON C.NUMCAJA = CI.NUMCAJA " & vbCrLf & _
                  " LEFT OUTER JOIN CUENTACAJA CC ON CC.NUMCAJA = CI.NUMCAJA AND CC.CODFORCOBRO = CO.CODFORCOBRO " & vbCrLf & _
                  " where FCC.CODCOBRANZA = CO.CODCOBRANZA AND FCC.CODFORCOBRO=CO.CODFORCOBRO) AS CUENTACONTABLE, " & vbCrLf & _
                  "" & vbCrLf & _
                  " MAX(TC.NUMFORCOBRO) AS  NUNFORCOBRO, " & vbCrLf & _
                  " RTRIM(MAX(C.APELLIDO)) + ' ' + RTRIM(MAX(C.NOMBRE)) AS CLIENTE " & vbCrLf & _
                  " FROM COBRANZAS CO " & vbCrLf & _
                  " INNER JOIN CLIENTES C ON CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN TIPOFORMACOBRO TC ON CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN SUCURSAL SU ON CO.CODSUCURSAL =  SU.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE T ON CO.CODCOMPROBANTE =  T.CODCOMPROBANTE " & vbCrLf & _
                  " WHERE C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND C.CODPLANCTAANTICIPO IS NOT NULL " & vbCrLf & _
                  " AND CO.CODCOMPROBANTE IS NOT NULL " & vbCrLf & _
                  " AND CO.NUMCOMPROBANTE IS NOT NULL " & vbCrLf & _
                  " AND T.COBROS = 1 " & vbCrLf & _
                  " AND CO.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & vbCrLf & _
                  " " & condicionesCobranzas.Replace("FECHA", "CO.FECHACOBRO") & " " & vbCrLf & _
                  " and (SELECT count(distinct fcc.codforcobro) from CAJAFACTURASCREDITO FCC " & vbCrLf & _
                  "INNER JOIN CAJAINGRESOS CI ON FCC.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                  "INNER JOIN CAJA C ON C.NUMCAJA = CI.NUMCAJA " & vbCrLf & _
                  "LEFT OUTER JOIN CUENTACAJA CC ON CC.NUMCAJA = CI.NUMCAJA AND CC.CODFORCOBRO = fcc.CODFORCOBRO " & vbCrLf & _
                  "where FCC.CODCOBRANZA = CO.CODCOBRANZA " & vbCrLf & _
                  "and cc.codplancuenta is not null) " & vbCrLf & _
                  "= " & vbCrLf & _
                  "(SELECT count(distinct fcc.codforcobro) from CAJAFACTURASCREDITO FCC " & vbCrLf & _
                  "INNER JOIN CAJAINGRESOS CI ON FCC.CODINGRESO = CI.CODINGRESO " & vbCrLf & _
                  "INNER JOIN CAJA C ON C.NUMCAJA = CI.NUMCAJA " & vbCrLf & _
                  "LEFT OUTER JOIN CUENTACAJA CC ON CC.NUMCAJA = CI.NUMCAJA AND CC.CODFORCOBRO = fcc.CODFORCOBRO " & vbCrLf & _
                  "where FCC.CODCOBRANZA = CO.CODCOBRANZA ) " & vbCrLf & _
                  " AND (SELECT COUNT(fcc.CODCOBRANZA) FROM cajafacturascredito fcc WHERE fcc.CODCOBRANZA = CO.CODCOBRANZA and codingreso is not null) >= 1  " & vbCrLf & _
                  " GROUP BY CO.CODCOBRANZA, CO.CODFORCOBRO, CO.tiPCOBRO " & vbCrLf & _
                  " ORDER BY CO.CODCOBRANZA, CO.CODFORCOBRO " & vbCrLf & _
                  " OPEN CURSORDEBE " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDEBE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA, @NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @NUMFORCOBRO, @CLIENTE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLAPORFORMA (ORDEN, IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
                  " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
                  " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE, NUMFORCOBRO, CLIENTE ) " & vbCrLf & _
                  " VALUES(1, @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @NUMFORCOBRO, @CLIENTE) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDEBE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @NUMFORCOBRO,@CLIENTE " & vbCrLf & _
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
                  " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLA (ORDEN, IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
                  " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
                  " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE, CLIENTE) " & vbCrLf & _
                  " VALUES(1, @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE) " & vbCrLf & _
                  " FETCH NEXT FROM DEBEDETALLE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE DEBEDETALLE " & vbCrLf & _
                  " DEALLOCATE DEBEDETALLE " & vbCrLf & _
                  " /*Haber*/ " & vbCrLf & _
                  " DECLARE CURSORHABER CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS IMPORTECOBRO, " & vbCrLf & _
                  " MAX(CO.IMPORTERECIBO *  CO.COTIZACION1MR) AS IMPORTERECIBO, " & vbCrLf & _
                  " SUM(CO.IMPORTECOBRO * CO.COTIZACION1) - MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR) AS COBROMENOSRECIBO, " & vbCrLf & _
                  " MAX(CO.IMPORTERECIBO * CO.COTIZACION1MR ) - SUM(CO.IMPORTECOBRO * CO.COTIZACION1) AS RECIBOMENOSCOBRO, " & vbCrLf & _
                  " (SELECT SUM((B.IMPORTECOBRO * B.COTIZACION1)) FROM COBRANZAS B WHERE B.CODCOBRANZA = CO.CODCOBRANZA) AS SUMATODO, " & vbCrLf & _
                  " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                  " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                  " WHERE NUMFORCOBRO <> 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMATODOSINCHEQUE, " & vbCrLf & _
                  " ISNULL((SELECT SUM((B.IMPORTECOBRO  * B.COTIZACION1)) FROM COBRANZAS B " & vbCrLf & _
                  " INNER JOIN TIPOFORMACOBRO TF ON B.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
                  " WHERE NUMFORCOBRO = 'CHE' AND B.CODCOBRANZA = CO.CODCOBRANZA ),0) AS SUMACHEQUE, " & vbCrLf & _
                  " CASE (CO.tiPCOBRO) when '1' THEN MAX(C.CODPLANCUENTA) WHEN '0' THEN MAX(C.CODPLANCTAANTICIPO) END AS CUENTAFORMA, MAX(CO.CODCOBRANZA) AS CODCOBRANZA, " & vbCrLf & _
                  " MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, CAST(MAX(CO.FECHACOBRO)  AS DATETIME) AS FECHACOBRO, " & vbCrLf & _
                  " MAX(CO.CODSUCURSAL) AS CODSUCURSAL, MAX(RTRIM(SU.NUMSUCURSAL)) AS NUMSUCURSAL, " & vbCrLf & _
                  " CASE (CO.tiPCOBRO) when '1' THEN MAX(C.CODPLANCUENTA) WHEN '0' THEN MAX(C.CODPLANCTAANTICIPO) END AS CUENTACONTABLE, " & vbCrLf & _
                  " RTRIM(MAX(C.APELLIDO)) + ' ' + RTRIM(MAX(C.NOMBRE)) AS CLIENTE " & vbCrLf & _
                  " FROM COBRANZAS CO " & vbCrLf & _
                  " INNER JOIN CLIENTES C ON CO.CODCLIENTE = C.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN TIPOFORMACOBRO TC ON CO.CODFORCOBRO = TC.CODFORCOBRO " & vbCrLf & _
                  " INNER JOIN SUCURSAL SU ON CO.CODSUCURSAL =  SU.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN TIPOCOMPROBANTE T ON CO.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
                  " WHERE C.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND C.CODPLANCTAANTICIPO IS NOT NULL " & vbCrLf & _
                  " AND CO.CODCOMPROBANTE IS NOT NULL " & vbCrLf & _
                  " AND CO.NUMCOMPROBANTE IS NOT NULL " & vbCrLf & _
                  " AND T.COBROS = 1 " & vbCrLf & _
                  " AND CO.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODCOBRANZA) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRANZA = CO.CODCOBRANZA) = 0 " & vbCrLf & _
                  " " & condicionesCobranzas.Replace("FECHA", "CO.FECHACOBRO") & " " & vbCrLf & _
                  " and (SELECT count(distinct fcc.codforcobro) from CAJAFACTURASCREDITO FCC  INNER JOIN CAJAINGRESOS CI ON FCC.CODINGRESO = CI.CODINGRESO  INNER JOIN CAJA C ON C.NUMCAJA = CI.NUMCAJA  LEFT OUTER JOIN CUENTACAJA CC ON CC.NUMCAJA = CI.NUMCAJA AND CC.CODFORCOBRO = fcc.CODFORCOBRO  where FCC.CODCOBRANZA = CO.CODCOBRANZA   and cc.codplancuenta is not null)  = (SELECT count(distinct fcc.codforcobro) from CAJAFACTURASCREDITO FCC  INNER JOIN CAJAINGRESOS CI ON FCC.CODINGRESO = CI.CODINGRESO  INNER JOIN CAJA C ON C.NUMCAJA = CI.NUMCAJA  LEFT OUTER JOIN CUENTACAJA CC ON CC.NUMCAJA = CI.NUMCAJA AND CC.CODFORCOBRO = fcc.CODFORCOBRO  where FCC.CODCOBRANZA = CO.CODCOBRANZA )  AND (SELECT COUNT(fcc.CODCOBRANZA) FROM cajafacturascredito fcc WHERE fcc.CODCOBRANZA = CO.CODCOBRANZA and codingreso is not null) >= 1    GROUP BY CO.CODCOBRANZA, CO.CODFORCOBRO, CO.tipcobro " & vbCrLf & _
                  " ORDER BY CODCOBRANZA, CO.CODFORCOBRO " & vbCrLf & _
                  " OPEN CURSORHABER " & vbCrLf & _
                  " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLAPORFORMA (ORDEN, IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
                  " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
                  " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE, CLIENTE) " & vbCrLf & _
                  " VALUES(2, @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORHABER INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE " & vbCrLf & _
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
                  " MAX(RECIBOMENOSCOBRO), MAX(SUMATODO), MAX(SUMATODOSINCHEQUE), MAX(SUMACHEQUE), MAX(CUENTAFORMA), " & vbCrLf & _
                  " MAX(CODCOBRANZA), MAX(NUMCOMPROBANTE), MAX(FECHACOBRO), MAX(CODSUCURSAL), MAX(NUMSUCURSAL), MAX(CUENTACONTABLE), MAX(CLIENTE) " & vbCrLf & _
                  " FROM @TABLAPORFORMA  WHERE ORDEN = 2 GROUP BY CODCOBRANZA " & vbCrLf & _
                  " OPEN HABERDETALLE " & vbCrLf & _
                  " FETCH NEXT FROM HABERDETALLE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO,@SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE,@CLIENTE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT @TABLA (ORDEN, IMPORTECOBRO, IMPORTERECIBO, COBROMENOSRECIBO, " & vbCrLf & _
                  " RECIBOMENOSCOBRO, SUMATODO, SUMATODOSINCHEQUE, SUMACHEQUE, CUENTAFORMA, " & vbCrLf & _
                  " CODCOBRANZA, NUMCOMPROBANTE, FECHACOBRO, CODSUCURSAL, NUMSUCURSAL, CUENTACONTABLE,CLIENTE  ) " & vbCrLf & _
                  " VALUES(2,@IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE, @CLIENTE ) " & vbCrLf & _
                  " FETCH NEXT FROM HABERDETALLE INTO @IMPORTECOBRO, @IMPORTERECIBO, @COBROMENOSRECIBO, " & vbCrLf & _
                  " @RECIBOMENOSCOBRO, @SUMATODO, @SUMATODOSINCHEQUE, @SUMACHEQUE, @CUENTAFORMA, " & vbCrLf & _
                  " @CODCOBRANZA,@NUMCOMPROBANTE, @FECHACOBRO, @CODSUCURSAL, @NUMSUCURSAL, @CUENTACONTABLE , @CLIENTE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE HABERDETALLE " & vbCrLf & _
                  " DEALLOCATE HABERDETALLE " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
                  " SET @CODMODULO =  " & CStr(CodModulo) & " " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTO CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT MAX(ORDEN) AS ORDEN, SUM(ROUND(IMPORTECOBRO,0)) AS IMPORTEREAL, " & vbCrLf & _
                  " MAX(CODCOBRANZA) AS CODCOBRANZA, MAX(NUMCOMPROBANTE) AS NUMCOMPROBANTE, " & vbCrLf & _
                  " MAX(FECHACOBRO) AS FECHACOBRO, MAX(CODSUCURSAL) AS CODSUCURSAL, CUENTACONTABLE  AS CUENTACONTABLE, " & vbCrLf & _
                  " MAX(CLIENTE) AS CLIENTE " & vbCrLf & _
                  " FROM @TABLA WHERE ORDEN = 1 " & vbCrLf & _
                  " GROUP BY FECHACOBRO, CUENTACONTABLE " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT MAX(ORDEN) AS ORDEN, SUM(ROUND(IMPORTECOBRO,0)) AS IMPORTEREAL, " & vbCrLf & _
                  " MAX(CODCOBRANZA) AS CODCOBRANZA, MAX(NUMCOMPROBANTE) AS MAXCOMPROBANTE, " & vbCrLf & _
                  " MAX(FECHACOBRO) AS FECHACOBRO, MAX(CODSUCURSAL) AS CODSUCURSAL, CUENTACONTABLE AS CUENTACONTABLE, " & vbCrLf & _
                  " MAX(CLIENTE) AS CLIENTE " & vbCrLf & _
                  " FROM @TABLA WHERE ORDEN = 2 " & vbCrLf & _
                  " GROUP BY FECHACOBRO, CUENTACONTABLE " & vbCrLf & _
                  " ORDER BY FECHACOBRO, ORDEN, CUENTACONTABLE " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTO " & vbCrLf & _
                  " SET @FECHAANTERIOR = '01/01/1900' " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @IMPORTE, @CODCOBRANZA, @NUMCOMPROBANTE, " & vbCrLf & _
                  " @FECHACOBRO, @CODSUCURSAL, @CUENTACONTABLE, @CLIENTE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " IF  @FECHAANTERIOR <> @FECHACOBRO " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " SET @CODDETASIENTO = 0 " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " SET @COMENTARIO = SUBSTRING('Cobros del ' + CONVERT(VARCHAR(10), @FECHACOBRO,103),1,80) " & vbCrLf & _
                  " SET @FECHAANTERIOR = @FECHACOBRO " & vbCrLf & _
                  " SET @SUCURSAL = ISNULL((SELECT MAX(CODSUCURSAL) FROM SUCURSAL WHERE NUMSUCURSAL = '01'),(SELECT MAX(CODSUCURSAL) FROM SUCURSAL WHERE NUMSUCURSAL = '1101')) " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                  " VALUES(@CODASIENTO, @SUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAP, @FECHACOBRO, @COTIZACION1P, @COTIZACION2P) " & vbCrLf & _
                  " /*Movi Asiento Movi*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT DISTINCT CODCOBRANZA AS CODCOBRANZA " & vbCrLf & _
                  " FROM @TABLA " & vbCrLf & _
                  " WHERE FECHACOBRO = @FECHACOBRO " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCOBRANZA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODCOBRANZA, CODASIENTO) " & vbCrLf & _
                  " VALUES (@CODCOBRANZA, @CODASIENTO) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCOBRANZA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " END " & vbCrLf & _
                  " IF  @ORDEN = 1 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTODET*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, @IMPORTE, 0) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " ELSE " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MOVIASIENTODET*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACONTABLE, @COMENTARIO, 0, @IMPORTE) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTO INTO @ORDEN, @IMPORTE, @CODCOBRANZA, @NUMCOMPROBANTE, " & vbCrLf & _
                  " @FECHACOBRO, @CODSUCURSAL, @CUENTACONTABLE, @CLIENTE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTO " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTO " & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "

        End If

        ' Every database step sits in this block, so a failure anywhere from opening the
        ' connection to Commit ends in a rollback attempt and a returned message rather than an
        ' exception.
        Try
            ' ser is a class field, and it is also what the Finally block uses to close the
            ' connection.
            ser = New BD.ABD
            cnn = New SqlConnection
            ' cnn ends up as the connection returned by ser.Abrir. It must already be open,
            ' because BeginTransaction is called on it directly.
            cnn = ser.Abrir
            ' A named ReadCommitted transaction wraps the batch and the audit call, so entries,
            ' lines and links are kept or undone together. The same name is passed to Rollback in
            ' the handler.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionCobros")
            ' cmd is a class field that keeps its settings between calls; pointing it at this
            ' call's connection replaces any connection left from an earlier call.
            cmd.Connection = cnn
            ' SqlCommand refuses to execute on a connection with a pending local transaction
            ' unless the command is enlisted in that transaction, so this assignment is required
            ' before ExecuteReader.
            cmd.Transaction = myTrans
            ' The script reads only COBRANZAS rows that meet all of these conditions: they belong
            ' to @CODEMPRESA; their voucher type has COBROS = 1; CODCOMPROBANTE and NUMCOMPROBANTE
            ' are filled; the client has both CODPLANCUENTA and CODPLANCTAANTICIPO; they have no
            ' MOVIASIENTOMOVI link; they have a CAJAFACTURASCREDITO row with CODINGRESO set; and
            ' every linked CODFORCOBRO has a CUENTACAJA account. condicionesCobranzas follows
            ' these tests with every 'FECHA' rewritten to CO.FECHACOBRO, so it must be empty or
            ' start with a connective such as AND. The link test stops a collection from being
            ' integrated twice.
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so 300000 allows about 83 hours for a batch that
            ' processes its cursors row by row.
            cmd.CommandTimeout = 300000
            ' Runs the whole batch in one round trip. New CODASIENTO and NUMMOVIMIENTO values
            ' continue from the current maxima in MOVIASIENTO: maxima of 57 and 120 give 58 and
            ' 121 to the first new entry. CODDETASIENTO restarts at 1 for each entry. Each @TABLA
            ' amount is rounded to whole units before summing, so rows of 700.4 and 299.6 post as
            ' 700 and 300.
            dr = cmd.ExecuteReader
            ' The message is chosen only after the reader has been closed and the count is known.
            Dim mensaje As String = ""
            ' The inner block makes sure the reader is closed even when reading the count fails,
            ' before control reaches the outer handler.
            Try
                ' Only the final SELECT @CONTADOR returns rows to the client; the declarations,
                ' cursors and inserts before it return none, so the first row of the first result
                ' set is the count. If Read finds no row, the indexer on the next line throws.
                dr.Read()
                ' CONTADOR arrives as a NUMERIC(18) value and is converted implicitly to Long. It
                ' cannot be NULL, because the script sets @CONTADOR to 0 before any loop.
                registros = dr("CONTADOR")
            Catch ex As Exception
                ' Rethrows unchanged to the outer Catch, which attempts the rollback; the Finally
                ' below runs first.
                Throw
            Finally
                ' The reader must be closed before cmd's connection is used again. The audit call
                ' below receives cmd, and a SqlConnection cannot run another command while a
                ' reader is open on it unless MARS is enabled. Commit also fails while a reader is
                ' still open.
                dr.Close()
            End Try

            ' A zero count means nothing matched the filters. No audit entry is written in that
            ' case, and the transaction is still committed with no changes.
            If registros = 0 Then
                ' Returned as-is after the empty commit.
                mensaje = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion is read from class state. When it is true, the message reports
                ' the entry count; otherwise it uses a fixed text.
                If detalleDevolucion Then
                    ' For three entries this gives "Se han Integrado 3 Comprobantes...".
                    mensaje = "Se han Integrado " & CStr(registros) & " Comprobantes..."
                Else
                    ' Used whenever the flag is off, regardless of the count.
                    mensaje = "Registros Generados..."
                End If
            End If

            ' The audit entry is written only when at least one entry was created, before Commit.
            ' It receives cmd, which still carries the open connection and the transaction.
            If registros > 0 Then
                ' The description combines the SUCURSAL description looked up for CodSucursal with
                ' the class fields fechaDesde and fechaHasta. The converted rates, today's date
                ' twice and registros as text are passed as well. Any exception here goes to the
                ' outer Catch and its rollback attempt, together with the entries the batch
                ' inserted.
                auditoria.InsertarMovimiento("Integracion Cobro a Clientes Caja", "", "", "", "", cotizacion1, cotizacion2, Now.ToShortDateString, Now.ToShortDateString, "Sucursal " & sentFuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", CStr(CodSucursal), codEmpresa) & " / Desde Fecha " & fechaDesde & " - Hasta Fecha " & fechaHasta, CStr(0), CStr(registros), 1, 0, 0, codUsuario, codEmpresa, cmd)
            End If

            ' Commit comes last, so the entries persist only if the batch, the count read and the
            ' audit call all succeeded.
            myTrans.Commit()
            ' The Finally below still closes the connection after this Return.
            Return mensaje
        Catch ex As Exception
            ' Shows the full exception text, including the stack, in a modal message box before
            ' the rollback. The caller receives only the generic text returned below.
            MsgBox(ex.ToString)
            ' Rollback has its own Try because it can fail too, for instance when myTrans is
            ' Nothing or its connection is gone because the failure happened while opening.
            Try
                ' Uses the name given to BeginTransaction. A successful rollback removes every
                ' insert the batch made, including the MOVIASIENTOMOVI links, so the same
                ' collections qualify again on the next run.
                myTrans.Rollback("IntegracionCobros")
            Catch exc1 As Exception
                ' When the rollback failed for lack of a transaction or a connection, the empty
                ' branch falls through to the Return after this block; both paths give the caller
                ' the same text.
                If myTrans Is Nothing OrElse myTrans.Connection Is Nothing Then
                Else
                    ' The rollback failed on a transaction that still had a connection; the
                    ' generic error text is returned from here.
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            ' Reached after a successful rollback, or after the fall-through when there was no
            ' transaction to roll back.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on every path, including each Return above, so the connection is closed through
            ' ser whether the integration committed or not.
            ser.Cerrar(cnn)
        End Try

    End Function

#End Region

End Class
End Namespace
