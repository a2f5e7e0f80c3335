Imports System.Data.SqlClient
Imports BD.BD.ABD
Imports Funcion.FuncionSql
Imports Funcion.Funcion.Funciones
Imports GarnoVio
Imports SentLibroCompra
Imports SentParametros
Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Posts pending stock transfers (TRANFERENCIA with its TRANSFERENCIASDETALLE lines) to the
    ''' ledger in one batch and returns a status text. Tipo sets the grouping: 1 gives one entry per
    ''' transfer; 2 one per date and destination branch; 3 one per year-month and destination; 4 one
    ''' per date and the branch the destination belongs to (CODSUCURSALPERTENECE); 5 one per
    ''' year-month and that parent branch. In 4 and 5 the CODPOLLO credit line is split by the
    ''' origin's parent branch, whose number follows ' del ' in its comment.
    ''' condicionesTransferencias is spliced in as raw SQL and must be empty or start with AND.
    ''' </summary>
    Public Function Transferencias(ByVal codEmpresa As Long, ByVal codUsuario As Long, _
                                ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, _
                                ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesTransferencias As String, ByVal Tipo As Byte) As String

        ' The table object made here is replaced on the next line by the quotation table.
        dt = New DataTable

        ' Tipo 2 to 5 write today's main-currency quotation, with @MONEDAPRINCIPAL, on every
        ' header. Tipo 1 headers take each transfer's own CODMONEDA, COTIZACION1 and COTIZACION2
        ' instead. Line amounts in every Tipo use the transfer's TR.COTIZACION1, not these values.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

        ' Row 0 must exist. With no quotation for today this throws before the Try, so no
        ' connection is opened and the caller gets the exception with no message box.
        cotizacion1 = dt.Rows(0)("Cotizacion1venta")
        ' Dots go first so only the decimal comma remains: "6.980,25" becomes "6980,25".
        cotizacion1 = cotizacion1.Replace(".", "")
        ' The comma then becomes a dot, giving "6980.25". Left as a comma it would make the SET
        ' statement invalid T-SQL, and swapping these two steps would delete the decimal point.
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' Quote 2 goes through the same conversion.
        cotizacion2 = dt.Rows(0)("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        ' Both literals are pasted into SET @COTIZACION1P and SET @COTIZACION2P in whichever batch
        ' is built below.
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' Tipo 2 to 5 first group the qualifying transfers. For each group, a second STATIC cursor
        ' repeats the transfer filter narrowed to that group, copies each CODTRANSFERENCIA into
        ' @TABLA and links it to the group's entry in MOVIASIENTOMOVI. The detail cursor then sums
        ' over IN(@TABLA). @TABLA is declared inside the loop, but a T-SQL variable lives for the
        ' whole batch and DECLARE does not empty it. The DELETE is therefore what keeps one
        ' group's transfers out of the next.
        sql = ""

        ' A transfer qualifies when it is in @EMPRESA, every detail product has a
        ' CUENTAMERCADERIA, and no MOVIASIENTOMOVI row names it. It must also pass
        ' condicionesTransferencias and either hold no product sharing the
        ' PRODUCCIONCONFIG.CODPOLLITO product's account or also hold products with another
        ' account. Transfers are taken by date and number. Each gets a header on its destination
        ' branch, a link row, and comments 'Transferencia Nº: ' plus the trimmed number.
        ' @CODASIENTO and @NUMMOVIMIENTO start at MAX+1 and rise per entry. @CODSISTEMAS uses
        ' NUMSISTEMAS '2'.
        If Tipo = 1 Then

            'TIPO 1 - 1 COMPROBANTE = 1 ASIENTO
            sql = " DECLARE @CODTRANSFERENCIA NUMERIC(18),@NUMTRANSFERENCIA VARCHAR(10),@CODMONEDA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf & _
                  " DECLARE @CODSUCURSALORIGEN NUMERIC(5), @CODSUCURSALDESTINO NUMERIC(5) " & vbCrLf & _
                  " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHATRANSFERENCIA DATETIME " & vbCrLf & _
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
                  " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & vbCrLf & _
                  " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
                  " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf & _
                  " /*TRANSFERENCIA*/ " & vbCrLf & _
                  " DECLARE CURSORTRANFERENCIA CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT TR.CODTRANSFERENCIA AS CODTRANSFERENCIA, " & vbCrLf & _
                  " RTRIM(TR.NUMTRANSFERENCIA) AS NUMTRANSFERENCIA, " & vbCrLf & _
                  " TR.CODMONEDA AS CODMONEDA, " & vbCrLf & _
                  " TR.CODSUCURSAL AS CODSUCURSALORIGEN, " & vbCrLf & _
                  " TR.SUCURSALDESTINO AS CODSUCURSALDESTINO, " & vbCrLf & _
                  " TR.CODUSUARIO AS CODUSUARIO, " & vbCrLf & _
                  " TR.CODEMPRESA AS CODEMPRESA , " & vbCrLf & _
                  " TR.CODCOMPROBANTE AS CODCOMPROBANTE, " & vbCrLf & _
                  " TR.FECHATRANSFERENCIA AS FECHATRANSFERENCIA, " & vbCrLf & _
                  " TR.COTIZACION1 AS COTIZACION1, " & vbCrLf & _
                  " TR.COTIZACION2 AS COTIZACION2 " & vbCrLf & _
                  " FROM TRANFERENCIA TR " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN SUCURSAL SD ON TR.SUCURSALDESTINO = SD.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON PC.CODPOLLITO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE  TR.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NULL) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODTRANSFERENCIA) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODTRANSFERENCIA = TR.CODTRANSFERENCIA) = 0 " & vbCrLf & _
                  " " & condicionesTransferencias & " " & vbCrLf & _
                  " AND ((SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) = 0 " & vbCrLf & _
                  " OR ( (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) > 0 " & vbCrLf & _
                  " AND  (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA <> PP.CUENTAMERCADERIA ) > 0 )) " & vbCrLf & _
                  " ORDER BY FECHATRANSFERENCIA, NUMTRANSFERENCIA " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CUENTAPOLLOFAENADO = (SELECT MAX(CUENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CUENTAVENTAPOLLOFAENADO = (SELECT MAX(CUENTAVENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CODMODULO = " & CodModulo & " " & vbCrLf & _
                  " OPEN CURSORTRANFERENCIA " & vbCrLf & _
                  " FETCH NEXT FROM CURSORTRANFERENCIA INTO @CODTRANSFERENCIA,@NUMTRANSFERENCIA,@CODMONEDA,@CODSUCURSALORIGEN,@CODSUCURSALDESTINO, " & vbCrLf & _
                  " @CODUSUARIO,@CODEMPRESA,@CODCOMPROBANTE, @FECHATRANSFERENCIA,@COTIZACION1, @COTIZACION2 " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                  " VALUES(@CODASIENTO,@CODSUCURSALDESTINO,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@CODMONEDA,@FECHATRANSFERENCIA,@COTIZACION1,@COTIZACION2) " & vbCrLf & _
                  " SET @SUMADEBE = 0 " & vbCrLf & _
                  " SET @SUMAHABER = 0 " & vbCrLf & _
                  " SET @DIFERENCIA = 0 " & vbCrLf & _
                  " SET @CODDETASIENTO = 0 " & vbCrLf & _
                  " SET @COMENTARIOD = 'Transferencia Nº: '+ @NUMTRANSFERENCIA " & vbCrLf & _
                  " SET @COMENTARIOH = 'Transferencia Nº: '+ @NUMTRANSFERENCIA " & vbCrLf & _
                  " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODTRANSFERENCIA, CODASIENTO) " & vbCrLf & _
                  " VALUES(@CODTRANSFERENCIA, @CODASIENTO) " & vbCrLf & _
                  " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
                  " /*Debe*/ " & vbCrLf & _
                  " /*Transferencias de Insumos y otros gastos*/ " & vbCrLf & _
                  " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON PC.CODPOLLITO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON DTR.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA = @CODTRANSFERENCIA " & vbCrLf & _
                  " AND DTR.CODPRODUCTO <> PC.CODPOLLO " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA <> P.CUENTAMERCADERIA " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA <> @CUENTAPOLLOFAENADO " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /*Pollos Faenados -  Sucursal <> '0301'*/ " & vbCrLf & _
                  " SELECT 1 AS ORDEN, PP.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON DTR.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA = @CODTRANSFERENCIA " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA = @CUENTAPOLLOFAENADO " & vbCrLf & _
                  " AND S.NUMSUCURSAL <> '0301' " & vbCrLf & _
                  " GROUP BY PP.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /*Pollos Faenados a Suc de Venta*/ " & vbCrLf & _
                  " SELECT 1 AS ORDEN, @CUENTAVENTAPOLLOFAENADO AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON DTR.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA = @CODTRANSFERENCIA " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA = @CUENTAPOLLOFAENADO " & vbCrLf & _
                  " AND S.NUMSUCURSAL = '0301' " & vbCrLf & _
                  " GROUP BY DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " UNION ALL  /*Pollos vivos(Produccion Propia)*/ " & vbCrLf & _
                  " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON DTR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA AND DTR.CODPRODUCTO = PC.CODPOLLO " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA = @CODTRANSFERENCIA " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /*Haber*/ " & vbCrLf & _
                  " /*Transferencias de Insumos y otros gastos*/ " & vbCrLf & _
                  " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON DTR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON PC.CODPOLLITO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA = @CODTRANSFERENCIA " & vbCrLf & _
                  " AND DTR.CODPRODUCTO <> PC.CODPOLLO " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA <> P.CUENTAMERCADERIA " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL /*Pollos vivos(Produccion Propia)*/ " & vbCrLf & _
                  " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON PC.CODPOLLITO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA = @CODTRANSFERENCIA " & vbCrLf & _
                  " AND DTR.CODPRODUCTO = PC.CODPOLLO " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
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
                  " FETCH NEXT FROM CURSORTRANFERENCIA INTO @CODTRANSFERENCIA,@NUMTRANSFERENCIA,@CODMONEDA,@CODSUCURSALORIGEN,@CODSUCURSALDESTINO, " & vbCrLf & _
                  " @CODUSUARIO,@CODEMPRESA,@CODCOMPROBANTE, @FECHATRANSFERENCIA,@COTIZACION1, @COTIZACION2 " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORTRANFERENCIA " & vbCrLf & _
                  " DEALLOCATE CURSORTRANFERENCIA " & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "

        ElseIf Tipo = 2 Then

            'TIPO 2 - POR SUCURSAL DESTINO
            sql = " DECLARE @CODTRANSFERENCIA NUMERIC(18),@NUMTRANSFERENCIA VARCHAR(10),@CODMONEDA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf & _
                  " DECLARE @CODSUCURSALORIGEN NUMERIC(5), @CODSUCURSALDESTINO NUMERIC(5) " & vbCrLf & _
                  " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHATRANSFERENCIA DATETIME " & vbCrLf & _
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
                  " DECLARE @ORDEN INT, @NUMSUCURSALDESTINO VARCHAR(80) " & vbCrLf & _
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
                  " /*TRANSFERENCIA*/ " & vbCrLf & _
                  " DECLARE CURSORTRANFERENCIA CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT TR.SUCURSALDESTINO AS CODSUCURSALDESTINO, " & vbCrLf & _
                  " CAST(TR.FECHATRANSFERENCIA AS DATETIME) AS FECHATRANSFERENCIA, " & vbCrLf & _
                  " RTRIM(MAX(SD.NUMSUCURSAL)) AS NUMSUCURSALDESTINO " & vbCrLf & _
                  " FROM TRANFERENCIA TR " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN SUCURSAL SD ON TR.SUCURSALDESTINO = SD.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON PC.CODPOLLITO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE  TR.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NULL) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODTRANSFERENCIA) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODTRANSFERENCIA = TR.CODTRANSFERENCIA) = 0 " & vbCrLf & _
                  " " & condicionesTransferencias & " " & vbCrLf & _
                  " AND ((SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) = 0 " & vbCrLf & _
                  " OR ( (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) > 0 " & vbCrLf & _
                  " AND  (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA <> PP.CUENTAMERCADERIA ) > 0 )) " & vbCrLf & _
                  " GROUP BY TR.FECHATRANSFERENCIA, TR.SUCURSALDESTINO " & vbCrLf & _
                  " ORDER BY FECHATRANSFERENCIA, NUMSUCURSALDESTINO " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CUENTAPOLLOFAENADO = (SELECT MAX(CUENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CUENTAVENTAPOLLOFAENADO = (SELECT MAX(CUENTAVENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CODMODULO =  " & CodModulo & " " & vbCrLf & _
                  " OPEN CURSORTRANFERENCIA " & vbCrLf & _
                  " FETCH NEXT FROM CURSORTRANFERENCIA INTO @CODSUCURSALDESTINO, @FECHATRANSFERENCIA, @NUMSUCURSALDESTINO " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                  " VALUES(@CODASIENTO,@CODSUCURSALDESTINO,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHATRANSFERENCIA,@COTIZACION1P,@COTIZACION2P) " & vbCrLf & _
                  " SET @SUMADEBE = 0 " & vbCrLf & _
                  " SET @SUMAHABER = 0 " & vbCrLf & _
                  " SET @DIFERENCIA = 0 " & vbCrLf & _
                  " SET @CODDETASIENTO = 0 " & vbCrLf & _
                  " SET @COMENTARIOD = 'Transferencias del ' + CONVERT(VARCHAR(10),@FECHATRANSFERENCIA,103) + ' al ' + @NUMSUCURSALDESTINO " & vbCrLf & _
                  " SET @COMENTARIOH = 'Transferencias del ' + CONVERT(VARCHAR(10),@FECHATRANSFERENCIA,103) + ' al ' + @NUMSUCURSALDESTINO " & vbCrLf & _
                  " DECLARE @TABLA TABLE (CODTRANSFERENCIA NUMERIC(18)) " & vbCrLf & _
                  " DELETE FROM @TABLA " & vbCrLf & _
                  " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT DISTINCT TR.CODTRANSFERENCIA AS CODTRANSFERENCIA " & vbCrLf & _
                  " FROM TRANFERENCIA TR " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN SUCURSAL SD ON TR.SUCURSALDESTINO = SD.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON PC.CODPOLLITO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE  TR.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NULL) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODTRANSFERENCIA) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODTRANSFERENCIA = TR.CODTRANSFERENCIA) = 0 " & vbCrLf & _
                  " " & condicionesTransferencias & " " & vbCrLf & _
                  " AND TR.FECHATRANSFERENCIA = CAST(@FECHATRANSFERENCIA AS DATETIME) AND TR.SUCURSALDESTINO = @CODSUCURSALDESTINO " & vbCrLf & _
                  " AND ((SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) = 0 " & vbCrLf & _
                  " OR ( (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) > 0 " & vbCrLf & _
                  " AND  (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA <> PP.CUENTAMERCADERIA ) > 0 )) " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODTRANSFERENCIA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " /*TABLA*/ " & vbCrLf & _
                  " INSERT INTO @TABLA(CODTRANSFERENCIA) " & vbCrLf & _
                  " VALUES(@CODTRANSFERENCIA) " & vbCrLf & _
                  " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODTRANSFERENCIA, CODASIENTO) " & vbCrLf & _
                  " VALUES(@CODTRANSFERENCIA, @CODASIENTO) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODTRANSFERENCIA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " /*Debe*/ " & vbCrLf & _
                  " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
                  " /*Transferencias de Insumos y otros gastos*/ " & vbCrLf & _
                  " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON PC.CODPOLLITO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON DTR.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " AND DTR.CODPRODUCTO <> PC.CODPOLLO " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA <> P.CUENTAMERCADERIA " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA <> @CUENTAPOLLOFAENADO " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /*Pollos Faenados -  Sucursal <> '0301'*/ " & vbCrLf & _
                  " SELECT 1 AS ORDEN, PP.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON DTR.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA = @CUENTAPOLLOFAENADO " & vbCrLf & _
                  " AND S.NUMSUCURSAL <> '0301' " & vbCrLf & _
                  " GROUP BY PP.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /*Pollos Faenados a Suc de Venta*/ " & vbCrLf & _
                  " SELECT 1 AS ORDEN, @CUENTAVENTAPOLLOFAENADO AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON DTR.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA = @CUENTAPOLLOFAENADO " & vbCrLf & _
                  " AND S.NUMSUCURSAL = '0301' " & vbCrLf & _
                  " GROUP BY TR.FECHATRANSFERENCIA " & vbCrLf & _
                  " UNION ALL  /*Pollos vivos(Produccion Propia)*/ " & vbCrLf & _
                  " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON DTR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA AND DTR.CODPRODUCTO = PC.CODPOLLO " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /*Haber*/ " & vbCrLf & _
                  " /*Transferencias de Insumos y otros gastos*/ " & vbCrLf & _
                  " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON DTR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON PC.CODPOLLITO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " AND DTR.CODPRODUCTO <> PC.CODPOLLO " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA <> P.CUENTAMERCADERIA " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL /*Pollos vivos(Produccion Propia)*/ " & vbCrLf & _
                  " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON PC.CODPOLLITO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " AND DTR.CODPRODUCTO = PC.CODPOLLO " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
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
                  " FETCH NEXT FROM CURSORTRANFERENCIA INTO @CODSUCURSALDESTINO, @FECHATRANSFERENCIA, @NUMSUCURSALDESTINO " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORTRANFERENCIA " & vbCrLf & _
                  " DEALLOCATE CURSORTRANFERENCIA " & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "

        ElseIf Tipo = 3 Then

            'TIPO 3 - POR MES Y SUCURSAL DESTINO
            sql = " DECLARE @CODTRANSFERENCIA NUMERIC(18),@NUMTRANSFERENCIA VARCHAR(10),@CODMONEDA NUMERIC(18) " & vbCrLf & _
                   " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf & _
                   " DECLARE @CODSUCURSALORIGEN NUMERIC(5), @CODSUCURSALDESTINO NUMERIC(5) " & vbCrLf & _
                   " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHATRANSFERENCIA DATETIME " & vbCrLf & _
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
                   " DECLARE @ORDEN INT, @MES INT, @ULTIMODIA INT, @FECHAASIENTO VARCHAR(10), @NUMSUCURSALDESTINO VARCHAR(80) " & vbCrLf & _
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
                   " /*TRANSFERENCIA*/ " & vbCrLf & _
                   " DECLARE CURSORTRANFERENCIA CURSOR STATIC FOR " & vbCrLf & _
                   " SELECT TR.SUCURSALDESTINO AS CODSUCURSALDESTINO, " & vbCrLf & _
                   " CAST(MAX(TR.FECHATRANSFERENCIA) AS DATETIME) AS FECHATRANSFERENCIA, " & vbCrLf & _
                   " MONTH(TR.FECHATRANSFERENCIA) AS MES, " & vbCrLf & _
                   " RTRIM(MAX(SD.NUMSUCURSAL)) AS NUMSUCURSALDESTINO " & vbCrLf & _
                   " FROM TRANFERENCIA TR " & vbCrLf & _
                   " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                   " INNER JOIN SUCURSAL SD ON TR.SUCURSALDESTINO = SD.CODSUCURSAL " & vbCrLf & _
                   " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                   " INNER JOIN PRODUCTOS PP ON PC.CODPOLLITO = PP.CODPRODUCTO " & vbCrLf & _
                   " WHERE  TR.CODEMPRESA = @EMPRESA " & vbCrLf & _
                   " AND (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                   " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA " & vbCrLf & _
                   " AND P.CUENTAMERCADERIA IS NULL) = 0 " & vbCrLf & _
                   " AND (SELECT COUNT(M.CODTRANSFERENCIA) " & vbCrLf & _
                   " FROM MOVIASIENTOMOVI M WHERE M.CODTRANSFERENCIA = TR.CODTRANSFERENCIA) = 0 " & vbCrLf & _
                   " " & condicionesTransferencias & " " & vbCrLf & _
                   " AND ((SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                   " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) = 0 " & vbCrLf & _
                   " OR ( (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                   " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) > 0 " & vbCrLf & _
                   " AND  (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                   " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA <> PP.CUENTAMERCADERIA ) > 0 )) " & vbCrLf & _
                   " GROUP BY YEAR(TR.FECHATRANSFERENCIA), MONTH(TR.FECHATRANSFERENCIA), TR.SUCURSALDESTINO " & vbCrLf & _
                   " ORDER BY FECHATRANSFERENCIA, NUMSUCURSALDESTINO " & vbCrLf & _
                   " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                   " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                   " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
                   " SET @CUENTAPOLLOFAENADO = (SELECT MAX(CUENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
                   " SET @CUENTAVENTAPOLLOFAENADO = (SELECT MAX(CUENTAVENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
                   " SET @CODMODULO =  " & CodModulo & " " & vbCrLf & _
                   " OPEN CURSORTRANFERENCIA " & vbCrLf & _
                   " FETCH NEXT FROM CURSORTRANFERENCIA INTO @CODSUCURSALDESTINO, @FECHATRANSFERENCIA, @MES, @NUMSUCURSALDESTINO " & vbCrLf & _
                   " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                   " BEGIN " & vbCrLf & _
                   " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                   " SET @ULTIMODIA = DBO.FNULTIMODIAMES(MONTH(@FECHATRANSFERENCIA),YEAR(@FECHATRANSFERENCIA)) " & vbCrLf & _
                   " SET @FECHAASIENTO = CONVERT(VARCHAR, @ULTIMODIA) + '/' + CONVERT(VARCHAR, MONTH(@FECHATRANSFERENCIA)) + '/' + CONVERT(VARCHAR, YEAR(@FECHATRANSFERENCIA)) " & vbCrLf & _
                   " /*MOVIASIENTO*/ " & vbCrLf & _
                   " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                   " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                   " VALUES(@CODASIENTO,@CODSUCURSALDESTINO,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
                   " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHAASIENTO,@COTIZACION1P,@COTIZACION2P) " & vbCrLf & _
                   " SET @SUMADEBE = 0 " & vbCrLf & _
                   " SET @SUMAHABER = 0 " & vbCrLf & _
                   " SET @DIFERENCIA = 0 " & vbCrLf & _
                   " SET @CODDETASIENTO = 0 " & vbCrLf & _
                   " SET @COMENTARIOD = 'Transferencias de ' + DATENAME(MONTH, @FECHATRANSFERENCIA) + ' al ' + @NUMSUCURSALDESTINO " & vbCrLf & _
                   " SET @COMENTARIOH = 'Transferencias de ' + DATENAME(MONTH, @FECHATRANSFERENCIA) + ' al ' + @NUMSUCURSALDESTINO " & vbCrLf & _
                   " DECLARE @TABLA TABLE (CODTRANSFERENCIA NUMERIC(18)) " & vbCrLf & _
                   " DELETE FROM @TABLA " & vbCrLf & _
                   " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                   " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & vbCrLf & _
                   " SELECT DISTINCT TR.CODTRANSFERENCIA AS CODTRANSFERENCIA " & vbCrLf & _
                   " FROM TRANFERENCIA TR " & vbCrLf & _
                   " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                   " INNER JOIN SUCURSAL SD ON TR.SUCURSALDESTINO = SD.CODSUCURSAL " & vbCrLf & _
                   " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                   " INNER JOIN PRODUCTOS PP ON PC.CODPOLLITO = PP.CODPRODUCTO " & vbCrLf & _
                   " WHERE  TR.CODEMPRESA = @EMPRESA " & vbCrLf & _
                   " AND (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                   " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA " & vbCrLf & _
                   " AND P.CUENTAMERCADERIA IS NULL) = 0 " & vbCrLf & _
                   " AND (SELECT COUNT(M.CODTRANSFERENCIA) " & vbCrLf & _
                   " FROM MOVIASIENTOMOVI M WHERE M.CODTRANSFERENCIA = TR.CODTRANSFERENCIA) = 0 " & vbCrLf & _
                   " AND MONTH(TR.FECHATRANSFERENCIA) = @MES AND YEAR(TR.FECHATRANSFERENCIA) = YEAR(@FECHATRANSFERENCIA) AND TR.SUCURSALDESTINO = @CODSUCURSALDESTINO " & vbCrLf & _
                   " " & condicionesTransferencias & " " & vbCrLf & _
                   " AND ((SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                   " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) = 0 " & vbCrLf & _
                   " OR ( (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                   " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) > 0 " & vbCrLf & _
                   " AND  (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                   " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA <> PP.CUENTAMERCADERIA ) > 0 )) " & vbCrLf & _
                   " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                   " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODTRANSFERENCIA " & vbCrLf & _
                   " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                   " BEGIN " & vbCrLf & _
                   " /*TABLA*/ " & vbCrLf & _
                   " INSERT INTO @TABLA(CODTRANSFERENCIA) " & vbCrLf & _
                   " VALUES(@CODTRANSFERENCIA) " & vbCrLf & _
                   " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                   " INSERT INTO MOVIASIENTOMOVI(CODTRANSFERENCIA, CODASIENTO) " & vbCrLf & _
                   " VALUES(@CODTRANSFERENCIA, @CODASIENTO) " & vbCrLf & _
                   " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODTRANSFERENCIA " & vbCrLf & _
                   " END " & vbCrLf & _
                   " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                   " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                   " /*Debe*/ " & vbCrLf & _
                   " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
                   " /*Transferencias de Insumos y otros gastos*/ " & vbCrLf & _
                   " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                   " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                   " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                   " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                   " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                   " INNER JOIN PRODUCTOS P ON PC.CODPOLLITO = P.CODPRODUCTO " & vbCrLf & _
                   " INNER JOIN PRODUCTOS PP ON DTR.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                   " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                   " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                   " AND DTR.CODPRODUCTO <> PC.CODPOLLO " & vbCrLf & _
                   " AND PP.CUENTAMERCADERIA <> P.CUENTAMERCADERIA " & vbCrLf & _
                   " AND PP.CUENTAMERCADERIA <> @CUENTAPOLLOFAENADO " & vbCrLf & _
                   " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                   " UNION ALL " & vbCrLf & _
                   " /*Pollos Faenados -  Sucursal <> '0301'*/ " & vbCrLf & _
                   " SELECT 1 AS ORDEN, PP.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                   " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                   " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                   " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                   " INNER JOIN PRODUCTOS PP ON DTR.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                   " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                   " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                   " AND PP.CUENTAMERCADERIA = @CUENTAPOLLOFAENADO " & vbCrLf & _
                   " AND S.NUMSUCURSAL <> '0301' " & vbCrLf & _
                   " GROUP BY PP.CUENTAMERCADERIA " & vbCrLf & _
                   " UNION ALL " & vbCrLf & _
                   " /*Pollos Faenados a Suc de Venta*/ " & vbCrLf & _
                   " SELECT 1 AS ORDEN, @CUENTAVENTAPOLLOFAENADO AS CUENTA, " & vbCrLf & _
                   " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                   " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                   " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                   " INNER JOIN PRODUCTOS PP ON DTR.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                   " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                   " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                   " AND PP.CUENTAMERCADERIA = @CUENTAPOLLOFAENADO " & vbCrLf & _
                   " AND S.NUMSUCURSAL = '0301' " & vbCrLf & _
                   " GROUP BY MONTH(TR.FECHATRANSFERENCIA) " & vbCrLf & _
                   " UNION ALL  /*Pollos vivos(Produccion Propia)*/ " & vbCrLf & _
                   " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                   " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                   " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                   " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                   " INNER JOIN PRODUCTOS P ON DTR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                   " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA AND DTR.CODPRODUCTO = PC.CODPOLLO " & vbCrLf & _
                   " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                   " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                   " UNION ALL " & vbCrLf & _
                   " /*Haber*/ " & vbCrLf & _
                   " /*Transferencias de Insumos y otros gastos*/ " & vbCrLf & _
                   " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                   " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                   " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                   " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                   " INNER JOIN PRODUCTOS P ON DTR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                   " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                   " INNER JOIN PRODUCTOS PP ON PC.CODPOLLITO = PP.CODPRODUCTO " & vbCrLf & _
                   " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                   " AND DTR.CODPRODUCTO <> PC.CODPOLLO " & vbCrLf & _
                   " AND PP.CUENTAMERCADERIA <> P.CUENTAMERCADERIA " & vbCrLf & _
                   " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                   " UNION ALL /*Pollos vivos(Produccion Propia)*/ " & vbCrLf & _
                   " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                   " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE " & vbCrLf & _
                   " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                   " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                   " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                   " INNER JOIN PRODUCTOS P ON PC.CODPOLLITO = P.CODPRODUCTO " & vbCrLf & _
                   " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                   " AND DTR.CODPRODUCTO = PC.CODPOLLO " & vbCrLf & _
                   " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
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
                   " FETCH NEXT FROM CURSORTRANFERENCIA INTO @CODSUCURSALDESTINO, @FECHATRANSFERENCIA, @MES, @NUMSUCURSALDESTINO " & vbCrLf & _
                   " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                   " END " & vbCrLf & _
                   " CLOSE CURSORTRANFERENCIA " & vbCrLf & _
                   " DEALLOCATE CURSORTRANFERENCIA " & vbCrLf & _
                   " SELECT @CONTADOR AS CONTADOR "

        ElseIf Tipo = 4 Then

            'TIPO 4 - POR SUCURSAL DESTINO Y ORIGEN
            sql = " DECLARE @CODTRANSFERENCIA NUMERIC(18),@NUMTRANSFERENCIA VARCHAR(10),@CODMONEDA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf & _
                  " DECLARE @CODSUCURSALORIGEN NUMERIC(5), @CODSUCURSALDESTINO NUMERIC(5) " & vbCrLf & _
                  " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHATRANSFERENCIA DATETIME " & vbCrLf & _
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
                  " DECLARE @ORDEN INT, @NUMSUCURSALDESTINO VARCHAR(80) " & vbCrLf & _
                  " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & vbCrLf & _
                  " DECLARE @CUENTAPOLLOFAENADO NUMERIC(25), @CUENTAVENTAPOLLOFAENADO NUMERIC(25) " & vbCrLf & _
                  " DECLARE @NUMSUCURSALPERTENECE VARCHAR(20) " & vbCrLf & _
                  " SET @CONTADOR = 0 " & vbCrLf & _
                  " SET @EMPRESA =   " & codEmpresa & "  " & vbCrLf & _
                  " SET @USUARIO =   " & codUsuario & "  " & vbCrLf & _
                  " SET @CENTROCOSTO =  " & CodCentroCosto & " " & vbCrLf & _
                  " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & vbCrLf & _
                  " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
                  " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf & _
                  " /*TRANSFERENCIA*/ " & vbCrLf & _
                  " DECLARE CURSORTRANFERENCIA CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT SD.CODSUCURSALPERTENECE AS CODSUCURSALDESTINO, " & vbCrLf & _
                  " CAST(TR.FECHATRANSFERENCIA AS DATETIME) AS FECHATRANSFERENCIA, " & vbCrLf & _
                  " RTRIM(MAX(PE.NUMSUCURSAL)) AS NUMSUCURSALDESTINO " & vbCrLf & _
                  " FROM TRANFERENCIA TR " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN SUCURSAL SD ON TR.SUCURSALDESTINO = SD.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON PC.CODPOLLITO = PP.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL PE ON SD.CODSUCURSALPERTENECE = PE.CODSUCURSAL " & vbCrLf & _
                  " WHERE  TR.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NULL) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODTRANSFERENCIA) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODTRANSFERENCIA = TR.CODTRANSFERENCIA) = 0 " & vbCrLf & _
                  " " & condicionesTransferencias & " " & vbCrLf & _
                  " AND ((SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) = 0 " & vbCrLf & _
                  " OR ( (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) > 0 " & vbCrLf & _
                  " AND  (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA <> PP.CUENTAMERCADERIA ) > 0 )) " & vbCrLf & _
                  " GROUP BY TR.FECHATRANSFERENCIA, SD.CODSUCURSALPERTENECE " & vbCrLf & _
                  " ORDER BY FECHATRANSFERENCIA, NUMSUCURSALDESTINO " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CUENTAPOLLOFAENADO = (SELECT MAX(CUENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CUENTAVENTAPOLLOFAENADO = (SELECT MAX(CUENTAVENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CODMODULO =   " & CodModulo & " " & vbCrLf & _
                  " OPEN CURSORTRANFERENCIA " & vbCrLf & _
                  " FETCH NEXT FROM CURSORTRANFERENCIA INTO @CODSUCURSALDESTINO, @FECHATRANSFERENCIA, @NUMSUCURSALDESTINO " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                  " VALUES(@CODASIENTO,@CODSUCURSALDESTINO,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHATRANSFERENCIA,@COTIZACION1P,@COTIZACION2P) " & vbCrLf & _
                  " SET @SUMADEBE = 0 " & vbCrLf & _
                  " SET @SUMAHABER = 0 " & vbCrLf & _
                  " SET @DIFERENCIA = 0 " & vbCrLf & _
                  " SET @CODDETASIENTO = 0 " & vbCrLf & _
                  " SET @COMENTARIOD = 'Transferencias del ' + CONVERT(VARCHAR(10),@FECHATRANSFERENCIA,103) + ' al ' + @NUMSUCURSALDESTINO " & vbCrLf & _
                  " SET @COMENTARIOH = 'Transferencias del ' + CONVERT(VARCHAR(10),@FECHATRANSFERENCIA,103) + ' al ' + @NUMSUCURSALDESTINO " & vbCrLf & _
                  " DECLARE @TABLA TABLE (CODTRANSFERENCIA NUMERIC(18)) " & vbCrLf & _
                  " DELETE FROM @TABLA " & vbCrLf & _
                  " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT DISTINCT TR.CODTRANSFERENCIA AS CODTRANSFERENCIA " & vbCrLf & _
                  " FROM TRANFERENCIA TR " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN SUCURSAL SD ON TR.SUCURSALDESTINO = SD.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON PC.CODPOLLITO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE  TR.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NULL) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODTRANSFERENCIA) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODTRANSFERENCIA = TR.CODTRANSFERENCIA) = 0 " & vbCrLf & _
                  " " & condicionesTransferencias & " " & vbCrLf & _
                  " AND TR.FECHATRANSFERENCIA = CAST(@FECHATRANSFERENCIA AS DATETIME) AND SD.CODSUCURSALPERTENECE = @CODSUCURSALDESTINO " & vbCrLf & _
                  " AND ((SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) = 0 " & vbCrLf & _
                  " OR ( (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) > 0 " & vbCrLf & _
                  " AND  (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA <> PP.CUENTAMERCADERIA ) > 0 )) " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODTRANSFERENCIA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " /*TABLA*/ " & vbCrLf & _
                  " INSERT INTO @TABLA(CODTRANSFERENCIA) " & vbCrLf & _
                  " VALUES(@CODTRANSFERENCIA) " & vbCrLf & _
                  " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODTRANSFERENCIA, CODASIENTO) " & vbCrLf & _
                  " VALUES(@CODTRANSFERENCIA, @CODASIENTO) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODTRANSFERENCIA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " /*Debe*/ " & vbCrLf & _
                  " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
                  " /*Transferencias de Insumos y otros gastos*/ " & vbCrLf & _
                  " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " '' AS ORIGEN " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON PC.CODPOLLITO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON DTR.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " AND DTR.CODPRODUCTO <> PC.CODPOLLO " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA <> P.CUENTAMERCADERIA " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA <> @CUENTAPOLLOFAENADO " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /*Pollos Faenados -  Sucursal <> '0301'*/ " & vbCrLf & _
                  " SELECT 1 AS ORDEN, PP.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " '' AS ORIGEN " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON DTR.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA = @CUENTAPOLLOFAENADO " & vbCrLf & _
                  " AND S.NUMSUCURSAL <> '0301' " & vbCrLf & _
                  " GROUP BY PP.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /*Pollos Faenados a Suc de Venta*/ " & vbCrLf & _
                  " SELECT 1 AS ORDEN, @CUENTAVENTAPOLLOFAENADO AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " '' AS ORIGEN " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON DTR.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA = @CUENTAPOLLOFAENADO " & vbCrLf & _
                  " AND S.NUMSUCURSAL = '0301' " & vbCrLf & _
                  " GROUP BY TR.FECHATRANSFERENCIA " & vbCrLf & _
                  " UNION ALL  /*Pollos vivos(Produccion Propia)*/ " & vbCrLf & _
                  " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " '' AS ORIGEN " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON DTR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA AND DTR.CODPRODUCTO = PC.CODPOLLO " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /*Haber*/ " & vbCrLf & _
                  " /*Transferencias de Insumos y otros gastos*/ " & vbCrLf & _
                  " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " '' AS ORIGEN " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON DTR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON PC.CODPOLLITO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " AND DTR.CODPRODUCTO <> PC.CODPOLLO " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA <> P.CUENTAMERCADERIA " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL /*Pollos vivos(Produccion Propia)*/ " & vbCrLf & _
                  " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " ' del ' + RTRIM(SP.NUMSUCURSAL) AS ORIGEN " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON PC.CODPOLLITO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN SUCURSAL SP ON S.CODSUCURSALPERTENECE = SP.CODSUCURSAL " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " AND DTR.CODPRODUCTO = PC.CODPOLLO " & vbCrLf & _
                  " GROUP BY SP.NUMSUCURSAL, P.CUENTAMERCADERIA " & vbCrLf & _
                  " ORDER BY ORDEN " & vbCrLf & _
                  " OPEN CURSORDETALLE " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE, @NUMSUCURSALPERTENECE " & vbCrLf & _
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
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH + @NUMSUCURSALPERTENECE ,0, ROUND(@IMPORTE,0)) " & vbCrLf & _
                  " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbCrLf & _
                  " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE, @NUMSUCURSALPERTENECE " & vbCrLf & _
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
                  " FETCH NEXT FROM CURSORTRANFERENCIA INTO @CODSUCURSALDESTINO, @FECHATRANSFERENCIA, @NUMSUCURSALDESTINO " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORTRANFERENCIA " & vbCrLf & _
                  " DEALLOCATE CURSORTRANFERENCIA " & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "

        ElseIf Tipo = 5 Then

            'TIPO 5 - POR MES Y SUCURSAL DESTINO Y ORIGEN
            sql = " DECLARE @CODTRANSFERENCIA NUMERIC(18),@NUMTRANSFERENCIA VARCHAR(10),@CODMONEDA NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf & _
                  " DECLARE @CODSUCURSALORIGEN NUMERIC(5), @CODSUCURSALDESTINO NUMERIC(5) " & vbCrLf & _
                  " DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHATRANSFERENCIA DATETIME " & vbCrLf & _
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
                  " DECLARE @ORDEN INT, @MES INT, @ULTIMODIA INT, @FECHAASIENTO VARCHAR(10), @NUMSUCURSALDESTINO VARCHAR(80) " & vbCrLf & _
                  " DECLARE @SUMADEBE AS NUMERIC(18,5), @SUMAHABER AS NUMERIC(18,5), @DIFERENCIA AS NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @ULTIMALINEADEBE INT, @ULTIMALINEAHABER INT " & vbCrLf & _
                  " DECLARE @CUENTAPOLLOFAENADO NUMERIC(25), @CUENTAVENTAPOLLOFAENADO NUMERIC(25) " & vbCrLf & _
                  " DECLARE @NUMSUCURSALORIGEN VARCHAR(20) " & vbCrLf & _
                  " SET @CONTADOR = 0 " & vbCrLf & _
                  " SET @EMPRESA =   " & codEmpresa & "  " & vbCrLf & _
                  " SET @USUARIO =   " & codUsuario & "  " & vbCrLf & _
                  " SET @CENTROCOSTO =  " & CodCentroCosto & " " & vbCrLf & _
                  " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & "  " & vbCrLf & _
                  " SET @COTIZACION1P =  " & cotizacion1 & "  " & vbCrLf & _
                  " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf & _
                  " /*TRANSFERENCIA*/ " & vbCrLf & _
                  " DECLARE CURSORTRANFERENCIA CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT SD.CODSUCURSALPERTENECE AS CODSUCURSALDESTINO, " & vbCrLf & _
                  " CAST(MAX(TR.FECHATRANSFERENCIA) AS DATETIME) AS FECHATRANSFERENCIA, " & vbCrLf & _
                  " MONTH(TR.FECHATRANSFERENCIA) AS MES, " & vbCrLf & _
                  " RTRIM(MAX(PE.NUMSUCURSAL)) AS NUMSUCURSALDESTINO " & vbCrLf & _
                  " FROM TRANFERENCIA TR " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN SUCURSAL SD ON TR.SUCURSALDESTINO = SD.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN SUCURSAL PE ON SD.CODSUCURSALPERTENECE = PE.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON PC.CODPOLLITO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE  TR.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NULL) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODTRANSFERENCIA) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODTRANSFERENCIA = TR.CODTRANSFERENCIA) = 0 " & vbCrLf & _
                  " " & condicionesTransferencias & " " & vbCrLf & _
                  " AND ((SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) = 0 " & vbCrLf & _
                  " OR ( (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) > 0 " & vbCrLf & _
                  " AND  (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA <> PP.CUENTAMERCADERIA ) > 0 )) " & vbCrLf & _
                  " GROUP BY YEAR(TR.FECHATRANSFERENCIA), MONTH(TR.FECHATRANSFERENCIA), SD.CODSUCURSALPERTENECE" & vbCrLf & _
                  " ORDER BY FECHATRANSFERENCIA, NUMSUCURSALDESTINO " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CUENTAPOLLOFAENADO = (SELECT MAX(CUENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CUENTAVENTAPOLLOFAENADO = (SELECT MAX(CUENTAVENTAPOLLOFAENADO) FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
                  " SET @CODMODULO =  " & CodModulo & " " & vbCrLf & _
                  " OPEN CURSORTRANFERENCIA " & vbCrLf & _
                  " FETCH NEXT FROM CURSORTRANFERENCIA INTO @CODSUCURSALDESTINO, @FECHATRANSFERENCIA, @MES, @NUMSUCURSALDESTINO " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  " SET @ULTIMODIA = DBO.FNULTIMODIAMES(MONTH(@FECHATRANSFERENCIA),YEAR(@FECHATRANSFERENCIA)) " & vbCrLf & _
                  " SET @FECHAASIENTO = CONVERT(VARCHAR, @ULTIMODIA) + '/' + CONVERT(VARCHAR, MONTH(@FECHATRANSFERENCIA)) + '/' + CONVERT(VARCHAR, YEAR(@FECHATRANSFERENCIA)) " & vbCrLf & _
                  " /*MOVIASIENTO*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
                  " VALUES(@CODASIENTO,@CODSUCURSALDESTINO,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
                  " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHAASIENTO,@COTIZACION1P,@COTIZACION2P) " & vbCrLf & _
                  " SET @SUMADEBE = 0 " & vbCrLf & _
                  " SET @SUMAHABER = 0 " & vbCrLf & _
                  " SET @DIFERENCIA = 0 " & vbCrLf & _
                  " SET @CODDETASIENTO = 0 " & vbCrLf & _
                  " SET @COMENTARIOD = 'Transferencias de ' + DATENAME(MONTH, @FECHATRANSFERENCIA) + ' al ' + @NUMSUCURSALDESTINO " & vbCrLf & _
                  " SET @COMENTARIOH = 'Transferencias de ' + DATENAME(MONTH, @FECHATRANSFERENCIA) + ' al ' + @NUMSUCURSALDESTINO " & vbCrLf & _
                  " DECLARE @TABLA TABLE (CODTRANSFERENCIA NUMERIC(18)) " & vbCrLf & _
                  " DELETE FROM @TABLA " & vbCrLf & _
                  " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " DECLARE CURSORMOVIASIENTOMOVI CURSOR STATIC FOR " & vbCrLf & _
                  " SELECT DISTINCT TR.CODTRANSFERENCIA AS CODTRANSFERENCIA " & vbCrLf & _
                  " FROM TRANFERENCIA TR " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN SUCURSAL SD ON TR.SUCURSALDESTINO = SD.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON PC.CODPOLLITO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE  TR.CODEMPRESA = @EMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA " & vbCrLf & _
                  " AND P.CUENTAMERCADERIA IS NULL) = 0 " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODTRANSFERENCIA) " & vbCrLf & _
                  " FROM MOVIASIENTOMOVI M WHERE M.CODTRANSFERENCIA = TR.CODTRANSFERENCIA) = 0 " & vbCrLf & _
                  " AND MONTH(TR.FECHATRANSFERENCIA) = @MES AND YEAR(TR.FECHATRANSFERENCIA) = YEAR(@FECHATRANSFERENCIA) AND SD.CODSUCURSALPERTENECE = @CODSUCURSALDESTINO " & vbCrLf & _
                  " " & condicionesTransferencias & " " & vbCrLf & _
                  " AND ((SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) = 0 " & vbCrLf & _
                  " OR ( (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA = PP.CUENTAMERCADERIA ) > 0 " & vbCrLf & _
                  " AND  (SELECT COUNT(TRD.CODPRODUCTO) FROM TRANSFERENCIASDETALLE TRD INNER JOIN PRODUCTOS P ON TRD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA  AND  P.CUENTAMERCADERIA <> PP.CUENTAMERCADERIA ) > 0 )) " & vbCrLf & _
                  " OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODTRANSFERENCIA " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " /*TABLA*/ " & vbCrLf & _
                  " INSERT INTO @TABLA(CODTRANSFERENCIA) " & vbCrLf & _
                  " VALUES(@CODTRANSFERENCIA) " & vbCrLf & _
                  " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
                  " INSERT INTO MOVIASIENTOMOVI(CODTRANSFERENCIA, CODASIENTO) " & vbCrLf & _
                  " VALUES(@CODTRANSFERENCIA, @CODASIENTO) " & vbCrLf & _
                  " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODTRANSFERENCIA " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " /*Debe*/ " & vbCrLf & _
                  " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
                  " /*Transferencias de Insumos y otros gastos*/ " & vbCrLf & _
                  " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " '' AS ORIGEN " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON PC.CODPOLLITO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON DTR.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " AND DTR.CODPRODUCTO <> PC.CODPOLLO " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA <> P.CUENTAMERCADERIA " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA <> @CUENTAPOLLOFAENADO " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /*Pollos Faenados -  Sucursal <> '0301'*/ " & vbCrLf & _
                  " SELECT 1 AS ORDEN, PP.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " '' AS ORIGEN " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON DTR.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA = @CUENTAPOLLOFAENADO " & vbCrLf & _
                  " AND S.NUMSUCURSAL <> '0301' " & vbCrLf & _
                  " GROUP BY PP.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /*Pollos Faenados a Suc de Venta*/ " & vbCrLf & _
                  " SELECT 1 AS ORDEN, @CUENTAVENTAPOLLOFAENADO AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " '' ORIGEN " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON DTR.CODPRODUCTO = PP.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA = @CUENTAPOLLOFAENADO " & vbCrLf & _
                  " AND S.NUMSUCURSAL = '0301' " & vbCrLf & _
                  " GROUP BY MONTH(TR.FECHATRANSFERENCIA) " & vbCrLf & _
                  " UNION ALL  /*Pollos vivos(Produccion Propia)*/ " & vbCrLf & _
                  " SELECT 1 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " '' AS ORIGEN " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON DTR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA AND DTR.CODPRODUCTO = PC.CODPOLLO " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /*Haber*/ " & vbCrLf & _
                  " /*Transferencias de Insumos y otros gastos*/ " & vbCrLf & _
                  " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " '' AS ORIGEN " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON DTR.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS PP ON PC.CODPOLLITO = PP.CODPRODUCTO " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " AND DTR.CODPRODUCTO <> PC.CODPOLLO " & vbCrLf & _
                  " AND PP.CUENTAMERCADERIA <> P.CUENTAMERCADERIA " & vbCrLf & _
                  " GROUP BY P.CUENTAMERCADERIA " & vbCrLf & _
                  " UNION ALL /*Pollos vivos(Produccion Propia)*/ " & vbCrLf & _
                  " SELECT 2 AS ORDEN, P.CUENTAMERCADERIA AS CUENTA, " & vbCrLf & _
                  " SUM(DTR.COSTOPROMEDIO * DTR.CANTIDADTRANFERENCIA * TR.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " ' del ' + RTRIM(SP.NUMSUCURSAL) AS ORIGEN " & vbCrLf & _
                  " FROM TRANSFERENCIASDETALLE DTR " & vbCrLf & _
                  " INNER JOIN TRANFERENCIA TR ON  TR.CODTRANSFERENCIA = DTR.CODTRANSFERENCIA " & vbCrLf & _
                  " INNER JOIN PRODUCCIONCONFIG PC ON TR.CODEMPRESA = PC.CODEMPRESA " & vbCrLf & _
                  " INNER JOIN PRODUCTOS P ON PC.CODPOLLITO = P.CODPRODUCTO " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " INNER JOIN SUCURSAL SP ON S.CODSUCURSALPERTENECE = SP.CODSUCURSAL " & vbCrLf & _
                  " WHERE DTR.CODTRANSFERENCIA IN(SELECT CODTRANSFERENCIA FROM @TABLA) " & vbCrLf & _
                  " AND DTR.CODPRODUCTO = PC.CODPOLLO " & vbCrLf & _
                  " GROUP BY SP.NUMSUCURSAL, P.CUENTAMERCADERIA " & vbCrLf & _
                  " ORDER BY ORDEN " & vbCrLf & _
                  " OPEN CURSORDETALLE " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE, @NUMSUCURSALORIGEN " & vbCrLf & _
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
                  " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH + @NUMSUCURSALORIGEN,0, ROUND(@IMPORTE,0)) " & vbCrLf & _
                  " SET @ULTIMALINEAHABER = @CODDETASIENTO " & vbCrLf & _
                  " SET @SUMAHABER = @SUMAHABER + ROUND(@IMPORTE,0) " & vbCrLf & _
                  " END " & vbCrLf & _
                  " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE, @NUMSUCURSALORIGEN " & vbCrLf & _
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
                  " FETCH NEXT FROM CURSORTRANFERENCIA INTO @CODSUCURSALDESTINO, @FECHATRANSFERENCIA, @MES, @NUMSUCURSALDESTINO " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE CURSORTRANFERENCIA " & vbCrLf & _
                  " DEALLOCATE CURSORTRANFERENCIA " & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "

        End If

        ' After the chain, sql holds one complete batch, or stays empty for a Tipo outside 1 to 5.
        ' An empty CommandText makes ExecuteReader throw InvalidOperationException, which the
        ' Catch reports before returning the error text. estado is what gets returned on every
        ' path except the early Return inside the rollback handler.
        Dim estado As String

        ' In Tipo 3 and 5 each group's @FECHATRANSFERENCIA is its latest transfer date. The header
        ' date is text joined as day/month/year, without leading zeros, from DBO.FNULTIMODIAMES
        ' and that date's month and year. SQL Server converts that text into FECHAASIENTO under
        ' the session's date format, while DATENAME names the month in the comment in the
        ' session's language. A failing conversion, like any other batch error, surfaces inside
        ' this Try and leads to a rollback.
        Try
            ' ser and cnn are not local to this method. The Finally passes them to Cerrar on every
            ' path.
            ser = New BD.ABD
            ' The object built here is replaced right away by the connection Abrir returns, which
            ' is already open as BeginTransaction requires.
            cnn = New SqlClient.SqlConnection

            'Conexión abierta:
            cnn = ser.Abrir()

            'INICIAR UNA TRANASACCION
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "IntegracionTransferencias")
            ' The command joins the transaction opened just above with Snapshot isolation, unlike
            ' the ReadCommitted used for cash transfers. SQL Server allows Snapshot only when
            ' ALLOW_SNAPSHOT_ISOLATION is on for the database; otherwise the batch fails on its
            ' first data access and everything goes through the Catch. Under Snapshot, the MAX+1
            ' numbers and the MOVIASIENTOMOVI checks see the data as of that first access.
            cmd.Connection = cnn
            ' SqlClient only executes a command on a connection with an open local transaction
            ' when Transaction is set to that transaction.
            cmd.Transaction = myTrans
            ' In every Tipo, each entry is filled from one UNION ALL cursor ordered by ORDEN, with
            ' amounts SUM(COSTOPROMEDIO * CANTIDADTRANFERENCIA * TR.COTIZACION1). Debit (ORDEN 1):
            ' products that are not CODPOLLO, whose account differs from the CODPOLLITO product's
            ' and from @CUENTAPOLLOFAENADO, go to the CODPOLLITO account. @CUENTAPOLLOFAENADO
            ' products stay on it, or go to @CUENTAVENTAPOLLOFAENADO when the origin branch number
            ' is '0301'. CODPOLLO products stay on their own account. Credit (ORDEN 2):
            ' non-CODPOLLO products whose account differs from CODPOLLITO's go to their own
            ' account, and CODPOLLO products go to the CODPOLLITO account.
            cmd.CommandText = sql
            ' CommandTimeout counts seconds, so 300000 allows about 83 hours. The grouped Tipo
            ' evaluate the transfer filter, with its correlated COUNT subqueries, once in the
            ' outer cursor and again per group. When CONFIGURACION has no row for the company,
            ' @CUENTAPOLLOFAENADO is NULL, and comparisons against it are never true. The first
            ' and both faenado debit branches then return no rows.
            cmd.CommandTimeout = 300000
            ' The batch rounds each line to whole units with ROUND(@IMPORTE,0) and keeps per-side
            ' sums. After each entry, the last inserted line on the smaller side takes the
            ' difference. Debits of 120.6 and 79.6 become 121 and 80 (sum 201), while a credit of
            ' 200.2 becomes 200. So 1 is added to that credit line, leaving 201 on each side. Any
            ' gap is absorbed this way, not only rounding gaps. CODDETASIENTO restarts at 1 for
            ' each entry.
            dr = cmd.ExecuteReader
            Dim result As String = ""
            ' Declared here so the message code after the inner Try can read it.
            Dim vcontador As Long
            ' The inner Try exists so the reader is closed even when reading the count fails.
            Try
                ' Inserts, updates and FETCH INTO return no result sets, so the reader is on the
                ' batch's only one, the final SELECT @CONTADOR. Read moves onto its single row.
                dr.Read()
                ' @CONTADOR counts passes of the outer cursor, so this is the number of entries
                ' created. Tipo 1 counts transfers; 2 date and destination pairs; 3 year-month and
                ' destination pairs; 4 date and parent-branch pairs; 5 year-month and
                ' parent-branch pairs. Three transfers to one branch on one day give 3 in Tipo 1
                ' but 1 in Tipo 2.
                vcontador = dr("CONTADOR")
            Catch ex As Exception
                ' Rethrowing sends a read failure to the outer Catch, where the batch is rolled
                ' back.
                Throw
            Finally
                ' The reader must be closed before Commit, because the connection is busy while a
                ' reader is open.
                dr.Close()
            End Try
            ' Zero means nothing qualified, and the empty transaction is still committed. Every
            ' selection inner-joins PRODUCCIONCONFIG and its CODPOLLITO product, so a company
            ' without them also yields zero.
            If vcontador = 0 Then
                result = "No existen comprobantes para la integración!"
            Else
                If detalleDevolucion = True Then
                    ' detalleDevolucion comes from outside this method and only chooses between
                    ' the counted and the generic text. For example, 5 entries give "Se han
                    ' Integrado 5 Comprobantes...".
                    result = "Se han Integrado " & vcontador & " Comprobantes..."
                Else
                    result = "Registros Generados..."
                End If
            End If
            ' Commit makes headers, link rows, detail lines and balancing updates visible
            ' together. The selection filters check the MOVIASIENTOMOVI rows written here, so a
            ' later run skips every transfer committed now. In Tipo 2 to 5, several transfers
            ' point to the same CODASIENTO.
            myTrans.Commit()
            ' estado carries the success text past the Finally to the final Return.
            estado = result
        Catch ex As Exception
            ' The full exception text is shown in a modal box before the rollback is attempted.
            MsgBox(ex.ToString)
            Try
                ' Rolling back by the name given at BeginTransaction undoes every insert and
                ' update of the batch, including the MOVIASIENTOMOVI links, so the same transfers
                ' stay eligible. If no transaction exists, the call throws into the handler below.
                myTrans.Rollback("IntegracionTransferencias")
            Catch excRoll As Exception
                ' Whatever this check yields, the method ends with the same error text. It only
                ' decides whether the return happens here or at the end.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    estado = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    ' This Return still passes through the Finally, so the connection is closed.
                    Return estado
                End If
            End Try
            ' Reached after a successful rollback, or when the check above did not return.
            estado = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Cerrar receives the connection on every path, including the early Return inside the
            ' rollback handler.
            ser.Cerrar(cnn)
        End Try

        ' Returns either the status message or the error text.
        Return estado

    End Function

End Class
End Namespace
