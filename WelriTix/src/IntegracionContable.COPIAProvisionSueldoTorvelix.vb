Option Strict Off
Option Explicit On 
Imports BD
Imports System.Data.SqlClient

Namespace WelriTix
Partial Public Class IntegracionContable
#Region "PROVISION MENSUAL AGUINALDO TORVELIX"
    ''' <summary>
    ''' Each payroll closing in PROCESOCIERRE that has no MOVIASIENTOMOVI link becomes one
    ''' accounting asiento, all inside a single T-SQL batch. An outer cursor walks the closings and
    ''' an inner cursor yields the debe and haber lines. The batch then evens out rounding
    ''' differences, drops asientos that got no lines, and selects a counter. The VB side supplies
    ''' rates and parameters, runs the batch in a snapshot transaction, and turns the counter into
    ''' the returned message.
    ''' </summary>
    Public Function COPIAProvisionSueldoTorvelix(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesLiquidacion As String, ByVal Tipo As Byte) As String

        ' cont receives CONTADOR, the number of closings the outer cursor fetched, including
        ' closings whose asiento was later deleted for lack of lines.
        Dim cont As Long
        dt = New DataTable
        ' These are today's selling rates of the main currency. They are read before the Try, so a
        ' failed lookup or an empty table at Rows(0) raises to the caller instead of returning the
        ' error message.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        cotizacion1 = dt.Rows(0)("Cotizacion1venta")
        ' The text becomes a numeric literal by dropping dots and turning the comma into a dot,
        ' for example 7.250,75 becomes 7250.75. This assumes comma-decimal text.
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        cotizacion2 = dt.Rows(0)("Cotizacion2venta")
        ' The second rate is normalised the same way.
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        ' The batch declares all variables first. @CONTADOR starts at 0, @SUCURSAL is the
        ' company's branch with NUMSUCURSAL '001', @CENTROCOSTO is that branch's highest
        ' CODCENTRO, and @CODSISTEMAS is the highest CODSISTEMAS with NUMSISTEMAS '11'. The VB
        ' rates go into @COTIZACION1P and @COTIZACION2P, but each header row takes @COTIZACION1
        ' and @COTIZACION2 from the fetched closing. @CANDECIMALES becomes 0 for a currency whose
        ' DECIMALES is 0, and candecimalesimporte otherwise.
        sql = ""
        ' The outer cursor yields one row per CODCIERRE of the company. It keeps rows whose
        ' TIPOCIERRE is not 1, whose movement type has CODPLANCUENTAS, and whose closing has no
        ' MOVIASIENTOMOVI row, so a rerun skips integrated closings. condicionesLiquidacion is
        ' pasted verbatim into that WHERE clause and must be further conditions such as AND. Rows
        ' are ordered by FECHAHASTA then TIPOCIERRE. @CODASIENTO and @NUMMOVIMIENTO start at
        ' ISNULL(MAX,0)+1, so an empty MOVIASIENTO gives the first closing asiento 1 and each
        ' later closing the next number.
        sql = " DECLARE @CODCIERRE NUMERIC(18),@CODMONEDA NUMERIC(18) " & vbCrLf & _
              " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbCrLf & _
              " DECLARE @FECHADESDE DATETIME, @FECHAHASTA DATETIME " & vbCrLf & _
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
              " DECLARE @SUCURSAL NUMERIC(9) " & vbCrLf & _
              " DECLARE @ULTIMALINEADEBE NUMERIC(9), @ULTIMALINEAHABER NUMERIC(9), @DIFERENCIA NUMERIC(18,5) " & vbCrLf & _
              " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER  NUMERIC(18,5), @TIPOCIERRE INT, @CD INT, @CH INT " & vbCrLf & _
              " SET @CONTADOR = 0 " & vbCrLf & _
              " SET @EMPRESA = " & codEmpresa & " " & vbCrLf & _
              " SET @USUARIO = " & codUsuario & " " & vbCrLf & _
              " SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & vbCrLf & _
              " SET @MONEDAPRINCIPAL = " & codMonedaPrincipal & " " & vbCrLf & _
              " SET @COTIZACION1P = " & cotizacion1 & " " & vbCrLf & _
              " SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf & _
              " SET @SUCURSAL =  (SELECT CODSUCURSAL FROM SUCURSAL WHERE NUMSUCURSAL = '001' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " SET @CENTROCOSTO =  (SELECT MAX(CODCENTRO) FROM CENTROCOSTO WHERE CODSUCURSAL = @SUCURSAL) " & vbCrLf & _
              " /*LIQUIDACION DE SUELDO*/ " & vbCrLf & _
              " DECLARE CURSORLIQUIDACION CURSOR STATIC FOR " & vbCrLf & _
              " SELECT PC.CODCIERRE AS CODCIERRE, MAX(PC.TIPOCIERRE) AS TIPOCIERRE, " & vbCrLf & _
              " CAST(MAX(PC.FECHADESDE) AS DATETIME) AS FECHADESDE, " & vbCrLf & _
              " CAST(MAX(PC.FECHAHASTA) AS DATETIME) AS FECHAHASTA, " & vbCrLf & _
              " MAX(PC.CODMONEDA) AS CODMONEDA, " & vbCrLf & _
              " MAX(PC.COTIZACION1) AS COTIZACION1, " & vbCrLf & _
              " MAX(PC.COTIZACION2) AS COTIZACION2 " & vbCrLf & _
              " FROM PROCESOCIERRE PC " & vbCrLf & _
              " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON TM.CODTIPOMOV = PC.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODEMPRESA = @EMPRESA " & vbCrLf & _
              " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf & _
              " AND (SELECT COUNT(MA.CODCIERRESUELDO) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDO = PC.CODCIERRE) = 0 " & vbCrLf & _
              " " & condicionesLiquidacion & " " & vbCrLf & _
              " AND PC.TIPOCIERRE <> 1 " & vbCrLf & _
              " GROUP BY PC.CODCIERRE, PC.TIPOCIERRE " & vbCrLf & _
              " ORDER BY FECHAHASTA, PC.TIPOCIERRE " & vbCrLf & _
              " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
              " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
              " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '11' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " SET @CODMODULO = " & CodModulo & " " & vbCrLf & _
              " OPEN CURSORLIQUIDACION " & vbCrLf & _
              " FETCH NEXT FROM CURSORLIQUIDACION INTO @CODCIERRE, @TIPOCIERRE, @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2 " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
              " SET @SUMADEBE = 0 " & vbCrLf & _
              " SET @SUMAHABER = 0 " & vbCrLf & _
              " SET @DIFERENCIA = 0 " & vbCrLf & _
              " SET @CD = 0 " & vbCrLf & _
              " SET @CH = 0 " & vbCrLf & _
              " SET @ULTIMALINEADEBE = NULL " & vbCrLf & _
              " SET @ULTIMALINEAHABER = NULL " & vbCrLf & _
              " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf & _
              " IF @DECIMALES = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CANDECIMALES = 0 " & vbCrLf & _
              " END " & vbCrLf & _
              " ELSE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CANDECIMALES = @CANDECIMALESIMPORTE " & vbCrLf & _
              " END " & vbCrLf & _
              " /*MOVIASIENTO*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
              " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbCrLf & _
              " VALUES(@CODASIENTO,@SUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
              " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@CODMONEDA,@FECHAHASTA,@COTIZACION1,@COTIZACION2) " & vbCrLf & _
              " SET @CODDETASIENTO = 0 " & vbCrLf & _
              " IF @TIPOCIERRE = 2 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @COMENTARIOD = SUBSTRING('Provisión de Anticipo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf & _
              " SET @COMENTARIOH = SUBSTRING('Provisión de Anticipo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf & _
              " END " & vbCrLf & _
              " IF @TIPOCIERRE = 3 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @COMENTARIOD = SUBSTRING('Provisión de Salario del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf & _
              " SET @COMENTARIOH = SUBSTRING('Provisión de Salario del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf & _
              " END " & vbCrLf & _
              " IF @TIPOCIERRE = 4 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @COMENTARIOD = SUBSTRING('Provisión de Complemento del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf & _
              " SET @COMENTARIOH = SUBSTRING('Provisión de Complemento del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf & _
              " END " & vbCrLf & _
              " IF @TIPOCIERRE = 5 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @COMENTARIOD = SUBSTRING('Provisión de Aguinaldo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf & _
              " SET @COMENTARIOH = SUBSTRING('Provisión de Aguinaldo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf & _
              " END " & vbCrLf & _
              " IF @TIPOCIERRE = 6 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @COMENTARIOD = SUBSTRING('Provisión de Extraordinarios del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf & _
              " SET @COMENTARIOH = SUBSTRING('Provisión de Extraordinarios del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbCrLf & _
              " END " & vbCrLf & _
              " IF @TIPOCIERRE = 7 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @COMENTARIOD = SUBSTRING('Liq. de ' + (SELECT MAX(NOMBRE) + ' ' + MAX(APELLIDO) FROM PROCESOCIERRE P INNER JOIN EMPLEADO E ON P.CODEMPLEADO = E.CODEMPLEADO WHERE CODCIERRE = @CODCIERRE) + ' ' + (SELECT MAX(CONVERT(VARCHAR(10),FECHASALIDA,103)) FROM PROCESOCIERRE P INNER JOIN EMPLEADO E ON P.CODEMPLEADO = E.CODEMPLEADO WHERE CODCIERRE = @CODCIERRE)   ,1,80) " & vbCrLf & _
              " SET @COMENTARIOH = SUBSTRING('Liq. de ' + (SELECT MAX(NOMBRE) + ' ' + MAX(APELLIDO) FROM PROCESOCIERRE P INNER JOIN EMPLEADO E ON P.CODEMPLEADO = E.CODEMPLEADO WHERE CODCIERRE = @CODCIERRE) + ' ' + (SELECT MAX(CONVERT(VARCHAR(10),FECHASALIDA,103)) FROM PROCESOCIERRE P INNER JOIN EMPLEADO E ON P.CODEMPLEADO = E.CODEMPLEADO WHERE CODCIERRE = @CODCIERRE) ,1,80) " & vbCrLf & _
              " END " & vbCrLf & _
              " /*MOVIASIENTOMOVI*/ " & vbCrLf & _
              " INSERT INTO MOVIASIENTOMOVI(CODCIERRESUELDO, CODASIENTO) " & vbCrLf & _
              " VALUES(@CODCIERRE, @CODASIENTO) " & vbCrLf & _
              " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
              " /* Debe */ " & vbCrLf & _
              " SELECT 1 AS ORDEN, MAX(TM.CODPLANCUENTAS) AS CUENTA, " & vbCrLf & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf & _
              " - ISNULL((SELECT ROUND(SUM(ISNULL(C.IMPORTEMOV,0) * C.COTIZACION1),0) FROM PROCESOCIERRE C " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO MS ON MS.CODTIPOMOV = C.CODTIPOMOV " & vbCrLf & _
              " WHERE C.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND C.SUMARESTA = 0  AND C.CODTIPOSALARIO = 1 " & vbCrLf & _
              " AND MS.CODPLANCUENTAS = TM.CODPLANCUENTAS),0) /*-AUSENCIAS - REPOSO*/ " & vbCrLf & _
              " +  ISNULL((SELECT ROUND(SUM(ISNULL(C.IMPORTEMOV,0) * C.COTIZACION1),0) FROM PROCESOCIERRE C " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO MS ON MS.CODTIPOMOV = C.CODTIPOMOV " & vbCrLf & _
              " WHERE C.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND C.SUMARESTA = 1  AND C.CODTIPOSALARIO = 1 " & vbCrLf & _
              " AND MS.CODPLANCUENTAS = TM.CODPLANCUENTAS " & vbCrLf & _
              " AND C.CODTIPOMOV <> (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " AND MS.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Comisiones */ " & vbCrLf & _
              " AND C.CODTIPOMOV <> (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " AND C.CODTIPOMOV <> (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " AND C.CODTIPOMOV <> (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " ),0) /* OTROS MOVIMIENTOS QUE SUMAN Y QUE TENGAS LA CUENTA DE SUELDO*/ " & vbCrLf & _
              " AS IMPORTE " & vbCrLf & _
              " FROM PROCESOCIERRE PC " & vbCrLf & _
              " INNER JOIN EMPLEADO E ON PC.CODEMPLEADO = E.CODEMPLEADO " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODCIERRE = @CODCIERRE AND PC.CODTIPOSALARIO = 1 " & vbCrLf & _
              " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf & _
              " AND PC.CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Sueldos */ " & vbCrLf & _
              " GROUP BY TM.CODPLANCUENTAS " & vbCrLf & _
              " UNION ALL /*OTROS MOVIMIENTOS QUE SUMAN Y QUE TIENEN DIFERENTES CUENTAS*/ " & vbCrLf & _
              " SELECT 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf & _
              " FROM PROCESOCIERRE PC " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf & _
              " AND PC.SUMARESTA = 1 AND PC.CODTIPOSALARIO = 1 " & vbCrLf & _
              " AND TM.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Sueldos */ " & vbCrLf & _
              " AND TM.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Comisiones */ " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " GROUP BY TM.CODPLANCUENTAS " & vbCrLf & _
              " UNION ALL /*ADELANTO QUINCENAL*/ " & vbCrLf & _
              " SELECT 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf & _
              " FROM PROCESOCIERRE PC " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf & _
              " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 1 " & vbCrLf & _
              " AND PC.TIPOCIERRE = 2 " & vbCrLf & _
              " AND PC.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " GROUP BY TM.CODPLANCUENTAS /*" & vbCrLf & _
              " UNION ALL /*ADELANTO QUINCENAL anticipos de los asalariados*/ " & vbCrLf & _
              " SELECT 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf & _
              " FROM PROCESOCIERRE PC " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf & _
              " AND PC.SUMARESTA = 1  AND PC.CODTIPOSALARIO = 1 " & vbCrLf & _
              " AND PC.TIPOCIERRE = 2 " & vbCrLf & _
              " AND PC.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " GROUP BY TM.CODPLANCUENTAS*/ " & vbCrLf & _
              " UNION ALL /*Aguinaldo por Pagar*/ " & vbCrLf & _
              " SELECT 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf & _
              " - ISNULL((SELECT ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf & _
              " FROM PROCESOCIERRE PC " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 1 " & vbCrLf & _
              " AND PC.CODTIPOMOV = (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ " & vbCrLf & _
              " GROUP BY PC.CODCIERRE),0) " & vbCrLf & _
              " AS IMPORTE " & vbCrLf & _
              " FROM PROCESOCIERRE PC " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND TM.CUENTAPROVISION IS NOT NULL " & vbCrLf & _
              " AND PC.SUMARESTA = 1  AND PC.CODTIPOSALARIO = 1 " & vbCrLf & _
              " AND PC.CODTIPOMOV = (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " GROUP BY TM.CODPLANCUENTAS " & vbCrLf & _
              " UNION ALL /*Bonificacion Familiar por Pagar*/ " & vbCrLf & _
              " SELECT 1 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbCrLf & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf & _
              " FROM PROCESOCIERRE PC " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND TM.CUENTAPROVISION IS NOT NULL " & vbCrLf & _
              " AND PC.SUMARESTA = 1 AND PC.CODTIPOSALARIO = 1 " & vbCrLf & _
              " AND PC.CODTIPOMOV = (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " GROUP BY TM.CUENTAPROVISION " & vbCrLf & _
              " " & vbCrLf & _
              " UNION ALL /*OTROS MOV QUE TIENEN CUENTA DE PROVISION DE COMISIONES */ " & vbCrLf & _
              " " & vbCrLf & _
              " SELECT 1 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbCrLf & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf & _
              " - ISNULL((SELECT ROUND(SUM(ISNULL(PCC.IMPORTEMOV,0) * PCC.COTIZACION1),0) " & vbCrLf & _
              " FROM PROCESOCIERRE PCC " & vbCrLf & _
              " WHERE PCC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND PCC.SUMARESTA = 0 " & vbCrLf & _
              " AND PCC.CODTIPOMOV = (SELECT ISNULL(MOVI29,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " AND PCC.CODEMPLEADO IN(SELECT DISTINCT CC.CODEMPLEADO FROM PROCESOCIERRE CC WHERE CC.CODCIERRE = PCC.CODCIERRE " & vbCrLf & _
              " AND CC.CODTIPOSALARIO = 1 AND CC.CODTIPOMOV = PC.CODTIPOMOV) " & vbCrLf & _
              " GROUP BY PCC.CODCIERRE),0) AS IMPORTE " & vbCrLf & _
              " FROM PROCESOCIERRE PC " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND TM.CUENTAPROVISION IS NOT NULL  " & vbCrLf & _
              " AND PC.SUMARESTA = 1  AND PC.CODTIPOSALARIO = 1  " & vbCrLf & _
              " AND PC.CODTIPOMOV NOT IN (SELECT  MOVI7  FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*SUELDO */ " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT ISNULL(MOVI26,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Comisiones */ " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT ISNULL(MOVI27,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Servicios Personales */ " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT ISNULL(MOVI28,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Honorarios */ " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT ISNULL(MOVI4,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)  /*Bonificacion Familiar */ " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT ISNULL(MOVI6,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)   /*Aguinaldo*/ " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT ISNULL(MOVI15,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*ANTICIPOS*/ " & vbCrLf & _
              " /*AND (TM.CUENTAPROVISION = (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) " & vbCrLf & _
              " OR TM.CUENTAPROVISION = (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) " & vbCrLf & _
              " OR TM.CUENTAPROVISION = (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) " & vbCrLf & _
              " OR TM.CUENTAPROVISION = (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)))*/ " & vbCrLf & _
              " GROUP BY TM.CUENTAPROVISION, PC.CODTIPOMOV " & vbCrLf & _
              " " & vbCrLf & _
              " " & vbCrLf & _
              " UNION ALL /*APORTE PATRONAL*/ " & vbCrLf & _
              "  " & vbCrLf & _
              "  " & vbCrLf & _
              " SELECT 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf & _
              " ROUND(SUM(PC.NETO * 0.165 * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf & _
              " FROM PROCESOCIERRE PC " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf & _
              " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 1 AND PC.TIPOCIERRE <> 3" & vbCrLf & _
              " AND PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " GROUP BY TM.CODPLANCUENTAS " & vbCrLf & _
              " " & vbCrLf & _
              " UNION ALL  " & vbCrLf & _
              " /*APORTE PATRONAL  OTRO*/  " & vbCrLf & _
              "  " & vbCrLf & _
              " select " & vbCrLf & _
              " 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf & _
              " ROUND(SUM((PC.IMPORTEMOV/0.09) * 0.165 * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf & _
              " from PROCESOCIERRE  pc " & vbCrLf & _
              " inner join TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf & _
              " AND PC.SUMARESTA = 0 AND PC.CODTIPOSALARIO = 1 " & vbCrLf & _
              " AND PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) AND PC.TIPOCIERRE = 3 " & vbCrLf & _
              " GROUP BY TM.CODPLANCUENTAS " & vbCrLf & _
              "  " & vbCrLf & _
              " /* Haber */ " & vbCrLf & _
              " UNION ALL  /*Descuento por Adelanto de sueldo en Cierre de Sueldo */ " & vbCrLf & _
              " SELECT 2 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf & _
              " FROM PROCESOCIERRE PC " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf & _
              " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 1 " & vbCrLf & _
              " AND PC.TIPOCIERRE <> 2 " & vbCrLf & _
              " AND PC.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " GROUP BY TM.CODPLANCUENTAS " & vbCrLf & _
              " UNION ALL /*Otros Movimientos que restan*/ " & vbCrLf & _
              " SELECT 3 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbCrLf & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf & _
              " FROM PROCESOCIERRE PC " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND TM.CODPLANCUENTAS IS NOT NULL " & vbCrLf & _
              " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 1 " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)  /*Adelanto de Sueldo*/ " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*IPS*/ " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI1 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*SUSPENCION ASALARIADO*/ " & vbCrLf & _
              " /*AND TM.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Sueldos */ " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ */" & vbCrLf & _
              " GROUP BY TM.CODPLANCUENTAS " & vbCrLf & _
              " UNION ALL  /*Aporte IPS por Pagar CUANDO TIPO DE CIERRE ES DISTINTO A 3 */ " & vbCrLf & _
              "  " & vbCrLf & _
              "SELECT 4 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbCrLf & _
              " ROUND(SUM((PC.NETO * 0.255) * PC.COTIZACION1),0) AS IMPORTE " & vbCrLf & _
              " FROM PROCESOCIERRE PC " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND TM.CUENTAPROVISION IS NOT NULL " & vbCrLf & _
              " AND PC.SUMARESTA = 0 AND PC.CODTIPOSALARIO = 1 AND PC.TIPOCIERRE <> 3 " & vbCrLf & _
              " AND PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " GROUP BY TM.CUENTAPROVISION " & vbCrLf & _
              " " & vbCrLf & _
              " UNION ALL " & vbCrLf & _
              " /*Aporte IPS por Pagar CUANDO TIPO DE CIERRE ES IGUAL A 3 */ " & vbCrLf & _
              " select " & vbCrLf & _
              " 4 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbCrLf & _
              " ROUND((SUM((PC.IMPORTEMOV/0.09) * 0.255 * PC.COTIZACION1)),0) AS IMPORTE  " & vbCrLf & _
              " from PROCESOCIERRE  pc " & vbCrLf & _
              " inner join TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND TM.CUENTAPROVISION IS NOT NULL " & vbCrLf & _
              " AND PC.SUMARESTA = 0 AND PC.CODTIPOSALARIO = 1 " & vbCrLf & _
              " AND PC.CODTIPOMOV = (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) AND PC.TIPOCIERRE = 3 " & vbCrLf & _
              " GROUP BY  TM.CUENTAPROVISION " & vbCrLf & _
              "  " & vbCrLf & _
              "  " & vbCrLf & _
              "  " & vbCrLf & _
              " UNION ALL /*Sueldos por Pagar*/ " & vbCrLf & _
              " SELECT 7 AS ORDEN, (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) AS CUENTA, " & vbCrLf & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf & _
              " + ISNULL((SELECT ROUND(SUM(ISNULL(PCC.IMPORTEMOV,0) * PCC.COTIZACION1),0) " & vbCrLf & _
              " FROM PROCESOCIERRE PCC " & vbCrLf & _
              " WHERE PCC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND PCC.SUMARESTA =1  AND PCC.CODTIPOSALARIO = 1 " & vbCrLf & _
              " AND PCC.CODTIPOMOV <> (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " AND PCC.CODTIPOMOV <> (SELECT MOVI17 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*PRE AVISO*/ " & vbCrLf & _
              " AND PCC.CODTIPOMOV <> (SELECT MOVI16 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*INDEMNIZACION*/ " & vbCrLf & _
              " AND PCC.CODTIPOMOV <> (SELECT CODTIPOMOV FROM TIPOMOVIMIENTOSUELDO WHERE NUMTIPOMOV = 'VACAP' ) /*VACACIONES PROPORCIONAL*/ " & vbCrLf & _
              " AND PCC.CODTIPOMOV <> (SELECT MOVI5 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " /*AND PCC.CODTIPOMOV <> (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ */" & vbCrLf & _
              " AND PCC.CODEMPLEADO NOT IN(SELECT DISTINCT CC.CODEMPLEADO FROM PROCESOCIERRE CC WHERE CC.CODCIERRE = PCC.CODCIERRE " & vbCrLf & _
              " AND CC.CODTIPOSALARIO = 2 AND (CC.CODTIPOMOV = (SELECT ISNULL(MOVI26,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " OR CC.CODTIPOMOV = (SELECT ISNULL(MOVI28,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " OR CC.CODTIPOMOV = (SELECT ISNULL(MOVI27,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA))) " & vbCrLf & _
              " GROUP BY PCC.CODCIERRE),0)" & vbCrLf & _
              " - ISNULL((SELECT ROUND(SUM(ISNULL(PCC.IMPORTEMOV,0) * PCC.COTIZACION1),0) " & vbCrLf & _
              " FROM PROCESOCIERRE PCC " & vbCrLf & _
              " WHERE PCC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND PCC.SUMARESTA = 0  AND PCC.CODTIPOSALARIO = 1 " & vbCrLf & _
              " /*AND PCC.CODTIPOMOV <> (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ */" & vbCrLf & _
              " AND PCC.CODEMPLEADO NOT IN(SELECT DISTINCT CC.CODEMPLEADO FROM PROCESOCIERRE CC WHERE CC.CODCIERRE = PCC.CODCIERRE " & vbCrLf & _
              " AND CC.CODTIPOSALARIO = 2 AND (CC.CODTIPOMOV = (SELECT ISNULL(MOVI26,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " OR CC.CODTIPOMOV = (SELECT ISNULL(MOVI28,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " OR CC.CODTIPOMOV = (SELECT ISNULL(MOVI27,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA))) " & vbCrLf & _
              " GROUP BY PCC.CODCIERRE),0)  AS IMPORTE " & vbCrLf & _
              " FROM PROCESOCIERRE PC " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND PC.SUMARESTA = 1  AND PC.CODTIPOSALARIO = 1 " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT ISNULL(MOVI26,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Comisiones */ " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT ISNULL(MOVI27,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Servicios Personales */ " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT ISNULL(MOVI28,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Honorarios */ " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT ISNULL(MOVI4,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)  /*Bonificacion Familiar */ " & vbCrLf & _
              " AND PC.CODTIPOMOV <> (SELECT ISNULL(MOVI6,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)   /*Aguinaldo*/ " & vbCrLf & _
              " /*AND PC.CODTIPOMOV <> (SELECT ISNULL(MOVI15,0) FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)*//*anticipos*/ " & vbCrLf & _
              " /*AND TM.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Aguinaldo no declarado */ */" & vbCrLf & _
              " GROUP BY PC.CODCIERRE " & vbCrLf & _
              "  " & vbCrLf & _
              "  " & vbCrLf & _
              " UNION ALL /*Aguinaldo por Pagar*/ " & vbCrLf & _
              " SELECT 8 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbCrLf & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbCrLf & _
              " AS IMPORTE " & vbCrLf & _
              " FROM PROCESOCIERRE PC " & vbCrLf & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbCrLf & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbCrLf & _
              " AND TM.CUENTAPROVISION IS NOT NULL " & vbCrLf & _
              " AND PC.SUMARESTA = 1 AND PC.CODTIPOSALARIO = 1 " & vbCrLf & _
              " AND PC.CODTIPOMOV = (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbCrLf & _
              " GROUP BY TM.CUENTAPROVISION " & vbCrLf & _
              " ORDER BY ORDEN " & vbCrLf & _
              " OPEN CURSORDETALLE " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf & _
              " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " IF @ORDEN = 1 AND @IMPORTE > 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " SET @ULTIMALINEADEBE =  @CODDETASIENTO " & vbCrLf & _
              " SET @SUMADEBE =  @SUMADEBE + @IMPORTE " & vbCrLf & _
              " /*MoviAsientoDet Debe */ " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, @IMPORTE, 0) " & vbCrLf & _
              " SET @CD = @CD + 1 " & vbCrLf & _
              " END " & vbCrLf & _
              " IF @ORDEN <> 1 AND @IMPORTE > 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
              " SET @ULTIMALINEAHABER =  @CODDETASIENTO " & vbCrLf & _
              " SET @SUMAHABER =  @SUMAHABER + @IMPORTE " & vbCrLf & _
              " /*MoviAsientoDet Haber */ " & vbCrLf & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
              " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, @IMPORTE) " & vbCrLf & _
              " SET @CH = @CH + 1 " & vbCrLf & _
              " END " & vbCrLf & _
              " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORDETALLE " & vbCrLf & _
              " DEALLOCATE CURSORDETALLE " & vbCrLf & _
              " IF @SUMADEBE > @SUMAHABER " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @DIFERENCIA = @SUMADEBE - @SUMAHABER " & vbCrLf & _
              " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA WHERE CODASIENTO = @CODASIENTO  AND CODDETASIENTO = @ULTIMALINEAHABER " & vbCrLf & _
              " END " & vbCrLf & _
              " IF @SUMAHABER > @SUMADEBE " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " SET @DIFERENCIA = @SUMAHABER - @SUMADEBE " & vbCrLf & _
              " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA WHERE CODASIENTO = @CODASIENTO  AND CODDETASIENTO = @ULTIMALINEADEBE " & vbCrLf & _
              " END " & vbCrLf & _
              " IF @CD = 0 AND @CH = 0 " & vbCrLf & _
              " BEGIN " & vbCrLf & _
              " DELETE FROM MOVIASIENTOMOVI WHERE CODASIENTO = @CODASIENTO " & vbCrLf & _
              " DELETE FROM MOVIASIENTODET WHERE CODASIENTO = @CODASIENTO " & vbCrLf & _
              " DELETE FROM MOVIASIENTO WHERE CODASIENTO = @CODASIENTO " & vbCrLf & _
              " END " & vbCrLf & _
              " SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
              " FETCH NEXT FROM CURSORLIQUIDACION INTO @CODCIERRE, @TIPOCIERRE, @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2 " & vbCrLf & _
              " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
              " END " & vbCrLf & _
              " CLOSE CURSORLIQUIDACION " & vbCrLf & _
              " DEALLOCATE CURSORLIQUIDACION " & vbCrLf & _
              " SELECT @CONTADOR AS CONTADOR " & vbCrLf

        ' Every exception from opening the connection through Commit lands in the Catch, which
        ' rolls back and returns the error message.
        Try

            ser = New BD.ABD
            ' The new SqlConnection is replaced by the one ser.Abrir returns, and both the
            ' transaction and the command use that returned connection.
            cnn = New SqlConnection
            cnn = ser.Abrir
            ' One named snapshot transaction covers every closing's inserts, updates and deletes,
            ' so a failure partway through leaves no asiento written. The MAX+1 numbers are also
            ' read inside it. Snapshot isolation must be enabled on the database.
            myTrans = cnn.BeginTransaction(System.Data.IsolationLevel.Snapshot, "ProvisionMensual")
            cmd.Connection = cnn
            ' cmd and myTrans are class-level objects. cmd.Transaction must be set because a
            ' command on a connection with a pending transaction has to be enlisted in it.
            cmd.Transaction = myTrans
            ' For each closing the batch inserts a MOVIASIENTO header dated @FECHAHASTA, then sets
            ' both comment texts by @TIPOCIERRE. Types 2 (anticipo) and 5 (aguinaldo) name the end
            ' date; types 3, 4 and 6 name the date range; type 7 names the employee and
            ' FECHASALIDA. Every text is cut to 80 characters. For any other type the comment
            ' variables are not set in that pass, so they keep the previous closing's text, or
            ' NULL on the first. The MOVIASIENTOMOVI link is inserted before the detail cursor
            ' opens.
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so 300000 is about 83 hours, for a batch that loops
            ' over every pending closing with many correlated subqueries each.
            cmd.CommandTimeout = 300000

            ' In the detail cursor, ORDEN chooses the side: 1 is debe, and every other value (2,
            ' 3, 4, 7, 8) is haber. ORDER BY ORDEN puts all debe lines first. A line is written
            ' only when @IMPORTE > 0, so zero, negative and NULL totals are skipped. Each written
            ' line takes the next CODDETASIENTO from 1, adds to @SUMADEBE or @SUMAHABER, and is
            ' remembered as the last line of its side.
            dr = cmd.ExecuteReader

            ' The salary debe row is the MOVI7 total on its account, minus deductions booked to
            ' that account, plus other additions on it. For example, 3000000 minus 200000 plus
            ' 100000 gives 2900000. Other debe rows come from other additions, the MOVI15 advance
            ' where the row's TIPOCIERRE is 2, MOVI6 less MOVI29, MOVI4, other provision accounts,
            ' and the MOVI8 share. That share is NETO x 0.165 x COTIZACION1, except for type 3
            ' rows, where the base is IMPORTEMOV / 0.09: 90000 at rate 1 gives 1000000, so 165000.
            ' All totals are rounded to 0 decimals.
            Dim rta As String = ""
            ' The haber rows are: ORDEN 2, the MOVI15 advance in closings other than type 2; ORDEN
            ' 3, the other deductions except MOVI15, MOVI8 and MOVI1; ORDEN 4, the MOVI8 amount
            ' payable on CUENTAPROVISION at 0.255 with the same base rule, so the 1000000 base
            ' gives 255000; ORDEN 7, salaries payable on the MOVI7 type's CUENTAPROVISION; and
            ' ORDEN 8, the MOVI6 amount on its CUENTAPROVISION.
            Try
                ' ORDEN 7 adds the closing's additions outside MOVI26, 27, 28, 4 and 6. It also
                ' adds further additions, excluding MOVI7, 16, 17, 5 and the VACAP type, and
                ' subtracts deductions; both of these parts are limited to employees with no
                ' CODTIPOSALARIO 2 row of MOVI26, 27 or 28. The inserts and cursors produce no
                ' result set, so the row read here comes from the final SELECT of @CONTADOR.
                dr.Read()
                ' After the detail cursor, any debe-haber difference is added to the last line of
                ' the smaller side: debe 1165000 against haber 1164998 adds 2 to the last haber
                ' line. If that side has no line, its remembered number is NULL and the UPDATE
                ' matches nothing. A closing with no lines at all (@CD and @CH both 0) has its
                ' header and link deleted, but @CODASIENTO still advances.
                cont = dr.Item("CONTADOR")
            Catch ex As Exception
                ' The exception is rethrown so a failed Read or a missing CONTADOR column reaches
                ' the outer Catch and is rolled back. The Finally closes the reader first.
                Throw
            Finally
                ' The reader has to be closed before Commit, because the connection cannot run
                ' anything else while a reader is open on it.
                dr.Close()
            End Try
            ' cont 0 means the outer cursor fetched no closing. detalleDevolucion, a class-level
            ' flag, decides whether the message includes the count, for example "Se han Integrado
            ' 3 Comprobantes...".
            If cont = 0 Then
                rta = "No existen comprobantes para la integración!"
            ElseIf detalleDevolucion Then
                rta = "Se han Integrado " & cont & " Comprobantes..."
            Else
                rta = "Registros Generados..."
            End If

            ' Commit comes after the counter was read, so the message reflects the same
            ' transaction that gets committed, and a Commit failure goes to the Catch.
            myTrans.Commit()
            COPIAProvisionSueldoTorvelix = rta

        Catch ex As Exception
            ' The full exception text is shown to the user before the rollback is attempted.
            MsgBox(ex.ToString)
            Try
                ' The rollback uses the name given in BeginTransaction. If myTrans is Nothing or
                ' the rollback throws, control goes to the nested Catch.
                myTrans.Rollback("ProvisionMensual")
            Catch ex2 As Exception

                ' This branch is reached only when Rollback itself threw. It and the following
                ' lines return the same error text.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    COPIAProvisionSueldoTorvelix = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                    Exit Function
                End If
            End Try
            COPIAProvisionSueldoTorvelix = "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
            Exit Function
        Finally
            ' This runs on every exit, including the Exit Function returns, and hands cnn to
            ' ser.Cerrar.
            ser.Cerrar(cnn)
        End Try
    End Function
#End Region
End Class
End Namespace
