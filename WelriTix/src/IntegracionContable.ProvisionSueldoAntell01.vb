Imports System.Data.SqlClient
Imports BD.AccesoBD
Imports System.Data.DataTable
Imports Funcion.FuncionesSql

Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Builds and runs one T-SQL batch that turns unposted payroll closures into accounting
    ''' entries, then reports as a user-facing message how many were posted. It first reads the
    ''' current exchange rates of the main currency and splices them into the batch text. The
    ''' company, user, module, cost center and decimal arguments and the caller's extra filter are
    ''' spliced in the same way. The batch runs inside a snapshot-isolation transaction on a
    ''' connection obtained from BD.ABD. For each closure it writes one entry header, one link row
    ''' and its detail lines, and it ends by selecting a counter. That counter chooses the returned
    ''' text; any failure rolls everything back and returns an error string instead.
    ''' </summary>
    Public Function ProvisionSueldoAntell01(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesLiquidacion As String, ByVal Tipo As Byte) As String

        dt = New DataTable
        ' Takes the first row of the rate set returned for the main currency and today's date. If
        ' no rate exists for today, Rows(0) throws before the Try below, so the exception reaches
        ' the caller with no connection opened and no message built.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' The selling rate arrives as locale-formatted text and is converted here into the literal
        ' that the batch assigns to @COTIZACION1P.
        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        ' Thousands separators are stripped before the decimal comma becomes a point; doing the
        ' steps in the other order would delete the new point too. Example: "6.850,50" becomes
        ' "6850,50" and then "6850.50", a valid T-SQL numeric literal.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' The second selling rate gets the same two-step conversion for @COTIZACION2P. A text that
        ' already used a point as its decimal separator loses it, e.g. "1.5" turns into "15".
        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")
        sql = ""

        ' The outer cursor picks each closure code of the company that has movement types with a
        ' plan account, has no MOVIASIENTOMOVI row yet and whose TIPOCIERRE is not 1, ordered by
        ' end date and type. condicionesLiquidacion is pasted verbatim into that WHERE, so it must
        ' be empty or start with AND. Each closure gets a MOVIASIENTO header dated FECHAHASTA with
        ' its own currency and rates, the branch numbered '001', and that branch's highest cost
        ' center or else the CodCentroCosto argument. It then gets the MOVIASIENTOMOVI link that
        ' keeps later runs from posting it again.
        sql = " DECLARE @CODCIERRE NUMERIC(18),@CODMONEDA NUMERIC(18) " & vbCrLf _
            & " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf _
            & " DECLARE @FECHADESDE DATETIME, @FECHAHASTA DATETIME " & vbCrLf _
            & " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf _
            & " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf _
            & " DECLARE @CENTROCOSTO NUMERIC(18) " & vbCrLf _
            & " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbCrLf _
            & " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf _
            & " DECLARE @CODASIENTO NUMERIC(18) " & vbCrLf _
            & " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbCrLf _
            & " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & vbCrLf _
            & " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf _
            & " DECLARE @CODSISTEMAS NUMERIC(18) " & vbCrLf _
            & " DECLARE @CODMODULO NUMERIC(18) " & vbCrLf _
            & " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf _
            & " DECLARE @CUENTA NUMERIC(18) " & vbCrLf _
            & " DECLARE @IMPORTE NUMERIC(18,5) " & vbCrLf _
            & " DECLARE @CONTADOR NUMERIC(18) " & vbCrLf _
            & " DECLARE @ORDEN INT " & vbCrLf _
            & " DECLARE @SUCURSAL NUMERIC(9) " & vbCrLf _
            & " DECLARE @ULTIMALINEADEBE NUMERIC(9), @ULTIMALINEAHABER NUMERIC(9), @DIFERENCIA NUMERIC(18,5) " & vbCrLf _
            & " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER  NUMERIC(18,5), @TIPOCIERRE INT " & vbCrLf _
            & " SET @CONTADOR = 0 " & vbCrLf _
            & " SET @EMPRESA =   " & codEmpresa & " " & vbCrLf _
            & " SET @USUARIO =    " & codUsuario & "  " & vbCrLf _
            & " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbCrLf _
            & " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & vbCrLf _
            & " SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & " " & vbCrLf _
            & " SET @COTIZACION1P =  " & cotizacion1 & " " & vbCrLf _
            & " SET @COTIZACION2P =  " & cotizacion2 & " " & vbCrLf _
            & " SET @SUCURSAL =  (SELECT CODSUCURSAL FROM SUCURSAL WHERE NUMSUCURSAL = '001' AND CODEMPRESA = @EMPRESA) " & vbCrLf _
            & " /*LIQUIDACION DE SUELDO*/ " & vbCrLf _
            & " DECLARE CURSORLIQUIDACION CURSOR STATIC FOR " & vbCrLf _
            & " SELECT PC.CODCIERRE AS CODCIERRE, MAX(PC.TIPOCIERRE) AS TIPOCIERRE, " & vbCrLf _
            & " CAST(MAX(PC.FECHADESDE) AS DATETIME) AS FECHADESDE, " & vbCrLf _
            & " CAST(MAX(PC.FECHAHASTA) AS DATETIME) AS FECHAHASTA, " & vbCrLf _
            & " MAX(PC.CODMONEDA) AS CODMONEDA, " & vbCrLf _
            & " MAX(PC.COTIZACION1) AS COTIZACION1, " & vbCrLf _
            & " MAX(PC.COTIZACION2) AS COTIZACION2 " & vbCrLf _
            & " FROM PROCESOCIERRE PC " & vbCrLf _
            & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf _
            & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON TM.CODTIPOMOV = PC.CODTIPOMOV " & vbCrLf _
            & " WHERE PC.CODEMPRESA = @EMPRESA " & vbCrLf _
            & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf _
            & " AND (SELECT COUNT(MA.CODCIERRESUELDO) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDO = PC.CODCIERRE) = 0 " & vbCrLf _
            & " " & condicionesLiquidacion & " " & vbCrLf _
            & " AND PC.TIPOCIERRE <> 1 " & vbCrLf _
            & " GROUP BY PC.CODCIERRE, PC.TIPOCIERRE " & vbCrLf _
            & " ORDER BY FECHAHASTA, PC.TIPOCIERRE " & vbCrLf _
            & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf _
            & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf _
            & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '11' AND CODEMPRESA = @EMPRESA) " & vbCrLf _
            & " SET @CENTROCOSTO = ISNULL((SELECT MAX(CODCENTRO) FROM CENTROCOSTO WHERE CODSUCURSAL = @SUCURSAL), @CENTROCOSTO) " & vbCrLf _
            & " SET @CODMODULO =  " & CodModulo & " " & vbCrLf _
            & " OPEN CURSORLIQUIDACION " & vbCrLf _
            & " FETCH NEXT FROM CURSORLIQUIDACION INTO @CODCIERRE, @TIPOCIERRE, @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2 " & vbCrLf _
            & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
            & " BEGIN " & vbCrLf _
            & " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf _
            & " SET @SUMADEBE = 0 " & vbCrLf _
            & " SET @SUMAHABER = 0 " & vbCrLf _
            & " SET @DIFERENCIA = 0 " & vbCrLf _
            & " SET @ULTIMALINEADEBE = NULL " & vbCrLf _
            & " SET @ULTIMALINEAHABER = NULL " & vbCrLf _
            & " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf _
            & " IF @DECIMALES = 0 " & vbCrLf _
            & " BEGIN " & vbCrLf _
            & " SET @CANDECIMALES = 0 " & vbCrLf _
            & " END " & vbCrLf _
            & " ELSE " & vbCrLf _
            & " BEGIN " & vbCrLf _
            & " SET @CANDECIMALES = @CANDECIMALESIMPORTE " & vbCrLf _
            & " END " & vbCrLf _
            & " /*MOVIASIENTO*/ " & vbCrLf _
            & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf _
            & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf _
            & " VALUES(@CODASIENTO,@SUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf _
            & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@CODMONEDA,@FECHAHASTA,@COTIZACION1,@COTIZACION2) " & vbCrLf _
            & " SET @CODDETASIENTO = 0 " & vbCrLf _
            & " IF @TIPOCIERRE = 2 " & vbCrLf _
            & " BEGIN " & vbCrLf _
            & " SET @COMENTARIOD = SUBSTRING('Provisión de Anticipo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf _
            & " SET @COMENTARIOH = SUBSTRING('Provisión de Anticipo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf _
            & " END " & vbCrLf _
            & " IF @TIPOCIERRE = 3 " & vbCrLf _
            & " BEGIN " & vbCrLf _
            & " SET @COMENTARIOD = SUBSTRING('Provisión de Salario del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf _
            & " SET @COMENTARIOH = SUBSTRING('Provisión de Salario del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf _
            & " END " & vbCrLf _
            & " IF @TIPOCIERRE = 4 " & vbCrLf _
            & " BEGIN " & vbCrLf _
            & " SET @COMENTARIOD = SUBSTRING('Provisión de Complemento del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf _
            & " SET @COMENTARIOH = SUBSTRING('Provisión de Complemento del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf _
            & " END " & vbCrLf _
            & " IF @TIPOCIERRE = 5 " & vbCrLf _
            & " BEGIN " & vbCrLf _
            & " SET @COMENTARIOD = SUBSTRING('Provisión de Aguinaldo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf _
            & " SET @COMENTARIOH = SUBSTRING('Provisión de Aguinaldo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf _
            & " END " & vbCrLf _
            & " IF @TIPOCIERRE = 6 " & vbCrLf _
            & " BEGIN " & vbCrLf _
            & " SET @COMENTARIOD = SUBSTRING('Provisión de Extraordinarios del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf _
            & " SET @COMENTARIOH = SUBSTRING('Provisión de Extraordinarios del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf _
            & " END " & vbCrLf _
            & " /*MOVIASIENTOMOVI*/ " & vbCrLf _
            & " INSERT INTO MOVIASIENTOMOVI(CODCIERRESUELDO, CODASIENTO) " & vbCrLf _
            & " VALUES(@CODCIERRE, @CODASIENTO) " & vbCrLf _
            & " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf _
            & " /* Debe */ " & vbCrLf _
            & " SELECT 1 AS ORDEN, MAX(TM.CODPLANCUENTAS) AS CUENTA, " & vbCrLf _
              & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf _
              & " - ISNULL((SELECT ROUND(SUM(ISNULL(C.IMPORTEMOV,0) * C.COTIZACION1),0) FROM PROCESOCIERRE C " & vbCrLf _
                & " INNER JOIN TIPOMOVIMIENTOSUELDO MS ON MS.CODTIPOMOV = C.CODTIPOMOV " & vbCrLf _
                & " WHERE C.CODCIERRE = @CODCIERRE " & vbCrLf _
                & " AND C.SUMARESTA = 0 " & vbCrLf _
                & " AND MS.CODPLANCUENTAS = TM.CODPLANCUENTAS),0) /*-AUSENCIAS - REPOSO*/ " & vbCrLf _
              & " +  ISNULL((SELECT ROUND(SUM(ISNULL(C.IMPORTEMOV,0) * C.COTIZACION1),0) FROM PROCESOCIERRE C " & vbCrLf _
                & " INNER JOIN TIPOMOVIMIENTOSUELDO MS ON MS.CODTIPOMOV = C.CODTIPOMOV " & vbCrLf _
                & " WHERE C.CODCIERRE =@CODCIERRE " & vbCrLf _
                & " AND C.SUMARESTA = 1 " & vbCrLf _
                & " AND MS.CODPLANCUENTAS = TM.CODPLANCUENTAS " & vbCrLf _
                & " AND C.CODTIPOMOV <> (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf _
                & " ),0) /* OTROS MOVIMIENTOS QUE SUMAN Y QUE TENGAS LA CUENTA DE SUELDO*/ " & vbCrLf _
            & " AS IMPORTE " & vbCrLf _
              & " FROM PROCESOCIERRE PC " & vbCrLf _
              & " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf _
              & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
              & " WHERE PC.CODCIERRE =@CODCIERRE " & vbCrLf _
              & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf _
              & " AND PC.CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Sueldos */ " & vbCrLf _
              & " GROUP BY TM.CODPLANCUENTAS " & vbCrLf _
              & " UNION ALL /*OTROS MOVIMIENTOS QUE SUMAN Y QUE TIENEN DIFERENTES CUENTAS*/ " & vbCrLf _
              & " SELECT 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf _
              & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf _
              & " FROM PROCESOCIERRE PC " & vbCrLf _
              & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
              & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf _
              & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf _
              & " AND PC.SUMARESTA = 1 " & vbCrLf _
              & " AND TM.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Sueldos */ " & vbCrLf _
              & " GROUP BY TM.CODPLANCUENTAS " & vbCrLf _
              & " UNION ALL /*ADELANTO QUINCENAL*/ " & vbCrLf _
              & " SELECT 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf _
              & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf _
              & " FROM PROCESOCIERRE PC " & vbCrLf _
              & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
              & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf _
              & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf _
              & " AND PC.SUMARESTA = 0 " & vbCrLf _
              & " AND PC.TIPOCIERRE = 2 " & vbCrLf _
              & " AND PC.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf _
              & " GROUP BY TM.CODPLANCUENTAS " & vbCrLf _
              & " UNION ALL /*APORTE PATRONAL*/ " & vbCrLf _
              & " SELECT 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf _
              & " ROUND(SUM(PC.NETO * 0.165 * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf _
              & " FROM PROCESOCIERRE PC " & vbCrLf _
              & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
              & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf _
              & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf _
              & " AND PC.SUMARESTA = 0 " & vbCrLf _
              & " AND PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf _
              & " GROUP BY TM.CODPLANCUENTAS " & vbCrLf _
              & " /* Haber */ " & vbCrLf _
              & " UNION ALL  /*Descuento por Adelanto de sueldo en Cierre de Sueldo */ " & vbCrLf _
              & " SELECT 2 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf _
              & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf _
              & " FROM PROCESOCIERRE PC " & vbCrLf _
              & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
              & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf _
              & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf _
              & " AND PC.SUMARESTA = 0 " & vbCrLf _
              & " AND PC.TIPOCIERRE <> 2 " & vbCrLf _
              & " AND PC.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf _
              & " GROUP BY TM.CODPLANCUENTAS " & vbCrLf _
              & " UNION ALL /*Otros Movimientos que restan*/ " & vbCrLf _
              & " SELECT 2 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf _
              & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf _
              & " FROM PROCESOCIERRE PC " & vbCrLf _
              & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
              & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf _
              & " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf _
              & " AND PC.SUMARESTA = 0 " & vbCrLf _
              & " AND PC.CODTIPOMOV <> (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)  /*Adelanto de Sueldo*/ " & vbCrLf _
              & " AND PC.CODTIPOMOV <> (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*IPS*/ " & vbCrLf _
              & " AND TM.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Sueldos */ " & vbCrLf _
              & " GROUP BY TM.CODPLANCUENTAS " & vbCrLf _
              & " UNION ALL  /*Aporte IPS por Pagar*/ " & vbCrLf _
              & " SELECT 2 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbCrLf _
              & " ROUND(SUM((PC.NETO * 0.255) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf _
              & " FROM PROCESOCIERRE PC " & vbCrLf _
              & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
              & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf _
              & " AND TM.CUENTAPROVISION IS NOT NULL " & vbCrLf _
              & " AND PC.SUMARESTA = 0 " & vbCrLf _
              & " AND PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf _
              & " GROUP BY TM.CUENTAPROVISION " & vbCrLf _
              & " UNION ALL /*Comisiones por Pagar*/ " & vbCrLf _
              & " SELECT 2 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbCrLf _
              & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf _
              & " - ISNULL((SELECT ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf _
                & " FROM PROCESOCIERRE PC " & vbCrLf _
                & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
                & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf _
                & " AND PC.SUMARESTA = 0 " & vbCrLf _
                & " AND PC.CODTIPOMOV = (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ " & vbCrLf _
                & " GROUP BY PC.CODCIERRE),0) " & vbCrLf _
              & " AS IMPORTE " & vbCrLf _
              & " FROM PROCESOCIERRE PC " & vbCrLf _
              & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
              & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf _
              & " AND TM.CUENTAPROVISION IS NOT NULL " & vbCrLf _
              & " AND PC.SUMARESTA = 1 " & vbCrLf _
              & " AND PC.CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf _
              & " GROUP BY TM.CUENTAPROVISION " & vbCrLf _
              & " UNION ALL /*Bonificacion Familiar por Pagar*/ " & vbCrLf _
              & " SELECT 2 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbCrLf _
              & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf _
              & " FROM PROCESOCIERRE PC " & vbCrLf _
              & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
              & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf _
              & " AND TM.CUENTAPROVISION IS NOT NULL " & vbCrLf _
              & " AND PC.SUMARESTA = 1 " & vbCrLf _
              & " AND PC.CODTIPOMOV = (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf _
              & " GROUP BY TM.CUENTAPROVISION " & vbCrLf _
              & " UNION ALL /*Aguinaldo por Pagar*/ " & vbCrLf _
              & " SELECT 2 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbCrLf _
              & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf _
              & " - ISNULL((SELECT ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf _
                & " FROM PROCESOCIERRE PC " & vbCrLf _
                & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
                & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf _
                & " AND PC.SUMARESTA = 0 " & vbCrLf _
                & " AND PC.CODTIPOMOV = (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ " & vbCrLf _
                & " GROUP BY PC.CODCIERRE),0) " & vbCrLf _
              & " AS IMPORTE " & vbCrLf _
              & " FROM PROCESOCIERRE PC " & vbCrLf _
              & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
              & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf _
              & " AND TM.CUENTAPROVISION IS NOT NULL " & vbCrLf _
              & " AND PC.SUMARESTA = 1 " & vbCrLf _
              & " AND PC.CODTIPOMOV = (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf _
              & " GROUP BY TM.CUENTAPROVISION " & vbCrLf _
              & " UNION ALL /*Honorarios por Pagar*/ " & vbCrLf _
              & " SELECT 2 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbCrLf _
              & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf _
              & " - ISNULL((SELECT ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf _
                & " FROM PROCESOCIERRE PC " & vbCrLf _
                & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
                & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf _
                & " AND PC.SUMARESTA = 0 " & vbCrLf _
                & " AND PC.CODTIPOMOV = (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ " & vbCrLf _
                & " GROUP BY PC.CODCIERRE),0) " & vbCrLf _
              & " AS IMPORTE " & vbCrLf _
              & " FROM PROCESOCIERRE PC " & vbCrLf _
              & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
              & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf _
              & " AND TM.CUENTAPROVISION IS NOT NULL " & vbCrLf _
              & " AND PC.SUMARESTA = 1 " & vbCrLf _
              & " AND PC.CODTIPOMOV = (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf _
              & " GROUP BY TM.CUENTAPROVISION " & vbCrLf _
              & " UNION ALL /*Servicios Personales por Pagar*/ " & vbCrLf _
              & " SELECT 2 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbCrLf _
              & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf _
              & " FROM PROCESOCIERRE PC " & vbCrLf _
              & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
              & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf _
              & " AND TM.CUENTAPROVISION IS NOT NULL " & vbCrLf _
              & " AND PC.SUMARESTA = 1 " & vbCrLf _
              & " AND PC.CODTIPOMOV = (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf _
              & " GROUP BY TM.CUENTAPROVISION " & vbCrLf _
              & " UNION ALL /*Sueldos por Pagar*/ " & vbCrLf _
              & " SELECT 2 AS ORDEN, (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) AS CUENTA, " & vbCrLf _
              & " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf _
              & " - ISNULL((SELECT ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf _
                & " FROM PROCESOCIERRE PC " & vbCrLf _
                & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
                & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf _
                & " AND PC.SUMARESTA = 0 " & vbCrLf _
                & " /*AND PC.CODTIPOMOV <> (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)*/  /*Adelanto de Sueldo*/ " & vbCrLf _
                & " /*AND PC.CODTIPOMOV <> (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)*/ /*IPS*/ " & vbCrLf _
                & " AND PC.CODTIPOMOV <> (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ " & vbCrLf _
                & " GROUP BY PC.CODCIERRE),0) " & vbCrLf _
              & " AS IMPORTE " & vbCrLf _
              & " FROM PROCESOCIERRE PC " & vbCrLf _
              & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf _
              & " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf _
              & " AND PC.SUMARESTA = 1 " & vbCrLf _
              & " AND PC.CODTIPOMOV <> (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Comisiones */ " & vbCrLf _
              & " AND PC.CODTIPOMOV <> (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Servicios Personales */ " & vbCrLf _
              & " AND PC.CODTIPOMOV <> (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Honorarios */ " & vbCrLf _
              & " AND PC.CODTIPOMOV <> (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)  /*Bonificacion Familiar */ " & vbCrLf _
              & " AND PC.CODTIPOMOV <> (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)   /*Aguinaldo*/ " & vbCrLf _
              & " GROUP BY PC.CODCIERRE " & vbCrLf _
              & " ORDER BY ORDEN " & vbCrLf _
              & " OPEN CURSORDETALLE " & vbCrLf _
              & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf _
              & " WHILE @@FETCH_STATUS = 0 " & vbCrLf _
              & " BEGIN " & vbCrLf _
              & " IF @ORDEN = 1 " & vbCrLf _
              & " BEGIN " & vbCrLf _
              & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf _
              & " SET @ULTIMALINEADEBE =  @CODDETASIENTO " & vbCrLf _
              & " SET @SUMADEBE =  @SUMADEBE + @IMPORTE " & vbCrLf _
              & " /*MoviAsientoDet Debe */ " & vbCrLf _
              & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf _
              & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, @IMPORTE, 0) " & vbCrLf _
              & " END " & vbCrLf _
              & " ELSE " & vbCrLf _
              & " BEGIN " & vbCrLf _
              & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf _
              & " SET @ULTIMALINEAHABER =  @CODDETASIENTO " & vbCrLf _
              & " SET @SUMAHABER =  @SUMAHABER + @IMPORTE " & vbCrLf _
              & " /*MoviAsientoDet Haber */ " & vbCrLf _
              & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf _
              & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, @IMPORTE) " & vbCrLf _
              & " END " & vbCrLf _
              & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf _
              & " END " & vbCrLf _
              & " CLOSE CURSORDETALLE " & vbCrLf _
              & " DEALLOCATE CURSORDETALLE " & vbCrLf _
              & " IF @SUMADEBE > @SUMAHABER " & vbCrLf _
              & " BEGIN " & vbCrLf _
              & " SET @DIFERENCIA = @SUMADEBE - @SUMAHABER " & vbCrLf _
              & " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA WHERE CODASIENTO = @CODASIENTO  AND CODDETASIENTO = @ULTIMALINEAHABER " & vbCrLf _
              & " END " & vbCrLf _
              & " IF @SUMAHABER > @SUMADEBE " & vbCrLf _
              & " BEGIN " & vbCrLf _
              & " SET @DIFERENCIA = @SUMAHABER - @SUMADEBE " & vbCrLf _
              & " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA WHERE CODASIENTO = @CODASIENTO  AND CODDETASIENTO = @ULTIMALINEADEBE " & vbCrLf _
              & " END " & vbCrLf _
              & " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf _
              & " FETCH NEXT FROM CURSORLIQUIDACION INTO @CODCIERRE, @TIPOCIERRE, @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2 " & vbCrLf _
              & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf _
              & " END " & vbCrLf _
              & " CLOSE CURSORLIQUIDACION " & vbCrLf _
              & " DEALLOCATE CURSORLIQUIDACION " & vbCrLf _
              & " SELECT @CONTADOR AS CONTADOR "

        ' Apart from msgReturn and cantidad, the objects used here (ser, cnn, myTrans, cmd, dr)
        ' are class-level fields. Two overlapping calls on the same instance would therefore
        ' overwrite each other's connection, transaction and command.
        Try
            ' ser both supplies the connection here and releases it in the outer Finally.
            ser = New BD.ABD
            cnn = New SqlConnection
            ' The SqlConnection created on the previous line is replaced by the one ser.Abrir
            ' returns. That connection must already be open, because a transaction is started on
            ' it next.
            cnn = ser.Abrir

            ' Every row the batch writes, for all closures, belongs to this one transaction, so a
            ' run posts all of them or none. Snapshot isolation must be allowed by the database;
            ' otherwise the batch fails and ends in the rollback path. The name ProvisionMensual
            ' is reused by the Rollback call below.
            myTrans = cnn.BeginTransaction(Data.IsolationLevel.Snapshot, "ProvisionMensual")

            ' The command has to be enlisted in the transaction because SqlClient refuses to
            ' execute a command on a connection with a pending local transaction unless the
            ' command carries that transaction.
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            ' Per closure, a second cursor yields lines where ORDEN 1 rows are debits and ORDEN 2
            ' rows credits. Most amounts are SUM(IMPORTEMOV times the row's COTIZACION1) rounded
            ' to whole units; the MOVI8 rows use NETO times the fixed factors 0.165 and 0.255
            ' instead. The salary debit is the MOVI7 total, minus SUMARESTA 0 rows on the same
            ' account, plus other SUMARESTA 1 rows on it: 3,000,000 − 100,000 + 200,000 =
            ' 3,100,000. CODDETASIENTO restarts at 1 for each entry.
            cmd.CommandText = sql
            ' The timeout is in seconds, so 300000 allows about 83 hours for a batch that walks
            ' row by row through two nested cursors.
            cmd.CommandTimeout = 300000

            ' Credit lines go to the CUENTAPROVISION of the MOVI26, MOVI4, MOVI6, MOVI28 and
            ' MOVI27 types, some reduced by the MOVI29 total. The last credit is the salary
            ' provision: all remaining SUMARESTA 1 amounts minus every SUMARESTA 0 amount except
            ' MOVI29. Inserts yield no result set, so the reader's only result is the final SELECT
            ' of the counter.
            dr = cmd.ExecuteReader
            Dim msgReturn As String = ""
            Dim cantidad As Long
            Try
                ' The result of Read is not checked. If no row came back, reading CONTADOR throws,
                ' and the whole run is rolled back by the outer Catch.
                dr.Read()
                ' CONTADOR counts the closures the outer cursor visited, which equals the number
                ' of entry headers inserted.
                cantidad = dr("CONTADOR")
            Catch ex As Exception
                ' Rethrowing hands the error to the outer Catch for the rollback, while this
                ' Finally still closes the reader first.
                Throw
            Finally
                ' The reader must be closed before Commit or Rollback, because SqlClient does not
                ' allow either while a reader is still open on the connection.
                dr.Close()
            End Try

            ' Zero means the filter matched no unposted closure, so the batch inserted nothing;
            ' the transaction is still committed below, with no rows written.
            If cantidad = 0 Then
                ' Line descriptions come from TIPOCIERRE 2 to 6 with dates in dd/mm/yyyy form, cut
                ' to 80 characters. For any other type the batch keeps the text from the previous
                ' closure, and leaves it NULL if that is the first closure.
                msgReturn = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion is a class-level flag that chooses between a message carrying
                ' the count and a generic one. For example, cantidad 3 gives "Se han Integrado 3
                ' Comprobantes...".
                If detalleDevolucion = True Then
                    msgReturn = "Se han Integrado " & cantidad & " Comprobantes..."
                Else
                    msgReturn = "Registros Generados..."
                End If
            End If

            ' Each committed entry has been balanced by the batch: any gap between the debit and
            ' credit totals is added to the last line of the smaller side. For example, debits of
            ' 1,000,000 against credits of 999,998 add 2 to the last credit line. If that side has
            ' no line at all, its marker stays NULL and the UPDATE changes nothing.
            myTrans.Commit()
            ' Returning from inside the Try still runs the outer Finally, so the connection is
            ' released after the commit.
            Return msgReturn
        Catch ex As Exception
            ' The full exception text is shown in a message box before the rollback, so the user
            ' sees the database error even though the caller only receives a generic string.
            MsgBox(ex.ToString)
            Try
                ' Passing the name given to BeginTransaction rolls back the whole transaction
                ' rather than a savepoint. If the failure happened before the transaction began,
                ' or the connection is already gone, this call throws and the inner Catch takes
                ' over.
                myTrans.Rollback("ProvisionMensual")
            Catch excInt As Exception
                ' Both paths after a failed rollback return the same error text. This check only
                ' decides whether the text is returned here or at the Return after the inner Try.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            ' Reached after a successful rollback, or when the rollback failed and the transaction
            ' had no usable connection; either way the caller gets the generic error text.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs on every exit, including after the Return statements, so the connection from
            ' ser.Abrir goes back through ser.Cerrar whether the run committed, rolled back or
            ' failed to roll back.
            ser.Cerrar(cnn)
        End Try


    End Function

End Class
End Namespace
