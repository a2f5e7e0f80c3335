Imports System.Data.SqlClient
Imports Funcion
Imports BD

Partial Public Class SentAsientosPer



#Region "Recibir Prestamo Concedido Persona"
    ''' <summary>
    ''' Posts accounting entries for loan disbursement cash outflows (PRESTAMOCAJAEGRESO rows) not
    ''' yet linked in MOVIASIENTOMOVI, using two batches in one named transaction. The first batch
    ''' handles loans whose request has no PRESTAMOSOLICITUDDETALLE rows and builds the lines
    ''' itself. The second handles loans whose request has such rows and copies its lines from
    ''' FN_PROPUESTAENTREGAPRESTAMO. The two tests are COUNT = 0 and COUNT &gt; 0, so an outflow can
    ''' only qualify for one batch. condiciones is spliced verbatim into every WHERE clause and must
    ''' be empty or begin with AND.
    ''' </summary>
    Public Function EntregaPrestamoPer(ByVal condiciones As String, ByVal codMonedaPrincipal As Long, ByVal centroCosto As Long,
                                       ByVal codSucursal As Long, ByVal canDecimalesImporte As String, ByVal codUsuario As Long,
                                       ByVal codEmpresa As Long) As Long
        ' Receives the first batch's @CONTADOR, which counts fetched cursor rows (lines
        ' attempted), not entries.
        Dim contadorCabecera As Long
        ' Receives the second batch's @CONTADOR, which counts entries, one per outflow.
        Dim contadorDetalle As Long
        ' These quotation literals are used only by the first batch; the second batch takes each
        ' outflow's own currency and quotations.
        Dim cotizacion1Principal As String
        Dim cotizacion2Principal As String

        ' BeginTransaction needs sqlc open. sqlc, cmd, myTrans, dt, dr and sql are shared with the
        ' other method of this class, which opens, uses and closes them the same way, so calls
        ' must not overlap.
        ser.Abrir(sqlc)
        ' The same name is passed to Rollback in the handler; both batches run under this one
        ' transaction.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EntregaPrestamoPer")
        cmd.Connection = sqlc
        ' Both batches below reuse this cmd, so they run inside the same transaction and see each
        ' other's uncommitted inserts.
        cmd.Transaction = myTrans


        Try
            dt = New DataTable
            ' Reads today's principal-currency quotation. Only the first row is used, and an empty
            ' table makes Rows(0) throw into the outer handler.
            dt = funcion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            ' Turns the quotation text into a SQL literal by dropping "." and making "," the
            ' decimal point, e.g. "1.234,56" becomes "1234.56". The text must use "." only for
            ' grouping.
            cotizacion1Principal = dt.Rows(0)!Cotizacion1venta
            cotizacion1Principal = cotizacion1Principal.Replace(".", "")
            cotizacion1Principal = cotizacion1Principal.Replace(",", ".")
            ' Same conversion for the second quotation, which feeds @COTIZACION2P on each
            ' first-batch header.
            cotizacion2Principal = dt.Rows(0)!Cotizacion2venta
            cotizacion2Principal = cotizacion2Principal.Replace(".", "")
            cotizacion2Principal = cotizacion2Principal.Replace(",", ".")

            ' For each joined outflow row, the first batch's union yields one COLUMNA 1 debit and
            ' three COLUMNA 2 credits. The debit is (CAPITAL + INTERES) times the loan's
            ' COTIZACION1 on the client's account. The credits are (outflow IMPORTE minus
            ' GASTOADMINISTRATIVO) times the outflow's COTIZACION1 on the concept account, INTERES
            ' times the loan quotation on CTAINTERESADEVENGAR, and GASTOADMINISTRATIVO times the
            ' loan quotation on the account of the configured admin-expense concept. At quotation
            ' 1, capital 1000, interest 200, fee 50 and outflow 1000 give debit 1200 and credits
            ' 950, 200 and 50. Ordering by outflow, column and account puts the debit first.
            sql = ""
            ' @CODEGRESOANT holds the previous outflow, and a change resets @PRIMERO. The first
            ' row of each outflow inserts a header with MAX+1 codes, FECHAEGRESO as date and the
            ' principal currency and quotations, restarts line numbers at 1 and links that
            ' outflow. Each row with a positive amount then adds a debit (COLUMNA 1) or credit
            ' line, so a zero fee gives no fee line. Every line carries 'Préstamo Personal
            ' Concedido Nro. n - client' rebuilt from the current row. The inner cursor fetches
            ' into @CODEGRESO but filters on it, so the value stays on the same outflow. The
            ' example outflow adds 4 to @CONTADOR.
            sql = " DECLARE @CODEMPRESA NUMERIC(9) " + vbCrLf +
                  " DECLARE @CODUSUARIO NUMERIC(9) " + vbCrLf +
                  " DECLARE @CODSUCURSAL NUMERIC(9) " + vbCrLf +
                  " DECLARE @CODASIENTO NUMERIC(25) " + vbCrLf +
                  " DECLARE @CODMODULO NUMERIC(9) " + vbCrLf +
                  " DECLARE @CODSISTEMAS NUMERIC(9) " + vbCrLf +
                  " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) " + vbCrLf +
                  " DECLARE @COTIZACION1P NUMERIC(18,5) " + vbCrLf +
                  " DECLARE @COTIZACION2P NUMERIC(18,5) " + vbCrLf +
                  " DECLARE @FECHAASIENTO DATETIME " + vbCrLf +
                  " DECLARE @CONTADOR NUMERIC(25) " + vbCrLf +
                  " DECLARE @CODCENTROCOSTO NUMERIC(9) " + vbCrLf +
                  " DECLARE @CANDECIMALESIMPORTE NUMERIC(9) " + vbCrLf +
                  " DECLARE @NUMMOVIMIENTO NUMERIC(18) " + vbCrLf +
                  " DECLARE @CODEGRESO NUMERIC(25) " + vbCrLf +
                  " DECLARE @CODEGRESOANT NUMERIC(25) " + vbCrLf +
                  " DECLARE @COLUMNA INT " + vbCrLf +
                  " DECLARE @FECHAEGRESO DATETIME " + vbCrLf +
                  " DECLARE @IMPORTE NUMERIC(18,5) " + vbCrLf +
                  " DECLARE @CODPLANCUENTA NUMERIC(25) " + vbCrLf +
                  " DECLARE @CODDETASIENTO NUMERIC(18) " + vbCrLf +
                  " DECLARE @FECHAANTERIOR DATETIME " + vbCrLf +
                  " DECLARE @COMENTARIOD CHAR(80) " + vbCrLf +
                  " DECLARE @PRIMERO  INT " + vbCrLf +
                  " DECLARE @FECHA DATETIME " + vbCrLf +
                  " DECLARE @NUMPRESTAMO CHAR(20) " + vbCrLf +
                  " DECLARE @CLIENTE CHAR(100) " + vbCrLf +
                  " SET @CONTADOR = 0 " + vbCrLf +
                  " SET @CODSUCURSAL =  " & codSucursal & " " + vbCrLf +
                  " SET @CODEMPRESA =   " & codEmpresa & " " + vbCrLf +
                  " SET @CODUSUARIO =    " & codUsuario & " " + vbCrLf +
                  " SET @CODCENTROCOSTO =   " & centroCosto & " " + vbCrLf +
                  " SET @CANDECIMALESIMPORTE =  " & canDecimalesImporte & " " + vbCrLf +
                  " SET @CODMONEDAPRINCIPAL  = " & codMonedaPrincipal & " " + vbCrLf +
                  " SET @COTIZACION1P = " & cotizacion1Principal & " " + vbCrLf +
                  " SET @COTIZACION2P = " & cotizacion2Principal & " " + vbCrLf +
                  " DECLARE ENTREGAPRESTAMOPER CURSOR STATIC FOR " + vbCrLf + vbCrLf +
                  " SELECT (1) AS COLUMNA, CE.FECHAEGRESO AS FECHAEGRESO, " + vbCrLf +
                  " (((PC.CAPITAL + PC.INTERES ) * PC.COTIZACION1)) AS IMPORTE, " + vbCrLf +
                  " C.CODPLANCUENTA AS CODPLANCUENTA, CE.CODEGRESO, LTRIM(RTRIM(STR(PC.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(C.NOMBRE) + ' ' + RTRIM(C.APELLIDO) AS CLIENTE " + vbCrLf +
                  " FROM PRESTAMOCAJAEGRESO CE " + vbCrLf +
                  " INNER JOIN PRESTAMOCABECERA PC ON CE.CODPRESTAMOPER = PC.CODPRESTAMO " + vbCrLf +
                  " INNER JOIN PRESTAMOCLIENTE C ON PC.CODCLIENTE = C.CODCLIENTE " + vbCrLf +
                  " INNER JOIN PRESTAMOCAJACONCEPTO PCA ON CE.CODCONCEPTO = PCA.CODCONCEPTO " + vbCrLf +
                  " INNER JOIN SUCURSAL S ON CE.CODSUCURSAL = S.CODSUCURSAL " + vbCrLf +
"INNER JOIN PRESTAMOSOLICITUD PS ON PS.CODSOLICITUD = PC.CODSOLICITUD" + vbCrLf +
                  " WHERE (SELECT COUNT(*) FROM PRESTAMOSOLICITUDDETALLE PD WHERE PD.CODSOLICITUD=PC.CODSOLICITUD)= 0 AND PC.ELIMINADO=0 AND  CE.ELIMINADO = 0 AND CE.CODEMPRESA = @CODEMPRESA " + vbCrLf +
                  " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = CE.CODEGRESO) = 0  " & condiciones & " " + vbCrLf +
                  " AND C.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " + vbCrLf +
                  " AND PCA.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  " AND (SELECT CTAINTERESADEVENGAR  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA)IS NOT NULL " + vbCrLf +
                  " /*GROUP BY CE.CODEGRESO, C.CODPLANCUENTA */" + vbCrLf + vbCrLf +
                  " /*/*/*/*/*/*/*/*UNION ALL " + vbCrLf +
                  " SELECT MAX(1) AS COLUMNA, CE.FECHAEGRESO AS FECHAEGRESO, " + vbCrLf +
                  " SUM((PC.INTERES * PC.COTIZACION1)) AS IMPORTE, " + vbCrLf +
                  " (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA, CE.CODEGRESO " + vbCrLf +
                  " FROM PRESTAMOCAJAEGRESO CE " + vbCrLf +
                  " INNER JOIN PRESTAMOCABECERA PC ON CE.CODPRESTAMOPER = PC.CODPRESTAMO " + vbCrLf +
                  " INNER JOIN PRESTAMOCLIENTE C ON PC.CODCLIENTE = C.CODCLIENTE " + vbCrLf +
                  " INNER JOIN PRESTAMOCAJACONCEPTO PCA ON CE.CODCONCEPTO = PCA.CODCONCEPTO " + vbCrLf +
                  " INNER JOIN SUCURSAL S ON CE.CODSUCURSAL = S.CODSUCURSAL " + vbCrLf +
"INNER JOIN PRESTAMOSOLICITUD PS ON PS.CODSOLICITUD = PC.CODSOLICITUD" + vbCrLf +
                  " WHERE (SELECT COUNT(*) FROM PRESTAMOSOLICITUDDETALLE PD WHERE PD.CODSOLICITUD=PC.CODSOLICITUD)= 0 AND PC.ELIMINADO=0 AND  CE.ELIMINADO = 0 AND CE.CODEMPRESA = @CODEMPRESA  " + vbCrLf +
                  " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = CE.CODEGRESO) = 0  " & condiciones & " " + vbCrLf +
                  " AND C.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " + vbCrLf +
                  " AND PCA.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  " AND (SELECT CTAINTERESADEVENGAR  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA)IS NOT NULL " + vbCrLf +
                  " GROUP BY CE.FECHAEGRESO */*/*/*/*/*/*/*/" + vbCrLf + vbCrLf +
                  " UNION ALL " + vbCrLf +
                  " SELECT (2) AS COLUMNA, CE.FECHAEGRESO AS FECHAEGRESO, " + vbCrLf +
                  " (((CE.IMPORTE - PC.GASTOADMINISTRATIVO) * CE.COTIZACION1)) AS IMPORTE, " + vbCrLf +
                  " PCA.CODPLANCUENTA AS CODPLANCUENTA, CE.CODEGRESO, LTRIM(RTRIM(STR(PC.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(C.NOMBRE) + ' ' + RTRIM(C.APELLIDO) AS CLIENTE " + vbCrLf +
                  " FROM PRESTAMOCAJAEGRESO CE " + vbCrLf +
                  " INNER JOIN PRESTAMOCABECERA PC ON CE.CODPRESTAMOPER = PC.CODPRESTAMO " + vbCrLf +
                  " INNER JOIN PRESTAMOCLIENTE C ON PC.CODCLIENTE = C.CODCLIENTE " + vbCrLf +
                  " INNER JOIN PRESTAMOCAJACONCEPTO PCA ON CE.CODCONCEPTO = PCA.CODCONCEPTO " + vbCrLf +
                  " INNER JOIN SUCURSAL S ON CE.CODSUCURSAL = S.CODSUCURSAL " + vbCrLf +
"INNER JOIN PRESTAMOSOLICITUD PS ON PS.CODSOLICITUD = PC.CODSOLICITUD" + vbCrLf +
                  " WHERE (SELECT COUNT(*) FROM PRESTAMOSOLICITUDDETALLE PD WHERE PD.CODSOLICITUD=PC.CODSOLICITUD)= 0 AND PC.ELIMINADO=0 AND  CE.ELIMINADO = 0 AND CE.CODEMPRESA = @CODEMPRESA  " + vbCrLf +
                  " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = CE.CODEGRESO) = 0  " & condiciones & " " + vbCrLf +
                  " AND C.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " + vbCrLf +
                  " AND PCA.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  " AND (SELECT CTAINTERESADEVENGAR  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA)IS NOT NULL " + vbCrLf +
                  " /*GROUP BY CE.CODEGRESO, PCA.CODPLANCUENTA */" + vbCrLf + vbCrLf +
                  " UNION ALL " + vbCrLf +
                  " SELECT (2) AS COLUMNA, CE.FECHAEGRESO AS FECHAEGRESO, " + vbCrLf +
                  " ((PC.INTERES * PC.COTIZACION1)) AS IMPORTE, " + vbCrLf +
                  " (SELECT CTAINTERESADEVENGAR  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA, CE.CODEGRESO, LTRIM(RTRIM(STR(PC.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(C.NOMBRE) + ' ' + RTRIM(C.APELLIDO) AS CLIENTE " + vbCrLf +
                  " FROM PRESTAMOCAJAEGRESO CE " + vbCrLf +
                  " INNER JOIN PRESTAMOCABECERA PC ON CE.CODPRESTAMOPER = PC.CODPRESTAMO " + vbCrLf +
                  " INNER JOIN PRESTAMOCLIENTE C ON PC.CODCLIENTE = C.CODCLIENTE " + vbCrLf +
                  " INNER JOIN PRESTAMOCAJACONCEPTO PCA ON CE.CODCONCEPTO = PCA.CODCONCEPTO " + vbCrLf +
                  " INNER JOIN SUCURSAL S ON CE.CODSUCURSAL = S.CODSUCURSAL " + vbCrLf +
"INNER JOIN PRESTAMOSOLICITUD PS ON PS.CODSOLICITUD = PC.CODSOLICITUD" + vbCrLf +
                  " WHERE (SELECT COUNT(*) FROM PRESTAMOSOLICITUDDETALLE PD WHERE PD.CODSOLICITUD=PC.CODSOLICITUD)= 0 AND PC.ELIMINADO=0 AND  CE.ELIMINADO = 0 AND CE.CODEMPRESA = @CODEMPRESA " + vbCrLf +
                  " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = CE.CODEGRESO) = 0  " & condiciones & " " + vbCrLf +
                  " AND C.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " + vbCrLf +
                  " AND PCA.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  " AND (SELECT CTAINTERESADEVENGAR  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " + vbCrLf +
                  " /*GROUP BY CE.CODEGRESO */" + vbCrLf + vbCrLf +
                  " UNION ALL " + vbCrLf +
                  " SELECT (2) AS COLUMNA, CE.FECHAEGRESO AS FECHAEGRESO, " + vbCrLf +
                  " ((PC.GASTOADMINISTRATIVO * PC.COTIZACION1)) AS IMPORTE, " + vbCrLf +
                  " (SELECT pcc.CODPLANCUENTA  FROM PRESTAMOCONFIGURACION pco " + vbCrLf +
                  " inner join PRESTAMOCAJACONCEPTO pcc on pcc.CODCONCEPTO = pco.CONCEPTOGASTOSADMINISTRATIVOS " + vbCrLf +
                  " WHERE pco.CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA, CE.CODEGRESO, LTRIM(RTRIM(STR(PC.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(C.NOMBRE) + ' ' + RTRIM(C.APELLIDO) AS CLIENTE " + vbCrLf +
                  " FROM PRESTAMOCAJAEGRESO CE " + vbCrLf +
                  " INNER JOIN PRESTAMOCABECERA PC ON CE.CODPRESTAMOPER = PC.CODPRESTAMO " + vbCrLf +
                  " INNER JOIN PRESTAMOCLIENTE C ON PC.CODCLIENTE = C.CODCLIENTE " + vbCrLf +
                  " INNER JOIN PRESTAMOCAJACONCEPTO PCA ON CE.CODCONCEPTO = PCA.CODCONCEPTO " + vbCrLf +
                  " INNER JOIN SUCURSAL S ON CE.CODSUCURSAL = S.CODSUCURSAL " + vbCrLf +
"INNER JOIN PRESTAMOSOLICITUD PS ON PS.CODSOLICITUD = PC.CODSOLICITUD" + vbCrLf +
                  " WHERE (SELECT COUNT(*) FROM PRESTAMOSOLICITUDDETALLE PD WHERE PD.CODSOLICITUD=PC.CODSOLICITUD)= 0 AND PC.ELIMINADO=0 AND  CE.ELIMINADO = 0 AND CE.CODEMPRESA = @CODEMPRESA " + vbCrLf +
                  " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = CE.CODEGRESO) = 0  " & condiciones & " " + vbCrLf +
                  " AND C.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " + vbCrLf +
                  " AND PCA.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  " AND (SELECT CTAINTERESADEVENGAR  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " + vbCrLf +
                  " /*GROUP BY CE.CODEGRESO */" + vbCrLf + vbCrLf +
                  " ORDER BY CE.CODEGRESO, COLUMNA, CODPLANCUENTA " + vbCrLf +
                  " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " + vbCrLf +
                  " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0)  FROM MOVIASIENTO) " + vbCrLf +
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @CODEMPRESA) " + vbCrLf +
                  " SET @CODMODULO = (SELECT MAX(CODMODULO) FROM MODULOS WHERE DESMODULO = 'Préstamo - Cliente' AND CODEMPRESA = @CODEMPRESA) " + vbCrLf +
                  " OPEN ENTREGAPRESTAMOPER " + vbCrLf +
                  " FETCH NEXT FROM ENTREGAPRESTAMOPER INTO @COLUMNA, @FECHAEGRESO, @IMPORTE, @CODPLANCUENTA, @CODEGRESO, @NUMPRESTAMO, @CLIENTE " + vbCrLf +
                  " SET @PRIMERO = 0 " + vbCrLf +
                  " SET @CODEGRESOANT = @CODEGRESO " + vbCrLf +
                  " WHILE @@FETCH_STATUS = 0 " + vbCrLf +
                  "    BEGIN " + vbCrLf +
                  " SET @COMENTARIOD = 'Préstamo Personal Concedido Nro. ' + RTRIM(@NUMPRESTAMO) + ' - ' + @CLIENTE " + vbCrLf +
                  "        IF @CODEGRESOANT <> @CODEGRESO " + vbCrLf +
                  "        BEGIN " + vbCrLf +
                  "            SET @PRIMERO = 0 " + vbCrLf +
                  "        END " + vbCrLf +
                  "        IF @PRIMERO = 0 " + vbCrLf +
                  "        BEGIN " + vbCrLf +
                  "            SET @CODASIENTO = @CODASIENTO + 1 " + vbCrLf +
                  "            SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " + vbCrLf +
                  "            INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " + vbCrLf +
                  "            CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) " + vbCrLf +
                  "            VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " + vbCrLf +
                  "            @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, @FECHAEGRESO, @COTIZACION1P, @COTIZACION2P, NULL) " + vbCrLf +
                  "            SET @CODDETASIENTO = 1 " + vbCrLf +
                  "            /*SET @COMENTARIOD = 'Préstamos Personales Concedidos del ' + CONVERT(VARCHAR(10), @FECHAEGRESO, 103) */" + vbCrLf +
                  "            DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " + vbCrLf +
                  "            SELECT CE.CODEGRESO AS CODEGRESO " + vbCrLf +
                  "            FROM PRESTAMOCAJAEGRESO CE " + vbCrLf +
                  "            INNER JOIN PRESTAMOCABECERA PC ON CE.CODPRESTAMOPER = PC.CODPRESTAMO " + vbCrLf +
                  "            INNER JOIN PRESTAMOCLIENTE C ON PC.CODCLIENTE = C.CODCLIENTE " + vbCrLf +
                  "            INNER JOIN PRESTAMOCAJACONCEPTO PCA ON CE.CODCONCEPTO = PCA.CODCONCEPTO " + vbCrLf +
                  "            INNER JOIN SUCURSAL S ON CE.CODSUCURSAL = S.CODSUCURSAL " + vbCrLf +
                  "            WHERE (SELECT COUNT(*) FROM PRESTAMOSOLICITUDDETALLE PD WHERE PD.CODSOLICITUD=PC.CODSOLICITUD)= 0 AND CE.ELIMINADO = 0 AND CE.CODEMPRESA = @CODEMPRESA  " + vbCrLf +
                  "            AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = CE.CODEGRESO) = 0  " & condiciones & " " + vbCrLf +
                  "            AND C.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  "            AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " + vbCrLf +
                  "            AND PCA.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  "            AND (SELECT CTAINTERESADEVENGAR  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA)IS NOT NULL " + vbCrLf +
                  "            AND CE.CODEGRESO = @CODEGRESO  " + vbCrLf +
                  "            OPEN CURSORMOVIASIENTOMOVI " + vbCrLf +
                  "            FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODEGRESO " + vbCrLf +
                  "            WHILE @@FETCH_STATUS = 0 " + vbCrLf +
                  "            BEGIN " + vbCrLf +
                  "                INSERT INTO MOVIASIENTOMOVI(CODEGRESO, CODASIENTO) " + vbCrLf +
                  "                VALUES(@CODEGRESO, @CODASIENTO) " + vbCrLf +
                  "                FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODEGRESO " + vbCrLf +
                  "            END " + vbCrLf +
                  "            CLOSE CURSORMOVIASIENTOMOVI " + vbCrLf +
                  "            DEALLOCATE CURSORMOVIASIENTOMOVI " + vbCrLf +
                  "            SET @CODEGRESOANT = @CODEGRESO  " + vbCrLf +
                  "        END " + vbCrLf +
                  "        IF @COLUMNA = 1 AND @IMPORTE > 0 " + vbCrLf +
                  "        BEGIN " + vbCrLf +
                  "            INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " + vbCrLf +
                  "            VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, @IMPORTE, 0) " + vbCrLf +
                  "            SET @CODDETASIENTO = @CODDETASIENTO + 1 " + vbCrLf +
                  "        END " + vbCrLf +
                  "        IF @COLUMNA <> 1 AND @IMPORTE > 0 " + vbCrLf +
                  "        BEGIN " + vbCrLf +
                  "            INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " + vbCrLf +
                  "            VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, @IMPORTE) " + vbCrLf +
                  "            SET @CODDETASIENTO = @CODDETASIENTO + 1 " + vbCrLf +
                  "        END " + vbCrLf +
                  "        SET @PRIMERO = @PRIMERO + 1 " + vbCrLf +
                  "        SET @CONTADOR = @CONTADOR + 1 " + vbCrLf +
                  "        FETCH NEXT FROM ENTREGAPRESTAMOPER INTO @COLUMNA, @FECHAEGRESO, @IMPORTE, @CODPLANCUENTA, @CODEGRESO, @NUMPRESTAMO, @CLIENTE " + vbCrLf +
                  " END " + vbCrLf +
                  " CLOSE ENTREGAPRESTAMOPER " + vbCrLf +
                  " DEALLOCATE ENTREGAPRESTAMOPER " + vbCrLf +
                  " IF @CONTADOR > 0 " + vbCrLf +
                  " BEGIN " + vbCrLf +
                  "    DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " + vbCrLf +
                  "    SELECT CE.CODEGRESO AS CODEGRESO " + vbCrLf +
                  "    FROM PRESTAMOCAJAEGRESO CE " + vbCrLf +
                  "    INNER JOIN PRESTAMOCABECERA PC ON CE.CODPRESTAMOPER = PC.CODPRESTAMO " + vbCrLf +
                  "    INNER JOIN PRESTAMOCLIENTE C ON PC.CODCLIENTE = C.CODCLIENTE " + vbCrLf +
                  "    INNER JOIN PRESTAMOCAJACONCEPTO PCA ON CE.CODCONCEPTO = PCA.CODCONCEPTO " + vbCrLf +
                  "    INNER JOIN SUCURSAL S ON CE.CODSUCURSAL = S.CODSUCURSAL " + vbCrLf +
                  "    WHERE (SELECT COUNT(*) FROM PRESTAMOSOLICITUDDETALLE PD WHERE PD.CODSOLICITUD=PC.CODSOLICITUD)= 0 AND CE.ELIMINADO = 0 AND CE.CODEMPRESA = @CODEMPRESA " + vbCrLf +
                  "    AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = CE.CODEGRESO) = 0  " & condiciones & " " + vbCrLf +
                  "    AND C.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  "    AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " + vbCrLf +
                  "    AND PCA.CODPLANCUENTA IS NOT NULL " + vbCrLf +
                  "    AND (SELECT CTAINTERESADEVENGAR  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA)IS NOT NULL " + vbCrLf +
                  "    AND CAST(CE.FECHAEGRESO AS DATETIME) = @FECHAEGRESO " + vbCrLf +
                  "    AND CE.CODEGRESO = @CODEGRESO " + vbCrLf +
                  "    OPEN CURSORMOVIASIENTOMOVI " + vbCrLf +
                  "    FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODEGRESO " + vbCrLf +
                  "    WHILE @@FETCH_STATUS = 0 " + vbCrLf +
                  "    BEGIN " + vbCrLf +
                  "        INSERT INTO MOVIASIENTOMOVI(CODEGRESO, CODASIENTO) " + vbCrLf +
                  "        VALUES(@CODEGRESO, @CODASIENTO) " + vbCrLf +
                  "        FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODEGRESO " + vbCrLf +
                  "    END " + vbCrLf +
                  "    CLOSE CURSORMOVIASIENTOMOVI " + vbCrLf +
                  "    DEALLOCATE CURSORMOVIASIENTOMOVI " + vbCrLf +
                  "    SET @CODEGRESOANT = @CODEGRESO " + vbCrLf +
                  " END " + vbCrLf + vbCrLf +
                  " SELECT @CONTADOR AS CONTADOR "

            ' This batch has no parameter markers; every value, including canDecimalesImporte, is
            ' embedded as text, so that argument must be numeric text.
            cmd.CommandText = sql
            ' CommandTimeout is in seconds; the cursor batch may run for a very long time before
            ' the client stops waiting.
            cmd.CommandTimeout = 300000

            ' After the loop, the batch repeats the linking step for the last fetched outflow and
            ' date. Outflows already linked fail the COUNT = 0 test, so no link is written twice.
            ' The final SELECT of @CONTADOR is the only result set.
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                ' Number of first-batch cursor rows, e.g. 4 for the single example outflow.
                contadorCabecera = dr!CONTADOR
            Catch ex As Exception
                ' Rethrowing skips the second batch and goes to the outer handler; the Finally
                ' below closes the reader first.
                Throw
            Finally
                dr.Close()
            End Try


            '' DETALLE
            sql = ""
            ' The second batch groups eligible outflows by outflow, branch, currency and
            ' quotations, takes MAX(FECHAEGRESO) as entry date, and orders them by date then
            ' outflow. Each outflow gets a header in its own currency and quotations, one link
            ' row, and the lines returned by FN_PROPUESTAENTREGAPRESTAMO for it, inserted in
            ' descending IMPORTED order. @CODASIENTO is re-read as MAX+1 on every pass, while
            ' @NUMMOVIMIENTO is read once and then incremented. Because the first batch's inserts
            ' are visible in the same transaction, codes continue after them: if the first batch
            ' left MAX(CODASIENTO) at 120, this batch starts at 121.
            sql = " DECLARE @CODEMPRESA NUMERIC(9)   " + vbCrLf +
                  " DECLARE @CODUSUARIO NUMERIC(9)   " + vbCrLf +
                  " DECLARE @CODSISTEMAS NUMERIC(9)  " + vbCrLf +
                  " DECLARE @NUMMOVIMIENTO NUMERIC(18)  " + vbCrLf +
                  " DECLARE @CODCENTROCOSTO NUMERIC(9) " + vbCrLf +
                  " DECLARE @CODASIENTO NUMERIC(25) " + vbCrLf +
                  " DECLARE @CODEGRESO NUMERIC(25) " + vbCrLf +
                  " DECLARE @CODSUCURSAL NUMERIC(9) " + vbCrLf +
                  " DECLARE @CODMONEDA NUMERIC(9) " + vbCrLf +
                  " DECLARE @FECHAASIENTO DATETIME " + vbCrLf +
                  " DECLARE @COTIZACION1 FLOAT " + vbCrLf +
                  " DECLARE @COTIZACION2 FLOAT " + vbCrLf +
                  " DECLARE @CODMODULO NUMERIC(9)  " + vbCrLf +
                  " DECLARE @CONTADOR NUMERIC(25) " + vbCrLf +
                  " SET @CONTADOR = 0 " + vbCrLf +
                  " SET @CODEMPRESA =   " & codEmpresa & " " + vbCrLf +
                  " SET @CODUSUARIO =    " & codUsuario & " " + vbCrLf +
                  " SET @CODCENTROCOSTO =   " & centroCosto & " " + vbCrLf +
                  " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @CODEMPRESA) " + vbCrLf +
                  " SET @CODMODULO = (SELECT MAX(CODMODULO) FROM MODULOS WHERE DESMODULO = 'Préstamo - Cliente' AND CODEMPRESA = @CODEMPRESA)  " + vbCrLf +
                  " -- Declarar el cursor " + vbCrLf +
                  " DECLARE cursorAsientos CURSOR FOR " + vbCrLf +
                  " SELECT CE.CODEGRESO, CE.CODSUCURSAL, CE.CODMONEDA, MAX(CE.FECHAEGRESO) AS FECHAASIENTO, CE.COTIZACION1, CE.COTIZACION2 " + vbCrLf +
                  " FROM PRESTAMOCAJAEGRESO CE " + vbCrLf +
                  " INNER JOIN PRESTAMOCABECERA PC ON CE.CODPRESTAMOPER = PC.CODPRESTAMO   " + vbCrLf +
                  " INNER JOIN PRESTAMODETALLE PCD ON PCD.CODPRESTAMO = PC.CODPRESTAMO " + vbCrLf +
                  " INNER JOIN PRESTAMOCLIENTE C ON PC.CODCLIENTE = C.CODCLIENTE   " + vbCrLf +
                  " INNER JOIN PRESTAMOCAJACONCEPTO PCA ON CE.CODCONCEPTO = PCA.CODCONCEPTO   " + vbCrLf +
                  " INNER JOIN SUCURSAL S ON CE.CODSUCURSAL = S.CODSUCURSAL   " + vbCrLf +
                  " WHERE CE.ELIMINADO = 0 AND CE.CODEMPRESA = @CODEMPRESA  " + vbCrLf +
                  " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " + vbCrLf +
                  " AND (SELECT CTAINTERESADEVENGAR  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " + vbCrLf +
                  " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = CE.CODEGRESO) = 0  " & condiciones & " " + vbCrLf +
                  " AND (SELECT COUNT(*) FROM PRESTAMOSOLICITUDDETALLE PD WHERE PD.CODSOLICITUD=PC.CODSOLICITUD)> 0" + vbCrLf +
                  " GROUP BY CE.CODEGRESO, CE.CODSUCURSAL, CE.CODMONEDA, CE.COTIZACION1, CE.COTIZACION2 " + vbCrLf +
                  " ORDER BY FECHAASIENTO,CE.CODEGRESO  " + vbCrLf +
                  " -- Abrir el cursor " + vbCrLf +
                  " OPEN cursorAsientos " + vbCrLf +
                  " -- Obtener el primer registro del cursor " + vbCrLf +
                  " FETCH NEXT FROM cursorAsientos INTO @CODEGRESO, @CODSUCURSAL, @CODMONEDA, @FECHAASIENTO, @COTIZACION1, @COTIZACION2 " + vbCrLf +
                  " " + vbTab + "SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0)  FROM MOVIASIENTO)   " + vbCrLf +
                  " -- Recorrer el cursor e insertar los registros correspondientes " + vbCrLf +
                  " WHILE @@FETCH_STATUS = 0 " + vbCrLf +
                  " BEGIN " + vbCrLf +
                  "     -- Obtener el nuevo valor para @CODASIENTO " + vbCrLf +
                  "   SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " + vbCrLf +
                  "   SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO), 0) FROM MOVIASIENTO) + 1 " + vbCrLf +
                  " " + vbTab + "-- Insertar la cabecera del asiento en MOVIASIENTO " + vbCrLf +
                  "     INSERT INTO MOVIASIENTO " + vbCrLf +
                  "     (CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, CODCENTRO, NUMMOVIMIENTO, FECGRA, " + vbCrLf +
                  "     CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA)   " + vbCrLf +
                  "     VALUES " + vbCrLf +
                  "     (@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " + vbCrLf +
                  "     @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDA, @FECHAASIENTO, " + vbCrLf +
                  "     @COTIZACION1, @COTIZACION2, NULL) " + vbCrLf +
                  "     -- Insertar en MOVIASIENTOMOVI " + vbCrLf +
                  "     INSERT INTO MOVIASIENTOMOVI (CODEGRESO, CODASIENTO) VALUES (@CODEGRESO, @CODASIENTO) " + vbCrLf +
                  "     -- Insertar el detalle del asiento en MOVIASIENTODET " + vbCrLf +
                  "     INSERT INTO MOVIASIENTODET " + vbCrLf +
                  "     (CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " + vbCrLf +
                  "     SELECT CODDETASIENTO, @CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTED, IMPORTEH " + vbCrLf +
                  "     FROM FN_PROPUESTAENTREGAPRESTAMO(@CODEGRESO) ORDER BY IMPORTED DESC" + vbCrLf +
                  " SET @CONTADOR = @CONTADOR + 1 " + vbCrLf +
                  "     -- Obtener el siguiente registro del cursor " + vbCrLf +
                  "     FETCH NEXT FROM cursorAsientos INTO @CODEGRESO, @CODSUCURSAL, @CODMONEDA, @FECHAASIENTO, @COTIZACION1, @COTIZACION2 " + vbCrLf +
                  " END " + vbCrLf +
                  " -- Cerrar el cursor " + vbCrLf +
                  " CLOSE cursorAsientos " + vbCrLf +
                  " DEALLOCATE cursorAsientos " + vbCrLf +
                  " SELECT @CONTADOR AS CONTADOR"

            cmd.CommandText = sql
            ' Same timeout as the first batch; cmd keeps its connection and transaction.
            cmd.CommandTimeout = 300000

            ' Returns a single row with @CONTADOR, the number of headers this batch inserted.
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                ' One per processed outflow; two outflows with request detail give 2.
                contadorDetalle = dr!CONTADOR
            Catch ex As Exception
                ' An error here also goes to the outer handler, whose rollback undoes the first
                ' batch's work as well.
                Throw
            Finally
                dr.Close()
            End Try

            ' Commit only when either batch found something; with both counts at 0 nothing is
            ' committed and the result is 0.
            If contadorCabecera = 0 And contadorDetalle = 0 Then
                EntregaPrestamoPer = 0
            Else
                ' One commit makes both batches durable together; a failure in either batch means
                ' neither is kept.
                myTrans.Commit()
                ' The sum mixes units: first-batch rows plus second-batch entries. One first-batch
                ' outflow (4 rows) and two second-batch outflows give 6.
                EntregaPrestamoPer = contadorCabecera + contadorDetalle
            End If
        Catch ex As Exception
            Try
                ' Rolling back by the transaction's name undoes every insert from both batches.
                myTrans.Rollback("EntregaPrestamoPer")
            Catch excep As Exception
                ' If the rollback fails while the transaction still has a connection, the method
                ' returns 0 without showing a message. The Finally block still closes the
                ' connection.
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If
            End Try
            ' Otherwise the original error is shown and 0 returned, the same value as an empty
            ' run.
            MsgBox(ex.ToString)
            EntregaPrestamoPer = 0
        Finally
            ' Runs on every path, including the early Return in the handler.
            ser.Cerrar(sqlc)
        End Try
    End Function


#End Region


End Class
