Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports System.Data
Imports BD.Seguridad
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Partial Public Class SentAsientosPer

    ''' <summary>
    ''' Writes accounting entries (MOVIASIENTO headers and MOVIASIENTODET lines) for early loan
    ''' cancellations that are not yet linked in MOVIASIENTOMOVI, all in one SQL batch inside one
    ''' transaction. tipo 1 makes one entry per cancellation date; any other value makes one entry
    ''' per cancellation. Returns 'Registros generados' after commit, 'No existen registros para
    ''' generar' when the batch fetched no rows, or an empty string after an error, which is also
    ''' shown in a message box. It works through the class-level sqlc, cmd, myTrans, dr, dt and sql
    ''' fields, so two calls on one instance must not overlap.
    ''' </summary>
    Public Function CancelacionAnticipadaPrestamoPer(ByVal condiciones As String, ByVal codMonedaPrincipal As Long, ByVal centroCosto As Long, ByVal tipo As Byte, ByVal codSucursal As Long, ByVal canDecimalesImporte As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As String

        ' BeginTransaction needs an open connection. These four statements come before the Try, so
        ' a failure here reaches the caller directly, without the message box, the rollback or the
        ' Finally that calls ser.Cerrar.
        ser.Abrir(sqlc)
        ' Starts a ReadCommitted transaction with a name. Rollback below is given the same name,
        ' so it undoes the whole transaction rather than a savepoint.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "CancelacionPrestamoPer")
        ' SqlCommand will not execute on a connection with a pending local transaction unless its
        ' Transaction property is that transaction, so both properties are set before the batch
        ' runs.
        cmd.Connection = sqlc
        cmd.Transaction = myTrans


        ' Holds the number of rows the main cursor fetched, read back from the batch's final
        ' SELECT; zero means nothing is committed.
        Dim cantidad As Long


        ' Set by each of the three outcomes below: the success text, the no-rows text, or an empty
        ' string after an error.
        Dim resultado As String

        ' Everything from the rate lookup to the commit is inside this Try, so a failure at any
        ' step is shown and rolled back in Catch.
        Try
            dt = New DataTable()
            ' Gets today's quotation of the main currency, which goes into every header's
            ' COTIZACION1 and COTIZACION2 regardless of the cancellation dates. Tables("Table") is
            ' the name a data adapter gives the first result, and Rows(0) throws when no row comes
            ' back, which leads to the rollback path.
            dt = funcion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            ' Kept as text because it is spliced into the SQL as a literal; with Option Strict Off
            ' the field converts to String implicitly.
            Dim cot1 As String = dt.Rows(0)("Cotizacion1venta")
            ' Removes the thousands dots, so '1.234,56' becomes '1234,56'.
            cot1 = cot1.Replace(".", "")
            ' Then the decimal comma becomes a point, giving '1234.56', which SQL Server reads as
            ' a numeric literal. This assumes the rate arrives as comma-decimal text, since a
            ' point decimal would already have been removed by the previous step.
            cot1 = cot1.Replace(",", ".")

            ' Applies the same two replacements to the second sale rate, for @COTIZACION2P.
            Dim cot2 As String = dt.Rows(0)("Cotizacion2venta")
            cot2 = cot2.Replace(".", "")
            cot2 = cot2.Replace(",", ".")

            ' sql is a class field; one of the branches below assigns the whole batch to it.
            sql = ""

            ' Both batches declare a static cursor over a four-part UNION ALL, open a new
            ' MOVIASIENTO header whenever the grouping key changes, and insert one MOVIASIENTODET
            ' line per fetched row with a positive amount: column 1 rows become debits and column
            ' 2 rows become credits. A cancellation is taken only when it has no MOVIASIENTOMOVI
            ' link, its client has an account and all three PRESTAMOCONFIGURACION accounts are
            ' set. condiciones is pasted right after the link test in each WHERE, so it must be
            ' empty or start with AND, and it may use the aliases C, P, CL and S.
            If tipo = 1 Then

                sql = " DECLARE @CODEMPRESA NUMERIC(9) " & vbCrLf &
                " DECLARE @CODUSUARIO NUMERIC(9) " & vbCrLf &
                " DECLARE @CODSUCURSAL NUMERIC(9) " & vbCrLf &
                " DECLARE @CODASIENTO NUMERIC(25) " & vbCrLf &
                " DECLARE @CODMODULO NUMERIC(9) " & vbCrLf &
                " DECLARE @CODSISTEMAS NUMERIC(9) " & vbCrLf &
                " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) " & vbCrLf &
                " DECLARE @COTIZACION1P NUMERIC(18,5) " & vbCrLf &
                " DECLARE @COTIZACION2P NUMERIC(18,5) " & vbCrLf &
                " DECLARE @FECHAASIENTO DATETIME " & vbCrLf &
                " DECLARE @CONTADOR NUMERIC(25) " & vbCrLf &
                " DECLARE @CODCENTROCOSTO NUMERIC(9) " & vbCrLf &
                " DECLARE @CANDECIMALESIMPORTE NUMERIC(9) " & vbCrLf &
                " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf &
                " DECLARE @CODCANCELACION NUMERIC(25) " & vbCrLf &
                " DECLARE @COLUMNA INT " & vbCrLf &
                " DECLARE @FECHACANCELACION DATETIME " & vbCrLf &
                " DECLARE @IMPORTE NUMERIC(18,5) " & vbCrLf &
                " DECLARE @CODPLANCUENTA NUMERIC(25) " & vbCrLf &
                " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf &
                " DECLARE @FECHAANTERIOR DATETIME " & vbCrLf &
                " DECLARE @COMENTARIOD CHAR(80) " & vbCrLf &
                " DECLARE @PRIMERO  INT " & vbCrLf &
                " DECLARE @FECHA DATETIME " & vbCrLf &
                " SET @CONTADOR = 0 " & vbCrLf &
                " SET @CODSUCURSAL  = " & codSucursal & " " & vbCrLf &
                " SET @CODEMPRESA =   " & codEmpresa & " " & vbCrLf &
                " SET @CODUSUARIO =    " & codUsuario & " " & vbCrLf &
                " SET @CODCENTROCOSTO =   " & centroCosto & " " & vbCrLf &
                " SET @CANDECIMALESIMPORTE =  " & canDecimalesImporte & "  " & vbCrLf &
                " SET @CODMONEDAPRINCIPAL  = " & codMonedaPrincipal & " " & vbCrLf &
                " SET @COTIZACION1P = " & cot1 & " " & vbCrLf &
                " SET @COTIZACION2P = " & cot2 & " " & vbCrLf &
                " DECLARE CANCELACIONPRESTAMOPER CURSOR STATIC FOR " & vbCrLf &
                " SELECT 1 AS COLUMNA, C.FECHACANCELACION AS FECHACANCELACION, " & vbCrLf &
                " SUM(C.CAPITALCANCELADO * C.COTIZACION1) AS IMPORTE, " & vbCrLf &
                " (SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf &
                " FROM PRESTAMOCANCELACION C " & vbCrLf &
                " INNER JOIN PRESTAMOCABECERA P ON C.CODPRESTAMOCANCELADO = P.CODPRESTAMO " & vbCrLf &
                " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf &
                " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
                " WHERE C.CODEMPRESA = @CODEMPRESA " & vbCrLf &
                " AND (SELECT COUNT(M.CODCANCELACION) FROM MOVIASIENTOMOVI M WHERE M.CODCANCELACION = C.CODCANCELACION) = 0  " & condiciones & " " & vbCrLf &
                " AND(SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND(SELECT CTAINTERESAVENCER FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND (SELECT CTAINTERESNOCOBRADO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf &
                " GROUP BY C.FECHACANCELACION " & vbCrLf &
                " UNION ALL " & vbCrLf &
                " SELECT 1 AS COLUMNA, C.FECHACANCELACION AS FECHACANCELACION, " & vbCrLf &
                " SUM(C.INTERESCANCELADO * C.COTIZACION1) AS IMPORTE, " & vbCrLf &
                " (SELECT CTAINTERESNOCOBRADO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf &
                " FROM PRESTAMOCANCELACION C " & vbCrLf &
                " INNER JOIN PRESTAMOCABECERA P ON C.CODPRESTAMOCANCELADO = P.CODPRESTAMO " & vbCrLf &
                " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf &
                " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
                " WHERE C.CODEMPRESA = @CODEMPRESA " & vbCrLf &
                " AND (SELECT COUNT(M.CODCANCELACION) FROM MOVIASIENTOMOVI M WHERE M.CODCANCELACION = C.CODCANCELACION) = 0  " & condiciones & " " & vbCrLf &
                " AND(SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND (SELECT CTAINTERESAVENCER FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND (SELECT CTAINTERESNOCOBRADO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf &
                " GROUP BY C.FECHACANCELACION " & vbCrLf &
                " UNION ALL " & vbCrLf &
                " SELECT 2 AS COLUMNA, C.FECHACANCELACION AS FECHACANCELACION, " & vbCrLf &
                " SUM(C.CAPITALCANCELADO * C.COTIZACION1) AS IMPORTE, " & vbCrLf &
                " CL.CODPLANCUENTA AS CODPLANCUENTA " & vbCrLf &
                " FROM PRESTAMOCANCELACION C " & vbCrLf &
                " INNER JOIN PRESTAMOCABECERA P ON C.CODPRESTAMOCANCELADO = P.CODPRESTAMO " & vbCrLf &
                " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf &
                " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
                " WHERE C.CODEMPRESA = @CODEMPRESA " & vbCrLf &
                " AND (SELECT COUNT(M.CODCANCELACION) FROM MOVIASIENTOMOVI M WHERE M.CODCANCELACION = C.CODCANCELACION) = 0 " & condiciones & " " & vbCrLf &
                " AND(SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND (SELECT CTAINTERESAVENCER FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND (SELECT CTAINTERESNOCOBRADO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf &
                " GROUP BY C.FECHACANCELACION, CL.CODPLANCUENTA " & vbCrLf &
                " UNION ALL " & vbCrLf &
                " SELECT 2 AS COLUMNA, C.FECHACANCELACION AS FECHACANCELACION, " & vbCrLf &
                " SUM(C.INTERESCANCELADO * C.COTIZACION1) AS IMPORTE, " & vbCrLf &
                " (SELECT CTAINTERESAVENCER FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf &
                " FROM PRESTAMOCANCELACION C " & vbCrLf &
                " INNER JOIN PRESTAMOCABECERA P ON C.CODPRESTAMOCANCELADO = P.CODPRESTAMO " & vbCrLf &
                " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf &
                " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
                " WHERE C.CODEMPRESA = @CODEMPRESA " & vbCrLf &
                " AND (SELECT COUNT(M.CODCANCELACION) FROM MOVIASIENTOMOVI M WHERE M.CODCANCELACION = C.CODCANCELACION) = 0  " & condiciones & " " & vbCrLf &
                " AND(SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND (SELECT CTAINTERESAVENCER FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND (SELECT CTAINTERESNOCOBRADO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf &
                " GROUP BY C.FECHACANCELACION " & vbCrLf &
                " ORDER BY C.FECHACANCELACION, COLUMNA, CODPLANCUENTA " & vbCrLf &
                " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf &
                " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0)  FROM MOVIASIENTO) " & vbCrLf &
                " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf &
                " SET @CODMODULO = (SELECT MAX(CODMODULO) FROM MODULOS WHERE DESMODULO = 'Cancelación de Préstamos Personales' AND CODEMPRESA = @CODEMPRESA)  " & vbCrLf &
                " OPEN CANCELACIONPRESTAMOPER " & vbCrLf &
                " FETCH NEXT FROM CANCELACIONPRESTAMOPER INTO @COLUMNA, @FECHACANCELACION, @IMPORTE, @CODPLANCUENTA " & vbCrLf &
                " SET @PRIMERO = 0 " & vbCrLf &
                " SET @FECHA = @FECHACANCELACION " & vbCrLf &
                " WHILE @@FETCH_STATUS = 0 " & vbCrLf &
                "   BEGIN " & vbCrLf &
                "       IF @FECHA <> @FECHACANCELACION " & vbCrLf &
                "       BEGIN " & vbCrLf &
                "           SET @PRIMERO = 0 " & vbCrLf &
                "       END " & vbCrLf &
                "       IF @PRIMERO = 0 " & vbCrLf &
                "       BEGIN " & vbCrLf &
                "           SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf &
                "           SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf &
                "           INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf &
                "           CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) " & vbCrLf &
                "           VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf &
                "           @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, @FECHACANCELACION, @COTIZACION1P, @COTIZACION2P, NULL) " & vbCrLf &
                "           SET @CODDETASIENTO = 1 " & vbCrLf &
                "           SET @COMENTARIOD = 'Canc. Antic. de Préstamos Personales del ' + CONVERT(VARCHAR(10), @FECHACANCELACION, 103) " & vbCrLf &
                "           DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf &
                "               SELECT C.CODCANCELACION AS CODCANCELACION " & vbCrLf &
                "               FROM PRESTAMOCANCELACION C " & vbCrLf &
                "               INNER JOIN PRESTAMOCABECERA P ON C.CODPRESTAMOCANCELADO = P.CODPRESTAMO " & vbCrLf &
                "               INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf &
                "               INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
                "               WHERE C.CODEMPRESA = @CODEMPRESA " & vbCrLf &
                "               AND(SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                "               AND (SELECT CTAINTERESAVENCER FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                "               AND (SELECT CTAINTERESNOCOBRADO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                "               AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf &
                "               AND (SELECT COUNT(M.CODCANCELACION) FROM MOVIASIENTOMOVI M WHERE M.CODCANCELACION = C.CODCANCELACION) = 0  " & condiciones & " " & vbCrLf &
                "               AND CAST(C.FECHACANCELACION  AS  DATETIME) = @FECHACANCELACION " & vbCrLf &
                "           OPEN CURSORMOVIASIENTOMOVI " & vbCrLf &
                "           FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCANCELACION " & vbCrLf &
                "           WHILE @@FETCH_STATUS = 0 " & vbCrLf &
                "           BEGIN " & vbCrLf &
                "               INSERT INTO MOVIASIENTOMOVI(CODCANCELACION, CODASIENTO) " & vbCrLf &
                "               VALUES(@CODCANCELACION, @CODASIENTO) " & vbCrLf &
                "               FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCANCELACION " & vbCrLf &
                "           END " & vbCrLf &
                "           CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf &
                "           DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf &
                "           SET @FECHA = @FECHACANCELACION " & vbCrLf &
                "       END " & vbCrLf &
                "       IF @COLUMNA = 1 AND @IMPORTE > 0 " & vbCrLf &
                "       BEGIN " & vbCrLf &
                "           INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf &
                "           VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, @IMPORTE, 0) " & vbCrLf &
                "           SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf &
                "       END " & vbCrLf &
                "       IF @COLUMNA <> 1 AND @IMPORTE > 0 " & vbCrLf &
                "       BEGIN " & vbCrLf &
                "       INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf &
                "       VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, @IMPORTE) " & vbCrLf &
                "       SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf &
                "       END " & vbCrLf &
                "       SET @PRIMERO = @PRIMERO + 1 " & vbCrLf &
                "       SET @CONTADOR = @CONTADOR + 1 " & vbCrLf &
                "       FETCH NEXT FROM CANCELACIONPRESTAMOPER INTO @COLUMNA, @FECHACANCELACION, @IMPORTE, @CODPLANCUENTA " & vbCrLf &
                "   END " & vbCrLf &
                " CLOSE CANCELACIONPRESTAMOPER " & vbCrLf &
                " DEALLOCATE CANCELACIONPRESTAMOPER " & vbCrLf &
                " IF @CONTADOR > 0 " & vbCrLf &
                " BEGIN " & vbCrLf &
                "   DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf &
                "   SELECT C.CODCANCELACION AS CODCANCELACION " & vbCrLf &
                "   FROM PRESTAMOCANCELACION C " & vbCrLf &
                "   INNER JOIN PRESTAMOCABECERA P ON C.CODPRESTAMOCANCELADO = P.CODPRESTAMO " & vbCrLf &
                "   INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf &
                "   INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
                "   WHERE C.CODEMPRESA = @CODEMPRESA " & vbCrLf &
                "   AND (SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                "   AND (SELECT CTAINTERESAVENCER FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                "   AND (SELECT CTAINTERESNOCOBRADO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                "   AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf &
                "   AND (SELECT COUNT(M.CODCANCELACION) FROM MOVIASIENTOMOVI M WHERE M.CODCANCELACION = C.CODCANCELACION) = 0  " & condiciones & " " & vbCrLf &
                "   AND CAST(C.FECHACANCELACION  AS  DATETIME) = @FECHACANCELACION " & vbCrLf &
                "   OPEN CURSORMOVIASIENTOMOVI " & vbCrLf &
                "   FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCANCELACION " & vbCrLf &
                "   WHILE @@FETCH_STATUS = 0 " & vbCrLf &
                "   BEGIN " & vbCrLf &
                "       INSERT INTO MOVIASIENTOMOVI(CODCANCELACION, CODASIENTO) " & vbCrLf &
                "       VALUES(@CODCANCELACION, @CODASIENTO) " & vbCrLf &
                "       FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODCANCELACION " & vbCrLf &
                "   END " & vbCrLf &
                "   CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf &
                "   DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf &
                "   SET @FECHA = @FECHACANCELACION " & vbCrLf &
                " END " & vbCrLf &
                vbCrLf &
                " SELECT @CONTADOR AS CONTADOR "
            Else

                sql = " DECLARE @CODEMPRESA NUMERIC(9) " & vbCrLf &
                " DECLARE @CODUSUARIO NUMERIC(9) " & vbCrLf &
                " DECLARE @CODSUCURSAL NUMERIC(9) " & vbCrLf &
                " DECLARE @CODASIENTO NUMERIC(25) " & vbCrLf &
                " DECLARE @CODMODULO NUMERIC(9) " & vbCrLf &
                " DECLARE @CODSISTEMAS NUMERIC(9) " & vbCrLf &
                " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) " & vbCrLf &
                " DECLARE @COTIZACION1P NUMERIC(18,5) " & vbCrLf &
                " DECLARE @COTIZACION2P NUMERIC(18,5) " & vbCrLf &
                " DECLARE @FECHAASIENTO DATETIME " & vbCrLf &
                " DECLARE @CONTADOR NUMERIC(25) " & vbCrLf &
                " DECLARE @CODCENTROCOSTO NUMERIC(9) " & vbCrLf &
                " DECLARE @CANDECIMALESIMPORTE NUMERIC(9) " & vbCrLf &
                " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf &
                " DECLARE @CODCANCELACION NUMERIC(25) " & vbCrLf &
                " DECLARE @COLUMNA INT " & vbCrLf &
                " DECLARE @FECHACANCELACION DATETIME " & vbCrLf &
                " DECLARE @IMPORTE NUMERIC(18,5) " & vbCrLf &
                " DECLARE @CODPLANCUENTA NUMERIC(25) " & vbCrLf &
                " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf &
                " DECLARE @FECHAANTERIOR DATETIME " & vbCrLf &
                " DECLARE @COMENTARIOD VARCHAR(80) " & vbCrLf &
                " DECLARE @PRIMERO  INT " & vbCrLf &
                " DECLARE @CANCELACION NUMERIC(25) " & vbCrLf &
                " DECLARE @CLIENTE VARCHAR(100) " & vbCrLf &
                " DECLARE @NUMEROCANCELACION VARCHAR(25) " & vbCrLf &
                " SET @CONTADOR = 0 " & vbCrLf &
                " SET @CODSUCURSAL  = " & codSucursal & " " & vbCrLf &
                " SET @CODEMPRESA =   " & codEmpresa & " " & vbCrLf &
                " SET @CODUSUARIO =    " & codUsuario & " " & vbCrLf &
                " SET @CODCENTROCOSTO =   " & centroCosto & " " & vbCrLf &
                " SET @CANDECIMALESIMPORTE =  2 " & vbCrLf &
                " SET @CODMONEDAPRINCIPAL  = " & codMonedaPrincipal & " " & vbCrLf &
                " SET @COTIZACION1P = " & cot1 & " " & vbCrLf &
                " SET @COTIZACION2P = " & cot2 & " " & vbCrLf &
                " DECLARE CANCELACIONPRESTAMOPER CURSOR STATIC FOR " & vbCrLf &
                " SELECT 1 AS COLUMNA, C.CODCANCELACION AS CODCANCELACION, MAX(C.NUMEROCANCELACION) AS NUMEROCANCELACION, " & vbCrLf &
                " RTRIM(MAX(CL.APELLIDO)) + ' ' + RTRIM(MAX(CL.NOMBRE)) AS CLIENTE, MAX(C.FECHACANCELACION) AS FECHACANCELACION, " & vbCrLf &
                " SUM(C.CAPITALCANCELADO * C.COTIZACION1) AS IMPORTE, " & vbCrLf &
                " (SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf &
                " FROM PRESTAMOCANCELACION C " & vbCrLf &
                " INNER JOIN PRESTAMOCABECERA P ON C.CODPRESTAMOCANCELADO = P.CODPRESTAMO " & vbCrLf &
                " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf &
                " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
                " WHERE C.CODEMPRESA = @CODEMPRESA " & vbCrLf &
                " AND (SELECT COUNT(M.CODCANCELACION) FROM MOVIASIENTOMOVI M WHERE M.CODCANCELACION = C.CODCANCELACION) = 0  " & condiciones & " " & vbCrLf &
                " AND(SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND(SELECT CTAINTERESAVENCER FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND (SELECT CTAINTERESNOCOBRADO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf &
                " GROUP BY C.CODCANCELACION " & vbCrLf &
                " UNION ALL " & vbCrLf &
                " SELECT 1 AS COLUMNA, C.CODCANCELACION AS CODCANCELACION, MAX(C.NUMEROCANCELACION) AS NUMEROCANCELACION, " & vbCrLf &
                " RTRIM(MAX(CL.APELLIDO)) + ' ' + RTRIM(MAX(CL.NOMBRE)) AS CLIENTE, MAX(C.FECHACANCELACION) AS FECHACANCELACION, " & vbCrLf &
                " SUM(C.INTERESCANCELADO * C.COTIZACION1) AS IMPORTE, " & vbCrLf &
                " (SELECT CTAINTERESNOCOBRADO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf &
                " FROM PRESTAMOCANCELACION C " & vbCrLf &
                " INNER JOIN PRESTAMOCABECERA P ON C.CODPRESTAMOCANCELADO = P.CODPRESTAMO " & vbCrLf &
                " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf &
                " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
                " WHERE C.CODEMPRESA = @CODEMPRESA " & vbCrLf &
                " AND (SELECT COUNT(M.CODCANCELACION) FROM MOVIASIENTOMOVI M WHERE M.CODCANCELACION = C.CODCANCELACION) = 0  " & condiciones & " " & vbCrLf &
                " AND(SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND (SELECT CTAINTERESAVENCER FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND (SELECT CTAINTERESNOCOBRADO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf &
                " GROUP BY C.CODCANCELACION " & vbCrLf &
                " UNION ALL " & vbCrLf &
                " SELECT 2 AS COLUMNA, C.CODCANCELACION AS CODCANCELACION, MAX(C.NUMEROCANCELACION) AS NUMEROCANCELACION, " & vbCrLf &
                " RTRIM(MAX(CL.APELLIDO)) + ' ' + RTRIM(MAX(CL.NOMBRE)) AS CLIENTE, MAX(C.FECHACANCELACION) AS FECHACANCELACION, " & vbCrLf &
                " SUM(C.CAPITALCANCELADO * C.COTIZACION1) AS IMPORTE, " & vbCrLf &
                " MAX(CL.CODPLANCUENTA) AS CODPLANCUENTA " & vbCrLf &
                " FROM PRESTAMOCANCELACION C " & vbCrLf &
                " INNER JOIN PRESTAMOCABECERA P ON C.CODPRESTAMOCANCELADO = P.CODPRESTAMO " & vbCrLf &
                " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf &
                " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
                " WHERE C.CODEMPRESA = @CODEMPRESA " & vbCrLf &
                " AND (SELECT COUNT(M.CODCANCELACION) FROM MOVIASIENTOMOVI M WHERE M.CODCANCELACION = C.CODCANCELACION) = 0  " & condiciones & " " & vbCrLf &
                " AND(SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND (SELECT CTAINTERESAVENCER FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND (SELECT CTAINTERESNOCOBRADO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf &
                " GROUP BY C.CODCANCELACION " & vbCrLf &
                " UNION ALL " & vbCrLf &
                " SELECT 2 AS COLUMNA, C.CODCANCELACION AS CODCANCELACION, MAX(C.NUMEROCANCELACION) AS NUMEROCANCELACION, " & vbCrLf &
                " RTRIM(MAX(CL.APELLIDO)) + ' ' + RTRIM(MAX(CL.NOMBRE)) AS CLIENTE, MAX(C.FECHACANCELACION) AS FECHACANCELACION, " & vbCrLf &
                " SUM(C.INTERESCANCELADO * C.COTIZACION1) AS IMPORTE, " & vbCrLf &
                " (SELECT CTAINTERESAVENCER FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf &
                " FROM PRESTAMOCANCELACION C " & vbCrLf &
                " INNER JOIN PRESTAMOCABECERA P ON C.CODPRESTAMOCANCELADO = P.CODPRESTAMO " & vbCrLf &
                " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf &
                " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
                " WHERE C.CODEMPRESA = @CODEMPRESA " & vbCrLf &
                " AND (SELECT COUNT(M.CODCANCELACION) FROM MOVIASIENTOMOVI M WHERE M.CODCANCELACION = C.CODCANCELACION) = 0  " & condiciones & " " & vbCrLf &
                " AND(SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND (SELECT CTAINTERESAVENCER FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND (SELECT CTAINTERESNOCOBRADO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf &
                " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf &
                " GROUP BY C.CODCANCELACION " & vbCrLf &
                " ORDER BY C.CODCANCELACION, COLUMNA, CODPLANCUENTA " & vbCrLf &
                " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf &
                " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0)  FROM MOVIASIENTO) " & vbCrLf &
                " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf &
                " SET @CODMODULO = (SELECT MAX(CODMODULO) FROM MODULOS WHERE DESMODULO = 'Cancelación de Préstamos Personales' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf &
                " OPEN CANCELACIONPRESTAMOPER " & vbCrLf &
                " FETCH NEXT FROM CANCELACIONPRESTAMOPER INTO @COLUMNA, @CODCANCELACION, @NUMEROCANCELACION, @CLIENTE, @FECHACANCELACION, @IMPORTE, @CODPLANCUENTA " & vbCrLf &
                " SET @PRIMERO = 0 " & vbCrLf &
                " SET @CANCELACION = @CODCANCELACION " & vbCrLf &
                " WHILE @@FETCH_STATUS = 0 " & vbCrLf &
                " BEGIN " & vbCrLf &
                "   IF @CANCELACION <> @CODCANCELACION " & vbCrLf &
                "   BEGIN " & vbCrLf &
                "       SET @PRIMERO = 0 " & vbCrLf &
                "   END " & vbCrLf &
                "   IF @PRIMERO = 0 " & vbCrLf &
                "   BEGIN " & vbCrLf &
                "       SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf &
                "       SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf &
                "       INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf &
                "       CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) " & vbCrLf &
                "       VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf &
                "       @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, @FECHACANCELACION, @COTIZACION1P, @COTIZACION2P, NULL) " & vbCrLf &
                "       SET @CODDETASIENTO = 1 " & vbCrLf &
                "       SET @COMENTARIOD = 'Canc. Antic.VI*/' " & vbCrLf &
                "       INSERT INTO MOVIASIENTOMOVI(CODCANCELACION, CODASIENTO) " & vbCrLf &
                "       VALUES(@CODCANCELACION, @CODASIENTO) " & vbCrLf &
                "       SET @CANCELACION = @CODCANCELACION " & vbCrLf &
                "   END " & vbCrLf &
                "   IF @COLUMNA = 1 AND @IMPORTE > 0 " & vbCrLf &
                "   BEGIN " & vbCrLf &
                "       INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf &
                "       VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, @IMPORTE, 0) " & vbCrLf &
                "       SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf &
                "   END " & vbCrLf &
                "   IF @COLUMNA <> 1 AND @IMPORTE > 0 " & vbCrLf &
                "   BEGIN " & vbCrLf &
                "       INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf &
                "       VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, @IMPORTE) " & vbCrLf &
                "       SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf &
                "   END " & vbCrLf &
                "   SET @PRIMERO = @PRIMERO + 1 " & vbCrLf &
                "   SET @CONTADOR = @CONTADOR + 1 " & vbCrLf &
                "   FETCH NEXT FROM CANCELACIONPRESTAMOPER INTO @COLUMNA, @CODCANCELACION, @NUMEROCANCELACION, @CLIENTE, @FECHACANCELACION, @IMPORTE, @CODPLANCUENTA " & vbCrLf &
                " END " & vbCrLf &
                " CLOSE CANCELACIONPRESTAMOPER " & vbCrLf &
                " DEALLOCATE CANCELACIONPRESTAMOPER " & vbCrLf &
                vbCrLf &
                " SELECT @CONTADOR AS CONTADOR "


            End If

            ' The batch runs as one command. New CODASIENTO and NUMMOVIMIENTO values continue from
            ' the maxima of the whole MOVIASIENTO table, not just this company's, adding one per
            ' header: with a maximum of 500, three headers get 501, 502 and 503. Each header's
            ' system and module are the highest SISTEMAS code with NUMSISTEMAS '2' and the MODULOS
            ' row described as 'Cancelación de Préstamos Personales', both for this company.
            cmd.CommandText = sql
            ' The timeout is in seconds, so 300000 / 3600 gives about 83 hours before the client
            ' abandons the batch.
            cmd.CommandTimeout = 300000

            ' The reader's first result set is the final SELECT @CONTADOR, because the inserts,
            ' SETs and cursor fetches into variables return no rows. An error inside the batch can
            ' surface here or at Read.
            dr = cmd.ExecuteReader()

            ' This inner Try only guarantees the reader is closed before the outer code commits or
            ' rolls back.
            Try

                ' The Boolean from Read is not checked; if no row came back, reading CONTADOR
                ' below throws and the rollback path runs.
                dr.Read()
                ' CONTADOR counts fetched cursor rows, including rows whose amount was zero or
                ' less and wrote no line, so it is not the number of entries. In the per-date
                ' batch, a date with one client account yields 4.
                cantidad = dr.Item("CONTADOR")

            Catch ex As Exception
                ' Rethrown unchanged so the outer Catch still rolls back; the Finally just below
                ' closes the reader first.
                Throw

            Finally

                ' Commit and Rollback fail while a reader is still open on the connection, so the
                ' reader is closed on every path before either one runs.
                dr.Close()

            End Try

            ' Zero fetched rows means the loops never ran and nothing was inserted. Exit Try skips
            ' the commit and goes to Finally, leaving the transaction neither committed nor rolled
            ' back here.
            If cantidad = 0 Then
                ' This is a normal outcome, not an error, so no message box is shown.
                resultado = "No existen registros para generar"
                ' Exit Try leaves the outer Try directly; Catch is not entered because no
                ' exception was raised.
                Exit Try
            End If

            ' Only here do the headers, lines and MOVIASIENTOMOVI links become visible together;
            ' before this point any failure discards all of them.
            myTrans.Commit()
            ' The returned text lets the caller tell success apart from the no-rows case and from
            ' the empty failure result.
            resultado = "Registros generados"


        Catch ex As Exception

            ' Rollback can throw on its own, for instance when the server has already ended the
            ' transaction, so it gets its own Try.
            Try
                ' Passing the transaction's own name rolls everything back to the start of this
                ' call, discarding every header, line and link inserted.
                myTrans.Rollback("CancelacionPrestamoPer")

            Catch errRollback As Exception
                ' SqlTransaction.Connection is Nothing once the transaction has completed. While
                ' it is still attached, both errors are shown and the method returns at once;
                ' otherwise control falls through to show only the first error.
                If Not myTrans.Connection Is Nothing Then
                    ' Shows both exception texts in one box, the original error first.
                    MsgBox(ex.ToString & vbCrLf & errRollback.ToString)
                    resultado = ""
                    ' Returning from Catch still runs the outer Finally, so ser.Cerrar is called
                    ' on this path too.
                    Return resultado
                End If

            End Try
            ' ex.ToString includes the type, message and stack trace; this method reports failures
            ' itself rather than rethrowing them.
            MsgBox(ex.ToString)
            ' The empty string is the only failure signal the caller receives.
            resultado = ""
        Finally
            ' Runs after success, after Exit Try and after either Return in Catch, so ser.Cerrar
            ' is reached on every path that entered the Try.
            ser.Cerrar(sqlc)

        End Try
        Return resultado

    End Function
End Class
