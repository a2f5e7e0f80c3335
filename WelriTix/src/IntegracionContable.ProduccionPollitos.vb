Imports System.Data.SqlClient
Imports BL


Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Builds one T-SQL batch chosen by Tipo, runs it in a single transaction, and turns the count
    ''' of accounting entries it created into a message for the user. Each entry is a MOVIASIENTO
    ''' header with MOVIASIENTODET lines, and each production it covers gets a row in
    ''' MOVIASIENTOMOVI. Every batch skips productions that already have such a row, so running the
    ''' method again only picks up new productions. condicionesProduccion is pasted into the WHERE
    ''' clauses as raw SQL right after the company filter, so it must be empty or begin with AND,
    ''' and it may use the aliases M (production) and S (branch).
    ''' </summary>
    Public Function ProduccionPollitos(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, _
                                     ByVal CodCentroCosto As Long, ByVal condicionesProduccion As String, ByVal Tipo As Byte, ByVal FechaHasta As String) As String

        ' Receives the CONTADOR value selected at the end of the batch, which is the number of
        ' MOVIASIENTO headers inserted. If the batch reports 0, the "no vouchers" message is
        ' chosen below.
        Dim filas As Long = 0

        dt = New DataTable
        ' Reads the main currency's exchange rate for today's date, as given by
        ' Now.ToShortDateString, not for the production dates. Rows(0) assumes the returned table
        ' has at least one row. If the table is empty this line throws before the Try below is
        ' entered, so the exception reaches the caller instead of becoming a returned message.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' The rate is kept as text because it is spliced into the SQL as a numeric literal. The
        ' two Replace calls turn a value written with dot thousands separators and a comma decimal
        ' mark into the form T-SQL accepts. For example, "4.567,25" first loses its dot to become
        ' "4567,25" and then becomes "4567.25".
        cotizacion1 = CStr(dt.Rows(0)("Cotizacion1venta"))
        ' The dot has to be removed before the comma is converted. With the two calls reversed,
        ' the new decimal point would be deleted as well, turning "4567,25" into "456725".
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' The second rate goes through the same conversion. Both rates feed @COTIZACION1P and
        ' @COTIZACION2P, which only the Tipo 2 and Tipo 3 batches write into the header. Tipo 1
        ' stores each production's own COTIZACION1, COTIZACION2 and currency instead.
        cotizacion2 = CStr(dt.Rows(0)("Cotizacion2venta"))
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' Starting from an empty string means a Tipo other than 1, 2 or 3 leaves no batch at all.
        ' ExecuteReader then fails on the empty CommandText, and the outer Catch rolls back and
        ' returns the error text.
        sql = ""
        ' Tipo decides how entries are grouped: 1 gives one entry per production, 2 one per
        ' finishing date and branch, and 3 one per month and branch. In every batch each line
        ' amount is rounded to 0 decimals. Lines are numbered 1, 2, ... within the entry, debits
        ' before credits, ordered by account. Any rounding gap is added to the last line of the
        ' smaller side. Example: debits of 1000.4 and 500.4 round to 1000 and 500 (sum 1500), and
        ' a credit of 1500.8 rounds to 1501. The last debit line therefore becomes 501, and the
        ' entry balances at 1501.
        If Tipo = 1 Then
            ' A production qualifies when it belongs to @EMPRESA, meets condicionesProduccion, has
            ' no MOVIASIENTOMOVI row yet, has at least one PRODUCCIONHUEVOINGRESO row, and none of
            ' its input products lacks CUENTAMERCADERIA or CUENTAEXTRA. @CODASIENTO and
            ' @NUMMOVIMIENTO start at the current maximum plus one (1 on an empty table), and each
            ' rises by one per entry. Debit lines group PRODUCCIONHUEVOSALIDA by CUENTAMERCADERIA,
            ' valued as CANTIDAD * COSTO * COTIZACION1. Credit lines group PRODUCCIONHUEVOINGRESO
            ' by CUENTAEXTRA, using CANTIDAD for rows without CODCOMPRA and PESO for rows that
            ' have one.
            sql = " DECLARE @CODPRODUCCION NUMERIC(18),@NUMPRODUCCION VARCHAR(10),@CODMONEDA NUMERIC(18) " & _
                           " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & _
                           " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHAPRODUCCION DATETIME " & _
                           " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & _
                           " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & _
                           " DECLARE @CENTROCOSTO NUMERIC(18) " & _
                           " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & _
                           " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & _
                           " DECLARE @CODASIENTO NUMERIC(18) " & _
                           " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & _
                           " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & _
                           " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & _
                           " DECLARE @CODSISTEMAS NUMERIC(18) " & _
                           " DECLARE @CODMODULO NUMERIC(18) " & _
                           " DECLARE @CODDETASIENTO NUMERIC(18) " & _
                           " DECLARE @CUENTA NUMERIC(18) " & _
                           " DECLARE @IMPORTE NUMERIC(18,5) " & _
                           " DECLARE @CONTADOR NUMERIC(18) " & _
                           " DECLARE @ORDEN INT " & _
                           " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & _
                           " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & _
                           " DECLARE @CUENTAPOLLOFAENADO NUMERIC(25), @CUENTAVENTAPOLLOFAENADO NUMERIC(25) " & _
                           " SET @CONTADOR = 0 " & _
                           " SET @EMPRESA =   " & codEmpresa & "  " & _
                           " SET @USUARIO =   " & codUsuario & "  " & _
                           " SET @CENTROCOSTO =  " & CodCentroCosto & " " & _
                           " SET @CANDECIMALESIMPORTE =   " & candecimalesimporte & " " & _
                           " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & _
                           " SET @COTIZACION1P =  " & cotizacion1 & "  " & _
                           " SET @COTIZACION2P =  " & cotizacion2 & " " & _
                           " /*PRODUCCION POLLITOS*/ " & _
                           " DECLARE CURSORPRODUCCION CURSOR STATIC FOR " & _
                           " SELECT M.CODPRODUCCION AS CODPRODUCCION, " & _
                           " RTRIM(M.NUMPRODUCCION) AS NUMPRODUCCION, " & _
                           " M.CODMONEDA AS CODMONEDA, " & _
                           " M.CODSUCURSAL AS CODSUCURSAL, " & _
                           " CAST(M.FECHAPRODFIN AS DATETIME) AS FECHAPRODUCCION, " & _
                           " M.COTIZACION1 AS COTIZACION1, M.COTIZACION2 AS COTIZACION2 " & _
                           " FROM PRODUCCIONHUEVO M " & _
                           " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
                           " WHERE M.CODEMPRESA = @EMPRESA " & _
                           " " & condicionesProduccion & " " & _
                           " AND (SELECT COUNT(MO.CODPRODUCCIONHUEVO) " & _
                           " FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONHUEVO = M.CODPRODUCCION) = 0 " & _
                           " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONHUEVOINGRESO MI INNER JOIN PRODUCTOS P " & _
                           " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE (P.CUENTAMERCADERIA IS NULL OR P.CUENTAEXTRA IS NULL) AND MI.CODPRODUCCION = M.CODPRODUCCION) = 0 " & _
                           " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONHUEVOINGRESO MI WHERE MI.CODPRODUCCION = M.CODPRODUCCION) > 0 " & _
                           " ORDER BY FECHAPRODUCCION, NUMPRODUCCION " & _
                           " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & _
                           " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & _
                           " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & _
                           " SET @CUENTAPOLLOFAENADO = (SELECT MAX(CUENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & _
                           " SET @CUENTAVENTAPOLLOFAENADO = (SELECT MAX(CUENTAVENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & _
                           " SET @CODMODULO = " & CodModulo & " " & _
                           " OPEN CURSORPRODUCCION " & _
                           " FETCH NEXT FROM CURSORPRODUCCION INTO @CODPRODUCCION,@NUMPRODUCCION,@CODMONEDA,@CODSUCURSAL, " & _
                           " @FECHAPRODUCCION, @COTIZACION1, @COTIZACION2 " & _
                           " WHILE @@FETCH_STATUS = 0 " & _
                           " BEGIN " & _
                           " /*MOVIASIENTO*/ " & _
                           " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                           " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                           " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @USUARIO, @EMPRESA, " & _
                           " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDA, @FECHAPRODUCCION, @COTIZACION1, @COTIZACION2) " & _
                           " SET @SUMADEBE = 0 " & _
                           " SET @SUMAHABER = 0 " & _
                           " SET @DIFERENCIA = 0 " & _
                           " SET @CODDETASIENTO = 0 " & _
                           " SET @CONTADOR = @CONTADOR + 1 " & _
                           " SET @COMENTARIOD = 'Producción de Pollitos Nº: '+ @NUMPRODUCCION " & _
                           " SET @COMENTARIOH = 'Producción de Pollitos Nº: '+ @NUMPRODUCCION " & _
                           " /*MOVIASIENTOMOVI*/ " & _
                           " INSERT INTO MOVIASIENTOMOVI(CODPRODUCCIONHUEVO, CODASIENTO) " & _
                           " VALUES(@CODPRODUCCION, @CODASIENTO) " & _
                           " DECLARE CURSORDETALLE CURSOR STATIC FOR " & _
                           " /*Debe SIN RESIDUO*/ " & _
                           "" & _
                           "" & _
                           " /*Debe RESIDUO 02/12/2011*/" & _
                           " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & _
                           " ISNULL((SELECT SUM(MIS.CANTIDAD * MIS.COSTO * MM.COTIZACION1) " & _
                           " FROM PRODUCCIONHUEVOSALIDA MIS " & _
                           " INNER JOIN PRODUCCIONHUEVO MM ON MIS.CODPRODUCCION = MM.CODPRODUCCION " & _
                           " WHERE MM.CODPRODUCCION = MI.CODPRODUCCION AND MIS.CODPRODUCTO IN (SELECT PS.CODPRODUCTO FROM PRODUCTOS PS WHERE PS.CUENTAMERCADERIA = P.CUENTAMERCADERIA) /*AND MIS.CODPRODUCTO = (SELECT ISNULL(CODSUBPRODUCTO,0) FROM PRODUCCIONCONFIG) */),0) AS IMPORTE " & _
                           " FROM PRODUCCIONHUEVOSALIDA MI " & _
                           " INNER JOIN PRODUCCIONHUEVO M ON MI.CODPRODUCCION = M.CODPRODUCCION " & _
                           " INNER JOIN PRODUCTOS P ON MI.CODPRODUCTO = P.CODPRODUCTO " & _
                           " WHERE M.CODPRODUCCION = @CODPRODUCCION /*AND MI.CODPRODUCTO = (SELECT ISNULL(CODSUBPRODUCTO,0) FROM PRODUCCIONCONFIG)*/ " & _
                           " GROUP BY MI.CODPRODUCCION, P.CUENTAMERCADERIA  " & _
                           " UNION ALL " & _
                           " /*Haber*/ " & _
                           " SELECT 2 AS ORDEN, P.CUENTAEXTRA AS CUENTA, " & _
                           " ISNULL((SELECT SUM(MII.CANTIDAD * MII.COSTO * MM.COTIZACION1) " & _
                           " FROM PRODUCCIONHUEVOINGRESO MII " & _
                           " INNER JOIN PRODUCCIONHUEVO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & _
                           " INNER JOIN PRODUCTOS PP ON MII.CODPRODUCTO = PP.CODPRODUCTO " & _
                           " WHERE MM.CODPRODUCCION = MI.CODPRODUCCION AND MII.CODCOMPRA IS NULL AND PP.CUENTAEXTRA = P.CUENTAEXTRA),0) " & _
                           " + " & _
                           " ISNULL((SELECT SUM(MII.PESO * MII.COSTO * MM.COTIZACION1) " & _
                           " FROM PRODUCCIONHUEVOINGRESO MII " & _
                           " INNER JOIN PRODUCCIONHUEVO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & _
                           " INNER JOIN PRODUCTOS PP ON MII.CODPRODUCTO = PP.CODPRODUCTO " & _
                           " WHERE MM.CODPRODUCCION = MI.CODPRODUCCION AND MII.CODCOMPRA IS NOT NULL AND PP.CUENTAEXTRA = P.CUENTAEXTRA),0) AS IMPORTE " & _
                           " FROM PRODUCCIONHUEVOINGRESO MI " & _
                           " INNER JOIN PRODUCCIONHUEVO M ON MI.CODPRODUCCION = M.CODPRODUCCION " & _
                           " INNER JOIN PRODUCTOS P ON MI.CODPRODUCTO = P.CODPRODUCTO " & _
                           " WHERE M.CODPRODUCCION = @CODPRODUCCION " & _
                           " GROUP BY MI.CODPRODUCCION, P.CUENTAEXTRA " & _
                           " ORDER BY ORDEN, CUENTA " & _
                           " OPEN CURSORDETALLE " & _
                           " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & _
                           " WHILE @@FETCH_STATUS = 0 " & _
                           " BEGIN " & _
                           " IF @ORDEN = 1 " & _
                           " BEGIN " & _
                           " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                           " /*MoviAsientoDet Debe */ " & _
                           " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                           " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & _
                           " SET @ULTIMALINEADEBE = @CODDETASIENTO " & _
                           " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & _
                           " END " & _
                           " ELSE " & _
                           " BEGIN " & _
                           " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                           " /*MoviAsientoDet Haber */ " & _
                           " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                           " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, ROUND(@IMPORTE,0)) " & _
                           " SET @ULTIMALINEAHABER = @CODDETASIENTO " & _
                           " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & _
                           " END " & _
                           " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & _
                           " END " & _
                           " CLOSE CURSORDETALLE " & _
                           " DEALLOCATE CURSORDETALLE " & _
                           " IF @SUMADEBE > @SUMAHABER " & _
                           " BEGIN " & _
                           " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & _
                           " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & _
                           " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & _
                           " END " & _
                           " IF @SUMADEBE < @SUMAHABER " & _
                           " BEGIN " & _
                           " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & _
                           " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & _
                           " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & _
                           " END " & _
                           " SET @SUMADEBE = 0 " & _
                           " SET @SUMAHABER = 0 " & _
                           " SET @DIFERENCIA = 0 " & _
                           " SET @CODASIENTO = @CODASIENTO + 1 " & _
                           " FETCH NEXT FROM CURSORPRODUCCION INTO @CODPRODUCCION,@NUMPRODUCCION,@CODMONEDA,@CODSUCURSAL, " & _
                           " @FECHAPRODUCCION, @COTIZACION1, @COTIZACION2 " & _
                           " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
                           " END " & _
                           " CLOSE CURSORPRODUCCION " & _
                           " DEALLOCATE CURSORPRODUCCION " & _
                           " SELECT @CONTADOR AS CONTADOR "
        ElseIf Tipo = 2 Then
            ' Tipo 2 applies the same qualifying tests as Tipo 1, then groups the productions by
            ' exact FECHAPRODFIN and CODSUCURSAL and visits the groups by date and then by branch
            ' number. The header uses the main currency and today's rates from above, and its
            ' comment shows the date as dd/mm/yyyy (CONVERT style 103). Because the outer cursor
            ' is STATIC, its rows are copied when it opens, so the MOVIASIENTOMOVI rows inserted
            ' during the loop do not remove groups still waiting to be visited.
            sql = ""
            ' Debit and credit sums cover every production on the group's date and branch that has
            ' no MOVIASIENTOMOVI row yet. Debits also skip productions whose input products lack
            ' either account; credits skip those whose input products lack CUENTAEXTRA. The links
            ' are written only after the lines are built, through a second cursor over the group's
            ' productions that repeats the outer filters except the input-row check. This order
            ' matters: if the links were inserted first, the "not yet linked" tests inside the
            ' amount subqueries would exclude the group's own productions, and every amount would
            ' be 0.
            sql = " DECLARE @CODPRODUCCION NUMERIC(18),@NUMPRODUCCION VARCHAR(10),@CODMONEDA NUMERIC(18) " & _
                           " DECLARE @CODSUCURSAL NUMERIC(9), @CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & _
                           " DECLARE @FECHAPRODUCCION DATETIME, @NUMSUCURSAL VARCHAR(10) " & _
                           " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & _
                           " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & _
                           " DECLARE @CENTROCOSTO NUMERIC(18) " & _
                           " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & _
                           " DECLARE @CODASIENTO NUMERIC(18) " & _
                           " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & _
                           " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & _
                           " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & _
                           " DECLARE @CODSISTEMAS NUMERIC(18) " & _
                           " DECLARE @CODMODULO NUMERIC(18) " & _
                           " DECLARE @CODDETASIENTO NUMERIC(18) " & _
                           " DECLARE @CUENTA NUMERIC(18) " & _
                           " DECLARE @IMPORTE NUMERIC(18,5) " & _
                           " DECLARE @CONTADOR NUMERIC(18) " & _
                           " DECLARE @ORDEN INT " & _
                           " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & _
                           " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & _
                           " DECLARE @CUENTAPOLLOFAENADO NUMERIC(25), @CUENTAVENTAPOLLOFAENADO NUMERIC(25) " & _
                           " SET @CONTADOR = 0 " & _
                           " SET @EMPRESA =   " & codEmpresa & "  " & _
                           " SET @USUARIO =   " & codUsuario & "  " & _
                           " SET @CENTROCOSTO =  " & CodCentroCosto & " " & _
                           " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & _
                           " SET @COTIZACION1P =  " & cotizacion1 & "  " & _
                           " SET @COTIZACION2P =  " & cotizacion2 & " " & _
                           " /*PRODUCCION POLLITOS*/ " & _
                           " DECLARE CURSORPRODUCCION CURSOR STATIC FOR " & _
                           " SELECT M.CODSUCURSAL AS CODSUCURSAL, " & _
                           " MAX(S.NUMSUCURSAL) AS NUMSUCURSAL, " & _
                           " CAST(M.FECHAPRODFIN AS DATETIME) AS FECHAPRODUCCION " & _
                           " FROM PRODUCCIONHUEVO M " & _
                           " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
                           " WHERE M.CODEMPRESA = @EMPRESA " & _
                           " " & condicionesProduccion & " " & _
                           " AND (SELECT COUNT(MO.CODPRODUCCIONHUEVO) " & _
                           " FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONHUEVO = M.CODPRODUCCION) = 0 " & _
                           " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONHUEVOINGRESO MI INNER JOIN PRODUCTOS P " & _
                           " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE (P.CUENTAMERCADERIA IS NULL OR P.CUENTAEXTRA IS NULL) AND MI.CODPRODUCCION = M.CODPRODUCCION) = 0 " & _
                           " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONHUEVOINGRESO MI WHERE MI.CODPRODUCCION = M.CODPRODUCCION) > 0 " & _
                           " GROUP BY M.FECHAPRODFIN, M.CODSUCURSAL " & _
                           " ORDER BY FECHAPRODUCCION, NUMSUCURSAL " & _
                           " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & _
                           " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & _
                           " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & _
                           " SET @CUENTAPOLLOFAENADO = (SELECT MAX(CUENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & _
                           " SET @CUENTAVENTAPOLLOFAENADO = (SELECT MAX(CUENTAVENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & _
                           " SET @CODMODULO =  " & CodModulo & " " & _
                           " OPEN CURSORPRODUCCION " & _
                           " FETCH NEXT FROM CURSORPRODUCCION INTO @CODSUCURSAL, @NUMSUCURSAL, @FECHAPRODUCCION " & _
                           " WHILE @@FETCH_STATUS = 0 " & _
                           " BEGIN " & _
                           " /*MOVIASIENTO*/ " & _
                           " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                           " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                           " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @USUARIO, @EMPRESA, " & _
                           " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @MONEDAPRINCIPAL, @FECHAPRODUCCION, @COTIZACION1P, @COTIZACION2P) " & _
                           " SET @CONTADOR = @CONTADOR + 1 " & _
                           " SET @SUMADEBE = 0 " & _
                           " SET @SUMAHABER = 0 " & _
                           " SET @DIFERENCIA = 0 " & _
                           " SET @CODDETASIENTO = 0 " & _
                           " SET @COMENTARIOD = 'Producción de Pollitos del ' + CONVERT(VARCHAR(10),@FECHAPRODUCCION,103) " & _
                           " SET @COMENTARIOH = 'Producción de Pollitos del ' + CONVERT(VARCHAR(10),@FECHAPRODUCCION,103) " & _
                           " DECLARE CURSORDETALLE CURSOR STATIC FOR " & _
                           " /*Debe SIN RESIDUO 03/12/2011 */ " & _
                           " " & _
                           " /*Debe RESIDUO 03/12/2011*/ " & _
                           " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA  AS CUENTA,  " & _
                           " ISNULL((SELECT SUM(MIS.CANTIDAD * MIS.COSTO * MM.COTIZACION1)  " & _
                           " FROM PRODUCCIONHUEVOSALIDA MIS    " & _
                           " INNER JOIN PRODUCCIONHUEVO MM  ON MIS.CODPRODUCCION = MM.CODPRODUCCION   " & _
                           " WHERE(MM.FECHAPRODFIN = M.FECHAPRODFIN)  AND MM.CODSUCURSAL = M.CODSUCURSAL AND MIS.CODPRODUCTO IN (SELECT PS.CODPRODUCTO FROM PRODUCTOS PS WHERE PS.CUENTAMERCADERIA = P.CUENTAMERCADERIA) /*AND MIS.CODPRODUCTO = (SELECT ISNULL(CODSUBPRODUCTO,0) FROM PRODUCCIONCONFIG) */  AND (SELECT COUNT(MO.CODPRODUCCIONHUEVO) " & _
                           " FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONHUEVO = MM.CODPRODUCCION) = 0   " & _
                           " AND (SELECT COUNT(MI.CODPRODUCTO) " & _
                           " FROM PRODUCCIONHUEVOINGRESO MI INNER JOIN PRODUCTOS P   " & _
                           " ON MI.CODPRODUCTO = P.CODPRODUCTO " & _
                           " WHERE((P.CUENTAMERCADERIA Is NULL OR P.CUENTAEXTRA IS NULL) And MI.CODPRODUCCION = MM.CODPRODUCCION) " & _
                           " /*AND P.CODPRODUCTO = (SELECT ISNULL(CODSUBPRODUCTO,0) FROM PRODUCCIONCONFIG) */ " & _
                           " ) = 0" & _
                           " ),0) AS IMPORTE  " & _
                           " FROM PRODUCCIONHUEVOSALIDA MI    " & _
                           " INNER JOIN PRODUCCIONHUEVO M " & _
                           " ON MI.CODPRODUCCION = M.CODPRODUCCION  INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = MI.CODPRODUCTO   " & _
                           " WHERE M.FECHAPRODFIN = CAST(@FECHAPRODUCCION AS DATETIME)   AND M.CODSUCURSAL = @CODSUCURSAL " & _
                           " /*AND MI.CODPRODUCTO = (SELECT ISNULL(CODSUBPRODUCTO,0) FROM PRODUCCIONCONFIG) */  " & _
                           "  GROUP BY M.FECHAPRODFIN, M.CODSUCURSAL , P.CUENTAMERCADERIA  " & _
                           " UNION ALL " & _
                           " /*Haber*/ " & _
                           " SELECT 2 AS ORDEN, P.CUENTAEXTRA AS CUENTA, " & _
                           " ISNULL((SELECT SUM(MII.CANTIDAD * MII.COSTO * MM.COTIZACION1) " & _
                           " FROM PRODUCCIONHUEVOINGRESO MII " & _
                           " INNER JOIN PRODUCCIONHUEVO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & _
                           " INNER JOIN PRODUCTOS PP ON MII.CODPRODUCTO = PP.CODPRODUCTO " & _
                           " WHERE MM.FECHAPRODFIN = M.FECHAPRODFIN " & _
                           " AND MM.CODSUCURSAL = M.CODSUCURSAL AND MII.CODCOMPRA IS NULL " & _
                           " AND PP.CUENTAEXTRA = P.CUENTAEXTRA " & _
                           " AND (SELECT COUNT(MO.CODPRODUCCIONHUEVO) FROM MOVIASIENTOMOVI MO " & _
                           " WHERE MO.CODPRODUCCIONHUEVO = MM.CODPRODUCCION) = 0 " & _
                           " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONHUEVOINGRESO MI INNER JOIN PRODUCTOS P " & _
                           " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAEXTRA IS NULL AND MI.CODPRODUCCION = MM.CODPRODUCCION) = 0 " & _
                           " ),0) " & _
                           " + " & _
                           " ISNULL((SELECT SUM(MII.PESO * MII.COSTO * MM.COTIZACION1) " & _
                           " FROM PRODUCCIONHUEVOINGRESO MII " & _
                           " INNER JOIN PRODUCCIONHUEVO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & _
                           " INNER JOIN PRODUCTOS PP ON MII.CODPRODUCTO = PP.CODPRODUCTO " & _
                           " WHERE MM.FECHAPRODFIN = M.FECHAPRODFIN " & _
                           " AND MM.CODSUCURSAL = M.CODSUCURSAL " & _
                           " AND MII.CODCOMPRA IS NOT NULL " & _
                           " AND PP.CUENTAEXTRA = P.CUENTAEXTRA " & _
                           " AND (SELECT COUNT(MO.CODPRODUCCIONHUEVO) FROM MOVIASIENTOMOVI MO " & _
                           " WHERE MO.CODPRODUCCIONHUEVO = MM.CODPRODUCCION) = 0 " & _
                           " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONHUEVOINGRESO MI INNER JOIN PRODUCTOS P " & _
                           " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAEXTRA IS NULL AND MI.CODPRODUCCION = MM.CODPRODUCCION) = 0 " & _
                           " ),0) AS IMPORTE " & _
                           " FROM PRODUCCIONHUEVOINGRESO MI " & _
                           " INNER JOIN PRODUCCIONHUEVO M ON MI.CODPRODUCCION = M.CODPRODUCCION " & _
                           " INNER JOIN PRODUCTOS P ON MI.CODPRODUCTO = P.CODPRODUCTO " & _
                           " WHERE M.FECHAPRODFIN = CAST(@FECHAPRODUCCION AS DATETIME) " & _
                           " AND M.CODSUCURSAL = @CODSUCURSAL " & _
                           " AND (SELECT COUNT(MO.CODPRODUCCIONHUEVO) FROM MOVIASIENTOMOVI MO " & _
                           " WHERE MO.CODPRODUCCIONHUEVO = M.CODPRODUCCION) = 0 " & _
                           " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONHUEVOINGRESO MI INNER JOIN PRODUCTOS P " & _
                           " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAEXTRA IS NULL AND MI.CODPRODUCCION = M.CODPRODUCCION) = 0 " & _
                           " GROUP BY M.FECHAPRODFIN, M.CODSUCURSAL, P.CUENTAEXTRA " & _
                           " ORDER BY ORDEN, CUENTA " & _
                           " OPEN CURSORDETALLE " & _
                           " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & _
                           " WHILE @@FETCH_STATUS = 0 " & _
                           " BEGIN " & _
                           " IF @ORDEN = 1 " & _
                           " BEGIN " & _
                           " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                           " /*MoviAsientoDet Debe */ " & _
                           " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                           " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & _
                           " SET @ULTIMALINEADEBE = @CODDETASIENTO " & _
                           " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & _
                           " END " & _
                           " ELSE " & _
                           " BEGIN " & _
                           " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                           " /*MoviAsientoDet Haber */ " & _
                           " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                           " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, ROUND(@IMPORTE,0)) " & _
                           " SET @ULTIMALINEAHABER = @CODDETASIENTO " & _
                           " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & _
                           " END " & _
                           " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & _
                           " END " & _
                           " CLOSE CURSORDETALLE " & _
                           " DEALLOCATE CURSORDETALLE " & _
                           " IF @SUMADEBE > @SUMAHABER " & _
                           " BEGIN " & _
                           " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & _
                           " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & _
                           " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & _
                           " END " & _
                           " IF @SUMADEBE < @SUMAHABER " & _
                           " BEGIN " & _
                           " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & _
                           " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & _
                           " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & _
                           " END " & _
                           " SET @SUMADEBE = 0 " & _
                           " SET @SUMAHABER = 0 " & _
                           " SET @DIFERENCIA = 0 " & _
                           " /*MOVIASIENTOMOVI*/ " & _
                           " DECLARE CURSORMOVIASIENTOMOVI CURSOR " & _
                           " FOR " & _
                           " SELECT M.CODPRODUCCION AS CODPRODUCCION " & _
                           " FROM PRODUCCIONHUEVO M " & _
                           " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
                           " WHERE M.CODEMPRESA = @EMPRESA " & _
                           " AND M.FECHAPRODFIN = CAST(@FECHAPRODUCCION AS DATETIME) " & _
                           " AND M.CODSUCURSAL = @CODSUCURSAL " & _
                           " " & condicionesProduccion & " " & _
                           " AND (SELECT COUNT(MO.CODPRODUCCIONHUEVO) " & _
                           " FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONHUEVO = M.CODPRODUCCION) = 0 " & _
                           " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONHUEVOINGRESO MI INNER JOIN PRODUCTOS P " & _
                           " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE (P.CUENTAMERCADERIA IS NULL OR P.CUENTAEXTRA IS NULL) AND MI.CODPRODUCCION = M.CODPRODUCCION) = 0 " & _
                           " ORDER BY FECHAPRODFIN, NUMSUCURSAL " & _
                           " OPEN CURSORMOVIASIENTOMOVI " & _
                           " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODPRODUCCION " & _
                           " WHILE @@FETCH_STATUS = 0 " & _
                           " BEGIN " & _
                           " INSERT INTO MOVIASIENTOMOVI(CODPRODUCCIONHUEVO, CODASIENTO) " & _
                           " VALUES(@CODPRODUCCION, @CODASIENTO) " & _
                           " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODPRODUCCION " & _
                           " END " & _
                           " CLOSE CURSORMOVIASIENTOMOVI " & _
                           " DEALLOCATE CURSORMOVIASIENTOMOVI " & _
                           " SET @CODASIENTO = @CODASIENTO + 1 " & _
                           " FETCH NEXT FROM CURSORPRODUCCION INTO @CODSUCURSAL, @NUMSUCURSAL, @FECHAPRODUCCION " & _
                           " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
                           " END " & _
                           " CLOSE CURSORPRODUCCION " & _
                           " DEALLOCATE CURSORPRODUCCION " & _
                           " SELECT @CONTADOR AS CONTADOR "

        ElseIf Tipo = 3 Then
            ' Tipo 3 groups qualifying productions by year, month and branch. The header date is
            ' the latest FECHAPRODFIN in the group and @MES is its month. For example, productions
            ' of branch 5 ending on the 3rd, 17th and 28th of one month share a single entry dated
            ' the 28th. Amount and link queries select on MONTH = @MES and YEAR =
            ' YEAR(@FECHAPRODUCCION), which keeps the same month of different years apart. The
            ' line comment uses DATENAME(MONTH, ...), whose month name follows the session
            ' language.
            sql = ""
            ' Of the three batches, only this one refers to the @FECHAHASTA parameter, which it
            ' uses to set @ANO. Debit amounts skip linked productions and those with an output
            ' product lacking CUENTAMERCADERIA. Credit amounts skip linked productions and those
            ' with an input product lacking CUENTAEXTRA. As in Tipo 2, the month's MOVIASIENTOMOVI
            ' links are inserted only after the lines are built, so the amount subqueries still
            ' treat the month's productions as unlinked.
            sql = " DECLARE @CODPRODUCCION NUMERIC(18),@NUMPRODUCCION VARCHAR(10),@CODMONEDA NUMERIC(18) " & _
                           " DECLARE @CODSUCURSAL NUMERIC(9), @CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & _
                           " DECLARE @FECHAPRODUCCION DATETIME, @NUMSUCURSAL VARCHAR(10) " & _
                           " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & _
                           " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & _
                           " DECLARE @CENTROCOSTO NUMERIC(18) " & _
                           " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & _
                           " DECLARE @CODASIENTO NUMERIC(18) " & _
                           " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & _
                           " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & _
                           " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & _
                           " DECLARE @CODSISTEMAS NUMERIC(18) " & _
                           " DECLARE @CODMODULO NUMERIC(18) " & _
                           " DECLARE @CODDETASIENTO NUMERIC(18) " & _
                           " DECLARE @CUENTA NUMERIC(18) " & _
                           " DECLARE @IMPORTE NUMERIC(18,5) " & _
                           " DECLARE @CONTADOR NUMERIC(18) " & _
                           " DECLARE @ORDEN INT, @MES INT " & _
                           " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & _
                           " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & _
                           " DECLARE @CUENTAPOLLOFAENADO NUMERIC(25), @CUENTAVENTAPOLLOFAENADO NUMERIC(25), @ANO AS INT " & _
                           " SET @CONTADOR = 0 " & _
                           " SET @EMPRESA =   " & codEmpresa & "  " & _
                           " SET @USUARIO =   " & codUsuario & "  " & _
                           " SET @CENTROCOSTO =  " & CodCentroCosto & " " & _
                           " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & _
                           " SET @COTIZACION1P =  " & cotizacion1 & "  " & _
                           " SET @COTIZACION2P =  " & cotizacion2 & " " & _
                           " SET @ANO = YEAR(CAST(@FECHAHASTA AS DATETIME)) " & _
                           " /*PRODUCCION Pollitos*/ " & _
                           " DECLARE CURSORPRODUCCION CURSOR STATIC FOR " & _
                           " SELECT M.CODSUCURSAL AS CODSUCURSAL, " & _
                           " MAX(S.NUMSUCURSAL) AS NUMSUCURSAL, " & _
                           " CAST(MAX(M.FECHAPRODFIN) AS DATETIME) AS FECHAPRODUCCION, " & _
                           " MONTH(M.FECHAPRODFIN) AS MES " & _
                           " FROM PRODUCCIONHUEVO M " & _
                           " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
                           " WHERE M.CODEMPRESA = @EMPRESA " & _
                           " " & condicionesProduccion & " " & _
                           " AND (SELECT COUNT(MO.CODPRODUCCIONHUEVO) " & _
                           " FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONHUEVO = M.CODPRODUCCION) = 0 " & _
                           " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONHUEVOINGRESO MI INNER JOIN PRODUCTOS P " & _
                           " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE (P.CUENTAMERCADERIA IS NULL OR P.CUENTAEXTRA IS NULL) AND MI.CODPRODUCCION = M.CODPRODUCCION) = 0 " & _
                           " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONHUEVOINGRESO MI WHERE MI.CODPRODUCCION = M.CODPRODUCCION) > 0 " & _
                           " GROUP BY YEAR(M.FECHAPRODFIN), MONTH(M.FECHAPRODFIN), M.CODSUCURSAL " & _
                           " ORDER BY FECHAPRODUCCION, NUMSUCURSAL " & _
                           " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & _
                           " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & _
                           " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & _
                           " SET @CUENTAPOLLOFAENADO = (SELECT MAX(CUENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & _
                           " SET @CUENTAVENTAPOLLOFAENADO = (SELECT MAX(CUENTAVENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & _
                           " SET @CODMODULO =  " & CodModulo & " " & _
                           " OPEN CURSORPRODUCCION " & _
                           " FETCH NEXT FROM CURSORPRODUCCION INTO @CODSUCURSAL, @NUMSUCURSAL, @FECHAPRODUCCION, @MES " & _
                           " WHILE @@FETCH_STATUS = 0 " & _
                           " BEGIN " & _
                           " /*MOVIASIENTO*/ " & _
                           " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                           " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & _
                           " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @USUARIO, @EMPRESA, " & _
                           " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @MONEDAPRINCIPAL, @FECHAPRODUCCION, @COTIZACION1P, @COTIZACION2P) " & _
                           " SET @CONTADOR = @CONTADOR + 1 " & _
                           " SET @SUMADEBE = 0 " & _
                           " SET @SUMAHABER = 0 " & _
                           " SET @DIFERENCIA = 0 " & _
                           " SET @CODDETASIENTO = 0 " & _
                           " SET @COMENTARIOD = 'Producción de Pollitos de ' + DATENAME(MONTH, @FECHAPRODUCCION) " & _
                           " SET @COMENTARIOH = 'Producción de Pollitos de ' + DATENAME(MONTH, @FECHAPRODUCCION) " & _
                           " /*Debe SIN RESIDUO 05/12/2011*/ " & _
                           " DECLARE CURSORDETALLE CURSOR STATIC FOR " & _
                           " " & _
                           "  /*Debe RESIDUO 05/12/2011*/ " & _
                           " SELECT 1 AS ORDEN, PR.CUENTAMERCADERIA AS CUENTA,   " & _
                           " ISNULL((SELECT SUM(MII.CANTIDAD * MII.COSTO * MM.COTIZACION1)  " & _
                           " FROM PRODUCCIONHUEVOSALIDA MII " & _
                           " INNER JOIN PRODUCCIONHUEVO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION    " & _
                           " WHERE(Month(MM.FECHAPRODFIN) = @MES And Year(MM.FECHAPRODFIN) = YEAR(@FECHAPRODUCCION)) AND MII.CODPRODUCTO IN (SELECT PS.CODPRODUCTO FROM PRODUCTOS PS WHERE PS.CUENTAMERCADERIA = PR.CUENTAMERCADERIA) " & _
                           " AND MM.CODSUCURSAL = M.CODSUCURSAL    " & _
                           " AND (SELECT COUNT(MO.CODPRODUCCIONHUEVO)" & _
                           " FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONHUEVO = MM.CODPRODUCCION) = 0  " & _
                           " AND (SELECT COUNT(MI.CODPRODUCTO)" & _
                           "FROM PRODUCCIONHUEVOSALIDA MI " & _
                           " INNER JOIN PRODUCTOS P ON MI.CODPRODUCTO = P.CODPRODUCTO " & _
                           " WHERE(P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCION = MM.CODPRODUCCION)) = 0 " & _
                           " /*AND MII.CODPRODUCTO = (SELECT ISNULL(CODSUBPRODUCTO,0) FROM PRODUCCIONCONFIG) */ )," & _
                           "0) AS IMPORTE    " & _
                           " FROM PRODUCCIONHUEVOSALIDA MI    " & _
                           " INNER JOIN PRODUCCIONHUEVO M ON MI.CODPRODUCCION = M.CODPRODUCCION " & _
                           " INNER JOIN PRODUCTOS PR ON MI.CODPRODUCTO = PR.CODPRODUCTO  " & _
                           "  WHERE(Month(M.FECHAPRODFIN) = @MES And Year(M.FECHAPRODFIN) = YEAR(@FECHAPRODUCCION)) " & _
                           " AND M.CODSUCURSAL = @CODSUCURSAL " & _
                           "  /*AND MI.CODPRODUCTO = (SELECT ISNULL(CODSUBPRODUCTO,0) FROM PRODUCCIONCONFIG) */  GROUP BY MONTH(M.FECHAPRODFIN), M.CODSUCURSAL, PR.CUENTAMERCADERIA " & _
                           " UNION ALL " & _
                           " /*Haber*/ " & _
                           " SELECT 2 AS ORDEN, P.CUENTAEXTRA AS CUENTA, " & _
                           " ISNULL((SELECT SUM(MII.CANTIDAD * MII.COSTO * MM.COTIZACION1) " & _
                           " FROM PRODUCCIONHUEVOINGRESO MII " & _
                           " INNER JOIN PRODUCCIONHUEVO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & _
                           " INNER JOIN PRODUCTOS PP ON MII.CODPRODUCTO = PP.CODPRODUCTO " & _
                           " WHERE MONTH(MM.FECHAPRODFIN) = @MES AND YEAR(MM.FECHAPRODFIN) = YEAR(@FECHAPRODUCCION) " & _
                           " AND MM.CODSUCURSAL = M.CODSUCURSAL AND MII.CODCOMPRA IS NULL " & _
                           " AND PP.CUENTAEXTRA = P.CUENTAEXTRA " & _
                           " AND (SELECT COUNT(MO.CODPRODUCCIONHUEVO) FROM MOVIASIENTOMOVI MO " & _
                           " WHERE MO.CODPRODUCCIONHUEVO = MM.CODPRODUCCION) = 0 " & _
                           " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONHUEVOINGRESO MI INNER JOIN PRODUCTOS P " & _
                           " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAEXTRA IS NULL AND MI.CODPRODUCCION = MM.CODPRODUCCION) = 0 " & _
                           " ),0) " & _
                           " + " & _
                           " ISNULL((SELECT SUM(MII.PESO * MII.COSTO * MM.COTIZACION1) " & _
                           " FROM PRODUCCIONHUEVOINGRESO MII " & _
                           " INNER JOIN PRODUCCIONHUEVO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & _
                           " INNER JOIN PRODUCTOS PP ON MII.CODPRODUCTO = PP.CODPRODUCTO " & _
                           " WHERE MONTH(MM.FECHAPRODFIN) = @MES AND YEAR(MM.FECHAPRODFIN) = YEAR(@FECHAPRODUCCION) " & _
                           " AND MM.CODSUCURSAL = M.CODSUCURSAL " & _
                           " AND MII.CODCOMPRA IS NOT NULL " & _
                           " AND PP.CUENTAEXTRA = P.CUENTAEXTRA " & _
                           " AND (SELECT COUNT(MO.CODPRODUCCIONHUEVO) FROM MOVIASIENTOMOVI MO " & _
                           " WHERE MO.CODPRODUCCIONHUEVO = MM.CODPRODUCCION) = 0 " & _
                           " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONHUEVOINGRESO MI INNER JOIN PRODUCTOS P " & _
                           " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAEXTRA IS NULL AND MI.CODPRODUCCION = MM.CODPRODUCCION) = 0 " & _
                           " ),0) AS IMPORTE " & _
                           " FROM PRODUCCIONHUEVOINGRESO MI " & _
                           " INNER JOIN PRODUCCIONHUEVO M ON MI.CODPRODUCCION = M.CODPRODUCCION " & _
                           " INNER JOIN PRODUCTOS P ON MI.CODPRODUCTO = P.CODPRODUCTO " & _
                           " WHERE MONTH(M.FECHAPRODFIN) = @MES AND YEAR(M.FECHAPRODFIN) = YEAR(@FECHAPRODUCCION)  " & _
                           " AND M.CODSUCURSAL = @CODSUCURSAL " & _
                           " AND (SELECT COUNT(MO.CODPRODUCCIONHUEVO) FROM MOVIASIENTOMOVI MO " & _
                           " WHERE MO.CODPRODUCCIONHUEVO = M.CODPRODUCCION) = 0 " & _
                           " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONHUEVOINGRESO MI INNER JOIN PRODUCTOS P " & _
                           " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAEXTRA IS NULL AND MI.CODPRODUCCION = M.CODPRODUCCION) = 0 " & _
                           " GROUP BY MONTH(M.FECHAPRODFIN), M.CODSUCURSAL, P.CUENTAEXTRA " & _
                           " ORDER BY ORDEN, CUENTA " & _
                           " OPEN CURSORDETALLE " & _
                           " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & _
                           " WHILE @@FETCH_STATUS = 0 " & _
                           " BEGIN " & _
                           " IF @ORDEN = 1 " & _
                           " BEGIN " & _
                           " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                           " /*MoviAsientoDet Debe */ " & _
                           " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                           " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & _
                           " SET @ULTIMALINEADEBE = @CODDETASIENTO " & _
                           " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & _
                           " END " & _
                           " ELSE " & _
                           " BEGIN " & _
                           " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                           " /*MoviAsientoDet Haber */ " & _
                           " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                           " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, ROUND(@IMPORTE,0)) " & _
                           " SET @ULTIMALINEAHABER = @CODDETASIENTO " & _
                           " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & _
                           " END " & _
                           " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & _
                           " END " & _
                           " CLOSE CURSORDETALLE " & _
                           " DEALLOCATE CURSORDETALLE " & _
                           " IF @SUMADEBE > @SUMAHABER " & _
                           " BEGIN " & _
                           " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & _
                           " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & _
                           " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & _
                           " END " & _
                           " IF @SUMADEBE < @SUMAHABER " & _
                           " BEGIN " & _
                           " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & _
                           " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & _
                           " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & _
                           " END " & _
                           " SET @SUMADEBE = 0 " & _
                           " SET @SUMAHABER = 0 " & _
                           " SET @DIFERENCIA = 0 " & _
                           " /*MOVIASIENTOMOVI*/ " & _
                           " DECLARE CURSORMOVIASIENTOMOVI CURSOR " & _
                           " FOR " & _
                           " SELECT M.CODPRODUCCION AS CODPRODUCCION " & _
                           " FROM PRODUCCIONHUEVO M " & _
                           " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
                           " WHERE M.CODEMPRESA = @EMPRESA " & _
                           " AND MONTH(M.FECHAPRODFIN) = @MES AND YEAR(M.FECHAPRODFIN) = YEAR(@FECHAPRODUCCION) " & _
                           " AND M.CODSUCURSAL = @CODSUCURSAL " & _
                           " " & condicionesProduccion & " " & _
                           " AND (SELECT COUNT(MO.CODPRODUCCIONHUEVO) " & _
                           " FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONHUEVO = M.CODPRODUCCION) = 0 " & _
                           " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONHUEVOINGRESO MI INNER JOIN PRODUCTOS P " & _
                           " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE (P.CUENTAMERCADERIA IS NULL OR P.CUENTAEXTRA IS NULL) AND MI.CODPRODUCCION = M.CODPRODUCCION) = 0 " & _
                           " ORDER BY FECHAPRODFIN, NUMSUCURSAL " & _
                           " OPEN CURSORMOVIASIENTOMOVI " & _
                           " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODPRODUCCION " & _
                           " WHILE @@FETCH_STATUS = 0 " & _
                           " BEGIN " & _
                           " INSERT INTO MOVIASIENTOMOVI(CODPRODUCCIONHUEVO, CODASIENTO) " & _
                           " VALUES(@CODPRODUCCION, @CODASIENTO) " & _
                           " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODPRODUCCION " & _
                           " END " & _
                           " CLOSE CURSORMOVIASIENTOMOVI " & _
                           " DEALLOCATE CURSORMOVIASIENTOMOVI " & _
                           " SET @CODASIENTO = @CODASIENTO + 1 " & _
                           " FETCH NEXT FROM CURSORPRODUCCION INTO @CODSUCURSAL, @NUMSUCURSAL, @FECHAPRODUCCION, @MES " & _
                           " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
                           " END " & _
                           " CLOSE CURSORPRODUCCION " & _
                           " DEALLOCATE CURSORPRODUCCION " & _
                           " SELECT @CONTADOR AS CONTADOR "
        End If

        ' Everything from opening the connection to reading the count runs inside this Try. A
        ' failure at any step ends in the Catch, which rolls back and returns an error text
        ' instead of throwing. The Finally hands the connection back on every path.
        Try
            ' The same BD.ABD instance that opens the connection is the one asked to close it in
            ' the Finally.
            ser = New BD.ABD
            cnn = New SqlConnection
            ' Abrir must return an open connection, because BeginTransaction on the next line
            ' fails on a closed one.
            cnn = ser.Abrir
            ' Every statement of the batch belongs to this one transaction, so a run keeps either
            ' all of its headers, lines and links or none of them. The same name is passed to
            ' Rollback in the Catch, and the two strings must match for that rollback to undo the
            ' whole transaction.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionProduccionMatadero")
            cmd.Connection = cnn
            ' SqlCommand refuses to run on a connection with a pending transaction unless its
            ' Transaction property refers to that transaction.
            cmd.Transaction = myTrans
            ' The whole batch is sent as a single command text. The values spliced in above travel
            ' as literals, and @FECHAHASTA is the only real parameter.
            cmd.CommandText = sql
            ' cmd is not created in this method, so parameters left from an earlier use are
            ' cleared before @FECHAHASTA is added again.
            cmd.Parameters.Clear()
            ' The If operator turns a Nothing FechaHasta into an empty string, so the parameter
            ' always carries a string value. It is sent for every Tipo.
            cmd.Parameters.AddWithValue("@FECHAHASTA", If(FechaHasta, ""))
            ' CommandTimeout is in seconds, so 300000 s is about 83 hours. The client will
            ' practically never cut off a long batch.
            cmd.CommandTimeout = 300000
            ' The INSERT, DECLARE CURSOR and FETCH INTO statements produce no result sets, so the
            ' first set the reader sees is the closing SELECT @CONTADOR. Errors the server raises
            ' while running the batch surface here or at Read, and they end in the outer Catch.
            dr = cmd.ExecuteReader
            ' Stays empty until the count decides which of the two success texts is returned.
            Dim cadenaMensaje As String = ""

            ' This inner Try exists for its Finally, which closes the reader whether or not
            ' reading the count works.
            Try
                ' Read moves to the single row of the final SELECT. Its Boolean result is not
                ' checked, so a batch that yielded no row would fail on the next line and reach
                ' the outer Catch.
                dr.Read()
                ' CONTADOR arrives as NUMERIC(18), which .NET reads as Decimal, and CType converts
                ' it to Long. For example, a Tipo 2 run over two dates, with productions in three
                ' branches on each date, gives 6.
                filas = CType(dr("CONTADOR"), Long)
            Catch ex As Exception
                ' Rethrowing passes the original exception to the outer Catch after the Finally
                ' below has closed the reader.
                Throw
            Finally
                ' The reader has to be closed before Commit or Rollback, because the connection
                ' cannot run another command while it is open.
                dr.Close()
            End Try

            ' Zero entries is not treated as an error: the transaction is still committed, and the
            ' user is told that nothing was available to post.
            If filas = 0 Then
                cadenaMensaje = "No existen comprobantes para la integración!"
            Else
                ' Any positive count, whether 1 or 40, gives the same text; the number itself is
                ' not shown.
                cadenaMensaje = "Registros Generados..."
            End If

            ' Commit makes the headers, lines and MOVIASIENTOMOVI links permanent together. From
            ' then on, later runs skip the linked productions.
            myTrans.Commit()
            Return cadenaMensaje
        Catch ex As Exception
            ' The full exception text, including the stack trace, is shown in a message box before
            ' the rollback is attempted.
            MsgBox(ex.ToString)
            Try
                ' Undoes every insert the batch made so far. If this call itself throws, the inner
                ' Catch absorbs the exception.
                myTrans.Rollback("IntegracionProduccionMatadero")
            Catch ex2 As Exception
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            ' The successful-rollback path and the failed-rollback path both end with this same
            ' text, so callers can only tell success from failure by the returned string.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs after any Return above, so the connection is handed to ser.Cerrar on success
            ' and on failure alike.
            ser.Cerrar(cnn)
        End Try


    End Function
End Class
End Namespace
