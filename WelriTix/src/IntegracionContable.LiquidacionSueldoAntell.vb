Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.Math
Namespace WelriTix
Partial Public Class IntegracionContable

    ''' <summary>
    ''' Turns each pending payroll closing (the PROCESOCIERRE rows sharing one CODCIERRE) into one
    ''' accounting entry and returns a status message. The quotation is read and embedded first. A
    ''' single T-SQL batch then posts every closing inside one snapshot transaction and returns how
    ''' many it posted, and that count chooses the message. condicionesLiquidacion is inserted only
    ''' into the closing selection, after "AND PC.TIPOCIERRE &lt;&gt; 1", so it decides which
    ''' closings are posted but not which movements of a closing are summed. It has to be empty or
    ''' start with AND.
    ''' </summary>
    Public Function LiquidacionSueldoAntell(ByVal codEmpresa As Int64, ByVal codUsuario As Int64, ByVal CodModulo As Int64, _
    ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Int64, ByVal CodSucursal As Int64, ByVal CodCentroCosto As Int64, _
    ByVal condicionesLiquidacion As String, ByVal Tipo As Byte) As String

        dt = New DataTable
        ' Today's quotation, asked for with the date as short-date text. The first row of "Table"
        ' is read outside the Try, so an empty result reaches the caller as an exception.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
        ' Normalises the text to a T-SQL numeric literal: dots are removed as thousands separators
        ' and the comma becomes the decimal point, e.g. "7.125,50" → "7125,50" → "7125.50".
        cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' Same for the second quotation. Both only set @COTIZACION1P and @COTIZACION2P; every
        ' amount in the entry uses the COTIZACION1 stored on each movement instead.
        cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")
        ' For each closing, the batch inserts a MOVIASIENTO header dated with the latest FECHAPAGO
        ' of the LIQUIDACIONFORMAPAGO rows sharing the closing's CODPAGO (NULL when there are
        ' none). It then inserts a MOVIASIENTOMOVI row tying CODCIERRE to the entry, which is what
        ' drops the closing from later runs; writing it before the details changes nothing, since
        ' the detail queries filter only on @CODCIERRE. Line comments follow TIPOCIERRE 2 to 7,
        ' with dates as dd/mm/yyyy (style 103). The 80-character cut comes before the ' / Cierre:
        ' ' suffix, and the VARCHAR(100) variables cap the total. Other TIPOCIERRE values set no
        ' comment and keep the previous closing's text, or NULL.
        sql = ""

        ' @CENTROCOSTO is set from the argument and then overwritten by MAX(CODCENTRO) of the
        ' company's branch with NUMSUCURSAL '001', which is NULL when that branch has no cost
        ' center. The STATIC outer cursor gives one row per CODCIERRE of the company that has
        ' TIPOCIERRE other than 1, no MOVIASIENTOMOVI row yet, and at least one movement whose
        ' type has a CUENTAPROVISION. It is ordered by latest FECHAHASTA, then CODCIERRE.
        ' @CODASIENTO and @NUMMOVIMIENTO start at MAX + 1 of MOVIASIENTO and rise by one per
        ' closing, so with a current maximum of 90, three closings get 91, 92 and 93.
        sql = " DECLARE @CODCIERRE NUMERIC(18),@CODMONEDA NUMERIC(18) " & vbNewLine & _
              " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " & vbNewLine & _
              " DECLARE @FECHADESDE DATETIME, @FECHAHASTA DATETIME " & vbNewLine & _
              " DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbNewLine & _
              " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbNewLine & _
              " DECLARE @CENTROCOSTO NUMERIC(18) " & vbNewLine & _
              " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " & vbNewLine & _
              " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbNewLine & _
              " DECLARE @CODASIENTO NUMERIC(18) " & vbNewLine & _
              " DECLARE @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " & vbNewLine & _
              " DECLARE @MONEDAPRINCIPAL NUMERIC(18) " & vbNewLine & _
              " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbNewLine & _
              " DECLARE @CODSISTEMAS NUMERIC(18) " & vbNewLine & _
              " DECLARE @CODMODULO NUMERIC(18) " & vbNewLine & _
              " DECLARE @CODDETASIENTO NUMERIC(18) " & vbNewLine & _
              " DECLARE @CUENTA NUMERIC(18) " & vbNewLine & _
              " DECLARE @IMPORTE NUMERIC(18,5) " & vbNewLine & _
              " DECLARE @CONTADOR NUMERIC(18) " & vbNewLine & _
              " DECLARE @ORDEN INT " & vbNewLine & _
              " DECLARE @SUCURSAL NUMERIC(9) " & vbNewLine & _
              " DECLARE @ULTIMALINEADEBE NUMERIC(9), @ULTIMALINEAHABER NUMERIC(9), @DIFERENCIA NUMERIC(18,5) " & vbNewLine & _
              " DECLARE @SUMADEBE NUMERIC(18,5), @SUMAHABER  NUMERIC(18,5), @FECHAASIENTO DATETIME, @TIPOCIERRE INT " & vbNewLine & _
              " DECLARE @NOMBRE VARCHAR(100) " & vbNewLine & _
              " SET @CONTADOR = 0 " & vbNewLine & _
              " SET @EMPRESA = " & codEmpresa & " " & vbNewLine & _
              " SET @USUARIO =  " & codUsuario & " " & vbNewLine & _
              " SET @CENTROCOSTO = " & CodCentroCosto & " " & vbNewLine & _
              " SET @CANDECIMALESIMPORTE = " & candecimalesimporte & " " & vbNewLine & _
              " SET @MONEDAPRINCIPAL = " & codMonedaPrincipal & " " & vbNewLine & _
              " SET @COTIZACION1P = " & cotizacion1 & " " & vbNewLine & _
              " SET @COTIZACION2P = " & cotizacion2 & " " & vbNewLine & _
              " SET @SUCURSAL =  (SELECT CODSUCURSAL FROM SUCURSAL WHERE NUMSUCURSAL = '001' AND CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " SET @CENTROCOSTO =  (SELECT MAX(CODCENTRO) FROM CENTROCOSTO WHERE CODSUCURSAL = @SUCURSAL) " & vbNewLine & _
              " /*LIQUIDACION DE SUELDO*/ " & vbNewLine & _
              " DECLARE CURSORLIQUIDACION CURSOR STATIC FOR " & vbNewLine & _
              " SELECT PC.CODCIERRE AS CODCIERRE, MAX(PC.TIPOCIERRE) AS TIPOCIERRE, " & vbNewLine & _
              " CAST(MAX(PC.FECHADESDE) AS DATETIME) AS FECHADESDE, " & vbNewLine & _
              " CAST(MAX(PC.FECHAHASTA) AS DATETIME) AS FECHAHASTA, " & vbNewLine & _
              " MAX(PC.CODMONEDA) AS CODMONEDA, " & vbNewLine & _
              " MAX(PC.COTIZACION1) AS COTIZACION1, " & vbNewLine & _
              " MAX(PC.COTIZACION2) AS COTIZACION2 " & vbNewLine & _
              " FROM PROCESOCIERRE PC " & vbNewLine & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON TM.CODTIPOMOV = PC.CODTIPOMOV " & vbNewLine & _
              " WHERE PC.CODEMPRESA = @EMPRESA " & vbNewLine & _
              " AND TM.CUENTAPROVISION IS NOT NULL " & vbNewLine & _
              " AND (SELECT COUNT(MA.CODCIERRESUELDOLIQ) FROM MOVIASIENTOMOVI MA WHERE MA.CODCIERRESUELDOLIQ = PC.CODCIERRE) = 0 " & vbNewLine & _
              " AND PC.TIPOCIERRE <> 1 " & vbNewLine & _
              " " & condicionesLiquidacion & " " & vbNewLine & _
              " GROUP BY PC.CODCIERRE " & vbNewLine & _
              " ORDER BY FECHAHASTA, CODCIERRE " & vbNewLine & _
              "" & vbNewLine & _
              " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbNewLine & _
              " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbNewLine & _
              " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '11' AND CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " SET @CODMODULO =  " & CodModulo & " " & vbNewLine & _
              " OPEN CURSORLIQUIDACION " & vbNewLine & _
              " FETCH NEXT FROM CURSORLIQUIDACION INTO @CODCIERRE, @TIPOCIERRE, @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2 " & vbNewLine & _
              " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @CONTADOR = @CONTADOR + 1 " & vbNewLine & _
              " SET @SUMADEBE = 0 " & vbNewLine & _
              " SET @SUMAHABER = 0 " & vbNewLine & _
              " SET @DIFERENCIA = 0 " & vbNewLine & _
              " SET @ULTIMALINEADEBE = NULL " & vbNewLine & _
              " SET @ULTIMALINEAHABER = NULL " & vbNewLine & _
              " SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbNewLine & _
              " IF @DECIMALES = 0 " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @CANDECIMALES = 0 " & vbNewLine & _
              " END " & vbNewLine & _
              " ELSE " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @CANDECIMALES = @CANDECIMALESIMPORTE " & vbNewLine & _
              " END " & vbNewLine & _
              " SET @FECHAASIENTO = (SELECT MAX(FP.FECHAPAGO) " & vbNewLine & _
              " FROM PROCESOCIERRE PC INNER JOIN LIQUIDACIONFORMAPAGO FP ON  PC.CODPAGO = FP.CODPAGO " & vbNewLine & _
              " WHERE PC.CODCIERRE = @CODCIERRE) " & vbNewLine & _
              " /*MOVIASIENTO*/ " & vbNewLine & _
              " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbNewLine & _
              " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " & vbNewLine & _
              " VALUES(@CODASIENTO,@SUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbNewLine & _
              " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@CODMONEDA,@FECHAASIENTO,@COTIZACION1,@COTIZACION2) " & vbNewLine & _
              " SET @CODDETASIENTO = 0 " & vbNewLine & _
              " IF @TIPOCIERRE = 2 " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @COMENTARIOD = SUBSTRING('Liquidación de Anticipo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) + ' / Cierre: ' + CAST(@CODCIERRE AS VARCHAR) " & vbNewLine & _
              " SET @COMENTARIOH = SUBSTRING('Liquidación de Anticipo del '  + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80) " & vbNewLine & _
              " END " & vbNewLine & _
              " IF @TIPOCIERRE = 3 " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @COMENTARIOD = SUBSTRING('Liquidación de Salario del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80)  + ' / Cierre: ' + CAST(@CODCIERRE AS VARCHAR) " & vbNewLine & _
              " SET @COMENTARIOH = SUBSTRING('Liquidación de Salario del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80)  + ' / Cierre: ' + CAST(@CODCIERRE AS VARCHAR)  " & vbNewLine & _
              " END " & vbNewLine & _
              " IF @TIPOCIERRE = 4 " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @COMENTARIOD = SUBSTRING('Liquidación de Complemento del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80)  + ' / Cierre: ' + CAST(@CODCIERRE AS VARCHAR)  " & vbNewLine & _
              " SET @COMENTARIOH = SUBSTRING('Liquidación de Complemento del ' + CONVERT(VARCHAR(10),@FECHADESDE,103) + ' al ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80)  + ' / Cierre: ' + CAST(@CODCIERRE AS VARCHAR)  " & vbNewLine & _
              " END " & vbNewLine & _
              " IF @TIPOCIERRE = 5 " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @COMENTARIOD = SUBSTRING('Liquidación de Aguinaldo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80)  + ' / Cierre: ' + CAST(@CODCIERRE AS VARCHAR)  " & vbNewLine & _
              " SET @COMENTARIOH = SUBSTRING('Liquidación de Aguinaldo del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80)  + ' / Cierre: ' + CAST(@CODCIERRE AS VARCHAR)  " & vbNewLine & _
              " END " & vbNewLine & _
              " IF @TIPOCIERRE = 6 " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @COMENTARIOD = SUBSTRING('Liquidación de Extraordinarios del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80)  + ' / Cierre: ' + CAST(@CODCIERRE AS VARCHAR)  " & vbNewLine & _
              " SET @COMENTARIOH = SUBSTRING('Liquidación de Extraordinarios del ' + CONVERT(VARCHAR(10),@FECHAHASTA,103),1,80)  + ' / Cierre: ' + CAST(@CODCIERRE AS VARCHAR)  " & vbNewLine & _
              " END " & vbNewLine & _
              " IF @TIPOCIERRE = 7 " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @NOMBRE =  (SELECT MAX(RTRIM(NOMBRE) + ' ' + RTRIM(APELLIDO)) FROM PROCESOCIERRE P INNER JOIN EMPLEADO EM ON EM.CODEMPLEADO = P.CODEMPLEADO WHERE P.CODCIERRE = @CODCIERRE )  " & vbNewLine & _
              " SET @COMENTARIOD = SUBSTRING('Liquidación de ' + RTRIM(@NOMBRE) ,1,80)   + ' / Cierre: ' + CAST(@CODCIERRE AS VARCHAR) " & vbNewLine & _
              " SET @COMENTARIOH = SUBSTRING('Liquidación de ' + RTRIM(@NOMBRE) ,1,80)   + ' / Cierre: ' + CAST(@CODCIERRE AS VARCHAR) " & vbNewLine & _
              " END " & vbNewLine & _
              " /*MOVIASIENTOMOVI*/ " & vbNewLine & _
              " INSERT INTO MOVIASIENTOMOVI(CODCIERRESUELDOLIQ, CODASIENTO) " & vbNewLine & _
              " VALUES(@CODCIERRE, @CODASIENTO) " & vbNewLine & _
              " DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbNewLine & _
              "" & vbNewLine & _
              " /* D E B E */ " & vbNewLine & _
              " /*ADELANTO QUINCENAL*/ " & vbNewLine & _
              " SELECT 1 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbNewLine & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbNewLine & _
              " FROM PROCESOCIERRE PC " & vbNewLine & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine & _
              " AND TM.CODPLANCUENTAS IS NOT NULL " & vbNewLine & _
              " AND PC.SUMARESTA = 1  AND PC.CODTIPOSALARIO = 2 " & vbNewLine & _
              " AND PC.TIPOCIERRE = 2 " & vbNewLine & _
              " AND (PC.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " OR PC.CODTIPOMOV = (SELECT MOVI30 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) )" & vbNewLine & _
              " GROUP BY TM.CODPLANCUENTAS " & vbNewLine & _
              "" & vbNewLine & _
              " UNION ALL  /*Comisiones por Pagar*/ " & vbNewLine & _
              " SELECT 1 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbNewLine & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbNewLine & _
              " - ISNULL((SELECT ROUND(SUM(ISNULL(PCC.IMPORTEMOV,0) * PCC.COTIZACION1),0) " & vbNewLine & _
              " FROM PROCESOCIERRE PCC " & vbNewLine & _
              " WHERE PCC.CODCIERRE = @CODCIERRE " & vbNewLine & _
              " AND PCC.SUMARESTA = 0  " & vbNewLine & _
              " AND PCC.CODTIPOMOV = (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " AND PCC.CODEMPLEADO IN(SELECT DISTINCT CC.CODEMPLEADO FROM PROCESOCIERRE CC WHERE CC.CODCIERRE = PCC.CODCIERRE " & vbNewLine & _
              " AND CC.CODTIPOMOV = PC.CODTIPOMOV) " & vbNewLine & _
              " GROUP BY PCC.CODCIERRE),0) " & vbNewLine & _
              " AS IMPORTE " & vbNewLine & _
              " FROM PROCESOCIERRE PC " & vbNewLine & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine & _
              " AND TM.CUENTAPROVISION IS NOT NULL " & vbNewLine & _
              " AND PC.SUMARESTA = 1 " & vbNewLine & _
              " AND PC.CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " GROUP BY TM.CUENTAPROVISION, PC.CODTIPOMOV " & vbNewLine & _
              "" & vbNewLine & _
              " UNION ALL /*Bonificacion Familiar por Pagar*/ " & vbNewLine & _
              " SELECT 1 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbNewLine & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbNewLine & _
              " AS IMPORTE " & vbNewLine & _
              " FROM PROCESOCIERRE PC " & vbNewLine & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine & _
              " AND TM.CUENTAPROVISION IS NOT NULL " & vbNewLine & _
              " AND PC.SUMARESTA = 1 " & vbNewLine & _
              " AND PC.CODTIPOMOV = (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " GROUP BY TM.CUENTAPROVISION " & vbNewLine & _
              "" & vbNewLine & _
              " UNION ALL /*Aguinaldo por Pagar*/ " & vbNewLine & _
              " SELECT 1 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbNewLine & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbNewLine & _
              " AS IMPORTE " & vbNewLine & _
              " FROM PROCESOCIERRE PC " & vbNewLine & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine & _
              " AND TM.CUENTAPROVISION IS NOT NULL " & vbNewLine & _
              " AND PC.SUMARESTA = 1 " & vbNewLine & _
              " AND PC.CODTIPOMOV = (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " GROUP BY TM.CUENTAPROVISION " & vbNewLine & _
              "" & vbNewLine & _
              " UNION ALL /*Honorarios por Pagar*/ " & vbNewLine & _
              " SELECT 1 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbNewLine & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbNewLine & _
              " - ISNULL((SELECT ROUND(SUM(ISNULL(PCC.IMPORTEMOV,0) * PCC.COTIZACION1),0) " & vbNewLine & _
              " FROM PROCESOCIERRE PCC " & vbNewLine & _
              " WHERE PCC.CODCIERRE = @CODCIERRE " & vbNewLine & _
              " AND PCC.SUMARESTA = 0  " & vbNewLine & _
              " AND PCC.CODTIPOMOV = (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " AND PCC.CODEMPLEADO IN(SELECT DISTINCT CC.CODEMPLEADO FROM PROCESOCIERRE CC WHERE CC.CODCIERRE = PCC.CODCIERRE " & vbNewLine & _
              " AND CC.CODTIPOMOV = PC.CODTIPOMOV) " & vbNewLine & _
              " GROUP BY PCC.CODCIERRE),0) " & vbNewLine & _
              " AS IMPORTE " & vbNewLine & _
              " FROM PROCESOCIERRE PC " & vbNewLine & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine & _
              " AND TM.CUENTAPROVISION IS NOT NULL " & vbNewLine & _
              " AND PC.SUMARESTA = 1 " & vbNewLine & _
              " AND PC.CODTIPOMOV = (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " GROUP BY TM.CUENTAPROVISION, PC.CODTIPOMOV " & vbNewLine & _
              "" & vbNewLine & _
              " UNION ALL /*Servicios Personales por Pagar*/ " & vbNewLine & _
              " SELECT 1 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbNewLine & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbNewLine & _
              " - ISNULL((SELECT ROUND(SUM(ISNULL(PCC.IMPORTEMOV,0) * PCC.COTIZACION1),0) " & vbNewLine & _
              " FROM PROCESOCIERRE PCC " & vbNewLine & _
              " WHERE PCC.CODCIERRE = @CODCIERRE " & vbNewLine & _
              " AND PCC.SUMARESTA = 0  " & vbNewLine & _
              " AND PCC.CODTIPOMOV = (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " AND PCC.CODEMPLEADO IN(SELECT DISTINCT CC.CODEMPLEADO FROM PROCESOCIERRE CC WHERE CC.CODCIERRE = PCC.CODCIERRE " & vbNewLine & _
              " AND CC.CODTIPOMOV = PC.CODTIPOMOV) " & vbNewLine & _
              " GROUP BY PCC.CODCIERRE),0) " & vbNewLine & _
              " AS IMPORTE " & vbNewLine & _
              " FROM PROCESOCIERRE PC " & vbNewLine & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine & _
              " AND TM.CUENTAPROVISION IS NOT NULL " & vbNewLine & _
              " AND PC.SUMARESTA = 1 " & vbNewLine & _
              " AND PC.CODTIPOMOV = (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " GROUP BY TM.CUENTAPROVISION, PC.CODTIPOMOV " & vbNewLine & _
              "" & vbNewLine & _
              " UNION ALL /*OTROS MOV QUE TIENEN CUENTA DE PROVISION DE COMISIONES */" & vbNewLine & _
              " SELECT 1 AS ORDEN, TM.CUENTAPROVISION AS CUENTA, " & vbNewLine & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbNewLine & _
              " - ISNULL((SELECT ROUND(SUM(ISNULL(PCC.IMPORTEMOV,0) * PCC.COTIZACION1),0) " & vbNewLine & _
              " FROM PROCESOCIERRE PCC " & vbNewLine & _
              " WHERE PCC.CODCIERRE = @CODCIERRE " & vbNewLine & _
              " AND PCC.SUMARESTA = 0 " & vbNewLine & _
              " AND PCC.CODTIPOMOV = (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " AND PCC.CODEMPLEADO IN(SELECT DISTINCT CC.CODEMPLEADO FROM PROCESOCIERRE CC WHERE CC.CODCIERRE = PCC.CODCIERRE " & vbNewLine & _
              " AND CC.CODTIPOMOV = PC.CODTIPOMOV) " & vbNewLine & _
              " GROUP BY PCC.CODCIERRE),0) AS IMPORTE " & vbNewLine & _
              " FROM PROCESOCIERRE PC " & vbNewLine & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine & _
              " AND TM.CUENTAPROVISION IS NOT NULL " & vbNewLine & _
              " AND PC.SUMARESTA = 1 " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Comisiones */ " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Servicios Personales */ " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Honorarios */ " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)  /*Bonificacion Familiar */ " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)   /*Aguinaldo*/ " & vbNewLine & _
              " AND (TM.CUENTAPROVISION = (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) " & vbNewLine

        ' The two payable-salaries rules post to the CUENTAPROVISION of the MOVI7 type: one for
        ' TIPOCIERRE outside 3 and 4, one for 3 and 4. Each adds the SUMARESTA 1, CODTIPOSALARIO 1
        ' movements not taken by the specific rules. It then subtracts the deductions other than
        ' MOVI29 of employees without a CODTIPOSALARIO 2 movement of type MOVI26, MOVI27 or
        ' MOVI28. Credits are ORDEN 2 for MOVI15 discounts outside TIPOCIERRE 2 and ORDEN 3 for
        ' other deductions, with those on the MOVI7 account going to CONPARAMETRO.CUENTATEMPORAL2.
        ' ORDEN 4 covers payment forms, summed unconverted and unrounded, with an 'EFE' account
        ' replaced by the company's 'CHE' account.
        sql = sql & _
              " OR TM.CUENTAPROVISION = (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) " & vbNewLine & _
              " OR TM.CUENTAPROVISION = (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) " & vbNewLine & _
              " OR TM.CUENTAPROVISION = (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA))) " & vbNewLine & _
              " GROUP BY TM.CUENTAPROVISION, PC.CODTIPOMOV " & vbNewLine & _
              "" & vbNewLine & _
              " UNION ALL /*Sueldos por Pagar*/ " & vbNewLine & _
              " SELECT 1 AS ORDEN, (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) AS CUENTA, " & vbNewLine & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbNewLine & _
              " - ISNULL((SELECT ROUND(SUM(ISNULL(PCC.IMPORTEMOV,0) * PCC.COTIZACION1),0) " & vbNewLine & _
              " FROM PROCESOCIERRE PCC " & vbNewLine & _
              " WHERE PCC.CODCIERRE = @CODCIERRE AND PCC.TIPOCIERRE NOT IN(3,4) " & vbNewLine & _
              " AND PCC.SUMARESTA = 0  AND PCC.CODTIPOSALARIO = 1 " & vbNewLine & _
              " AND PCC.CODTIPOMOV <> (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ " & vbNewLine & _
              " AND PCC.CODEMPLEADO NOT IN(SELECT DISTINCT CC.CODEMPLEADO FROM PROCESOCIERRE CC WHERE CC.CODCIERRE = PCC.CODCIERRE " & vbNewLine & _
              " AND CC.CODTIPOSALARIO = 2 AND (CC.CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " OR CC.CODTIPOMOV = (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " OR CC.CODTIPOMOV = (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA))) " & vbNewLine & _
              " GROUP BY PCC.CODCIERRE),0)  AS IMPORTE " & vbNewLine & _
              " FROM PROCESOCIERRE PC " & vbNewLine & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine & _
              " WHERE PC.CODCIERRE = @CODCIERRE AND PC.TIPOCIERRE NOT IN(3,4)" & vbNewLine & _
              " AND PC.SUMARESTA = 1  AND PC.CODTIPOSALARIO = 1 " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Comisiones */ " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Servicios Personales */ " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Honorarios */ " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)  /*Bonificacion Familiar */ " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)   /*Aguinaldo*/ " & vbNewLine & _
              " AND (TM.CUENTAPROVISION <> (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) " & vbNewLine & _
              " OR TM.CUENTAPROVISION IS NULL) " & vbNewLine & _
              " AND (TM.CUENTAPROVISION <> (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) " & vbNewLine & _
              " OR TM.CUENTAPROVISION IS NULL) " & vbNewLine & _
              " AND (TM.CUENTAPROVISION <> (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) " & vbNewLine & _
              " OR TM.CUENTAPROVISION IS NULL) " & vbNewLine & _
              " AND (TM.CUENTAPROVISION <> (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) " & vbNewLine & _
              " OR TM.CUENTAPROVISION IS NULL) " & vbNewLine & _
              " GROUP BY PC.CODCIERRE " & vbNewLine & _
              "" & vbNewLine & _
              " UNION ALL /*SUELDOS A PAGAR */" & vbNewLine & _
              " SELECT 1 AS ORDEN, (SELECT CUENTAPROVISION FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) AS CUENTA, " & vbNewLine & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) " & vbNewLine & _
              " - ISNULL((SELECT ROUND(SUM(ISNULL(PCC.IMPORTEMOV,0) * PCC.COTIZACION1),0) " & vbNewLine & _
              " FROM PROCESOCIERRE PCC " & vbNewLine & _
              " WHERE PCC.CODCIERRE = @CODCIERRE  AND PCC.TIPOCIERRE IN(3,4) " & vbNewLine & _
              " AND PCC.SUMARESTA = 0  AND PCC.CODTIPOSALARIO = 1 " & vbNewLine & _
              " AND PCC.CODTIPOMOV <> (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ " & vbNewLine & _
              " AND PCC.CODEMPLEADO NOT IN(SELECT DISTINCT CC.CODEMPLEADO FROM PROCESOCIERRE CC WHERE CC.CODCIERRE = PCC.CODCIERRE " & vbNewLine & _
              " AND CC.CODTIPOSALARIO = 2 AND (CC.CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " OR CC.CODTIPOMOV = (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " OR CC.CODTIPOMOV = (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA))) " & vbNewLine & _
              " GROUP BY PCC.CODCIERRE),0)  AS IMPORTE " & vbNewLine & _
              " FROM PROCESOCIERRE PC " & vbNewLine & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine & _
              " WHERE PC.CODCIERRE = @CODCIERRE AND PC.TIPOCIERRE IN(3,4)" & vbNewLine & _
              " AND PC.SUMARESTA = 1  AND PC.CODTIPOSALARIO = 1 " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Comisiones */ " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI27 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Servicios Personales */ " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI28 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*Honorarios */ " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI4 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)  /*Bonificacion Familiar */ " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI6 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)   /*Aguinaldo*/ " & vbNewLine & _
              " AND TM.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI26 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Aguinaldo no declarado */ " & vbNewLine & _
              " GROUP BY PC.CODCIERRE " & vbNewLine & _
              "" & vbNewLine & _
              " UNION ALL  /*Descuento por Adelanto de sueldo en Cierre de Sueldo */ " & vbNewLine & _
              " SELECT 2 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbNewLine & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbNewLine & _
              " FROM PROCESOCIERRE PC " & vbNewLine & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine & _
              " AND TM.CODPLANCUENTAS IS NOT NULL " & vbNewLine & _
              " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 2 " & vbNewLine & _
              " AND PC.TIPOCIERRE <> 2 " & vbNewLine & _
              " AND PC.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) " & vbNewLine & _
              " GROUP BY TM.CODPLANCUENTAS " & vbNewLine & _
              "" & vbNewLine & _
              " UNION ALL /*Otros Movimientos que restan*/ " & vbNewLine & _
              " SELECT 3 AS ORDEN, TM.CODPLANCUENTAS AS CUENTA, " & vbNewLine & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbNewLine & _
              " FROM PROCESOCIERRE PC " & vbNewLine & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine & _
              " AND TM.CODPLANCUENTAS IS NOT NULL " & vbNewLine & _
              " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 2 " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)  /*Adelanto de Sueldo*/ " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*IPS*/ " & vbNewLine & _
              " AND TM.CODPLANCUENTAS  <> (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Sueldos */ " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ " & vbNewLine & _
              " GROUP BY TM.CODPLANCUENTAS " & vbNewLine & _
              "" & vbNewLine & _
              " UNION ALL /*Movimientos que restan CREADO EL 07/11/2012*/  " & vbNewLine & _
              " " & vbNewLine & _
              " SELECT 3 AS ORDEN, " & vbNewLine & _
              " (SELECT CUENTATEMPORAL2 FROM CONPARAMETRO WHERE CODEMPRESA = @EMPRESA) AS CUENTA, " & vbNewLine & _
              " ROUND(SUM(ISNULL(PC.IMPORTEMOV,0) * PC.COTIZACION1),0) AS IMPORTE " & vbNewLine & _
              " FROM PROCESOCIERRE PC " & vbNewLine & _
              " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON PC.CODTIPOMOV = TM.CODTIPOMOV " & vbNewLine & _
              " WHERE PC.CODCIERRE = @CODCIERRE " & vbNewLine & _
              " AND TM.CODPLANCUENTAS IS NOT NULL " & vbNewLine & _
              " AND PC.SUMARESTA = 0  AND PC.CODTIPOSALARIO = 2 " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)  /*Adelanto de Sueldo*/ " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI8 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*IPS*/  " & vbNewLine & _
              " AND TM.CODPLANCUENTAS = (SELECT CODPLANCUENTAS FROM TIPOMOVIMIENTOSUELDO WHERE CODTIPOMOV = (SELECT MOVI7 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA)) /*Sueldos */ " & vbNewLine & _
              " AND PC.CODTIPOMOV <> (SELECT MOVI29 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) /*RETENCION DE IVA*/ " & vbNewLine & _
              " GROUP BY TM.CODPLANCUENTAS " & vbNewLine & _
              "" & vbNewLine & _
              " UNION ALL  /*Forma de Pago*/ " & vbNewLine & _
              " SELECT 4 AS ORDEN, " & vbNewLine & _
              " CASE WHEN MAX(TP.NUMTIPOPAGO) = 'EFE' " & vbNewLine & _
              " THEN (SELECT P.CODPLANCUENTA FROM TIPOPAGO P WHERE P.NUMTIPOPAGO = 'CHE' AND P.CODEMPRESA = MAX(TP.CODEMPRESA)) " & vbNewLine & _
              " ELSE TP.CODPLANCUENTA END AS CODPLANCUENTA, " & vbNewLine & _
              " SUM(FP.IMPORTE) AS IMPORTE " & vbNewLine & _
              " FROM LIQUIDACIONFORMAPAGO FP " & vbNewLine & _
              " INNER JOIN TIPOPAGO TP ON FP.CODTIPOPAGO = TP.CODTIPOPAGO " & vbNewLine & _
              " WHERE (SELECT MAX(CC.CODPAGO) FROM PROCESOCIERRE CC WHERE CC.CODCIERRE = @CODCIERRE) = FP.CODPAGO " & vbNewLine & _
              " GROUP BY TP.CODPLANCUENTA " & vbNewLine & _
              " ORDER BY ORDEN " & vbNewLine & _
              "" & vbNewLine & _
              " OPEN CURSORDETALLE " & vbNewLine & _
              " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbNewLine & _
              " WHILE @@FETCH_STATUS = 0 " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " IF @ORDEN = 1 AND @IMPORTE > 0 " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine & _
              " SET @ULTIMALINEADEBE =  @CODDETASIENTO " & vbNewLine & _
              " SET @SUMADEBE =  @SUMADEBE + @IMPORTE " & vbNewLine & _
              " /*MoviAsientoDet Debe */ " & vbNewLine & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine & _
              " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, @IMPORTE, 0) " & vbNewLine & _
              " END " & vbNewLine & _
              " IF @ORDEN <> 1 AND @IMPORTE > 0 " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbNewLine & _
              " SET @ULTIMALINEAHABER =  @CODDETASIENTO " & vbNewLine & _
              " SET @SUMAHABER =  @SUMAHABER + @IMPORTE " & vbNewLine & _
              " /*MoviAsientoDet Haber */ " & vbNewLine & _
              " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbNewLine & _
              " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, @IMPORTE) " & vbNewLine & _
              " END " & vbNewLine & _
              " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE " & vbNewLine & _
              " END " & vbNewLine & _
              " CLOSE CURSORDETALLE " & vbNewLine & _
              " DEALLOCATE CURSORDETALLE " & vbNewLine & _
              " IF @SUMADEBE > @SUMAHABER " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @DIFERENCIA = @SUMADEBE - @SUMAHABER " & vbNewLine & _
              " UPDATE MOVIASIENTODET SET IMPORTEHABER = IMPORTEHABER + @DIFERENCIA WHERE CODASIENTO = @CODASIENTO  AND CODDETASIENTO = @ULTIMALINEAHABER " & vbNewLine & _
              " END " & vbNewLine & _
              " IF @SUMAHABER > @SUMADEBE " & vbNewLine & _
              " BEGIN " & vbNewLine & _
              " SET @DIFERENCIA = @SUMAHABER - @SUMADEBE " & vbNewLine & _
              " UPDATE MOVIASIENTODET SET IMPORTEDEBE = IMPORTEDEBE + @DIFERENCIA WHERE CODASIENTO = @CODASIENTO  AND CODDETASIENTO = @ULTIMALINEADEBE " & vbNewLine & _
              " END " & vbNewLine & _
              " SET @CODASIENTO = @CODASIENTO + 1 " & vbNewLine & _
              " FETCH NEXT FROM CURSORLIQUIDACION INTO @CODCIERRE, @TIPOCIERRE, @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2 " & vbNewLine & _
              " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbNewLine & _
              " END " & vbNewLine & _
              " CLOSE CURSORLIQUIDACION " & vbNewLine & _
              " DEALLOCATE CURSORLIQUIDACION " & vbNewLine & _
              " SELECT @CONTADOR AS CONTADOR " & vbNewLine

        ' Runs the batch in its own transaction; any failure is shown to the user and comes back
        ' as the generic error text.
        Try

            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            ' Only the connection returned by ser.Abrir is used, and that reference goes to
            ' ser.Cerrar in the Finally.
            cnn = ser.Abrir
            ' Snapshot isolation works only when the database allows it; otherwise the first data
            ' access fails and the handler returns the error text. All closings of this run commit
            ' or roll back together, and "LiquiMensual" is the name later given to Rollback.
            myTrans = cnn.BeginTransaction(IsolationLevel.Snapshot, "LiquiMensual")
            cmd.Connection = cnn
            ' The command must carry the transaction, since SqlClient refuses to run a command on
            ' a connection whose pending local transaction is not assigned to it.
            cmd.Transaction = myTrans
            ' The debit rules (ORDEN 1) round each sum to whole units with ROUND(SUM(IMPORTEMOV *
            ' COTIZACION1), 0), so 1000.40 and 250.30 at quotation 1 give 1251. Advances post
            ' MOVI15 or MOVI30 movements of a TIPOCIERRE 2 closing to CODPLANCUENTAS. MOVI4 and
            ' MOVI6 post their plain sums to CUENTAPROVISION. MOVI26, MOVI27, MOVI28 and other
            ' types sharing the provision account of MOVI26 to MOVI29 subtract the MOVI29
            ' deductions (SUMARESTA 0) of employees holding that movement type, e.g. 5,000 minus
            ' 500 posts 4,500. Those rules group by account and movement type, so one account can
            ' get several lines.
            cmd.CommandText = sql
            ' The timeout is in seconds: 300000 gives about 83 hours (300000 / 3600).
            cmd.CommandTimeout = 300000
            ' A detail row is posted only when its amount is above zero, so zero, negative or NULL
            ' results are skipped. ORDEN 1 gives debit lines and any other order gives credit
            ' lines, numbered 1, 2, … per entry with debits first. Afterwards the sums are
            ' compared: debits of 1,500,001 against credits of 1,500,000 add 1 to the last credit
            ' line, and the reverse case adds to the last debit line. With no line on the side to
            ' adjust, the UPDATE matches nothing. The one result set is the final SELECT
            ' @CONTADOR.
            dr = cmd.ExecuteReader
            ' Receives CONTADOR, the number of closings posted.
            Dim codigoTemp As Int64
            Dim mensaje As String = ""
            Try
                dr.Read()
                ' The NUMERIC(18) count is converted to Int64.
                codigoTemp = CType(dr.Item("CONTADOR"), Int64)
            Catch ex As Exception
                ' The Finally below closes the reader before the exception reaches the outer
                ' handler and its rollback.
                Throw
            Finally
                ' The reader has to be closed before Commit; SqlClient does not commit while a
                ' reader is open on the connection.
                dr.Close()
            End Try

            ' Zero means no closing passed the selection; the commit below still runs, with
            ' nothing written.
            If codigoTemp = 0 Then
                mensaje = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion only chooses the wording: 4 closings give "Se han Integrado 4
                ' Comprobantes...", otherwise the generic text.
                If detalleDevolucion = True Then
                    mensaje = "Se han Integrado " & codigoTemp & " Comprobantes..."
                Else
                    mensaje = "Registros Generados..."
                End If
            End If
            ' Commit comes after the count was read, so a failure while reading still leaves
            ' everything to the rollback.
            myTrans.Commit()
            Return mensaje
        Catch ex As Exception
            ' The full exception is shown in a modal box while the transaction is still open.
            MsgBox(ex.ToString)
            Try
                ' Undoes every header, line, link and balancing update of this run. When no
                ' transaction was begun in this call, the rollback can throw, and the inner Catch
                ' absorbs that.
                myTrans.Rollback("LiquiMensual")
            Catch ex1 As Exception
                ' Both paths return the same text; this test only makes the return happen inside
                ' the Catch.
                If myTrans IsNot Nothing AndAlso myTrans.Connection IsNot Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally

            End Try
            ' Every failure inside the Try ends with this text, so the caller receives a message
            ' rather than an exception.
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs after each Return above, handing the connection from Abrir to Cerrar on success
            ' and on error.
            ser.Cerrar(cnn)
        End Try


    End Function

End Class
End Namespace
