Imports System.Data.SqlClient
Imports BD.clsBD
Imports Funcion.clsFunciones

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Posts production records from PRODUCCIONMATADEROSUB that have no MOVIASIENTOMOVI link as
    ''' accounting entries. All the work happens inside one T-SQL batch that is built here and run
    ''' in a transaction. Tipo chooses the grouping: 1 gives one asiento per record, 2 one per
    ''' production date and branch, and 3 one per month and branch. The batch reports how many
    ''' asientos it created, and the method turns that count, or any failure, into the message it
    ''' returns.
    ''' </summary>
    Public Function ProduccionGraseria(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesProduccion As String, ByVal Tipo As Byte, ByVal FechaHasta As String) As String
        ' Receives CONTADOR, the number of asientos the batch inserted.
        Dim contador As Long
        Dt = New DataTable

        ' Rates are read for today's date in the main currency, not for the production dates. They
        ' feed @COTIZACION1P and @COTIZACION2P, which Tipo 2 and Tipo 3 write into each header;
        ' Tipo 1 writes each record's own rates instead.
        Dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        cotizacion1 = Dt.Rows(0).Item("Cotizacion1venta")
        ' Thousand dots are removed before the comma becomes the decimal point, which gives SQL
        ' numeric text: "6.850,75" becomes "6850.75". In the other order the new decimal point
        ' would be deleted as well, giving "685075".
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        cotizacion2 = Dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' Each script declares its variables, opens a STATIC cursor over the groups to post, and
        ' takes the starting asiento and movement numbers as MAX plus 1 over MOVIASIENTO. For each
        ' group it inserts one header and runs an inner cursor that yields one debit row (ORDEN 1)
        ' to @CUENTAGRASERIA and one credit row (ORDEN 2) per product merchandise account. It then
        ' rounds and balances those lines, links the records in MOVIASIENTOMOVI, and advances
        ' @CODASIENTO and @NUMMOVIMIENTO by one. The last statement returns @CONTADOR, the number
        ' of headers inserted. A Tipo other than 1, 2 or 3 leaves sql empty.
        sql = ""
        If Tipo = 1 Then
            ' A record is eligible when no MOVIASIENTOMOVI row points to it and none of its
            ' ingreso products lacks CUENTAMERCADERIA. condicionesProduccion follows the company
            ' filter, so it must be empty or start with AND. The debit account is the highest
            ' CUENTAMERCADERIA among the company's products in the family whose NUMFAMILIA is '9'.
            ' STATIC makes the cursor read a snapshot, so link rows inserted inside the loop do
            ' not change its rows. The inner cursor is declared again on each pass, which is why
            ' it is deallocated at the end of each pass. Here the link row comes before the detail
            ' lines, because the detail queries filter only by record code.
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
                  " DECLARE @CUENTAGRASERIA NUMERIC(25), @CUENTAVENTAGRASERIA NUMERIC(25) " & _
                  " SET @CONTADOR = 0 " & _
                  " SET @EMPRESA =   " & codEmpresa & "  " & _
                  " SET @USUARIO =   " & codUsuario & "  " & _
                  " SET @CENTROCOSTO =  " & CodCentroCosto & " " & _
                  " SET @CANDECIMALESIMPORTE =   " & candecimalesimporte & " " & _
                  " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & _
                  " SET @COTIZACION1P =  " & cotizacion1 & "  " & _
                  " SET @COTIZACION2P =  " & cotizacion2 & " " & _
                  " /*PRODUCCION GRASERIA SELECCIONA LOS REGISTROS */ " & _
                  " DECLARE CURSORPRODUCCION CURSOR STATIC FOR " & _
                  " SELECT M.CODPRODUCCIONSUB AS CODPRODUCCION, " & _
                  " RTRIM(M.NUMPRODUCCIONSUB) AS NUMPRODUCCION, " & _
                  " M.CODMONEDA AS CODMONEDA, " & _
                  " M.CODSUCURSAL AS CODSUCURSAL, " & _
                  " CAST(M.FECHAPRODSUB AS DATETIME) AS FECHAPRODUCCION, " & _
                  " M.COTIZACION1 AS COTIZACION1, M.COTIZACION2 AS COTIZACION2 " & _
                  " FROM PRODUCCIONMATADEROSUB M " & _
                  " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
                  " WHERE M.CODEMPRESA = @EMPRESA " & _
                  " " & condicionesProduccion & " " & _
                  " AND (SELECT COUNT(MO.CODPRODUCCIONMATADEROSUB) " & _
                  "      FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADEROSUB = M.CODPRODUCCIONSUB) = 0 " & _
                  " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROSUBINGRESO MI INNER JOIN PRODUCTOS P " & _
                  "      ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCIONSUB = M.CODPRODUCCIONSUB) = 0 " & _
                  " ORDER BY FECHAPRODSUB, NUMPRODUCCION " & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & _
                  " SET @CUENTAGRASERIA = (SELECT MAX(CUENTAMERCADERIA) FROM PRODUCTOS PRO WHERE (SELECT NUMFAMILIA FROM FAMILIA WHERE CODFAMILIA = PRO.CODFAMILIA )= '9' AND " & _
                  " CODEMPRESA = @EMPRESA) " & _
                  " SET @CUENTAVENTAGRASERIA = (SELECT MAX(CUENTAVENTA) FROM PRODUCTOS PRO WHERE (SELECT NUMFAMILIA FROM FAMILIA WHERE CODFAMILIA = PRO.CODFAMILIA )= '9' AND " & _
                  " CODEMPRESA = @EMPRESA) " & _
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
                  " SET @COMENTARIOD = 'Producción de Grasería Nº: '+ @NUMPRODUCCION " & _
                  " SET @COMENTARIOH = 'Producción de Grasería Nº: '+ @NUMPRODUCCION " & _
                  " /*MOVIASIENTOMOVI*/ " & _
                  " INSERT INTO MOVIASIENTOMOVI(CODPRODUCCIONMATADEROSUB, CODASIENTO) " & _
                  " VALUES(@CODPRODUCCION, @CODASIENTO) " & _
                  " DECLARE CURSORDETALLE CURSOR STATIC FOR " & _
                  " /*Debe*/ " & _
                  " SELECT 1 AS ORDEN, @CUENTAGRASERIA AS CUENTA, " & _
                  " ISNULL((SELECT SUM(MII.CANTIDAD * MII.COSTO * MM.COTIZACION1) " & _
                  "         FROM PRODUCCIONMATADEROSUBINGRESO MII " & _
                  "         INNER JOIN PRODUCCIONMATADEROSUB MM ON MII.CODPRODUCCIONSUB = MM.CODPRODUCCIONSUB " & _
                  "         WHERE MM.CODPRODUCCIONSUB = MI.CODPRODUCCIONSUB),0) AS IMPORTE " & _
                  " FROM PRODUCCIONMATADEROSUBINGRESO MI " & _
                  " INNER JOIN PRODUCCIONMATADEROSUB M ON MI.CODPRODUCCIONSUB = M.CODPRODUCCIONSUB " & _
                  " WHERE M.CODPRODUCCIONSUB = @CODPRODUCCION " & _
                  " GROUP BY MI.CODPRODUCCIONSUB " & _
                  " UNION ALL " & _
                  " /*Haber*/ " & _
                  " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & _
                  " ISNULL((SELECT SUM(MII.CANTIDAD * MII.COSTO * MM.COTIZACION1) " & _
                  "         FROM PRODUCCIONMATADEROSUBINGRESO MII " & _
                  "         INNER JOIN PRODUCCIONMATADEROSUB MM ON MII.CODPRODUCCIONSUB = MM.CODPRODUCCIONSUB " & _
                  "         INNER JOIN PRODUCTOS PP ON MII.CODPRODUCTO = PP.CODPRODUCTO " & _
                  "         WHERE MM.CODPRODUCCIONSUB = MI.CODPRODUCCIONSUB AND PP.CUENTAMERCADERIA = P.CUENTAMERCADERIA),0) AS IMPORTE " & _
                  " FROM PRODUCCIONMATADEROSUBINGRESO MI " & _
                  " INNER JOIN PRODUCCIONMATADEROSUB M ON MI.CODPRODUCCIONSUB = M.CODPRODUCCIONSUB " & _
                  " INNER JOIN PRODUCTOS P ON MI.CODPRODUCTO = P.CODPRODUCTO " & _
                  " WHERE M.CODPRODUCCIONSUB = @CODPRODUCCION " & _
                  " GROUP BY MI.CODPRODUCCIONSUB , P.CUENTAMERCADERIA " & _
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
            ' Tipo 2 posts one asiento per production date and branch, ordered by date and then by
            ' branch number. The header carries the main currency and today's rates, and a comment
            ' with the date as dd/mm/yyyy (style 103). The debit sums every eligible record of
            ' that date and branch, and each credit row sums those records' products that share
            ' one merchandise account. Example: records 501 and 502 of branch 3 on the same day
            ' become one asiento, and each gets a MOVIASIENTOMOVI row pointing to it.
            sql = ""
            ' Unlike Tipo 1, the amount subqueries repeat the unlinked and fully-accounted checks
            ' for each record, so they total only what this group will post. The link rows must
            ' therefore come after the detail lines: inserted first, they would make those checks
            ' drop the group's own records and leave zero amounts. The link cursor narrows by the
            ' group's date and branch plus condicionesProduccion, and it is declared and
            ' deallocated on each pass like the detail cursor. @CONTADOR counts headers, so it
            ' equals the number of date and branch groups posted.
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
                  " DECLARE @CUENTAGRASERIA NUMERIC(25), @CUENTAVENTAGRASERIA NUMERIC(25) " & _
                  " SET @CONTADOR = 0 " & _
                  " SET @EMPRESA =   " & codEmpresa & "  " & _
                  " SET @USUARIO =   " & codUsuario & "  " & _
                  " SET @CENTROCOSTO =  " & CodCentroCosto & " " & _
                  " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & _
                  " SET @COTIZACION1P =  " & cotizacion1 & "  " & _
                  " SET @COTIZACION2P =  " & cotizacion2 & " " & _
                  " /*PRODUCCION GRASERIA */ " & _
                  " DECLARE CURSORPRODUCCION CURSOR STATIC FOR " & _
                  " SELECT M.CODSUCURSAL AS CODSUCURSAL, " & _
                  " MAX(S.NUMSUCURSAL) AS NUMSUCURSAL, " & _
                  " CAST(M.FECHAPRODSUB AS DATETIME) AS FECHAPRODUCCION " & _
                  " FROM PRODUCCIONMATADEROSUB M " & _
                  " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
                  " WHERE M.CODEMPRESA = @EMPRESA " & _
                  " " & condicionesProduccion & " " & _
                  " AND (SELECT COUNT(MO.CODPRODUCCIONMATADEROSUB) " & _
                  "      FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADEROSUB = M.CODPRODUCCIONSUB) = 0 " & _
                  " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROSUBINGRESO MI INNER JOIN PRODUCTOS P " & _
                  "      ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCIONSUB = M.CODPRODUCCIONSUB) = 0 " & _
                  " GROUP BY M.FECHAPRODSUB, M.CODSUCURSAL " & _
                  " ORDER BY M.FECHAPRODSUB, NUMSUCURSAL " & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & _
                  " SET @CUENTAGRASERIA = (SELECT MAX(CUENTAMERCADERIA) FROM PRODUCTOS PRO WHERE (SELECT NUMFAMILIA FROM FAMILIA WHERE CODFAMILIA = PRO.CODFAMILIA )= '9' AND " & _
                  " CODEMPRESA = @EMPRESA) " & _
                  " SET @CUENTAVENTAGRASERIA = (SELECT MAX(CUENTAVENTA) FROM PRODUCTOS PRO WHERE (SELECT NUMFAMILIA FROM FAMILIA WHERE CODFAMILIA = PRO.CODFAMILIA )= '9' AND " & _
                  " CODEMPRESA = @EMPRESA) " & _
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
                  " SET @COMENTARIOD = 'Producción Grasería del ' + CONVERT(VARCHAR(10),@FECHAPRODUCCION,103) " & _
                  " SET @COMENTARIOH = 'Producción Grasería del ' + CONVERT(VARCHAR(10),@FECHAPRODUCCION,103) " & _
                  " DECLARE CURSORDETALLE CURSOR STATIC FOR " & _
                  " /*Debe*/ " & _
                  " SELECT 1 AS ORDEN, @CUENTAGRASERIA AS CUENTA, " & _
                  " ISNULL((SELECT SUM(MII.CANTIDAD * MII.COSTO * MM.COTIZACION1) " & _
                  "         FROM PRODUCCIONMATADEROSUBINGRESO MII " & _
                  "         INNER JOIN PRODUCCIONMATADEROSUB MM ON MII.CODPRODUCCIONSUB = MM.CODPRODUCCIONSUB " & _
                  "         WHERE MM.FECHAPRODSUB = M.FECHAPRODSUB " & _
                  "         AND MM.CODSUCURSAL = M.CODSUCURSAL " & _
                  "         AND (SELECT COUNT(MO.CODPRODUCCIONMATADEROSUB) FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADEROSUB = MM.CODPRODUCCIONSUB) = 0 " & _
                  "         AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROSUBINGRESO MI INNER JOIN PRODUCTOS P " & _
                  "          ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCIONSUB = MM.CODPRODUCCIONSUB) = 0 ),0) AS IMPORTE " & _
                  " FROM PRODUCCIONMATADEROSUBINGRESO MI " & _
                  " INNER JOIN PRODUCCIONMATADEROSUB M ON MI.CODPRODUCCIONSUB = M.CODPRODUCCIONSUB " & _
                  " WHERE M.FECHAPRODSUB = CAST(@FECHAPRODUCCION AS DATETIME) " & _
                  " AND M.CODSUCURSAL = @CODSUCURSAL " & _
                  " GROUP BY M.FECHAPRODSUB, M.CODSUCURSAL " & _
                  " UNION ALL " & _
                  " /*Haber*/ " & _
                  " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & _
                  " ISNULL((SELECT SUM(MII.CANTIDAD * MII.COSTO * MM.COTIZACION1) " & _
                  "         FROM PRODUCCIONMATADEROSUBINGRESO MII " & _
                  "         INNER JOIN PRODUCCIONMATADEROSUB MM ON MII.CODPRODUCCIONSUB = MM.CODPRODUCCIONSUB " & _
                  "         INNER JOIN PRODUCTOS PP ON MII.CODPRODUCTO = PP.CODPRODUCTO " & _
                  "         WHERE MM.FECHAPRODSUB = M.FECHAPRODSUB " & _
                  "         AND MM.CODSUCURSAL = M.CODSUCURSAL " & _
                  "         AND PP.CUENTAMERCADERIA = P.CUENTAMERCADERIA " & _
                  "         AND (SELECT COUNT(MO.CODPRODUCCIONMATADEROSUB) FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADEROSUB = MM.CODPRODUCCIONSUB) = 0 " & _
                  "         AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROSUBINGRESO MI INNER JOIN PRODUCTOS P " & _
                  "          ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCIONSUB = MM.CODPRODUCCIONSUB) = 0 ),0) " & _
                  " AS IMPORTE " & _
                  " FROM PRODUCCIONMATADEROSUBINGRESO MI " & _
                  " INNER JOIN PRODUCCIONMATADEROSUB M ON MI.CODPRODUCCIONSUB = M.CODPRODUCCIONSUB " & _
                  " INNER JOIN PRODUCTOS P ON MI.CODPRODUCTO = P.CODPRODUCTO " & _
                  " WHERE M.FECHAPRODSUB = CAST(@FECHAPRODUCCION AS DATETIME) " & _
                  " AND M.CODSUCURSAL = @CODSUCURSAL " & _
                  " AND (SELECT COUNT(MO.CODPRODUCCIONMATADEROSUB) FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADEROSUB = M.CODPRODUCCIONSUB) = 0 " & _
                  " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROSUBINGRESO MI INNER JOIN PRODUCTOS P " & _
                  "      ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCIONSUB = M.CODPRODUCCIONSUB) = 0 " & _
                  " GROUP BY M.FECHAPRODSUB, M.CODSUCURSAL, P.CUENTAMERCADERIA " & _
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
                  " FOR SELECT M.CODPRODUCCIONSUB AS CODPRODUCCION " & _
                  " FROM PRODUCCIONMATADEROSUB M " & _
                  " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
                  " WHERE M.CODEMPRESA = @EMPRESA " & _
                  " AND M.FECHAPRODSUB = CAST(@FECHAPRODUCCION AS DATETIME) " & _
                  " AND M.CODSUCURSAL = @CODSUCURSAL " & _
                  " " & condicionesProduccion & " " & _
                  " AND (SELECT COUNT(MO.CODPRODUCCIONMATADEROSUB) " & _
                  "      FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADEROSUB = M.CODPRODUCCIONSUB) = 0 " & _
                  " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROSUBINGRESO MI INNER JOIN PRODUCTOS P " & _
                  "      ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCIONSUB = M.CODPRODUCCIONSUB) = 0 " & _
                  " ORDER BY FECHAPRODSUB, NUMSUCURSAL " & _
                  " OPEN CURSORMOVIASIENTOMOVI " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODPRODUCCION " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " INSERT INTO MOVIASIENTOMOVI(CODPRODUCCIONMATADEROSUB, CODASIENTO) " & _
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
            ' Tipo 3 posts one asiento per year, month and branch. The group's date is the latest
            ' production date in that month; it becomes FECHAASIENTO and supplies the year for
            ' every month filter, while @MES holds the month. Example: records of branch 1 on the
            ' 3rd and the 20th of a month become one asiento dated the 20th, with both records
            ' linked to it.
            sql = ""
            ' The header comment uses DATENAME(MONTH, ...), so the month name follows the session
            ' language. FechaHasta has its quotes doubled before it is cast for @ANO. As in Tipo
            ' 2, a month's link rows are inserted only after its detail lines, because the amount
            ' subqueries count only records not yet linked. The debit and credit totals are
            ' rounded and balanced in the same way as in Tipo 1.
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
                  " DECLARE @CUENTAGRASERIA NUMERIC(25), @CUENTAVENTAGRASERIA NUMERIC(25), @ANO AS INT " & _
                  " SET @CONTADOR = 0 " & _
                  " SET @EMPRESA =   " & codEmpresa & "  " & _
                  " SET @USUARIO =   " & codUsuario & "  " & _
                  " SET @CENTROCOSTO =  " & CodCentroCosto & " " & _
                  " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & _
                  " SET @COTIZACION1P =  " & cotizacion1 & "  " & _
                  " SET @COTIZACION2P =  " & cotizacion2 & " " & _
                  " SET @ANO = YEAR(CAST('" & Replace(FechaHasta, "'", "''") & "' AS DATETIME)) " & _
                  " /*PRODUCCION GRASERIA*/ " & _
                  " DECLARE CURSORPRODUCCION CURSOR STATIC FOR " & _
                  " SELECT M.CODSUCURSAL AS CODSUCURSAL, " & _
                  " MAX(S.NUMSUCURSAL) AS NUMSUCURSAL, " & _
                  " CAST(MAX(M.FECHAPRODSUB) AS DATETIME) AS FECHAPRODUCCION, " & _
                  " MONTH(M.FECHAPRODSUB) AS MES " & _
                  " FROM PRODUCCIONMATADEROSUB M " & _
                  " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
                  " WHERE M.CODEMPRESA = @EMPRESA " & _
                  " " & condicionesProduccion & " " & _
                  " AND (SELECT COUNT(MO.CODPRODUCCIONMATADEROSUB) " & _
                  "      FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADEROSUB = M.CODPRODUCCIONSUB) = 0 " & _
                  " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROSUBINGRESO MI INNER JOIN PRODUCTOS P " & _
                  "      ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCIONSUB = M.CODPRODUCCIONSUB) = 0 " & _
                  " GROUP BY YEAR(M.FECHAPRODSUB), MONTH(M.FECHAPRODSUB), M.CODSUCURSAL " & _
                  " ORDER BY FECHAPRODUCCION, NUMSUCURSAL " & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & _
                  " SET @CUENTAGRASERIA = (SELECT MAX(CUENTAMERCADERIA) FROM PRODUCTOS PRO WHERE (SELECT NUMFAMILIA FROM FAMILIA WHERE CODFAMILIA = PRO.CODFAMILIA )= '9' AND " & _
                  " CODEMPRESA = @EMPRESA) " & _
                  " SET @CUENTAVENTAGRASERIA = (SELECT MAX(CUENTAVENTA) FROM PRODUCTOS PRO WHERE (SELECT NUMFAMILIA FROM FAMILIA WHERE CODFAMILIA = PRO.CODFAMILIA )= '9' AND " & _
                  " CODEMPRESA = @EMPRESA) " & _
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
                  " SET @COMENTARIOD = 'Producción Grasería de ' + DATENAME(MONTH, @FECHAPRODUCCION) " & _
                  " SET @COMENTARIOH = 'Producción Grasería de ' + DATENAME(MONTH, @FECHAPRODUCCION) " & _
                  " /*Debe*/ " & _
                  " DECLARE CURSORDETALLE CURSOR STATIC FOR " & _
                  " SELECT 1 AS ORDEN, @CUENTAGRASERIA AS CUENTA, " & _
                  " ISNULL((SELECT SUM(MII.CANTIDAD * MII.COSTO * MM.COTIZACION1) " & _
                  "         FROM PRODUCCIONMATADEROSUBINGRESO MII " & _
                  "         INNER JOIN PRODUCCIONMATADEROSUB MM ON MII.CODPRODUCCIONSUB = MM.CODPRODUCCIONSUB " & _
                  "         WHERE MONTH(MM.FECHAPRODSUB) = @MES AND YEAR(MM.FECHAPRODSUB) = YEAR(@FECHAPRODUCCION) " & _
                  "         AND MM.CODSUCURSAL = M.CODSUCURSAL " & _
                  "         AND (SELECT COUNT(MO.CODPRODUCCIONMATADEROSUB) FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADEROSUB = MM.CODPRODUCCIONSUB) = 0 " & _
                  "         AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROSUBINGRESO MI INNER JOIN PRODUCTOS P " & _
                  "          ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCIONSUB = MM.CODPRODUCCIONSUB) = 0 ),0) AS IMPORTE " & _
                  " FROM PRODUCCIONMATADEROSUBINGRESO MI " & _
                  " INNER JOIN PRODUCCIONMATADEROSUB M ON MI.CODPRODUCCIONSUB = M.CODPRODUCCIONSUB " & _
                  " WHERE MONTH(M.FECHAPRODSUB) = @MES AND YEAR(M.FECHAPRODSUB) = YEAR(@FECHAPRODUCCION) " & _
                  " AND M.CODSUCURSAL = @CODSUCURSAL " & _
                  " GROUP BY MONTH(M.FECHAPRODSUB), M.CODSUCURSAL " & _
                  " UNION ALL " & _
                  " /*Haber*/ " & _
                  " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & _
                  " ISNULL((SELECT SUM(MII.CANTIDAD * MII.COSTO * MM.COTIZACION1) " & _
                  "         FROM PRODUCCIONMATADEROSUBINGRESO MII " & _
                  "         INNER JOIN PRODUCCIONMATADEROSUB MM ON MII.CODPRODUCCIONSUB = MM.CODPRODUCCIONSUB " & _
                  "         INNER JOIN PRODUCTOS PP ON MII.CODPRODUCTO = PP.CODPRODUCTO " & _
                  "         WHERE MONTH(MM.FECHAPRODSUB) = @MES AND YEAR(MM.FECHAPRODSUB) = YEAR(@FECHAPRODUCCION) " & _
                  "         AND MM.CODSUCURSAL = M.CODSUCURSAL " & _
                  "         AND PP.CUENTAMERCADERIA = P.CUENTAMERCADERIA " & _
                  "         AND (SELECT COUNT(MO.CODPRODUCCIONMATADEROSUB) FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADEROSUB = MM.CODPRODUCCIONSUB) = 0 " & _
                  "         AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROSUBINGRESO MI INNER JOIN PRODUCTOS P " & _
                  "          ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCIONSUB = MM.CODPRODUCCIONSUB) = 0 ),0) " & _
                  " AS IMPORTE " & _
                  " FROM PRODUCCIONMATADEROSUBINGRESO MI " & _
                  " INNER JOIN PRODUCCIONMATADEROSUB M ON MI.CODPRODUCCIONSUB = M.CODPRODUCCIONSUB " & _
                  " INNER JOIN PRODUCTOS P ON MI.CODPRODUCTO = P.CODPRODUCTO " & _
                  " WHERE MONTH(M.FECHAPRODSUB) = @MES AND YEAR(M.FECHAPRODSUB) = YEAR(@FECHAPRODUCCION) " & _
                  " AND M.CODSUCURSAL = @CODSUCURSAL " & _
                  " AND (SELECT COUNT(MO.CODPRODUCCIONMATADEROSUB) FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADEROSUB = M.CODPRODUCCIONSUB) = 0 " & _
                  " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROSUBINGRESO MI INNER JOIN PRODUCTOS P " & _
                  "      ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCIONSUB = M.CODPRODUCCIONSUB) = 0 " & _
                  " GROUP BY MONTH(M.FECHAPRODSUB), M.CODSUCURSAL, P.CUENTAMERCADERIA " & _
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
                  " FOR SELECT M.CODPRODUCCIONSUB AS CODPRODUCCION " & _
                  " FROM PRODUCCIONMATADEROSUB M " & _
                  " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & _
                  " WHERE M.CODEMPRESA = @EMPRESA " & _
                  " AND MONTH(M.FECHAPRODSUB) = @MES AND YEAR(M.FECHAPRODSUB) = YEAR(@FECHAPRODUCCION) " & _
                  " AND M.CODSUCURSAL = @CODSUCURSAL " & _
                  " " & condicionesProduccion & " " & _
                  " AND (SELECT COUNT(MO.CODPRODUCCIONMATADEROSUB) " & _
                  "      FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADEROSUB = M.CODPRODUCCIONSUB) = 0 " & _
                  " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROSUBINGRESO MI INNER JOIN PRODUCTOS P " & _
                  "      ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCIONSUB = M.CODPRODUCCIONSUB) = 0 " & _
                  " ORDER BY FECHAPRODSUB, NUMSUCURSAL " & _
                  " OPEN CURSORMOVIASIENTOMOVI " & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODPRODUCCION " & _
                  " WHILE @@FETCH_STATUS = 0 " & _
                  " BEGIN " & _
                  " INSERT INTO MOVIASIENTOMOVI(CODPRODUCCIONMATADEROSUB, CODASIENTO) " & _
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

        ' Running the script inside one named transaction lets the rollback below undo every
        ' header, line and link it inserted if anything fails.
        Try
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir()
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionProduccionGraseria")

            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so 300000 allows about 83 hours for the cursor loops.
            cmd.CommandTimeout = 300000

            ' ExecuteReader runs the whole script; its only result set is the one-row SELECT
            ' @CONTADOR at the end.
            dr = cmd.ExecuteReader
            Dim respuesta As String = ""
            ' The reader is closed before Commit, because the transaction cannot be committed
            ' while a reader is still open on its connection.
            Try
                dr.Read()
                ' CONTADOR arrives as a server NUMERIC and is converted here to Long.
                contador = dr("CONTADOR")
            Catch ex As Exception
                ' Rethrown so the outer Catch rolls the transaction back.
                Throw
            Finally
                dr.Close()
            End Try

            ' Zero means the cursor found nothing eligible; the transaction is still committed,
            ' but no insert has run.
            If contador = 0 Then
                respuesta = "No existen comprobantes para la integración!"
            Else
                respuesta = "Registros Generados..."
            End If

            myTrans.Commit()
            Return respuesta
        Catch ex As Exception
            ' The exception text is shown to the user before the rollback.
            MsgBox(ex.ToString)
            Try
                ' A Tipo outside 1 to 3 also ends up here, because ExecuteReader refuses an empty
                ' command text.
                myTrans.Rollback("IntegracionProduccionGraseria")
            Catch exSql As Exception
                ' If the rollback itself throws while the transaction still holds its connection,
                ' the same message is returned at once; otherwise execution falls through to the
                ' Return below.
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs after every Return above, so the connection is closed on success and on
            ' failure.
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
End Namespace
