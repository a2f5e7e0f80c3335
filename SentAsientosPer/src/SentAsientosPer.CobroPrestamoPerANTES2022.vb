Imports System.Data.SqlClient
Imports BD.Serializador
Imports Funcion

Partial Public Class SentAsientosPer

#Region "CREADO 15-07-2022"

    ''' <summary>
    ''' Runs one T-SQL batch inside a transaction. For every loan-collection receipt that has not
    ''' been posted yet and matches the caller's filter, the batch writes a MOVIASIENTO header, its
    ''' MOVIASIENTODET debit and credit lines, and MOVIASIENTOMOVI rows that link each receipt
    ''' detail line to that header. condiciones is pasted verbatim into every WHERE clause, so it
    ''' must be empty or start with AND. It may only use aliases joined in every query (I, IDE, CO,
    ''' P, CL, S), because PC is absent from the rounding-adjustment branch. canDecimalesImporte is
    ''' inserted as a bare numeric literal. The method returns the processed-row count as text, or
    ''' "0".
    ''' </summary>
    Public Function CobroPrestamoPerANTES2022(ByVal condiciones As String, _
                                          ByVal codMonedaPrincipal As Long, _
                                          ByVal centroCosto As Long, _
                                          ByVal codSucursal As Long, _
                                          ByVal canDecimalesImporte As String, _
                                          ByVal codUsuario As Long, _
                                          ByVal codEmpresa As Long) As String

        ' Declared as String but assigned Long values, so the caller receives the count as text,
        ' such as "12", or "0" for no work and for every handled error.
        Dim returnValue As String
        '----------------------------------------------------
        ' SE DEFINE LA OBTENCION DE COTIZACION DE LA MONEDA PRINCIPAL
        '----------------------------------------------------
        ser.Abrir(sqlc)
        ' Starts a ReadCommitted local transaction, named CobroPrestamoPer, on the connection
        ' opened just above. The whole batch, including every INSERT it makes, runs inside this
        ' transaction, so nothing it writes is permanent until the Commit further down. The same
        ' name is passed to the Rollback in the Catch.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "CobroPrestamoPer")
        ' A SqlCommand on a connection with a pending local transaction must have that transaction
        ' assigned before it executes. Without these two assignments ExecuteReader throws
        ' InvalidOperationException instead of running the batch.
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        ' Everything from the quote lookup to the Commit is guarded here. An empty quote table, a
        ' bad literal in the batch or any SQL error lands in the outer Catch, which rolls back,
        ' shows the error and yields "0".
        Try
            ' The empty table created here is replaced on the next line by the table returned from
            ' the quote lookup.
            dt = New DataTable
            ' Looks up the main currency's quotes for today, passing the date as a
            ' culture-formatted short date string, and reads the result table named "Table". Only
            ' its first row is used. A result with no rows makes Rows(0) throw, which sends
            ' control to the outer Catch before any SQL has run.
            dt = funcion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            ' The cell is converted to text so it can be reshaped into an unquoted SQL numeric
            ' literal for @COTIZACION1P, declared NUMERIC(18,5) in the batch.
            Dim cotizacion1P As String = dt.Rows(0).Item("Cotizacion1venta")
            ' Thousands dots are stripped first, then the decimal comma becomes a dot: "1.234,56"
            ' turns into "1234,56" and then "1234.56", which SQL Server parses as a number. The
            ' order matters. Replacing the comma first would give "1.234.56", and the dot removal
            ' would then flatten it to "123456".
            cotizacion1P = cotizacion1P.Replace(".", "")
            cotizacion1P = cotizacion1P.Replace(",", ".")
            ' The second quote goes through the same two replacements and ends up in
            ' @COTIZACION2P. Both quotes are stored on every MOVIASIENTO header the batch creates,
            ' while the line amounts are converted with each receipt's own I.COTIZACION1.
            Dim cotizacion2P As String = dt.Rows(0).Item("Cotizacion2venta")
            cotizacion2P = cotizacion2P.Replace(".", "")
            cotizacion2P = cotizacion2P.Replace(",", ".")
            ' Holds the CONTADOR value read back from the batch. It stays 0 if the read fails, and
            ' the zero check after the reader then treats the run as having posted nothing.
            Dim resultado As Long

            sql = ""
            ' Amounts are converted with the receipt's I.COTIZACION1. COLUMNA 1 rows are debits:
            ' the receipt total, placed only on its lowest loan detail line so it appears once,
            ' plus interest and administrative-fee amounts. COLUMNA 2 credits the client with the
            ' receipt total less non-negative mora and punitorio when the receipt has one detail
            ' line, otherwise that line's IMPORTE, minus any rounding-adjustment sale. Interest,
            ' mora and punitorio credits split X into X/1.1 and X/11, which add back to X, so 220
            ' gives 200 and 20. A judicial amount of 1100 splits into 1000 and ROUND(1100/11,0) =
            ' 100.
            sql = " DECLARE @CODEMPRESA NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODUSUARIO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODSUCURSAL NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODASIENTO NUMERIC(25) " & vbCrLf & _
                  " DECLARE @CODMODULO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODSISTEMAS NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) " & vbCrLf & _
                  " DECLARE @COTIZACION1P NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @COTIZACION2P NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @FECHAASIENTO DATETIME " & vbCrLf & _
                  " DECLARE @CONTADOR NUMERIC(25) " & vbCrLf & _
                  " DECLARE @CONTADORCAN NUMERIC(25) " & vbCrLf & _
                  " DECLARE @CODCENTROCOSTO NUMERIC(9) " & vbCrLf & _
                  " DECLARE @CANDECIMALESIMPORTE NUMERIC(9) " & vbCrLf & _
                  " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @CODINGRESO NUMERIC(25) " & vbCrLf & _
                  " DECLARE @CODINGRESOANT NUMERIC(25) " & vbCrLf & _
                  " DECLARE @COLUMNA INT " & vbCrLf & _
                  " DECLARE @FECHAINGRESO DATETIME " & vbCrLf & _
                  " DECLARE @IMPORTE NUMERIC(18,5) " & vbCrLf & _
                  " DECLARE @CODPLANCUENTA NUMERIC(25) " & vbCrLf & _
                  " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf & _
                  " DECLARE @FECHAANTERIOR DATETIME " & vbCrLf & _
                  " DECLARE @COMENTARIOD CHAR(80) " & vbCrLf & _
                  " DECLARE @PRIMERO  INT " & vbCrLf & _
                  " DECLARE @FECHA DATETIME " & vbCrLf & _
                  " DECLARE @CODINGRESODET NUMERIC(18) " & vbCrLf & _
                  " DECLARE @NUMPRESTAMO CHAR(20) " & vbCrLf & _
                  " DECLARE @CLIENTE CHAR(100) " & vbCrLf & _
                  " DECLARE @CONCEPTOAJUSTEREDONDEO NUMERIC(25) " & vbCrLf & _
                  " SET @CONTADOR = 0 " & vbCrLf & _
                  " SET @CODSUCURSAL  = " & codSucursal & " " & vbCrLf & _
                  " SET @CODEMPRESA =   " & codEmpresa & " " & vbCrLf & _
                  " SET @CODUSUARIO =   " & codUsuario & " " & vbCrLf & _
                  " SET @CODCENTROCOSTO =   " & centroCosto & " " & vbCrLf & _
                  " SET @CANDECIMALESIMPORTE =  " & canDecimalesImporte & "  " & vbCrLf & _
                  " SET @CODMONEDAPRINCIPAL  = " & codMonedaPrincipal & " " & vbCrLf & _
                  " SET @COTIZACION1P = " & cotizacion1P & " " & vbCrLf & _
                  " SET @COTIZACION2P = " & cotizacion2P & " " & vbCrLf & _
                  " SET @CONCEPTOAJUSTEREDONDEO = (SELECT CONCEPTOAJUSTEREDONDEO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA =  " & codEmpresa & ") " & vbCrLf & _
                  " DECLARE COBROPRESTAMOPER CURSOR STATIC FOR " & vbCrLf & _
                  "  /* DEBE CAJA */  " & vbCrLf & _
                  " SELECT 1 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf & _
                  " CASE WHEN IDE.CODINGRESODET = (SELECT MIN(T.CODINGRESODET) FROM PRESTAMOCAJAINGRESODET T WHERE T.CODINGRESO = I.CODINGRESO AND T.CODPRESTAMO IS NOT NULL) THEN I.IMPORTE * I.COTIZACION1 ELSE 0 END AS IMPORTE,  " & vbCrLf & _
                  " CO.CODPLANCUENTA AS CODPLANCUENTA , " & vbCrLf & _
                  " PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf & _
                  " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf & _
                  " INNER JOIN (select MAX(codingreso) as codingreso from prestamocobro group by CODINGRESO) PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0  " & vbCrLf & _
                  condiciones & vbCrLf & _
                  " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /* DEBE INTERESES A DEVENGAR */  " & vbCrLf & _
                  " SELECT 1 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf & _
                  " (PC.INTERES * I.COTIZACION1)  AS IMPORTE, " & vbCrLf & _
                  " (SELECT CTAINTERESADEVENGAR  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf & _
                  " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf & _
                  " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf & _
                  " INNER JOIN PRESTAMOCOBRO PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0 " & vbCrLf & _
                  condiciones & vbCrLf & _
                  " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  "  -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /* DEBE INGRESOS NO DEVENGADOS (GADM)*/  " & vbCrLf & _
                  " SELECT 1 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf & _
                  " ISNULL((SELECT ROUND((GASTOADMINISTRATIVO * I.COTIZACION1),5) FROM PRESTAMODETALLE PD WHERE PD.CODPRESTAMO = PC.CODPRESTAMO AND PD.NUMCUOTA = PC.NUMCUOTA),0) AS IMPORTE, " & vbCrLf & _
                  " (SELECT pcc.CODPLANCUENTA  FROM PRESTAMOCONFIGURACION pco " & vbCrLf & _
                  " inner join PRESTAMOCAJACONCEPTO pcc on pcc.CODCONCEPTO = pco.CONCEPTOGASTOSADMINISTRATIVOS " & vbCrLf & _
                  " WHERE pco.CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf & _
                  " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf & _
                  " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf & _
                  " INNER JOIN PRESTAMOCOBRO PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0" & condiciones & "  " & vbCrLf & _
                  " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(VED.CODCONCEPTO)" & vbCrLf & _
                  " FROM PRESTAMOVENTASDETALLE VED " & vbCrLf & _
                  " INNER JOIN PRESTAMOVENTAS PC1 ON PC1.CODVENTA=VED.CODVENTA" & vbCrLf & _
                  " WHERE(PC1.CODINGRESO = I.CODINGRESO)" & vbCrLf & _
                  " AND VED.CODCONCEPTO= (SELECT pco.CONCEPTOGASTOSADMINISTRATIVOS FROM PRESTAMOCONFIGURACION pco " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO pcc on pcc.CODCONCEPTO = pco.CONCEPTOGASTOSADMINISTRATIVOS " & vbCrLf & _
                  " WHERE pco.CODEMPRESA = @CODEMPRESA))>0" & vbCrLf & _
                  "  -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /* HABER CLIENTES O DEUDORES POR PRESTAMOS */ " & vbCrLf & _
                  " SELECT 2 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf & _
                  " CASE  WHEN   " & vbCrLf & _
                  " (SELECT COUNT(CODINGRESO)FROM PRESTAMOCAJAINGRESODET T WHERE T.CODINGRESO = IDE.CODINGRESO)=1  THEN" & vbCrLf & _
                  " (I.IMPORTE - (case PC.MORA when ABS(pc.MORA) then pc.MORA else 0 end) " & vbCrLf & _
                  " - (case PC.PUNITORIO when ABS(pc.punitorio) then pc.punitorio else 0 end) ) * I.COTIZACION1  " & vbCrLf & _
                  " ELSE IDE.IMPORTE END " & vbCrLf & _
                  " - ISNULL(( SELECT MAX((PVD.PRECIOVENTABRUTO * PVD.CANTIDADVENTA))" & vbCrLf & _
                  " FROM PRESTAMOVENTAS PV  INNER JOIN PRESTAMOVENTASDETALLE PVD ON PV.CODVENTA=PVD.CODVENTA" & vbCrLf & _
                  " WHERE PVD.CODCONCEPTO = @CONCEPTOAJUSTEREDONDEO AND PV.CODINGRESO=I.CODINGRESO),0) AS IMPORTE,  " & vbCrLf & _
                  "  CL.CODPLANCUENTA AS CODPLANCUENTA,   PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, " & vbCrLf & _
                  "   RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf & _
                  " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf & _
                  " INNER JOIN (select MAX(codingreso) as codingreso, sum(mora) as mora, sum(punitorio) as punitorio from prestamocobro group by CODINGRESO) PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0  " & condiciones & "  " & vbCrLf & _
                  " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf & _
                  "UNION ALL" & vbCrLf & _
                  " /* HABER INTERESES COBRADOS O GANADOS(JUDICIALES) */ " & vbCrLf & _
                  " SELECT  " & vbCrLf & _
                  " 3 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf & _
                  " (SELECT  MAX(IMPORTE)- ROUND(MAX(IMPORTE/11),0) " & vbCrLf & _
                  " FROM PRESTAMOCAJAINGRESODET T WHERE T.CODINGRESO = IDE.CODINGRESO AND T.CODPRESTAMO IS NULL)IMPORTE, " & vbCrLf & _
                  " (SELECT CTAINGJUDICIALES FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA" & vbCrLf & _
                  " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf & _
                  " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf & _
                  " INNER JOIN (select MAX(codingreso) as codingreso, sum(mora) as mora, sum(punitorio) as punitorio from prestamocobro group by CODINGRESO) PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA   " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0" & condiciones & "  " & vbCrLf & _
                  " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf & _
                  " union all" & vbCrLf & _
                  " /*IVA HABER INTERESES COBRADOS O GANADOS (JUDICIALES)*/ " & vbCrLf & _
                  " SELECT  " & vbCrLf & _
                  " 4 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf & _
                  " (SELECT " & vbCrLf & _
                  " MAX(IMPORTE)- (MAX(IMPORTE)- ROUND(MAX(IMPORTE/11),0)) " & vbCrLf & _
                  " FROM PRESTAMOCAJAINGRESODET T WHERE T.CODINGRESO = IDE.CODINGRESO AND T.CODPRESTAMO IS NULL)IMPORTE, " & vbCrLf & _
                  " (SELECT CUENTADEBE FROM IVA WHERE CODEMPRESA = @CODEMPRESA AND PORCENTAJEIVA = 10) AS CODPLANCUENTA " & vbCrLf & _
                  " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf & _
                  " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf & _
                  " INNER JOIN (select MAX(codingreso) as codingreso, sum(mora) as mora, sum(punitorio) as punitorio from prestamocobro group by CODINGRESO) PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA   " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0" & condiciones & "  " & vbCrLf & _
                  " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  "   /* HABER OTROS INGRESOS (GADM) */  " & vbCrLf & _
                  "  -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT 5 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf & _
                  " ROUND(ISNULL((SELECT (GASTOADMINISTRATIVO * I.COTIZACION1) FROM PRESTAMODETALLE PD WHERE PD.CODPRESTAMO = PC.CODPRESTAMO AND PD.NUMCUOTA = PC.NUMCUOTA),0)/1.1,5) AS IMPORTE, " & vbCrLf & _
                  " (SELECT CTAGASTOSADMINISTRATIVOS FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf & _
                  " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf & _
                  " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf & _
                  " INNER JOIN PRESTAMOCOBRO PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0   " & condiciones & "  " & vbCrLf & _
                  " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(VED.CODCONCEPTO)" & vbCrLf & _
                  " FROM PRESTAMOVENTASDETALLE VED " & vbCrLf & _
                  " INNER JOIN PRESTAMOVENTAS PC1 ON PC1.CODVENTA=VED.CODVENTA" & vbCrLf & _
                  " WHERE(PC1.CODINGRESO = I.CODINGRESO)" & vbCrLf & _
                  " AND VED.CODCONCEPTO= (SELECT pco.CONCEPTOGASTOSADMINISTRATIVOS FROM PRESTAMOCONFIGURACION pco " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO pcc on pcc.CODCONCEPTO = pco.CONCEPTOGASTOSADMINISTRATIVOS " & vbCrLf & _
                  " WHERE pco.CODEMPRESA = @CODEMPRESA))>0" & vbCrLf & _
                  "  -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf & _
                  "/* IVA HABER OTROS INGRESOS (GADM) */  " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT 6 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf & _
                  " ROUND(ISNULL((SELECT (GASTOADMINISTRATIVO * I.COTIZACION1)-((GASTOADMINISTRATIVO * I.COTIZACION1)/1.1) FROM PRESTAMODETALLE PD WHERE PD.CODPRESTAMO = PC.CODPRESTAMO AND PD.NUMCUOTA = PC.NUMCUOTA),0),5) AS IMPORTE, " & vbCrLf & _
                  " (SELECT CUENTADEBE FROM IVA WHERE CODEMPRESA = @CODEMPRESA AND PORCENTAJEIVA = 10) AS CODPLANCUENTA " & vbCrLf & _
                  " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf & _
                  " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf & _
                  " INNER JOIN PRESTAMOCOBRO PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0  " & condiciones & "  " & vbCrLf & _
                  " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT COUNT(VED.CODCONCEPTO)" & vbCrLf & _
                  " FROM PRESTAMOVENTASDETALLE VED " & vbCrLf & _
                  " INNER JOIN PRESTAMOVENTAS PC1 ON PC1.CODVENTA=VED.CODVENTA" & vbCrLf & _
                  " WHERE(PC1.CODINGRESO = I.CODINGRESO)" & vbCrLf & _
                  " AND VED.CODCONCEPTO= (SELECT pco.CONCEPTOGASTOSADMINISTRATIVOS FROM PRESTAMOCONFIGURACION pco " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO pcc on pcc.CODCONCEPTO = pco.CONCEPTOGASTOSADMINISTRATIVOS " & vbCrLf & _
                  " WHERE pco.CODEMPRESA = @CODEMPRESA))>0" & vbCrLf & _
                  "  -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /* HABER INTERESES COBRADOS O GANADOS SIN IVA */ " & vbCrLf & _
                  " SELECT 7 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf & _
                  " (ROUND((PC.INTERES / 1.1),5) * I.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " (SELECT CTAINTERESCOBRADO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf & _
                  " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf & _
                  " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf & _
                  " INNER JOIN PRESTAMOCOBRO PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0  " & condiciones & "  " & vbCrLf & _
                  " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  "  -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " /* IVA HABER INTERESES COBRADOS */ " & vbCrLf & _
                  " SELECT 7 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf & _
                  " (ROUND((PC.INTERES / 11),5) * I.COTIZACION1) AS IMPORTE, " & vbCrLf & _
                  " (SELECT CUENTADEBE FROM IVA WHERE CODEMPRESA = @CODEMPRESA AND PORCENTAJEIVA = 10) AS CODPLANCUENTA " & vbCrLf & _
                  " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf & _
                  " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf & _
                  " INNER JOIN PRESTAMOCOBRO PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0  " & condiciones & "  " & vbCrLf & _
                  " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  "  -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf & _
                  " /* HABER IVA PUNITORIO+MORA */  " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT 8 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf & _
                  " ISNULL((SELECT (ROUND(PC.MORA/11,5) + ROUND(PC.PUNITORIO/11,5) ) *  I.COTIZACION1 FROM PRESTAMODETALLE PD WHERE PD.CODPRESTAMO = PC.CODPRESTAMO AND PD.NUMCUOTA = PC.NUMCUOTA),0) AS IMPORTE, " & vbCrLf & _
                  " (SELECT CUENTADEBE FROM IVA WHERE CODEMPRESA = @CODEMPRESA AND PORCENTAJEIVA = 10) AS CODPLANCUENTA " & vbCrLf & _
                  " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf & _
                  " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf & _
                  " INNER JOIN PRESTAMOCOBRO PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0  " & condiciones & "  " & vbCrLf & _
                  " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf & _
                  "  /* HABER INTERESES MORATORIOS S/IVA */  " & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT 8 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf & _
                  " ROUND((PC.MORA/1.1),5)  * I.COTIZACION1 AS IMPORTE," & vbCrLf & _
                  " (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf & _
                  " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf & _
                  " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf & _
                  " INNER JOIN (select MAX(codingreso) as codingreso, sum(mora) as mora, sum(punitorio) as punitorio from prestamocobro group by CODINGRESO) PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0   " & condiciones & "  " & vbCrLf & _
                  " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND PC.MORA > 0 " & vbCrLf & _
                  "   /* HABER INTERESES PUNITORIO S/IVA */  " & vbCrLf & _
                  " -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf & _
                  " UNION ALL " & vbCrLf & _
                  " SELECT 8 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf & _
                  " (  (case PC.PUNITORIO when ABS(pc.punitorio) then ROUND((PC.PUNITORIO/1.1),5) else 0 end) ) * I.COTIZACION1 AS IMPORTE," & vbCrLf & _
                  " (SELECT CTAINTERESPUNITORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf & _
                  " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf & _
                  " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf & _
                  " INNER JOIN (select MAX(codingreso) as codingreso, sum(mora) as mora, sum(punitorio) as punitorio from prestamocobro group by CODINGRESO) PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0  " & condiciones & "  " & vbCrLf & _
                  " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND PC.PUNITORIO > 0" & vbCrLf & _
                  " ------------------------------------------------------------------------------------------------------------------------------- " & vbCrLf & _
                  " UNION ALL" & vbCrLf & _
                  " /* AJUSTE POR REDONDEO */ " & vbCrLf & _
                  " SELECT 9 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf & _
                  " ISNULL(( SELECT MAX((PVD.PRECIOVENTABRUTO * PVD.CANTIDADVENTA))" & vbCrLf & _
                  " FROM PRESTAMOVENTAS PV " & vbCrLf & _
                  " INNER JOIN PRESTAMOVENTASDETALLE PVD ON PV.CODVENTA=PVD.CODVENTA" & vbCrLf & _
                  " WHERE PVD.CODCONCEPTO = @CONCEPTOAJUSTEREDONDEO AND PV.CODINGRESO=I.CODINGRESO),0) AS IMPORTE,  " & vbCrLf & _
                  " (SELECT CTAINGRESOAJUSTEREDONDEO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA," & vbCrLf & _
                  "   I.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf & _
                  " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf & _
                  " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0   " & condiciones & "  " & vbCrLf & _
                  " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  " ORDER BY I.FECHAINGRESO, PC.CODINGRESO, COLUMNA, CODPLANCUENTA " & vbCrLf & _
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0)  FROM MOVIASIENTO) " & vbCrLf & _
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
                  " SET @CODMODULO = (SELECT MAX(CODMODULO) FROM MODULOS WHERE DESMODULO = 'Préstamos Personales Cobrados' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf & _
                  " OPEN COBROPRESTAMOPER " & vbCrLf & _
                  " FETCH NEXT FROM COBROPRESTAMOPER INTO @COLUMNA, @FECHAINGRESO, @IMPORTE, @CODPLANCUENTA, @CODINGRESO, @NUMPRESTAMO, @CLIENTE  " & vbCrLf & _
                  " SET @PRIMERO = 0 " & vbCrLf & _
                  " SET @CODINGRESOANT = @CODINGRESO " & vbCrLf & _
                  " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  " SET @COMENTARIOD = 'Cobro de Préstamos Personales Nro. ' + RTRIM(@NUMPRESTAMO) + ' - ' + @CLIENTE " & vbCrLf & _
                  "   IF @CODINGRESOANT <> @CODINGRESO " & vbCrLf & _
                  "   BEGIN " & vbCrLf & _
                  "       SET @PRIMERO = 0 " & vbCrLf & _
                  "   END " & vbCrLf & _
                  "   IF @PRIMERO = 0 " & vbCrLf & _
                  "   BEGIN " & vbCrLf & _
                  "       SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
                  "       SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
                  "       INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
                  "       CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) " & vbCrLf & _
                  "       VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf & _
                  "       @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, @FECHAINGRESO, @COTIZACION1P, @COTIZACION2P, NULL) " & vbCrLf & _
                  "       SET @CODDETASIENTO = 1 " & vbCrLf & _
                  "       /*SET @COMENTARIOD = 'Cobro de Préstamos Personales del ' + CONVERT(VARCHAR(10), @FECHAINGRESO, 103) */ " & vbCrLf & _
                  "       DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf & _
                  "       SELECT IDE.CODINGRESO AS CODINGRESO, IDE.CODINGRESODET AS CODINGRESODET " & vbCrLf & _
                  "       FROM PRESTAMOCAJAINGRESODET IDE " & vbCrLf & _
                  "       INNER JOIN PRESTAMOCAJAINGRESOCAB I ON IDE.CODINGRESO = I.CODINGRESO " & vbCrLf & _
                  "       INNER JOIN PRESTAMOCOBRO PC ON PC.CODINGRESO = IDE.CODINGRESO " & vbCrLf & _
                  "       INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf & _
                  "       INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf & _
                  "       INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  "       INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  "       WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  "       AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0  " & condiciones & " " & vbCrLf & _
                  "       AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  "       AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  "       AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  "       AND (SELECT CTAINTERESMORATORIO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  "       AND PC.CODINGRESO = @CODINGRESO " & vbCrLf & _
                  "       GROUP BY IDE.CODINGRESO, IDE.CODINGRESODET " & vbCrLf & _
                  "       OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  "       FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODINGRESO, @CODINGRESODET  " & vbCrLf & _
                  "       WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  "       BEGIN " & vbCrLf & _
                  "           INSERT INTO MOVIASIENTOMOVI(CODINGRESO, CODINGRESODET, CODASIENTO) " & vbCrLf & _
                  "           VALUES(@CODINGRESO, @CODINGRESODET, @CODASIENTO) " & vbCrLf & _
                  "           FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODINGRESO, @CODINGRESODET  " & vbCrLf & _
                  "       END " & vbCrLf & _
                  "       CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  "       DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  "       SET @CODINGRESOANT = @CODINGRESO" & vbCrLf & _
                  "   END " & vbCrLf & _
                  "   IF @COLUMNA = 1 AND @IMPORTE > 0 " & vbCrLf & _
                  "   BEGIN " & vbCrLf & _
                  "       INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  "       VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, @IMPORTE, 0) " & vbCrLf & _
                  "       SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  "   END " & vbCrLf & _
                  "   IF @COLUMNA <> 1 AND @IMPORTE > 0 " & vbCrLf & _
                  "   BEGIN " & vbCrLf & _
                  "       INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
                  "       VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, @IMPORTE) " & vbCrLf & _
                  "       SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
                  "   END " & vbCrLf & _
                  "   SET @PRIMERO = @PRIMERO + 1 " & vbCrLf & _
                  "   SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
                  "   FETCH NEXT FROM COBROPRESTAMOPER INTO @COLUMNA, @FECHAINGRESO, @IMPORTE, @CODPLANCUENTA, @CODINGRESO, @NUMPRESTAMO, @CLIENTE   " & vbCrLf & _
                  " END " & vbCrLf & _
                  " CLOSE COBROPRESTAMOPER " & vbCrLf & _
                  " DEALLOCATE COBROPRESTAMOPER " & vbCrLf & _
                  " IF @CONTADOR > 0 " & vbCrLf & _
                  " BEGIN " & vbCrLf & _
                  "   DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf & _
                  "   SELECT IDE.CODINGRESO AS CODINGRESO, IDE.CODINGRESODET AS CODINGRESODET " & vbCrLf & _
                  "   FROM PRESTAMOCAJAINGRESODET IDE " & vbCrLf & _
                  "   INNER JOIN PRESTAMOCAJAINGRESOCAB I ON IDE.CODINGRESO = I.CODINGRESO  " & vbCrLf & _
                  "   INNER JOIN PRESTAMOCOBRO PC ON PC.CODINGRESO = IDE.CODINGRESO " & vbCrLf & _
                  "   INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf & _
                  "   INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf & _
                  "   INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                  "   INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
                  "   WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf & _
                  "   AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0  " & condiciones & " " & vbCrLf & _
                  "   AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  "   AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
                  "   AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  "   AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf & _
                  "   AND PC.CODINGRESO = @CODINGRESO " & vbCrLf & _
                  "   GROUP BY IDE.CODINGRESO, IDE.CODINGRESODET " & vbCrLf & _
                  "   OPEN CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  "   FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODINGRESO, @CODINGRESODET " & vbCrLf & _
                  "   WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                  "   BEGIN " & vbCrLf & _
                  "       INSERT INTO MOVIASIENTOMOVI(CODINGRESO, CODINGRESODET, CODASIENTO) " & vbCrLf & _
                  "       VALUES(@CODINGRESO, @CODINGRESODET, @CODASIENTO) " & vbCrLf & _
                  "       FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODINGRESO, @CODINGRESODET  " & vbCrLf & _
                  "   END " & vbCrLf & _
                  " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf & _
                  " SET @CODINGRESOANT = @CODINGRESO " & vbCrLf & _
                  " END " & vbCrLf & _
                  "" & vbCrLf & _
                  " SELECT @CONTADOR AS CONTADOR "
            ' The loop opens a new MOVIASIENTO header for the first fetched row, because @PRIMERO
            ' starts at 0, and again whenever CODINGRESO differs from @CODINGRESOANT. Header
            ' numbers continue from the highest CODASIENTO and NUMMOVIMIENTO in the whole
            ' MOVIASIENTO table, read once before the loop. Right after each header, the receipt's
            ' unlinked detail lines are linked to it in MOVIASIENTOMOVI, and @CODDETASIENTO
            ' restarts at 1. Each row with IMPORTE > 0 becomes a MOVIASIENTODET line, in
            ' IMPORTEDEBE for COLUMNA 1 and in IMPORTEHABER otherwise. Zero, negative or NULL
            ' amounts fail that test and write nothing.
            cmd.CommandText = sql
            ' CommandTimeout is measured in seconds, so 300000 lets the batch run for about 83
            ' hours before the client stops waiting. The cursors handle receipts row by row, so
            ' wide filters can run long.
            cmd.CommandTimeout = 300000
            ' ExecuteReader executes the whole batch, so every insert has already happened by the
            ' time the reader returns. After the main loop, and only when @CONTADOR > 0, the batch
            ' runs the linking cursor once more for the @CODINGRESO left by the last fetch. Its
            ' not-yet-linked filter keeps it from duplicating links the loop already wrote. The
            ' readable result is the closing SELECT @CONTADOR.
            dr = cmd.ExecuteReader
            ' An inner Try isolates the read. If there is no row or CONTADOR cannot be converted
            ' to Long, the exception is swallowed, resultado stays 0 and the zero-result path
            ' below is taken.
            Try
                ' Moves to the single row of the closing SELECT. The Boolean returned by Read is
                ' not checked, so an empty result surfaces as an exception from the next line,
                ' which the inner Catch absorbs.
                dr.Read()
                ' CONTADOR counts every row fetched from the main cursor, including rows skipped
                ' for a non-positive amount. It is therefore the number of candidate entry lines,
                ' not the number of MOVIASIENTODET rows written, and 0 means no receipt matched
                ' the filter.
                resultado = dr("CONTADOR")
            Catch ex As Exception
            Finally
                ' Closes the reader on both outcomes. The connection has to be free of an open
                ' reader before the transaction can be committed on it.
                dr.Close()
            End Try
            ' A zero count returns before the Commit line, so no commit is issued on this path.
            ' When the batch really found nothing it wrote nothing, because every insert sits
            ' inside the main loop or behind IF @CONTADOR > 0.
            If resultado = 0 Then
                returnValue = 0
                ' Returning from inside the Try still runs the Finally, so the connection is
                ' closed on this path too.
                Return returnValue
            End If

            ' Makes the headers, detail lines and MOVIASIENTOMOVI links permanent together. Once
            ' committed, the linked detail lines fail the not-yet-linked test, so a later call
            ' with the same filter no longer selects those receipts.
            myTrans.Commit()
            ' The Long count becomes the returned text, so a run that processed 12 cursor rows
            ' returns "12".
            returnValue = resultado
            Return returnValue

        Catch ex As Exception
            ' Rolls back by the name given at BeginTransaction, undoing every insert the batch
            ' made before the failure. This also runs when the failure happened before the batch
            ' executed, such as an empty quote table.
            Try
                myTrans.Rollback("CobroPrestamoPer")
            Catch ex2 As Exception
                ' If the rollback itself throws while the transaction still reports a connection,
                ' "0" is returned at once and the message box is skipped. When Connection is
                ' Nothing, execution falls through and the original error is shown.
                If myTrans.Connection IsNot Nothing Then
                    returnValue = 0
                    Return returnValue
                End If
            End Try
            ' Shows the full exception text, stack trace included, in a modal message box, so the
            ' call does not return until the user dismisses it.
            MsgBox(ex.ToString)
            ' An error is reported as "0", the same value as a run that found nothing, so the
            ' return value alone does not tell the two apart.
            returnValue = 0
        Finally
            ' Runs on every exit, including the Return statements inside the Try and the Catch, so
            ' the connection opened at the start is handed back to ser.Cerrar on each path.
            ser.Cerrar(sqlc)
        End Try
        ' Reached only from the Catch, after the rollback either succeeded or failed without a
        ' connection. returnValue is "0" here.
        Return returnValue
    End Function
#End Region

End Class
