Imports BD
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Funcion.Funcion
Partial Public Class SentAsientosPer


#Region "Asientos Per"

#Region "Asiento de Cobro "

    ''' <summary>
    ''' Posts loan-collection cash receipts to the ledger by sending one T-SQL batch inside a named
    ''' transaction. Through a static cursor over a UNION ALL of entry-line queries, the batch
    ''' gathers every debit and credit for each receipt detail not yet linked in MOVIASIENTOMOVI. It
    ''' opens one MOVIASIENTO header per receipt, writes MOVIASIENTODET lines, and links the
    ''' receipt's detail rows to that header. It uses the class-shared ser, sqlc, cmd, myTrans, dt,
    ''' dr, sql and funcion members, so calls must not overlap on one instance. It returns the count
    ''' of processed cursor rows as a string and commits only when that count is above zero;
    ''' otherwise it returns "0".
    ''' </summary>
    Public Function CobroPrestamoPer030622(ByVal condiciones As String, ByVal codMonedaPrincipal As Long, ByVal centroCosto As Long, ByVal codSucursal As Long, _
                             ByVal canDecimalesImporte As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As String
        ' Opens the shared connection through ser before the transaction starts; the transaction,
        ' the command and the reader below all depend on sqlc being open.
        ser.Abrir(sqlc)
        ' The transaction name is given again in Rollback in the Catch, so both strings must stay
        ' equal. ReadCommitted applies to every statement of the batch, including the cursor
        ' reads.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "CobroPrestamoPer")
        ' cmd is shared with the class, so its connection and transaction are both reassigned
        ' here. SqlClient refuses to run a command on a connection with a pending transaction
        ' unless the command carries that transaction.
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        ' Holds the CONTADOR value read back from the batch. It stays 0 when the reader yields
        ' nothing, which later means no commit.
        Dim CONTADOR_ As Long
        ' Every failure from the quote lookup through the commit lands in the outer Catch, which
        ' rolls back the named transaction.
        Try
            dt = New DataTable
            ' Looks up today's selling quotes of the main currency for the company. An empty
            ' "Table" makes Rows(0) throw, which reaches the outer Catch and returns "0".
            dt = funcion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
            Dim cotizacion1v As String = dt.Rows(0).Item("Cotizacion1venta")
            ' The quote text becomes a T-SQL numeric literal by dropping dots and then turning
            ' commas into dots, e.g. "1.234,50" becomes "1234.50". The text must use a comma as
            ' its decimal separator, because a value like "1.5" would turn into "15".
            cotizacion1v = cotizacion1v.Replace(".", "")
            cotizacion1v = cotizacion1v.Replace(",", ".")
            ' Same conversion for the second quote; both quotes end up in every header as
            ' COTIZACION1 and COTIZACION2.
            Dim cotizacion2v As String = dt.Rows(0).Item("Cotizacion2venta")
            cotizacion2v = cotizacion2v.Replace(".", "")
            cotizacion2v = cotizacion2v.Replace(",", ".")
            sql = ""
            ' Everything from here to the final SELECT is one batch, so these T-SQL variables keep
            ' their values across both cursor loops. @CODEMPRESA and @CONCEPTOAJUSTEREDONDEO must
            ' be set before the cursor is opened, because its query reads them.
            sql = " DECLARE @CODEMPRESA NUMERIC(9) " & vbCrLf
            sql = sql & " DECLARE @CODUSUARIO NUMERIC(9) " & vbCrLf
            sql = sql & " DECLARE @CODSUCURSAL NUMERIC(9) " & vbCrLf
            sql = sql & " DECLARE @CODASIENTO NUMERIC(25) " & vbCrLf
            sql = sql & " DECLARE @CODMODULO NUMERIC(9) " & vbCrLf
            sql = sql & " DECLARE @CODSISTEMAS NUMERIC(9) " & vbCrLf
            sql = sql & " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) " & vbCrLf
            sql = sql & " DECLARE @COTIZACION1P NUMERIC(18,5) " & vbCrLf
            sql = sql & " DECLARE @COTIZACION2P NUMERIC(18,5) " & vbCrLf
            sql = sql & " DECLARE @FECHAASIENTO DATETIME " & vbCrLf
            sql = sql & " DECLARE @CONTADOR NUMERIC(25) " & vbCrLf
            sql = sql & " DECLARE @CONTADORCAN NUMERIC(25) " & vbCrLf
            sql = sql & " DECLARE @CODCENTROCOSTO NUMERIC(9) " & vbCrLf
            sql = sql & " DECLARE @CANDECIMALESIMPORTE NUMERIC(9) " & vbCrLf
            sql = sql & " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & vbCrLf
            sql = sql & " DECLARE @CODINGRESO NUMERIC(25) " & vbCrLf
            sql = sql & " DECLARE @CODINGRESOANT NUMERIC(25) " & vbCrLf
            ' Carries the column number of each cursor row. 1 means a debit line and any other
            ' value a credit line; the number also orders the lines inside one entry.
            sql = sql & " DECLARE @COLUMNA INT " & vbCrLf
            sql = sql & " DECLARE @FECHAINGRESO DATETIME " & vbCrLf
            sql = sql & " DECLARE @IMPORTE NUMERIC(18,5) " & vbCrLf
            sql = sql & " DECLARE @CODPLANCUENTA NUMERIC(25) " & vbCrLf
            sql = sql & " DECLARE @CODDETASIENTO NUMERIC(18) " & vbCrLf
            sql = sql & " DECLARE @FECHAANTERIOR DATETIME " & vbCrLf
            sql = sql & " DECLARE @COMENTARIOD CHAR(80) " & vbCrLf
            ' Counts the rows already handled for the current receipt; 0 means a new header must
            ' be created before the row's detail line.
            sql = sql & " DECLARE @PRIMERO  INT " & vbCrLf
            sql = sql & " DECLARE @FECHA DATETIME " & vbCrLf
            sql = sql & " DECLARE @CODINGRESODET NUMERIC(18) " & vbCrLf
            sql = sql & " DECLARE @NUMPRESTAMO CHAR(20) " & vbCrLf
            sql = sql & " DECLARE @CLIENTE CHAR(100) " & vbCrLf
            sql = sql & " DECLARE @CONCEPTOAJUSTEREDONDEO NUMERIC(25) " & vbCrLf
            ' Counts every fetched cursor row, including rows whose amount is skipped, and is the
            ' value returned to the caller.
            sql = sql & " SET @CONTADOR = 0 " & vbCrLf
            ' The .NET arguments are spliced in as literals. The Long values print as plain
            ' integers, while canDecimalesImporte must already be valid numeric text.
            sql = sql & " SET @CODSUCURSAL  = " & codSucursal & " " & vbCrLf
            sql = sql & " SET @CODEMPRESA =   " & codEmpresa & " " & vbCrLf
            sql = sql & " SET @CODUSUARIO =   " & codUsuario & " " & vbCrLf
            sql = sql & " SET @CODCENTROCOSTO =   " & centroCosto & " " & vbCrLf
            sql = sql & " SET @CANDECIMALESIMPORTE =  " & canDecimalesImporte & "  " & vbCrLf
            sql = sql & " SET @CODMONEDAPRINCIPAL  = " & codMonedaPrincipal & " " & vbCrLf
            ' Relies on the conversion above: the quote must read like 1234.50, or the batch fails
            ' to parse.
            sql = sql & " SET @COTIZACION1P = " & cotizacion1v & " " & vbCrLf
            sql = sql & " SET @COTIZACION2P = " & cotizacion2v & " " & vbCrLf
            ' Concept code for rounding adjustments in sale details. Rows under this concept are
            ' subtracted from the client credit and posted on their own in column 9. A missing
            ' configuration row leaves the code NULL, so those lookups match nothing and fall back
            ' to 0.
            sql = sql & " SET @CONCEPTOAJUSTEREDONDEO = (SELECT CONCEPTOAJUSTEREDONDEO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA =  " & codEmpresa & ") " & vbCrLf
            ' STATIC copies the full result when the cursor is opened. Links added to
            ' MOVIASIENTOMOVI inside the loop therefore do not drop later rows of the same
            ' receipt, which the COUNT(...) = 0 filter would otherwise exclude.
            sql = sql & " DECLARE COBROPRESTAMOPER CURSOR STATIC FOR " & vbCrLf
            sql = sql & "  /* DEBE CAJA */  " & vbCrLf
            ' Every UNION ALL branch returns the same seven columns in this order, matching the
            ' FETCH INTO list: column number, receipt date, amount in main currency, ledger
            ' account, receipt code, loan number and client name.
            sql = sql & " SELECT 1 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf
            ' Column 1 debits the cash concept account with the receipt total converted by the
            ' receipt's own quote, e.g. 500 × 7,000 = 3,500,000.
            sql = sql & " I.IMPORTE * I.COTIZACION1 AS IMPORTE,  " & vbCrLf
            sql = sql & " CO.CODPLANCUENTA AS CODPLANCUENTA , " & vbCrLf
            ' STR turns the loan number into right-aligned text, and LTRIM/RTRIM strip its padding
            ' so it reads cleanly in the line comment.
            sql = sql & " PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf
            sql = sql & " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf
            ' Grouping PRESTAMOCOBRO by CODINGRESO leaves one row per receipt, so a receipt that
            ' settles several installments does not multiply this cash row by its installments.
            sql = sql & " INNER JOIN (select MAX(codingreso) as codingreso from prestamocobro group by CODINGRESO) PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf
            ' The inner join with PRESTAMOCABECERA below keeps only detail lines that carry a
            ' loan, and each such line yields one row of this branch.
            sql = sql & " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
            sql = sql & " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
            sql = sql & " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf
            ' Skips detail lines already linked to an entry, which keeps a receipt from being
            ' posted twice across runs.
            sql = sql & " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0  " & vbCrLf
            ' condiciones is pasted as-is into every branch and into both link cursors. It must be
            ' empty or start with AND, and may use only aliases present in all of them: I, IDE,
            ' CO, P, CL and S.
            sql = sql & condiciones & vbCrLf
            ' Receipts whose concept or client has no ledger account are left out entirely and
            ' stay unlinked for a later run.
            sql = sql & " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
            ' Both interest accounts must be configured for the company. If either is NULL, every
            ' branch returns nothing and the method returns "0".
            sql = sql & " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf
            sql = sql & " UNION ALL " & vbCrLf
            sql = sql & " /* DEBE INTERESES A DEVENGAR */  " & vbCrLf
            sql = sql & " SELECT 1 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf
            ' Also debits deferred interest. This branch joins the raw PRESTAMOCOBRO, so each
            ' collected installment adds its own row with its INTERES converted by the receipt
            ' quote.
            sql = sql & " (PC.INTERES * I.COTIZACION1)  AS IMPORTE, " & vbCrLf
            sql = sql & " (SELECT CTAINTERESADEVENGAR  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf
            sql = sql & " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf
            sql = sql & " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCOBRO PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
            sql = sql & " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
            sql = sql & " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf
            sql = sql & " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0 " & vbCrLf
            sql = sql & condiciones & vbCrLf
            sql = sql & " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & "  -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf
            sql = sql & " UNION ALL " & vbCrLf
            sql = sql & " /* DEBE INGRESOS NO DEVENGADOS (GADM)*/  " & vbCrLf
            sql = sql & " SELECT 1 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf
            ' Administrative expense of the installment being collected, found by loan and
            ' installment number, converted and rounded to 5 decimals. A missing installment row
            ' gives 0, and amounts of 0 are never written as lines.
            sql = sql & " ISNULL((SELECT ROUND((GASTOADMINISTRATIVO * I.COTIZACION1),5) FROM PRESTAMODETALLE PD WHERE PD.CODPRESTAMO = PC.CODPRESTAMO AND PD.NUMCUOTA = PC.NUMCUOTA),0) AS IMPORTE, " & vbCrLf
            ' The debit account is the ledger account of the concept configured as administrative
            ' expenses.
            sql = sql & " (SELECT pcc.CODPLANCUENTA  FROM PRESTAMOCONFIGURACION pco " & vbCrLf
            sql = sql & " inner join PRESTAMOCAJACONCEPTO pcc on pcc.CODCONCEPTO = pco.CONCEPTOGASTOSADMINISTRATIVOS " & vbCrLf
            sql = sql & " WHERE pco.CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf
            sql = sql & " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf
            sql = sql & " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCOBRO PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
            sql = sql & " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
            sql = sql & " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf
            sql = sql & " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0  " & vbCrLf
            sql = sql & " " & condiciones & vbCrLf
            sql = sql & " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            ' This branch, and columns 5 and 6, apply only when a sale tied to the receipt
            ' contains the administrative-expense concept. The expense debit and its two credits
            ' therefore appear together or not at all.
            sql = sql & " AND (SELECT COUNT(VED.CODCONCEPTO)" & vbCrLf
            sql = sql & " FROM PRESTAMOVENTASDETALLE VED " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOVENTAS PC1 ON PC1.CODVENTA=VED.CODVENTA" & vbCrLf
            sql = sql & " WHERE(PC1.CODINGRESO = I.CODINGRESO)" & vbCrLf
            sql = sql & " AND VED.CODCONCEPTO= (SELECT pco.CONCEPTOGASTOSADMINISTRATIVOS FROM PRESTAMOCONFIGURACION pco " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO pcc on pcc.CODCONCEPTO = pco.CONCEPTOGASTOSADMINISTRATIVOS " & vbCrLf
            sql = sql & " WHERE pco.CODEMPRESA = @CODEMPRESA))>0" & vbCrLf
            sql = sql & "  -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf
            sql = sql & " UNION ALL " & vbCrLf
            sql = sql & " /* HABER CLIENTES O DEUDORES POR PRESTAMOS */ " & vbCrLf
            sql = sql & " SELECT 2 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf
            sql = sql & " /*CASE  WHEN   " & vbCrLf
            sql = sql & " (SELECT COUNT(CODINGRESO)FROM PRESTAMOCAJAINGRESODET T WHERE T.CODINGRESO = IDE.CODINGRESO)=1  THEN" & vbCrLf
            sql = sql & " (I.IMPORTE - (case PC.MORA when ABS(pc.MORA) then pc.MORA else 0 end) " & vbCrLf
            sql = sql & " - (case PC.PUNITORIO when ABS(pc.punitorio) then pc.punitorio else 0 end) ) * I.COTIZACION1  " & vbCrLf
            sql = sql & " ELSE IDE.IMPORTE END*/ " & vbCrLf
            ' Client credit has three cases. With one detail line in the receipt, it is the header
            ' total less non-negative mora and punitorio, times the quote. Otherwise, with exactly
            ' one loan line, it is that line's amount less the same charges, times the quote.
            ' Otherwise it is the detail line's own amount. Example: total 110,000, mora 5,000,
            ' punitorio -200 and quote 1 give 110,000 - 5,000 - 0 = 105,000.
            sql = sql & " CASE  WHEN   " & vbCrLf
            sql = sql & " (SELECT COUNT(CODINGRESO)FROM PRESTAMOCAJAINGRESODET T WHERE T.CODINGRESO = IDE.CODINGRESO)=1 " & vbCrLf
            ' "case X when ABS(X)" matches only when X is zero or positive. A negative or NULL
            ' value falls to else 0, so it never raises the credit.
            sql = sql & " THEN  (I.IMPORTE  - (case PC.MORA when ABS(pc.MORA) then pc.MORA else 0 end) " & vbCrLf
            sql = sql & " - (case PC.PUNITORIO when ABS(pc.punitorio) then pc.punitorio else 0 end) ) * I.COTIZACION1" & vbCrLf
            sql = sql & " WHEN (SELECT COUNT(CODINGRESO)FROM PRESTAMOCAJAINGRESODET T WHERE T.CODINGRESO = IDE.CODINGRESO AND T.CODPRESTAMO IS NOT NULL)=1" & vbCrLf
            ' The WHEN above guarantees exactly one matching loan line, so this scalar subquery
            ' yields a single amount.
            sql = sql & " THEN  ((SELECT (T.IMPORTE)FROM PRESTAMOCAJAINGRESODET T WHERE T.CODINGRESO = IDE.CODINGRESO AND T.CODPRESTAMO IS NOT NULL)" & vbCrLf
            sql = sql & " -(case PC.MORA when ABS(pc.MORA) then pc.MORA else 0 end) " & vbCrLf
            sql = sql & " - (case PC.PUNITORIO when ABS(pc.punitorio) then pc.punitorio else 0 end))  * I.COTIZACION1" & vbCrLf
            sql = sql & " ELSE IDE.IMPORTE END" & vbCrLf
            ' The rounding-adjustment amount of the receipt is taken off the client credit and
            ' posted separately in column 9. For example, 105,000 - 500 = 104,500 here and 500
            ' there, so the total credited stays 105,000.
            sql = sql & " - ISNULL(( SELECT MAX((PVD.PRECIOVENTABRUTO * PVD.CANTIDADVENTA))" & vbCrLf
            sql = sql & " FROM PRESTAMOVENTAS PV  INNER JOIN PRESTAMOVENTASDETALLE PVD ON PV.CODVENTA=PVD.CODVENTA" & vbCrLf
            sql = sql & " WHERE PVD.CODCONCEPTO = @CONCEPTOAJUSTEREDONDEO AND PV.CODINGRESO=I.CODINGRESO),0) AS IMPORTE,  " & vbCrLf
            sql = sql & "  CL.CODPLANCUENTA AS CODPLANCUENTA,   PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, " & vbCrLf
            sql = sql & "   RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf
            sql = sql & " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf
            ' This grouping also sums mora and punitorio over all installments of the receipt, so
            ' the CASE subtracts the receipt-wide charges.
            sql = sql & " INNER JOIN (select MAX(codingreso) as codingreso, sum(mora) as mora, sum(punitorio) as punitorio from prestamocobro group by CODINGRESO) PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
            sql = sql & " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
            sql = sql & " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf
            sql = sql & " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0   " & vbCrLf
            sql = sql & condiciones & vbCrLf
            sql = sql & " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf
            sql = sql & "UNION ALL" & vbCrLf
            sql = sql & " /* HABER INTERESES COBRADOS O GANADOS(JUDICIALES) */ " & vbCrLf
            sql = sql & " SELECT  " & vbCrLf
            sql = sql & " 3 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf
            ' Judicial income is the largest detail line of the receipt without a loan, minus its
            ' eleventh rounded to a whole unit, e.g. 11,000 - 1,000 = 10,000. With no such line
            ' the result is 0 and no line is written.
            sql = sql & " (SELECT ISNULL( MAX(IMPORTE)- ROUND(MAX(IMPORTE/11),0),0) " & vbCrLf
            ' Looks at the other lines of the same receipt, because lines without a loan never
            ' survive the join with PRESTAMOCABECERA in the outer query.
            sql = sql & " FROM PRESTAMOCAJAINGRESODET T WHERE T.CODINGRESO = IDE.CODINGRESO AND T.CODPRESTAMO IS NULL)IMPORTE, " & vbCrLf
            sql = sql & " (SELECT CTAINGJUDICIALES FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA" & vbCrLf
            sql = sql & " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf
            sql = sql & " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf
            sql = sql & " INNER JOIN (select MAX(codingreso) as codingreso, sum(mora) as mora, sum(punitorio) as punitorio from prestamocobro group by CODINGRESO) PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
            sql = sql & " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
            sql = sql & " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA   " & vbCrLf
            sql = sql & " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0  " & vbCrLf
            sql = sql & " " & condiciones & vbCrLf
            sql = sql & " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf
            sql = sql & " UNION ALL " & vbCrLf
            sql = sql & " /*IVA HABER INTERESES COBRADOS O GANADOS (JUDICIALES)*/ " & vbCrLf
            sql = sql & " SELECT  " & vbCrLf
            sql = sql & " 4 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf
            sql = sql & " (SELECT " & vbCrLf
            ' MAX - (MAX - ROUND(MAX/11,0)) reduces to ROUND(MAX/11,0), the tax part. For 11,000,
            ' columns 3 and 4 give 10,000 and 1,000, which add back to the full line.
            sql = sql & " ISNULL(MAX(IMPORTE)- (MAX(IMPORTE)- ROUND(MAX(IMPORTE/11),0)),0) " & vbCrLf
            sql = sql & " FROM PRESTAMOCAJAINGRESODET T WHERE T.CODINGRESO = IDE.CODINGRESO AND T.CODPRESTAMO IS NULL)IMPORTE, " & vbCrLf
            ' Tax lines credit the CUENTADEBE of the company's 10 percent IVA row.
            sql = sql & " (SELECT CUENTADEBE FROM IVA WHERE CODEMPRESA = @CODEMPRESA AND PORCENTAJEIVA = 10) AS CODPLANCUENTA " & vbCrLf
            sql = sql & " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf
            sql = sql & " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf
            sql = sql & " INNER JOIN (select MAX(codingreso) as codingreso, sum(mora) as mora, sum(punitorio) as punitorio from prestamocobro group by CODINGRESO) PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
            sql = sql & " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
            sql = sql & " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA   " & vbCrLf
            sql = sql & " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0   " & vbCrLf
            sql = sql & " " & condiciones & vbCrLf
            sql = sql & " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & "   /* HABER OTROS INGRESOS (GADM) */  " & vbCrLf
            sql = sql & "  -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf
            sql = sql & " UNION ALL " & vbCrLf
            sql = sql & " SELECT 5 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf
            ' Column 5 credits the expense net of 10 percent tax: GASTOADMINISTRATIVO × quote /
            ' 1.1, rounded to 5 decimals, e.g. 11,000 gives 10,000.
            sql = sql & " ROUND(ISNULL((SELECT (GASTOADMINISTRATIVO * I.COTIZACION1) FROM PRESTAMODETALLE PD WHERE PD.CODPRESTAMO = PC.CODPRESTAMO AND PD.NUMCUOTA = PC.NUMCUOTA),0)/1.1,5) AS IMPORTE, " & vbCrLf
            sql = sql & " (SELECT CTAGASTOSADMINISTRATIVOS FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf
            sql = sql & " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf
            sql = sql & " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCOBRO PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
            sql = sql & " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
            sql = sql & " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf
            sql = sql & " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0   " & vbCrLf
            sql = sql & " " & condiciones & vbCrLf
            sql = sql & " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT COUNT(VED.CODCONCEPTO)" & vbCrLf
            sql = sql & " FROM PRESTAMOVENTASDETALLE VED " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOVENTAS PC1 ON PC1.CODVENTA=VED.CODVENTA" & vbCrLf
            sql = sql & " WHERE(PC1.CODINGRESO = I.CODINGRESO)" & vbCrLf
            sql = sql & " AND VED.CODCONCEPTO= (SELECT pco.CONCEPTOGASTOSADMINISTRATIVOS FROM PRESTAMOCONFIGURACION pco " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO pcc on pcc.CODCONCEPTO = pco.CONCEPTOGASTOSADMINISTRATIVOS " & vbCrLf
            sql = sql & " WHERE pco.CODEMPRESA = @CODEMPRESA))>0" & vbCrLf
            sql = sql & "  -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf
            sql = sql & "/* IVA HABER OTROS INGRESOS (GADM) */  " & vbCrLf
            sql = sql & " UNION ALL " & vbCrLf
            sql = sql & " SELECT 6 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf
            ' Column 6 credits the tax part, the gross amount minus gross/1.1, rounded to 2
            ' decimals, e.g. 11,000 - 10,000 = 1,000.
            sql = sql & " ROUND(ISNULL((SELECT (GASTOADMINISTRATIVO * I.COTIZACION1)-((GASTOADMINISTRATIVO * I.COTIZACION1)/1.1) FROM PRESTAMODETALLE PD WHERE PD.CODPRESTAMO = PC.CODPRESTAMO AND PD.NUMCUOTA = PC.NUMCUOTA),0),2) AS IMPORTE, " & vbCrLf
            sql = sql & " (SELECT CUENTADEBE FROM IVA WHERE CODEMPRESA = @CODEMPRESA AND PORCENTAJEIVA = 10) AS CODPLANCUENTA " & vbCrLf
            sql = sql & " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf
            sql = sql & " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCOBRO PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
            sql = sql & " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
            sql = sql & " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf
            sql = sql & " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0   " & vbCrLf
            sql = sql & " " & condiciones & vbCrLf
            sql = sql & " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT COUNT(VED.CODCONCEPTO)" & vbCrLf
            sql = sql & " FROM PRESTAMOVENTASDETALLE VED " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOVENTAS PC1 ON PC1.CODVENTA=VED.CODVENTA" & vbCrLf
            sql = sql & " WHERE(PC1.CODINGRESO = I.CODINGRESO)" & vbCrLf
            sql = sql & " AND VED.CODCONCEPTO= (SELECT pco.CONCEPTOGASTOSADMINISTRATIVOS FROM PRESTAMOCONFIGURACION pco " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO pcc on pcc.CODCONCEPTO = pco.CONCEPTOGASTOSADMINISTRATIVOS " & vbCrLf
            sql = sql & " WHERE pco.CODEMPRESA = @CODEMPRESA))>0" & vbCrLf
            sql = sql & "  -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf
            sql = sql & " UNION ALL " & vbCrLf
            sql = sql & " /* HABER INTERESES COBRADOS O GANADOS SIN IVA */ " & vbCrLf
            sql = sql & " SELECT 7 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf
            ' Column 7 credits collected interest net of tax: INTERES/1.1 rounded to 5 decimals,
            ' then times the quote, e.g. 5,500 gives 5,000.
            sql = sql & " ISNULL((ROUND((PC.INTERES / 1.1),5) * I.COTIZACION1),0) AS IMPORTE, " & vbCrLf
            sql = sql & " (SELECT CTAINTERESCOBRADO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf
            sql = sql & " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf
            sql = sql & " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCOBRO PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
            sql = sql & " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
            sql = sql & " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf
            sql = sql & " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0   " & vbCrLf
            sql = sql & " " & condiciones & vbCrLf
            sql = sql & " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & "  -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf
            sql = sql & " UNION ALL " & vbCrLf
            sql = sql & " /* IVA HABER INTERESES COBRADOS */ " & vbCrLf
            sql = sql & " SELECT 7 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf
            ' The tax on that interest is also tagged 7, so inside a receipt the two lines are
            ' ordered by account. INTERES/11 is rounded to 2 decimals, e.g. 5,500 gives 500, which
            ' with the net line adds back to 5,500.
            sql = sql & " ISNULL((ROUND((PC.INTERES / 11),2) * I.COTIZACION1) ,0) AS IMPORTE, " & vbCrLf
            sql = sql & " (SELECT CUENTADEBE FROM IVA WHERE CODEMPRESA = @CODEMPRESA AND PORCENTAJEIVA = 10) AS CODPLANCUENTA " & vbCrLf
            sql = sql & " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf
            sql = sql & " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCOBRO PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
            sql = sql & " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
            sql = sql & " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf
            sql = sql & " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0    " & vbCrLf
            sql = sql & " " & condiciones & vbCrLf
            sql = sql & " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & "  -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf
            sql = sql & " /* HABER IVA PUNITORIO+MORA */  " & vbCrLf
            sql = sql & " UNION ALL " & vbCrLf
            sql = sql & " SELECT 8 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf
            ' Column 8 holds the tax on mora and punitorio of each installment. Each charge is
            ' divided by 11 and rounded to a whole unit before conversion, e.g. mora 1,100 and
            ' punitorio 550 give 100 + 50 = 150. The PRESTAMODETALLE lookup only requires the
            ' installment to exist; otherwise the amount is 0.
            sql = sql & " ISNULL((SELECT (ROUND(PC.MORA/11,0) + ROUND(PC.PUNITORIO/11,0) ) *  I.COTIZACION1 FROM PRESTAMODETALLE PD WHERE PD.CODPRESTAMO = PC.CODPRESTAMO AND PD.NUMCUOTA = PC.NUMCUOTA),0) AS IMPORTE, " & vbCrLf
            sql = sql & " (SELECT CUENTADEBE FROM IVA WHERE CODEMPRESA = @CODEMPRESA AND PORCENTAJEIVA = 10) AS CODPLANCUENTA " & vbCrLf
            sql = sql & " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf
            sql = sql & " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCOBRO PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
            sql = sql & " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
            sql = sql & " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf
            sql = sql & " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0     " & vbCrLf
            sql = sql & " " & condiciones & vbCrLf
            sql = sql & " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf
            sql = sql & "  /* HABER INTERESES MORATORIOS S/IVA */  " & vbCrLf
            sql = sql & " UNION ALL " & vbCrLf
            sql = sql & " SELECT 8 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf
            ' Net mora credit: the receipt's summed mora / 1.1, rounded to 2 decimals and
            ' converted, e.g. 1,100 gives 1,000.
            sql = sql & " ISNULL(ROUND((PC.MORA/1.1),2)  * I.COTIZACION1,0) AS IMPORTE," & vbCrLf
            sql = sql & " (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf
            sql = sql & " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf
            sql = sql & " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf
            sql = sql & " INNER JOIN (select MAX(codingreso) as codingreso, sum(mora) as mora, sum(punitorio) as punitorio from prestamocobro group by CODINGRESO) PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
            sql = sql & " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
            sql = sql & " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf
            sql = sql & " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0    " & vbCrLf
            sql = sql & " " & condiciones & vbCrLf
            sql = sql & " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            ' PC here is the grouped sum, so this test drops receipts whose total mora is not
            ' positive.
            sql = sql & " AND PC.MORA > 0 " & vbCrLf
            sql = sql & "   /* HABER INTERESES PUNITORIO S/IVA */  " & vbCrLf
            sql = sql & " -------------------------------------------------------------------------------------------------------------------------------" & vbCrLf
            sql = sql & " UNION ALL " & vbCrLf
            sql = sql & " SELECT 8 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf
            sql = sql & " ( "
            ' Net punitorio, taken only when the summed punitorio is not negative, then divided by
            ' 1.1, rounded to 2 decimals and converted, e.g. 550 gives 500.
            sql = sql & " (case PC.PUNITORIO when ABS(pc.punitorio) then ISNULL(ROUND((PC.PUNITORIO/1.1),2),0) else 0 end) ) * I.COTIZACION1 AS IMPORTE," & vbCrLf
            sql = sql & " (SELECT CTAINTERESPUNITORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & vbCrLf
            sql = sql & " , PC.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf
            sql = sql & " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf
            sql = sql & " INNER JOIN (select MAX(codingreso) as codingreso, sum(mora) as mora, sum(punitorio) as punitorio from prestamocobro group by CODINGRESO) PC ON I.CODINGRESO = PC.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
            sql = sql & " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
            sql = sql & " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf
            sql = sql & " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0    " & vbCrLf
            sql = sql & " " & condiciones & vbCrLf
            sql = sql & " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            ' Together with the CASE above, this keeps the line only for receipts whose summed
            ' punitorio is strictly positive.
            sql = sql & " AND PC.PUNITORIO > 0" & vbCrLf
            sql = sql & " ------------------------------------------------------------------------------------------------------------------------------- " & vbCrLf
            sql = sql & " UNION ALL" & vbCrLf
            sql = sql & " /* AJUSTE POR REDONDEO */ " & vbCrLf
            sql = sql & " SELECT 9 AS COLUMNA, I.FECHAINGRESO AS FECHAINGRESO, " & vbCrLf
            ' Column 9 credits the rounding adjustment to its configured account. The amount is
            ' the largest price × quantity among the receipt's sale lines under the adjustment
            ' concept, the same amount subtracted from the client credit in column 2.
            sql = sql & " ISNULL(( SELECT MAX((PVD.PRECIOVENTABRUTO * PVD.CANTIDADVENTA))" & vbCrLf
            sql = sql & " FROM PRESTAMOVENTAS PV " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOVENTASDETALLE PVD ON PV.CODVENTA=PVD.CODVENTA" & vbCrLf
            sql = sql & " WHERE PVD.CODCONCEPTO = @CONCEPTOAJUSTEREDONDEO AND PV.CODINGRESO=I.CODINGRESO),0) AS IMPORTE,  " & vbCrLf
            sql = sql & " (SELECT CTAINGRESOAJUSTEREDONDEO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA," & vbCrLf
            ' This branch has no PRESTAMOCOBRO join, so the receipt code comes from the header. It
            ' still yields one row per loan detail line, and rows with amount 0 are only counted,
            ' not written.
            sql = sql & "   I.CODINGRESO, LTRIM(RTRIM(STR(P.NUMPRESTAMO))) AS NUMPRESTAMO, RTRIM(CL.NOMBRE) + ' ' + RTRIM(CL.APELLIDO) AS CLIENTE " & vbCrLf
            sql = sql & " FROM PRESTAMOCAJAINGRESOCAB I " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJAINGRESODET IDE ON I.CODINGRESO = IDE.CODINGRESO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf
            sql = sql & " INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
            sql = sql & " INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
            sql = sql & " WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf
            sql = sql & " AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0   " & vbCrLf
            sql = sql & " " & condiciones & vbCrLf
            sql = sql & " AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & " AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            ' Ordering by date, receipt and column keeps all rows of one receipt together, which
            ' the receipt-change test in the loop depends on. Within each entry it also puts the
            ' column 1 debits before the credits.
            sql = sql & " ORDER BY I.FECHAINGRESO, PC.CODINGRESO, COLUMNA, CODPLANCUENTA " & vbCrLf
            ' Entry and movement numbers continue from the current maxima and go up by one for
            ' each new receipt inside the loop. For example, maxima 120 and 340 make the first
            ' entry 121 with movement 341.
            sql = sql & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & vbCrLf
            sql = sql & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0)  FROM MOVIASIENTO) " & vbCrLf
            ' System and module are found by a fixed system number and module description for the
            ' company. MAX returns NULL when none matches, and that NULL goes into each header.
            sql = sql & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf
            sql = sql & " SET @CODMODULO = (SELECT MAX(CODMODULO) FROM MODULOS WHERE DESMODULO = 'Préstamos Personales Cobrados' AND CODEMPRESA = @CODEMPRESA) " & vbCrLf
            ' OPEN runs the union and snapshots it; the first FETCH primes @@FETCH_STATUS for the
            ' WHILE test.
            sql = sql & " OPEN COBROPRESTAMOPER " & vbCrLf
            sql = sql & " FETCH NEXT FROM COBROPRESTAMOPER INTO @COLUMNA, @FECHAINGRESO, @IMPORTE, @CODPLANCUENTA, @CODINGRESO, @NUMPRESTAMO, @CLIENTE  " & vbCrLf
            ' Starting at 0 forces a header for the first row, and seeding the previous receipt
            ' with the first receipt keeps the change test from firing on it.
            sql = sql & " SET @PRIMERO = 0 " & vbCrLf
            sql = sql & " SET @CODINGRESOANT = @CODINGRESO " & vbCrLf
            sql = sql & " WHILE @@FETCH_STATUS = 0 " & vbCrLf
            sql = sql & " BEGIN " & vbCrLf
            ' Rebuilt on every row from the fetched loan and client; the CHAR(80) variable cuts
            ' longer text to 80 characters.
            sql = sql & " SET @COMENTARIOD = 'Cobro de Préstamos Personales Nro. ' + RTRIM(@NUMPRESTAMO) + ' - ' + @CLIENTE " & vbCrLf
            ' A new receipt code resets @PRIMERO, so its first row opens a fresh entry, while rows
            ' of the same receipt keep writing into the entry already open.
            sql = sql & "   IF @CODINGRESOANT <> @CODINGRESO " & vbCrLf
            sql = sql & "   BEGIN " & vbCrLf
            sql = sql & "       SET @PRIMERO = 0 " & vbCrLf
            sql = sql & "   END " & vbCrLf
            sql = sql & "   IF @PRIMERO = 0 " & vbCrLf
            sql = sql & "   BEGIN " & vbCrLf
            ' New header for the receipt: both counters advance, the entry date is the receipt
            ' date, and the quotes are today's values from the .NET side.
            sql = sql & "       SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf
            sql = sql & "       SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf
            sql = sql & "       INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf
            sql = sql & "       CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) " & vbCrLf
            sql = sql & "       VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & vbCrLf
            sql = sql & "       @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, @FECHAINGRESO, @COTIZACION1P, @COTIZACION2P, NULL) " & vbCrLf
            ' Detail numbers are per entry and restart at 1 for each receipt.
            sql = sql & "       SET @CODDETASIENTO = 1 " & vbCrLf
            sql = sql & "       /*SET @COMENTARIOD = 'Cobro de Préstamos Personales del ' + CONVERT(VARCHAR(10), @FECHAINGRESO, 103) */ " & vbCrLf
            ' Links every unlinked loan detail line of the current receipt to the new entry. GROUP
            ' BY removes the repeats that the PRESTAMOCOBRO join would produce.
            sql = sql & "       DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf
            sql = sql & "       SELECT IDE.CODINGRESO AS CODINGRESO, IDE.CODINGRESODET AS CODINGRESODET " & vbCrLf
            sql = sql & "       FROM PRESTAMOCAJAINGRESODET IDE " & vbCrLf
            sql = sql & "       INNER JOIN PRESTAMOCAJAINGRESOCAB I ON IDE.CODINGRESO = I.CODINGRESO " & vbCrLf
            sql = sql & "       INNER JOIN PRESTAMOCOBRO PC ON PC.CODINGRESO = IDE.CODINGRESO " & vbCrLf
            sql = sql & "       INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf
            sql = sql & "       INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf
            sql = sql & "       INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
            sql = sql & "       INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
            sql = sql & "       WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf
            sql = sql & "       AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0    " & vbCrLf
            sql = sql & " " & condiciones & vbCrLf
            sql = sql & "       AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & "       AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & "       AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & "       AND (SELECT CTAINTERESMORATORIO FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            ' Fixes the receipt, so fetching into @CODINGRESO below leaves it at the same value,
            ' and the outer loop's comparison still sees the current receipt.
            sql = sql & "       AND PC.CODINGRESO = @CODINGRESO " & vbCrLf
            sql = sql & "       GROUP BY IDE.CODINGRESO, IDE.CODINGRESODET " & vbCrLf
            sql = sql & "       OPEN CURSORMOVIASIENTOMOVI " & vbCrLf
            sql = sql & "       FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODINGRESO, @CODINGRESODET  " & vbCrLf
            sql = sql & "       WHILE @@FETCH_STATUS = 0 " & vbCrLf
            sql = sql & "       BEGIN " & vbCrLf
            sql = sql & "           INSERT INTO MOVIASIENTOMOVI(CODINGRESO, CODINGRESODET, CODASIENTO) " & vbCrLf
            sql = sql & "           VALUES(@CODINGRESO, @CODINGRESODET, @CODASIENTO) " & vbCrLf
            sql = sql & "           FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODINGRESO, @CODINGRESODET  " & vbCrLf
            sql = sql & "       END " & vbCrLf
            sql = sql & "       CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf
            ' Deallocating frees the cursor name, so the DECLARE above can run again for the next
            ' receipt.
            sql = sql & "       DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf
            ' Records the receipt just opened, so its later rows skip header creation.
            sql = sql & "       SET @CODINGRESOANT = @CODINGRESO" & vbCrLf
            sql = sql & "   END " & vbCrLf
            ' Column 1 rows go to IMPORTEDEBE. Amounts that are 0, negative or NULL fail the > 0
            ' test and write nothing, but the row still advances the counters below.
            sql = sql & "   IF @COLUMNA = 1 AND @IMPORTE > 0 " & vbCrLf
            sql = sql & "   BEGIN " & vbCrLf
            sql = sql & "       INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf
            sql = sql & "       VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, @IMPORTE, 0) " & vbCrLf
            sql = sql & "       SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf
            sql = sql & "   END " & vbCrLf
            ' Every other column goes to IMPORTEHABER under the same positivity rule.
            ' CODDETASIENTO grows only when a line is actually inserted, so line numbers have no
            ' gaps.
            sql = sql & "   IF @COLUMNA <> 1 AND @IMPORTE > 0 " & vbCrLf
            sql = sql & "   BEGIN " & vbCrLf
            sql = sql & "       INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf
            sql = sql & "       VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, @IMPORTE) " & vbCrLf
            sql = sql & "       SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf
            sql = sql & "   END " & vbCrLf
            ' Any value above 0 means the receipt's header exists; only a change of receipt sets
            ' it back to 0.
            sql = sql & "   SET @PRIMERO = @PRIMERO + 1 " & vbCrLf
            ' Counts fetched rows, not inserted lines, so a run whose rows all have zero amounts
            ' still returns a nonzero count and commits its headers.
            sql = sql & "   SET @CONTADOR = @CONTADOR + 1 " & vbCrLf
            ' Fetches the next row; when the snapshot is exhausted, @@FETCH_STATUS turns nonzero
            ' and the loop ends.
            sql = sql & "   FETCH NEXT FROM COBROPRESTAMOPER INTO @COLUMNA, @FECHAINGRESO, @IMPORTE, @CODPLANCUENTA, @CODINGRESO, @NUMPRESTAMO, @CLIENTE   " & vbCrLf
            sql = sql & " END " & vbCrLf
            sql = sql & " CLOSE COBROPRESTAMOPER " & vbCrLf
            sql = sql & " DEALLOCATE COBROPRESTAMOPER " & vbCrLf
            ' After the loop, when any row was processed, the linking cursor runs once more for
            ' the last receipt and the last entry number. Its COUNT(...) = 0 filter skips lines
            ' the loop already linked.
            sql = sql & " IF @CONTADOR > 0 " & vbCrLf
            sql = sql & " BEGIN " & vbCrLf
            sql = sql & "   DECLARE CURSORMOVIASIENTOMOVI CURSOR  FOR " & vbCrLf
            sql = sql & "   SELECT IDE.CODINGRESO AS CODINGRESO, IDE.CODINGRESODET AS CODINGRESODET " & vbCrLf
            sql = sql & "   FROM PRESTAMOCAJAINGRESODET IDE " & vbCrLf
            sql = sql & "   INNER JOIN PRESTAMOCAJAINGRESOCAB I ON IDE.CODINGRESO = I.CODINGRESO  " & vbCrLf
            sql = sql & "   INNER JOIN PRESTAMOCOBRO PC ON PC.CODINGRESO = IDE.CODINGRESO " & vbCrLf
            sql = sql & "   INNER JOIN PRESTAMOCAJACONCEPTO CO ON IDE.CODCONCEPTO = CO.CODCONCEPTO " & vbCrLf
            sql = sql & "   INNER JOIN PRESTAMOCABECERA P ON IDE.CODPRESTAMO = P.CODPRESTAMO " & vbCrLf
            sql = sql & "   INNER JOIN PRESTAMOCLIENTE CL ON P.CODCLIENTE = CL.CODCLIENTE " & vbCrLf
            sql = sql & "   INNER JOIN SUCURSAL S ON I.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf
            sql = sql & "   WHERE I.ELIMINADO = 0 AND I.CODEMPRESA = @CODEMPRESA " & vbCrLf
            ' condiciones is appended on the same line as the link test here, with only a space
            ' before the line break, so its text must still begin with AND.
            sql = sql & "   AND (SELECT COUNT(M.CODINGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODINGRESO = I.CODINGRESO AND M.CODINGRESODET = IDE.CODINGRESODET) = 0  " & condiciones & " " & vbCrLf
            sql = sql & "   AND CO.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & "   AND CL.CODPLANCUENTA IS NOT NULL " & vbCrLf
            sql = sql & "   AND (SELECT CTAINTERESAVENCER  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & "   AND (SELECT CTAINTERESMORATORIO  FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & vbCrLf
            sql = sql & "   AND PC.CODINGRESO = @CODINGRESO " & vbCrLf
            sql = sql & "   GROUP BY IDE.CODINGRESO, IDE.CODINGRESODET " & vbCrLf
            sql = sql & "   OPEN CURSORMOVIASIENTOMOVI " & vbCrLf
            sql = sql & "   FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODINGRESO, @CODINGRESODET " & vbCrLf
            sql = sql & "   WHILE @@FETCH_STATUS = 0 " & vbCrLf
            sql = sql & "   BEGIN " & vbCrLf
            sql = sql & "       INSERT INTO MOVIASIENTOMOVI(CODINGRESO, CODINGRESODET, CODASIENTO) " & vbCrLf
            sql = sql & "       VALUES(@CODINGRESO, @CODINGRESODET, @CODASIENTO) " & vbCrLf
            sql = sql & "       FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODINGRESO, @CODINGRESODET  " & vbCrLf
            sql = sql & "   END " & vbCrLf
            sql = sql & " CLOSE CURSORMOVIASIENTOMOVI " & vbCrLf
            sql = sql & " DEALLOCATE CURSORMOVIASIENTOMOVI " & vbCrLf
            sql = sql & " SET @CODINGRESOANT = @CODINGRESO " & vbCrLf
            sql = sql & " END " & vbCrLf
            sql = sql & "" & vbCrLf
            ' The batch's last statement returns @CONTADOR as the single-row result read by the
            ' reader below.
            sql = sql & " SELECT @CONTADOR AS CONTADOR "
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so the client effectively never cuts this long batch
            ' off.
            cmd.CommandTimeout = 99999999
            ' ExecuteReader sends the whole batch at once; the CONTADOR row comes only after every
            ' earlier statement has run.
            dr = cmd.ExecuteReader
            Try
                ' A failed Read or a missing column is caught here and leaves CONTADOR_ at 0,
                ' which keeps the transaction from being committed.
                dr.Read()
                CONTADOR_ = dr.Item("CONTADOR")
            Catch ex As Exception

            Finally
                ' The reader is closed on every path before the transaction is committed or rolled
                ' back, since the connection cannot serve other work while a reader is open.
                dr.Close()
            End Try

            ' With nothing processed, no Commit is issued, so the batch's work is not made
            ' permanent here, and "0" is returned.
            If CONTADOR_ = 0 Then
                CobroPrestamoPer030622 = 0
            Else
                ' Commit makes the headers, lines and links permanent together; the Long count is
                ' returned in its string form.
                myTrans.Commit()
                CobroPrestamoPer030622 = CONTADOR_
            End If
        Catch ex As Exception
            ' Rolls back by the same name given at BeginTransaction.
            Try
                myTrans.Rollback("CobroPrestamoPer")
            Catch ex2 As Exception
                ' If the rollback itself fails while the transaction still has its connection, the
                ' method returns "0" without showing the error; Exit Function still runs the
                ' Finally block.
                If myTrans.Connection Is Nothing = False Then
                    CobroPrestamoPer030622 = 0
                    Exit Function
                End If
            End Try
            ' Shows the full exception text in a message box before returning "0", so callers see
            ' only the 0 result.
            MsgBox(ex.ToString)
            CobroPrestamoPer030622 = 0
        Finally
            ' Runs on every path, including the early Exit Function, and hands the shared
            ' connection back to ser.
            ser.Cerrar(sqlc)
        End Try
    End Function  '-----CAJA
#End Region

#End Region

End Class
