Imports System.Data.SqlClient
Imports BD.ABD
Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Turns PRODUCCIONMATADERO records that have no accounting entry yet into balanced journal
    ''' entries, and returns a status message. It first reads today's sale quotes for the main
    ''' currency. It then builds one T-SQL batch chosen by Tipo: one entry per production (1), per
    ''' production date and branch (2), or per year, month and branch (3). Each batch walks a cursor
    ''' of qualifying productions and writes a MOVIASIENTO header, MOVIASIENTODET debit and credit
    ''' lines and MOVIASIENTOMOVI links, then ends by selecting the number of entries created. The
    ''' batch runs inside one ReadCommitted transaction on a connection from BD.ABD; it is committed
    ''' once that count is read and rolled back on any exception. The working values dt,
    ''' cotizacion1, cotizacion2, sql, ser, cnn, myTrans, cmd and dr are not declared in this
    ''' method, so they are shared with the rest of the class.
    ''' </summary>
    Public Function ProduccionMatadero(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, _
                        ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesProduccion As String, ByVal Tipo As Byte) As String

        dt = New DataTable

        ' Looks up the quote for the main currency on today's date, passed as text in the current
        ' culture's short date format, and takes the DataSet table named "Table". The call sits
        ' before the Try. If it fails, or returns a table with no rows so that Rows(0) below
        ' throws, the exception reaches the caller instead of the error message returned at the
        ' end.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

        ' Only the first row is read. CStr turns the first sale quote into text, and the next two
        ' lines reshape it into the dot-decimal form T-SQL accepts in a numeric literal. This
        ' matters because the value is pasted into the batch as @COTIZACION1P rather than sent as
        ' a command parameter.
        cotizacion1 = CStr(dt.Rows(0).Item("Cotizacion1venta"))
        ' Removing every dot first treats dots as thousands separators, so the text is expected to
        ' use dots only for grouping and a comma as the decimal mark: 7.350,50 becomes 7350,50
        ' here.
        cotizacion1 = cotizacion1.Replace(".", "")
        ' The comma then becomes the decimal point: 7350,50 becomes 7350.50, which the batch
        ' stores in a variable declared NUMERIC(18,5).
        cotizacion1 = cotizacion1.Replace(",", ".")

        ' Same reading for the second sale quote, which becomes @COTIZACION2P. Tipo 2 and 3 write
        ' both converted quotes into every entry header. Tipo 1 sets them but takes the quotes of
        ' each production instead.
        cotizacion2 = CStr(dt.Rows(0).Item("Cotizacion2venta"))
        ' Same grouping rule as for the first quote: any dot is dropped as a thousands separator.
        cotizacion2 = cotizacion2.Replace(".", "")
        ' Comma to decimal point, so a text such as 1.234,5 ends as 1234.5.
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' sql stays empty when Tipo is not 1, 2 or 3. ExecuteReader then refuses to run without
        ' command text, and the Catch below shows the exception, rolls back and returns the error
        ' message.
        sql = ""

        If Tipo = 1 Then

            ' Tipo 1 writes one entry per qualifying production, in FECHAPRODUCCION and
            ' NUMPRODUCCION order, with the production's own CODMONEDA, COTIZACION1 and
            ' COTIZACION2 in the header and its number in the comments. The link is written before
            ' the lines, because these detail queries select by @CODPRODUCCION alone. Each line is
            ' rounded to whole units, and any gap is added to the last line of the lighter side.
            ' Example: rows of 152.5 on account X and 203.5 on account Y give a debit of 356 and
            ' credits of 153 and 204, so the debit line is raised by 1 to 357.
            sql = " DECLARE @CODPRODUCCION NUMERIC(18),@NUMPRODUCCION VARCHAR(10),@CODMONEDA NUMERIC(18) " & vbCrLf & _
                    " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf & _
                    " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHAPRODUCCION DATETIME " & vbCrLf & _
                    " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf & _
                    " DECLARE @CENTROCOSTO NUMERIC(18) " & vbCrLf & _
                    " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbCrLf & _
                    " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf & _
                    " DECLARE @CODASIENTO NUMERIC(18) " & vbCrLf & _
                    " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf & _
                    " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & vbCrLf & _
                    " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf & _
                    " DECLARE @CODSISTEMAS NUMERIC(18) " & vbCrLf & _
                    " DECLARE @CODMODULO NUMERIC(18) " & vbCrLf & _
                    " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf & _
                    " DECLARE @CUENTA NUMERIC(18) " & vbCrLf & _
                    " DECLARE @IMPORTE NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @CONTADOR NUMERIC(18) " & vbCrLf & _
                    " DECLARE @ORDEN INT " & vbCrLf & _
                    " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & vbCrLf & _
                    " DECLARE @CUENTAPOLLOFAENADO NUMERIC(25), @CUENTAVENTAPOLLOFAENADO NUMERIC(25) " & vbCrLf & _
                    " SET @CONTADOR = 0 " & vbCrLf & _
                    " SET @EMPRESA =   " & codEmpresa & "  " & vbCrLf & _
                    " SET @USUARIO =   " & codUsuario & "  " & vbCrLf & _
                    " SET @CENTROCOSTO =  " & CodCentroCosto & " " & vbCrLf & _
                    " SET @CANDECIMALESIMPORTE =   " & candecimalesimporte & " " & vbCrLf & _
                    " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & vbCrLf & _
                    " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
                    " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf & _
                    " /*PRODUCCION MATADERO*/ " & vbCrLf & _
                    " DECLARE CURSORPRODUCCION CURSOR STATIC FOR " & vbCrLf & _
                    " SELECT M.CODPRODUCCION AS CODPRODUCCION, " & vbCrLf & _
                    " RTRIM(M.NUMPRODUCCION) AS NUMPRODUCCION, " & vbCrLf & _
                    " M.CODMONEDA AS CODMONEDA, " & vbCrLf & _
                    " M.CODSUCURSAL AS CODSUCURSAL, " & vbCrLf & _
                    " CAST(M.FECHAPRODUCCION AS DATETIME) AS FECHAPRODUCCION, " & vbCrLf & _
                    " M.COTIZACION1 AS COTIZACION1, M.COTIZACION2 AS COTIZACION2 " & vbCrLf & _
                    " FROM PRODUCCIONMATADERO M " & vbCrLf & _
                    " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                    " WHERE M.CODEMPRESA = @EMPRESA  " & condicionesProduccion & " " & vbCrLf & _
                    " AND (SELECT COUNT(MO.CODPRODUCCIONMATADERO) " & vbCrLf & _
                    " FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADERO = M.CODPRODUCCION) = 0 " & vbCrLf & _
                    " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROINGRESO MI INNER JOIN PRODUCTOS P " & vbCrLf & _
                    " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCION = M.CODPRODUCCION) = 0 " & vbCrLf & _
                    " ORDER BY FECHAPRODUCCION, NUMPRODUCCION " & vbCrLf & _
                    " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                    " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                    " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
                    " SET @CUENTAPOLLOFAENADO = (SELECT MAX(CUENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
                    " SET @CUENTAVENTAPOLLOFAENADO = (SELECT MAX(CUENTAVENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
                    " SET @CODMODULO = " & CodModulo & " " & vbCrLf & _
                    " OPEN CURSORPRODUCCION " & vbCrLf & _
                    " FETCH NEXT FROM CURSORPRODUCCION INTO @CODPRODUCCION,@NUMPRODUCCION,@CODMONEDA,@CODSUCURSAL, " & vbCrLf & _
                    " @FECHAPRODUCCION, @COTIZACION1, @COTIZACION2 " & vbCrLf & _
                    " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " /*MOVIASIENTO*/ " & vbCrLf & _
                    " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                    " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                    " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @USUARIO, @EMPRESA, " & vbCrLf & _
                    " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDA, @FECHAPRODUCCION, @COTIZACION1, @COTIZACION2) " & vbCrLf & _
                    " SET @SUMADEBE = 0 " & vbCrLf & _
                    " SET @SUMAHABER = 0 " & vbCrLf & _
                    " SET @DIFERENCIA = 0 " & vbCrLf & _
                    " SET @CODDETASIENTO = 0 " & vbCrLf & _
                    " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                    " SET @COMENTARIOD = 'Producción de Matadero Nº: '+ @NUMPRODUCCION " & vbCrLf & _
                    " SET @COMENTARIOH = 'Producción de Matadero Nº: '+ @NUMPRODUCCION " & vbCrLf & _
                    " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                    " INSERT INTO MOVIASIENTOMOVI(CODPRODUCCIONMATADERO, CODASIENTO) " & vbCrLf & _
                    " VALUES(@CODPRODUCCION, @CODASIENTO) " & vbCrLf & _
                    " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
                    " /*Debe*/ " & vbCrLf & _
                    " SELECT 1 AS ORDEN, @CUENTAPOLLOFAENADO AS CUENTA, " & vbCrLf & _
                    " ISNULL((SELECT SUM(MII.CANTIDAD * MII.COSTO * MM.COTIZACION1) " & vbCrLf & _
                    " FROM PRODUCCIONMATADEROINGRESO MII " & vbCrLf & _
                    " INNER JOIN PRODUCCIONMATADERO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & vbCrLf & _
                    " WHERE MM.CODPRODUCCION = MI.CODPRODUCCION AND MII.CODCOMPRA IS NULL),0) " & vbCrLf & _
                    " + " & vbCrLf & _
                    " ISNULL((SELECT SUM(MII.PESO * MII.COSTO * MM.COTIZACION1) " & vbCrLf & _
                    " FROM PRODUCCIONMATADEROINGRESO MII " & vbCrLf & _
                    " INNER JOIN PRODUCCIONMATADERO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & vbCrLf & _
                    " WHERE MM.CODPRODUCCION = MI.CODPRODUCCION AND MII.CODCOMPRA IS NOT NULL),0) AS IMPORTE " & vbCrLf & _
                    " FROM PRODUCCIONMATADEROINGRESO MI " & vbCrLf & _
                    " INNER JOIN PRODUCCIONMATADERO M ON MI.CODPRODUCCION = M.CODPRODUCCION " & vbCrLf & _
                    " WHERE M.CODPRODUCCION = @CODPRODUCCION " & vbCrLf & _
                    " GROUP BY MI.CODPRODUCCION " & vbCrLf & _
                    " UNION ALL " & vbCrLf & _
                    " /*Haber*/ " & vbCrLf & _
                    " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                    " ISNULL((SELECT SUM(MII.CANTIDAD * MII.COSTO * MM.COTIZACION1) " & vbCrLf & _
                    " FROM PRODUCCIONMATADEROINGRESO MII " & vbCrLf & _
                    " INNER JOIN PRODUCCIONMATADERO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & vbCrLf & _
                    " INNER JOIN PRODUCTOS PP ON MII.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                    " WHERE MM.CODPRODUCCION = MI.CODPRODUCCION AND MII.CODCOMPRA IS NULL AND PP.CUENTAMERCADERIA = P.CUENTAMERCADERIA),0) " & vbCrLf & _
                    " + " & vbCrLf & _
                    " ISNULL((SELECT SUM(MII.PESO * MII.COSTO * MM.COTIZACION1) " & vbCrLf & _
                    " FROM PRODUCCIONMATADEROINGRESO MII " & vbCrLf & _
                    " INNER JOIN PRODUCCIONMATADERO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & vbCrLf & _
                    " INNER JOIN PRODUCTOS PP ON MII.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                    " WHERE MM.CODPRODUCCION = MI.CODPRODUCCION AND MII.CODCOMPRA IS NOT NULL AND PP.CUENTAMERCADERIA = P.CUENTAMERCADERIA),0) AS IMPORTE " & vbCrLf & _
                    " FROM PRODUCCIONMATADEROINGRESO MI " & vbCrLf & _
                    " INNER JOIN PRODUCCIONMATADERO M ON MI.CODPRODUCCION = M.CODPRODUCCION " & vbCrLf & _
                    " INNER JOIN PRODUCTOS P ON MI.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                    " WHERE M.CODPRODUCCION = @CODPRODUCCION " & vbCrLf & _
                    " GROUP BY MI.CODPRODUCCION, P.CUENTAMERCADERIA " & vbCrLf & _
                    " ORDER BY ORDEN, CUENTA " & vbCrLf & _
                    " OPEN CURSORDETALLE " & vbCrLf & _
                    " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf & _
                    " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " IF @ORDEN = 1 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                    " /*MoviAsientoDet Debe */ " & vbCrLf & _
                    " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                    " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & vbCrLf & _
                    " SET @ULTIMALINEADEBE = @CODDETASIENTO " & vbCrLf & _
                    " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbCrLf & _
                    " END " & vbCrLf & _
                    " ELSE " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                    " /*MoviAsientoDet Haber */ " & vbCrLf & _
                    " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                    " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, ROUND(@IMPORTE,0)) " & vbCrLf & _
                    " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbCrLf & _
                    " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
                    " END " & vbCrLf & _
                    " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf & _
                    " END " & vbCrLf & _
                    " CLOSE CURSORDETALLE " & vbCrLf & _
                    " DEALLOCATE CURSORDETALLE " & vbCrLf & _
                    " IF @SUMADEBE > @SUMAHABER " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & vbCrLf & _
                    " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbCrLf & _
                    " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & vbCrLf & _
                    " END " & vbCrLf & _
                    " IF @SUMADEBE < @SUMAHABER " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & vbCrLf & _
                    " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf & _
                    " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & vbCrLf & _
                    " END " & vbCrLf & _
                    " SET @SUMADEBE = 0 " & vbCrLf & _
                    " SET @SUMAHABER = 0 " & vbCrLf & _
                    " SET @DIFERENCIA = 0 " & vbCrLf & _
                    " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                    " FETCH NEXT FROM CURSORPRODUCCION INTO @CODPRODUCCION,@NUMPRODUCCION,@CODMONEDA,@CODSUCURSAL, " & vbCrLf & _
                    " @FECHAPRODUCCION, @COTIZACION1, @COTIZACION2 " & vbCrLf & _
                    " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                    " END " & vbCrLf & _
                    " CLOSE CURSORPRODUCCION " & vbCrLf & _
                    " DEALLOCATE CURSORPRODUCCION " & vbCrLf & _
                    " SELECT @CONTADOR AS CONTADOR "

        ElseIf Tipo = 2 Then

            ' Tipo 2 writes one entry per distinct FECHAPRODUCCION value and branch, ordered by
            ' date and NUMSUCURSAL. The header carries the main currency and today's quotes, and
            ' the comments carry the date as dd/mm/yyyy (style 103). The amount subqueries gather
            ' every unlinked, fully mapped production of that date and branch, but they do not
            ' apply condicionesProduccion; only the cursor that writes the links applies it again.
            ' Links are inserted after the lines and the balancing step, because the sums exclude
            ' linked productions and would drop to zero if the links came first.
            sql = " DECLARE @CODPRODUCCION NUMERIC(18),@NUMPRODUCCION VARCHAR(10),@CODMONEDA NUMERIC(18) " & vbCrLf & _
                    " DECLARE @CODSUCURSAL NUMERIC(9), @CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf & _
                    " DECLARE @FECHAPRODUCCION DATETIME, @NUMSUCURSAL VARCHAR(10) " & vbCrLf & _
                    " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf & _
                    " DECLARE @CENTROCOSTO NUMERIC(18) " & vbCrLf & _
                    " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbCrLf & _
                    " DECLARE @CODASIENTO NUMERIC(18) " & vbCrLf & _
                    " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf & _
                    " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & vbCrLf & _
                    " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf & _
                    " DECLARE @CODSISTEMAS NUMERIC(18) " & vbCrLf & _
                    " DECLARE @CODMODULO NUMERIC(18) " & vbCrLf & _
                    " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf & _
                    " DECLARE @CUENTA NUMERIC(18) " & vbCrLf & _
                    " DECLARE @IMPORTE NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @CONTADOR NUMERIC(18) " & vbCrLf & _
                    " DECLARE @ORDEN INT " & vbCrLf & _
                    " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbCrLf & _
                    " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & vbCrLf & _
                    " DECLARE @CUENTAPOLLOFAENADO NUMERIC(25), @CUENTAVENTAPOLLOFAENADO NUMERIC(25) " & vbCrLf & _
                    " SET @CONTADOR = 0 " & vbCrLf & _
                    " SET @EMPRESA =   " & codEmpresa & "  " & vbCrLf & _
                    " SET @USUARIO =   " & codUsuario & "  " & vbCrLf & _
                    " SET @CENTROCOSTO =  " & CodCentroCosto & " " & vbCrLf & _
                    " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & vbCrLf & _
                    " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
                    " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf & _
                    " /*PRODUCCION MATADERO*/ " & vbCrLf & _
                    " DECLARE CURSORPRODUCCION CURSOR STATIC FOR " & vbCrLf & _
                    " SELECT M.CODSUCURSAL AS CODSUCURSAL, " & vbCrLf & _
                    " MAX(S.NUMSUCURSAL) AS NUMSUCURSAL, " & vbCrLf & _
                    " CAST(M.FECHAPRODUCCION AS DATETIME) AS FECHAPRODUCCION " & vbCrLf & _
                    " FROM PRODUCCIONMATADERO M " & vbCrLf & _
                    " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                    " WHERE M.CODEMPRESA = @EMPRESA " & vbCrLf & _
                    " " & condicionesProduccion & " " & vbCrLf & _
                    " AND (SELECT COUNT(MO.CODPRODUCCIONMATADERO) " & vbCrLf & _
                    " FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADERO = M.CODPRODUCCION) = 0 " & vbCrLf & _
                    " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROINGRESO MI INNER JOIN PRODUCTOS P " & vbCrLf & _
                    " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCION = M.CODPRODUCCION) = 0 " & vbCrLf & _
                    " GROUP BY M.FECHAPRODUCCION, M.CODSUCURSAL " & vbCrLf & _
                    " ORDER BY FECHAPRODUCCION, NUMSUCURSAL " & vbCrLf & _
                    " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                    " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                    " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
                    " SET @CUENTAPOLLOFAENADO = (SELECT MAX(CUENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
                    " SET @CUENTAVENTAPOLLOFAENADO = (SELECT MAX(CUENTAVENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
                    " SET @CODMODULO =  " & CodModulo & " " & vbCrLf & _
                    " OPEN CURSORPRODUCCION " & vbCrLf & _
                    " FETCH NEXT FROM CURSORPRODUCCION INTO @CODSUCURSAL, @NUMSUCURSAL, @FECHAPRODUCCION " & vbCrLf & _
                    " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " /*MOVIASIENTO*/ " & vbCrLf & _
                    " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                    " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                    " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @USUARIO, @EMPRESA, " & vbCrLf & _
                    " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @MONEDAPRINCIPAL, @FECHAPRODUCCION, @COTIZACION1P, @COTIZACION2P) " & vbCrLf & _
                    " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                    " SET @SUMADEBE = 0 " & vbCrLf & _
                    " SET @SUMAHABER = 0 " & vbCrLf & _
                    " SET @DIFERENCIA = 0 " & vbCrLf & _
                    " SET @CODDETASIENTO = 0 " & vbCrLf & _
                    " SET @COMENTARIOD = 'Producción de Matadero del ' + CONVERT(VARCHAR(10),@FECHAPRODUCCION,103) " & vbCrLf & _
                    " SET @COMENTARIOH = 'Producción de Matadero del ' + CONVERT(VARCHAR(10),@FECHAPRODUCCION,103) " & vbCrLf & _
                    " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
                    " /*Debe*/ " & vbCrLf & _
                    " SELECT 1 AS ORDEN, @CUENTAPOLLOFAENADO AS CUENTA, " & vbCrLf & _
                    " ISNULL((SELECT SUM(MII.CANTIDAD * MII.COSTO * MM.COTIZACION1) " & vbCrLf & _
                    " FROM PRODUCCIONMATADEROINGRESO MII " & vbCrLf & _
                    " INNER JOIN PRODUCCIONMATADERO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & vbCrLf & _
                    " WHERE MM.FECHAPRODUCCION = M.FECHAPRODUCCION " & vbCrLf & _
                    " AND MM.CODSUCURSAL = M.CODSUCURSAL AND MII.CODCOMPRA IS NULL " & vbCrLf & _
                    " AND (SELECT COUNT(MO.CODPRODUCCIONMATADERO) FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADERO = MM.CODPRODUCCION) = 0 " & vbCrLf & _
                    " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROINGRESO MI INNER JOIN PRODUCTOS P " & vbCrLf & _
                    " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCION = MM.CODPRODUCCION) = 0 ),0) " & vbCrLf & _
                    " + " & vbCrLf & _
                    " ISNULL((SELECT SUM(MII.PESO * MII.COSTO * MM.COTIZACION1) " & vbCrLf & _
                    " FROM PRODUCCIONMATADEROINGRESO MII " & vbCrLf & _
                    " INNER JOIN PRODUCCIONMATADERO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & vbCrLf & _
                    " WHERE MM.FECHAPRODUCCION = M.FECHAPRODUCCION " & vbCrLf & _
                    " AND MM.CODSUCURSAL = M.CODSUCURSAL AND MII.CODCOMPRA IS NOT NULL " & vbCrLf & _
                    " AND (SELECT COUNT(MO.CODPRODUCCIONMATADERO) FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADERO = MM.CODPRODUCCION) = 0 " & vbCrLf & _
                    " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROINGRESO MI INNER JOIN PRODUCTOS P " & vbCrLf & _
                    " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCION = MM.CODPRODUCCION) = 0 ),0) AS IMPORTE " & vbCrLf & _
                    " FROM PRODUCCIONMATADEROINGRESO MI " & vbCrLf & _
                    " INNER JOIN PRODUCCIONMATADERO M ON MI.CODPRODUCCION = M.CODPRODUCCION " & vbCrLf & _
                    " WHERE M.FECHAPRODUCCION = CAST(@FECHAPRODUCCION AS DATETIME) " & vbCrLf & _
                    " AND M.CODSUCURSAL = @CODSUCURSAL " & vbCrLf & _
                    " GROUP BY M.FECHAPRODUCCION, M.CODSUCURSAL " & vbCrLf & _
                    " UNION ALL " & vbCrLf & _
                    " /*Haber*/ " & vbCrLf & _
                    " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                    " ISNULL((SELECT SUM(MII.CANTIDAD * MII.COSTO * MM.COTIZACION1) " & vbCrLf & _
                    " FROM PRODUCCIONMATADEROINGRESO MII " & vbCrLf & _
                    " INNER JOIN PRODUCCIONMATADERO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & vbCrLf & _
                    " INNER JOIN PRODUCTOS PP ON MII.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                    " WHERE MM.FECHAPRODUCCION = M.FECHAPRODUCCION " & vbCrLf & _
                    " AND MM.CODSUCURSAL = M.CODSUCURSAL AND MII.CODCOMPRA IS NULL " & vbCrLf & _
                    " AND PP.CUENTAMERCADERIA = P.CUENTAMERCADERIA " & vbCrLf & _
                    " AND (SELECT COUNT(MO.CODPRODUCCIONMATADERO) FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADERO = MM.CODPRODUCCION) = 0 " & vbCrLf & _
                    " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROINGRESO MI INNER JOIN PRODUCTOS P " & vbCrLf & _
                    " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCION = MM.CODPRODUCCION) = 0 ),0) " & vbCrLf & _
                    " + " & vbCrLf & _
                    " ISNULL((SELECT SUM(MII.PESO * MII.COSTO * MM.COTIZACION1) " & vbCrLf & _
                    " FROM PRODUCCIONMATADEROINGRESO MII " & vbCrLf & _
                    " INNER JOIN PRODUCCIONMATADERO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & vbCrLf & _
                    " INNER JOIN PRODUCTOS PP ON MII.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                    " WHERE MM.FECHAPRODUCCION = M.FECHAPRODUCCION " & vbCrLf & _
                    " AND MM.CODSUCURSAL = M.CODSUCURSAL " & vbCrLf & _
                    " AND MII.CODCOMPRA IS NOT NULL " & vbCrLf & _
                    " AND PP.CUENTAMERCADERIA = P.CUENTAMERCADERIA " & vbCrLf & _
                    " AND (SELECT COUNT(MO.CODPRODUCCIONMATADERO) FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADERO = MM.CODPRODUCCION) = 0 " & vbCrLf & _
                    " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROINGRESO MI INNER JOIN PRODUCTOS P " & vbCrLf & _
                    " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCION = MM.CODPRODUCCION) = 0 ),0) AS IMPORTE " & vbCrLf & _
                    " FROM PRODUCCIONMATADEROINGRESO MI " & vbCrLf & _
                    " INNER JOIN PRODUCCIONMATADERO M ON MI.CODPRODUCCION = M.CODPRODUCCION " & vbCrLf & _
                    " INNER JOIN PRODUCTOS P ON MI.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                    " WHERE M.FECHAPRODUCCION = CAST(@FECHAPRODUCCION AS DATETIME) " & vbCrLf & _
                    " AND M.CODSUCURSAL = @CODSUCURSAL " & vbCrLf & _
                    " AND (SELECT COUNT(MO.CODPRODUCCIONMATADERO) FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADERO = M.CODPRODUCCION) = 0 " & vbCrLf & _
                    " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROINGRESO MI INNER JOIN PRODUCTOS P " & vbCrLf & _
                    " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCION = M.CODPRODUCCION) = 0 " & vbCrLf & _
                    " GROUP BY M.FECHAPRODUCCION, M.CODSUCURSAL, P.CUENTAMERCADERIA " & vbCrLf & _
                    " ORDER BY ORDEN, CUENTA " & vbCrLf & _
                    " OPEN CURSORDETALLE " & vbCrLf & _
                    " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf & _
                    " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " IF @ORDEN = 1 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                    " /*MoviAsientoDet Debe */ " & vbCrLf & _
                    " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                    " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & vbCrLf & _
                    " SET @ULTIMALINEADEBE = @CODDETASIENTO " & vbCrLf & _
                    " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbCrLf & _
                    " END " & vbCrLf & _
                    " ELSE " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                    " /*MoviAsientoDet Haber */ " & vbCrLf & _
                    " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                    " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, ROUND(@IMPORTE,0)) " & vbCrLf & _
                    " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbCrLf & _
                    " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
                    " END " & vbCrLf & _
                    " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf & _
                    " END " & vbCrLf & _
                    " CLOSE CURSORDETALLE " & vbCrLf & _
                    " DEALLOCATE CURSORDETALLE " & vbCrLf & _
                    " IF @SUMADEBE > @SUMAHABER " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & vbCrLf & _
                    " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbCrLf & _
                    " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & vbCrLf & _
                    " END " & vbCrLf & _
                    " IF @SUMADEBE < @SUMAHABER " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & vbCrLf & _
                    " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf & _
                    " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & vbCrLf & _
                    " END " & vbCrLf & _
                    " SET @SUMADEBE = 0 " & vbCrLf & _
                    " SET @SUMAHABER = 0 " & vbCrLf & _
                    " SET @DIFERENCIA = 0 " & vbCrLf & _
                    " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                    " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf & _
                    " SELECT M.CODPRODUCCION AS CODPRODUCCION " & vbCrLf & _
                    " FROM PRODUCCIONMATADERO M " & vbCrLf & _
                    " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                    " WHERE M.CODEMPRESA = @EMPRESA " & vbCrLf & _
                    " AND M.FECHAPRODUCCION = CAST(@FECHAPRODUCCION AS DATETIME) " & vbCrLf & _
                    " AND M.CODSUCURSAL = @CODSUCURSAL " & vbCrLf & _
                    " " & condicionesProduccion & " " & vbCrLf & _
                    " AND (SELECT COUNT(MO.CODPRODUCCIONMATADERO) " & vbCrLf & _
                    " FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADERO = M.CODPRODUCCION) = 0 " & vbCrLf & _
                    " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROINGRESO MI INNER JOIN PRODUCTOS P " & vbCrLf & _
                    " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCION = M.CODPRODUCCION) = 0 " & vbCrLf & _
                    " ORDER BY FECHAPRODUCCION, NUMSUCURSAL " & vbCrLf & _
                    " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                    " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODPRODUCCION " & vbCrLf & _
                    " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                    " BEGIN " & vbCrLf & _
                    " INSERT INTO MOVIASIENTOMOVI(CODPRODUCCIONMATADERO, CODASIENTO) " & vbCrLf & _
                    " VALUES(@CODPRODUCCION, @CODASIENTO) " & vbCrLf & _
                    " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODPRODUCCION " & vbCrLf & _
                    " END " & vbCrLf & _
                    " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                    " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                    " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                    " FETCH NEXT FROM CURSORPRODUCCION INTO @CODSUCURSAL, @NUMSUCURSAL, @FECHAPRODUCCION " & vbCrLf & _
                    " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                    " END " & vbCrLf & _
                    " CLOSE CURSORPRODUCCION " & vbCrLf & _
                    " DEALLOCATE CURSORPRODUCCION " & vbCrLf & _
                    " SELECT @CONTADOR AS CONTADOR "

        ElseIf Tipo = 3 Then
            ' Tipo 3 writes one entry per year, month and branch, dated with the latest
            ' FECHAPRODUCCION in that month. Its comment uses DATENAME(MONTH), whose text follows
            ' the session language. The month travels in @MES, and the year is taken back from the
            ' entry date. In the amount subqueries, condicionesProduccion is reused with M.FECHA
            ' rewritten as MM.FECHA, so a filter such as AND M.FECHAPRODUCCION >= x applies to the
            ' inner alias; any other reference to M still points at the outer row. As in Tipo 2,
            ' links come after the lines so the unlinked filter still sees the productions being
            ' summed.
            sql = " DECLARE @CODPRODUCCION NUMERIC(18),@NUMPRODUCCION VARCHAR(10),@CODMONEDA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODSUCURSAL NUMERIC(9), @CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf & _
                  " DECLARE @FECHAPRODUCCION DATETIME, @NUMSUCURSAL VARCHAR(10) " & vbCrLf & _
                  " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CENTROCOSTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODASIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf & _
                  " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & vbCrLf & _
                  " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODSISTEMAS NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODMODULO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CUENTA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @IMPORTE NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @CONTADOR NUMERIC(18) " & vbCrLf & _
                  " DECLARE @ORDEN INT, @MES INT " & vbCrLf & _
                  " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & vbCrLf & _
                  " DECLARE @CUENTAPOLLOFAENADO NUMERIC(25), @CUENTAVENTAPOLLOFAENADO NUMERIC(25) " & vbCrLf & _
                  " SET @CONTADOR = 0 " & vbCrLf & _
                  " SET @EMPRESA =   " & codEmpresa & "  " & vbCrLf & _
                  " SET @USUARIO =   " & codUsuario & "  " & vbCrLf & _
                  " SET @CENTROCOSTO =  " & CodCentroCosto & " " & vbCrLf & _
                  " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & vbCrLf & _
                  " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
                  " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf & _
                  " /*PRODUCCION MATADERO*/ " & vbCrLf & _
                  " DECLARE CURSORPRODUCCION CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT M.CODSUCURSAL AS CODSUCURSAL, " & vbCrLf & _
                  " MAX(S.NUMSUCURSAL) AS NUMSUCURSAL, " & vbCrLf & _
                  " CAST(MAX(M.FECHAPRODUCCION) AS DATETIME) AS FECHAPRODUCCION, " & vbCrLf & _
                  " MONTH(M.FECHAPRODUCCION) AS MES " & vbCrLf & _
                  " FROM PRODUCCIONMATADERO M " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE M.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " " & condicionesProduccion & " " & vbCrLf & _
                  " AND (SELECT COUNT(MO.CODPRODUCCIONMATADERO) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADERO = M.CODPRODUCCION) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROINGRESO MI INNER JOIN PRODUCTOS P " & vbCrLf & _
                  " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCION = M.CODPRODUCCION) = 0 " & vbCrLf & _
                  " GROUP BY YEAR(M.FECHAPRODUCCION), MONTH(M.FECHAPRODUCCION), M.CODSUCURSAL " & vbCrLf & _
                  " ORDER BY FECHAPRODUCCION, NUMSUCURSAL " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CUENTAPOLLOFAENADO = (SELECT MAX(CUENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CUENTAVENTAPOLLOFAENADO = (SELECT MAX(CUENTAVENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CODMODULO =  " & CodModulo & " " & vbCrLf & _
                  " OPEN CURSORPRODUCCION " & vbCrLf & _
                  " FETCH NEXT FROM CURSORPRODUCCION INTO @CODSUCURSAL, @NUMSUCURSAL, @FECHAPRODUCCION, @MES " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                  " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @USUARIO, @EMPRESA, " & vbCrLf & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @MONEDAPRINCIPAL, @FECHAPRODUCCION, @COTIZACION1P, @COTIZACION2P) " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " SET @SUMADEBE = 0 " & vbCrLf & _
                  " SET @SUMAHABER = 0 " & vbCrLf & _
                  " SET @DIFERENCIA = 0 " & vbCrLf & _
                  " SET @CODDETASIENTO = 0 " & vbCrLf & _
                  " SET @COMENTARIOD = 'Producción de Matadero de ' + DATENAME(MONTH, @FECHAPRODUCCION) " & vbCrLf & _
                  " SET @COMENTARIOH = 'Producción de Matadero de ' + DATENAME(MONTH, @FECHAPRODUCCION) " & vbCrLf & _
                  " /*Debe*/ " & vbCrLf & _
                  " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT 1 AS ORDEN, @CUENTAPOLLOFAENADO AS CUENTA, " & vbCrLf & _
                  " ISNULL((SELECT SUM(MII.CANTIDAD * MII.COSTO * MM.COTIZACION1) " & vbCrLf & _
                  " FROM PRODUCCIONMATADEROINGRESO MII " & vbCrLf & _
                  " INNER JOIN PRODUCCIONMATADERO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & vbCrLf & _
                  " WHERE MONTH(MM.FECHAPRODUCCION) = @MES AND YEAR(MM.FECHAPRODUCCION) = YEAR(@FECHAPRODUCCION) " & condicionesProduccion.Replace("M.FECHA", "MM.FECHA") & vbCrLf & _
                  " AND MM.CODSUCURSAL = M.CODSUCURSAL AND MII.CODCOMPRA IS NULL " & vbCrLf & _
                  " AND (SELECT COUNT(MO.CODPRODUCCIONMATADERO) FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADERO = MM.CODPRODUCCION) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROINGRESO MI INNER JOIN PRODUCTOS P " & vbCrLf & _
                  " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCION = MM.CODPRODUCCION) = 0 ),0) " & vbCrLf & _
                  " + " & vbCrLf & _
                  " ISNULL((SELECT SUM(MII.PESO * MII.COSTO * MM.COTIZACION1) " & vbCrLf & _
                  " FROM PRODUCCIONMATADEROINGRESO MII " & vbCrLf & _
                  " INNER JOIN PRODUCCIONMATADERO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & vbCrLf & _
                  " WHERE MONTH(MM.FECHAPRODUCCION) = @MES AND YEAR(MM.FECHAPRODUCCION) = YEAR(@FECHAPRODUCCION) " & condicionesProduccion.Replace("M.FECHA", "MM.FECHA") & vbCrLf & _
                  " AND MM.CODSUCURSAL = M.CODSUCURSAL AND MII.CODCOMPRA IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(MO.CODPRODUCCIONMATADERO) FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADERO = MM.CODPRODUCCION) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROINGRESO MI INNER JOIN PRODUCTOS P " & vbCrLf & _
                  " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCION = MM.CODPRODUCCION) = 0 ),0) AS IMPORTE " & vbCrLf & _
                  " FROM PRODUCCIONMATADEROINGRESO MI " & vbCrLf & _
                  " INNER JOIN PRODUCCIONMATADERO M ON MI.CODPRODUCCION = M.CODPRODUCCION " & vbCrLf & _
                  " WHERE MONTH(M.FECHAPRODUCCION) = @MES AND YEAR(M.FECHAPRODUCCION) = YEAR(@FECHAPRODUCCION) " & vbCrLf & _
                  " AND M.CODSUCURSAL = @CODSUCURSAL " & vbCrLf & _
                  " GROUP BY MONTH(M.FECHAPRODUCCION), M.CODSUCURSAL " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /*Haber*/ " & vbCrLf & _
                  " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " ISNULL((SELECT SUM(MII.CANTIDAD * MII.COSTO * MM.COTIZACION1) " & vbCrLf & _
                  " FROM PRODUCCIONMATADEROINGRESO MII " & vbCrLf & _
                  " INNER JOIN PRODUCCIONMATADERO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON MII.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE MONTH(MM.FECHAPRODUCCION) = @MES AND YEAR(MM.FECHAPRODUCCION) = YEAR(@FECHAPRODUCCION) " & condicionesProduccion.Replace("M.FECHA", "MM.FECHA") & vbCrLf & _
                  " AND MM.CODSUCURSAL = M.CODSUCURSAL AND MII.CODCOMPRA IS NULL " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA = P.CUENTAMERCADERIA " & vbCrLf & _
                  " AND (SELECT COUNT(MO.CODPRODUCCIONMATADERO) FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADERO = MM.CODPRODUCCION) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROINGRESO MI INNER JOIN PRODUCTOS P " & vbCrLf & _
                  " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCION = MM.CODPRODUCCION) = 0 ),0) " & vbCrLf & _
                  " + " & vbCrLf & _
                  " ISNULL((SELECT SUM(MII.PESO * MII.COSTO * MM.COTIZACION1) " & vbCrLf & _
                  " FROM PRODUCCIONMATADEROINGRESO MII " & vbCrLf & _
                  " INNER JOIN PRODUCCIONMATADERO MM ON MII.CODPRODUCCION = MM.CODPRODUCCION " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON MII.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE MONTH(MM.FECHAPRODUCCION) = @MES AND YEAR(MM.FECHAPRODUCCION) = YEAR(@FECHAPRODUCCION) " & condicionesProduccion.Replace("M.FECHA", "MM.FECHA") & vbCrLf & _
                  " AND MM.CODSUCURSAL = M.CODSUCURSAL " & vbCrLf & _
                  " AND MII.CODCOMPRA IS NOT NULL " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA = P.CUENTAMERCADERIA " & vbCrLf & _
                  " AND (SELECT COUNT(MO.CODPRODUCCIONMATADERO) FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADERO = MM.CODPRODUCCION) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROINGRESO MI INNER JOIN PRODUCTOS P " & vbCrLf & _
                  " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCION = MM.CODPRODUCCION) = 0 ),0) AS IMPORTE " & vbCrLf & _
                  " FROM PRODUCCIONMATADEROINGRESO MI " & vbCrLf & _
                  " INNER JOIN PRODUCCIONMATADERO M ON MI.CODPRODUCCION = M.CODPRODUCCION " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON MI.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE MONTH(M.FECHAPRODUCCION) = @MES AND YEAR(M.FECHAPRODUCCION) = YEAR(@FECHAPRODUCCION) " & vbCrLf & _
                  " AND M.CODSUCURSAL = @CODSUCURSAL " & vbCrLf & _
                  " AND (SELECT COUNT(MO.CODPRODUCCIONMATADERO) FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADERO = M.CODPRODUCCION) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROINGRESO MI INNER JOIN PRODUCTOS P " & vbCrLf & _
                  " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCION = M.CODPRODUCCION) = 0 " & vbCrLf & _
                  " GROUP BY MONTH(M.FECHAPRODUCCION), M.CODSUCURSAL, P.CUENTAMERCADERIA " & vbCrLf & _
                  " ORDER BY ORDEN, CUENTA " & vbCrLf & _
                  " OPEN CURSORDETALLE " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " IF @ORDEN = 1 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MoviAsientoDet Debe */ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, ROUND(@IMPORTE,0), 0) " & vbCrLf & _
                  " SET @ULTIMALINEADEBE = @CODDETASIENTO " & vbCrLf & _
                  " SET @SUMADEBE = @SUMADEBE + ROUND(@IMPORTE,0) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " ELSE " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  " /*MoviAsientoDet Haber */ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, ROUND(@IMPORTE,0)) " & vbCrLf & _
                  " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbCrLf & _
                  " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORDETALLE " & vbCrLf & _
                  " DEALLOCATE CURSORDETALLE " & vbCrLf & _
                  " IF @SUMADEBE > @SUMAHABER " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @DIFERENCIA = @SUMADEBE  - @SUMAHABER " & vbCrLf & _
                  " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA " & vbCrLf & _
                  " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEAHABER " & vbCrLf & _
                  " END " & vbCrLf & _
                  " IF @SUMADEBE < @SUMAHABER " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @DIFERENCIA = @SUMAHABER  - @SUMADEBE " & vbCrLf & _
                  " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA " & vbCrLf & _
                  " WHERE CODASIENTO = @CODASIENTO AND CODDETASIENTO = @ULTIMALINEADEBE " & vbCrLf & _
                  " END " & vbCrLf & _
                  " SET @SUMADEBE = 0 " & vbCrLf & _
                  " SET @SUMAHABER = 0 " & vbCrLf & _
                  " SET @DIFERENCIA = 0 " & vbCrLf & _
                  " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf & _
                  " SELECT M.CODPRODUCCION AS CODPRODUCCION " & vbCrLf & _
                  " FROM PRODUCCIONMATADERO M " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON M.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE M.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND MONTH(M.FECHAPRODUCCION) = @MES AND YEAR(M.FECHAPRODUCCION) = YEAR(@FECHAPRODUCCION) " & vbCrLf & _
                  " AND M.CODSUCURSAL = @CODSUCURSAL " & vbCrLf & _
                  " " & condicionesProduccion & " " & vbCrLf & _
                  " AND (SELECT COUNT(MO.CODPRODUCCIONMATADERO) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI MO WHERE MO.CODPRODUCCIONMATADERO = M.CODPRODUCCION) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(MI.CODPRODUCTO) FROM PRODUCCIONMATADEROINGRESO MI INNER JOIN PRODUCTOS P " & vbCrLf & _
                  " ON MI.CODPRODUCTO = P.CODPRODUCTO WHERE P.CUENTAMERCADERIA IS NULL AND MI.CODPRODUCCION = M.CODPRODUCCION) = 0 " & vbCrLf & _
                  " ORDER BY FECHAPRODUCCION, NUMSUCURSAL " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODPRODUCCION " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODPRODUCCIONMATADERO, CODASIENTO) " & vbCrLf & _
                  " VALUES(@CODPRODUCCION, @CODASIENTO) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODPRODUCCION " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                  " FETCH NEXT FROM CURSORPRODUCCION INTO @CODSUCURSAL, @NUMSUCURSAL, @FECHAPRODUCCION, @MES " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORPRODUCCION " & vbCrLf & _
                  " DEALLOCATE CURSORPRODUCCION " & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "

        End If

        ' Everything from building the database helper to the commit is covered, so any failure
        ' here ends in the Catch below. The Finally closes the connection on every path, including
        ' the Return statements inside this block.
        Try

            ' A new BD.ABD is created on each call. The same instance closes the connection in the
            ' Finally at the end.
            ser = New BD.ABD
            cnn = New SqlConnection
            ' BeginTransaction on the next line needs an open connection, so the connection that
            ' Abrir returns is expected to be open already.
            cnn = ser.Abrir
            ' One ReadCommitted transaction wraps the whole batch, so all entries, lines and links
            ' of a run are committed together or not at all. The name given here is the one passed
            ' to Rollback in the Catch.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "IntegracionProduccionMatadero")

            ' cmd is not created in this method, so its connection is reassigned on every call to
            ' point at the connection just opened.
            cmd.Connection = cnn
            ' SqlCommand will not execute on a connection with a pending local transaction unless
            ' its Transaction property is that transaction, so this assignment has to come before
            ' ExecuteReader.
            cmd.Transaction = myTrans

            ' The text holds codEmpresa, codUsuario, CodCentroCosto, CodModulo and the quotes as
            ' literals, and condicionesProduccion verbatim after the company filter. The
            ' conditions text is therefore expected to be empty or to start with AND, and to use
            ' only the aliases M and S from the production queries. In Tipo 3 it is also pasted
            ' where alias MM is in scope.
            cmd.CommandText = sql
            ' CommandTimeout is measured in seconds, so the client waits up to 300000 seconds, a
            ' little over three days, for the cursor loops to finish.
            cmd.CommandTimeout = 300000
            ' The whole batch runs here, all inserts and updates included, and the reader's first
            ' result set is the one-row SELECT @CONTADOR at the end. Entry codes and movement
            ' numbers start at MAX + 1, read inside this transaction, and rise by one per entry.
            ' If the highest CODASIENTO is 40, a run creating three entries writes 41, 42 and 43.
            dr = cmd.ExecuteReader()

            ' CODIGO receives the entry count read back from the batch. result starts empty and
            ' gets one of the two messages below once that count is known.
            Dim CODIGO As Long, result As String = ""

            ' The inner Try makes sure the reader is closed whatever the read does, because the
            ' transaction cannot be committed while the reader is still open on its connection.
            Try
                ' The return value of Read is not checked. The batch ends with exactly one SELECT
                ' row; if none came back, the indexer on the next line would throw.
                dr.Read()

                ' CONTADOR is NUMERIC(18), so it arrives as a Decimal and is narrowed to Long by
                ' implicit conversion. It counts MOVIASIENTO headers inserted, not detail lines or
                ' links: a Tipo 2 run over two dates at one branch yields 2.
                CODIGO = dr("CONTADOR")

            Catch ex As Exception
                ' Rethrows the same exception with its stack trace kept. The Finally closes the
                ' reader first, then the outer Catch shows the error and rolls back.
                Throw
            Finally
                ' Closing the reader here, before the Commit below, frees the connection; Commit
                ' throws while a data reader is still open on it.
                dr.Close()
            End Try

            ' A count of zero means the production cursor found no qualifying rows, so nothing was
            ' written; the empty transaction is still committed below.
            If CODIGO = 0 Then
                ' Returned when no production qualified, for example when all matching ones are
                ' already linked or one of their products lacks a CUENTAMERCADERIA.
                result = "No existen comprobantes para la integración!"
            Else
                ' Returned for any count above zero; the count itself is not passed back to the
                ' caller.
                result = "Registros Generados..."
            End If

            ' Commit runs only after the count is read and the reader is closed. If it throws,
            ' control moves to the Catch, which shows the error and attempts a rollback.
            myTrans.Commit()

            ' The Finally still runs after this Return and closes the connection.
            Return result

        Catch ex As Exception

            ' MsgBox shows the full exception text, stack trace included, and blocks until the
            ' user dismisses it, so the rollback below waits on that.
            MsgBox(ex.ToString)

            ' A separate Try keeps a failing rollback inside the method; Rollback throws when the
            ' connection is broken, the transaction has already completed, or myTrans is Nothing.
            Try

                ' Rolls back the transaction by the name given at BeginTransaction, undoing every
                ' insert and update the batch made in this run.
                myTrans.Rollback("IntegracionProduccionMatadero")

            Catch ex2 As Exception

                ' Checks that the transaction object and its connection still exist;
                ' SqlTransaction.Connection returns Nothing once the transaction is no longer
                ' valid.
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then

                    ' This path and the Return after the inner Try give the same text, so the
                    ' caller sees one message whether or not the rollback succeeded.
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"

                End If

            Finally

            End Try
            ' Reached after a successful rollback, or after a failed one whose transaction or
            ' connection was already gone.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally

            ' Closes the connection through the same BD.ABD instance on success and failure alike.
            ' It runs after the Return statements in the Try and Catch have chosen their value.
            ser.Cerrar(cnn)

        End Try

    End Function


End Class
End Namespace
