Imports System.Data.SqlClient
Imports BD

''' <summary>
''' Generates accounting entries (asientos) for association loans. Each public method follows the
''' same steps: open the shared connection, start a named transaction, and send one T-SQL batch. The
''' batch inserts MOVIASIENTO headers, MOVIASIENTODET lines and MOVIASIENTOMOVI links, then reads
''' back how many cursor rows were processed. The method commits only when that count is nonzero.
''' Because sqlc, cmd, myTrans, dt and dr are instance fields reused by every method, calls on one
''' instance must not overlap.
''' </summary>
Public Class SentAsientosAso
    ''' <summary>
    ''' Supplies the currency quote table that every method reads before building its batch.
    ''' </summary>
    Private funcion As New Funcion.Funcion
    Private sentAuditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Opens sqlc before each transaction starts (Abrir) and closes it in each method's Finally
    ''' block (Cerrar).
    ''' </summary>
    Private ser As New ABD
    ''' <summary>
    ''' One connection reused by every method; each call opens it through ser and closes it again
    ''' before returning.
    ''' </summary>
    Private sqlc As SqlConnection
    ''' <summary>
    ''' Every method sets Connection, Transaction, CommandText and CommandTimeout again before
    ''' executing. Only DevengadoPlanillaAso clears and adds Parameters, so the parameters it adds
    ''' stay on this command for later calls on the same instance.
    ''' </summary>
    Private cmd As SqlCommand
    ''' <summary>
    ''' Transaction of the call in progress; each method begins it with a name and passes that same
    ''' name to Rollback.
    ''' </summary>
    Private myTrans As SqlTransaction
    ''' <summary>
    ''' Holds the batch text of the call in progress; rebuilt from scratch by each method.
    ''' </summary>
    Private sql As String
    Private dtCodigo As New DataTable("CODIGO")
    Private dtDescripcion As New DataTable("DESCRIPCION")
    ''' <summary>
    ''' Holds the quote table of the call in progress; replaced on every call.
    ''' </summary>
    Private dt As New DataTable
    ''' <summary>
    ''' Reader over the single CONTADOR row that each batch returns; each method closes it before
    ''' Commit or Rollback can run on the connection.
    ''' </summary>
    Private dr As SqlDataReader
    Private da As SqlDataAdapter

    ''' <summary>
    ''' Creates the command and an unopened connection; ser.Abrir opens the connection later, inside
    ''' each method.
    ''' </summary>
    Public Sub New()
        cmd = New SqlCommand()
        sqlc = New SqlConnection()
    End Sub

#Region "ENTREGA DE PRESTAMOS"
    ''' <summary>
    ''' Builds one asiento per FECHAEGRESO for the company's non-deleted loan cash disbursements
    ''' (PRESTAMOCAJAEGRESO) that have no MOVIASIENTOMOVI link yet and match condiciones. Returns
    ''' the number of cursor rows processed. Returns 0 when nothing qualified, when an error was
    ''' shown, or when the rollback itself failed. condiciones is appended as-is after a filter
    ''' inside each WHERE clause. It must therefore be empty or start with AND, and it may use the
    ''' aliases CE, PC, A, PCA and S.
    ''' </summary>
    Public Function EntregaPrestamosAso(ByVal condiciones As String, ByVal codMonedaPrincipal As Long, ByVal centroCosto As Long, ByVal codSucursal As Long, _
                                        ByVal canDecimalesImporte As String, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Long

        ' Runs before the Try, so a failure while opening the connection or starting the
        ' transaction reaches the caller instead of the Catch below.
        ser.Abrir(sqlc)
        ' The name given here must match the one passed to Rollback in the Catch block.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EntregaPrestamoAso")
        ' Both assignments are needed on every call because cmd is shared and must run inside this
        ' call's transaction.
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            ' The new table is replaced on the next line anyway.
            dt = New DataTable
            ' Asks for the quote of the current date, as text in the current culture's short date
            ' format. That quote goes into every asiento header whatever its egreso date. If the
            ' table has no rows, Rows(0) below throws and the outer Catch rolls back.
            dt = funcion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

            ' The quote arrives as text and is embedded directly in the batch, so it is turned
            ' into a SQL numeric literal first.
            Dim cotVenta1 As String = dt.Rows(0).Item("Cotizacion1venta")
            ' Order matters: every '.' is removed before ',' becomes '.'. For example, "1.234,56"
            ' becomes "1234,56" and then "1234.56". Swapping the two Replace calls would delete
            ' the decimal point just created.
            cotVenta1 = cotVenta1.Replace(".", "")
            cotVenta1 = cotVenta1.Replace(",", ".")

            ' Same reformatting for the second quote, which goes into COTIZACION2 of each header.
            Dim cotVenta2 As String = dt.Rows(0).Item("Cotizacion2venta")
            cotVenta2 = cotVenta2.Replace(".", "")
            cotVenta2 = cotVenta2.Replace(",", ".")

            ' The batch is rebuilt from scratch on every call.
            sql = ""

            ' The method arguments and the reformatted quotes are concatenated into SET statements
            ' rather than passed as parameters. Each one must therefore be valid numeric text in
            ' T-SQL, canDecimalesImporte included, or the whole batch fails and the Catch rolls
            ' back.
            sql = " DECLARE @CODEMPRESA NUMERIC(9) " & _
                        " DECLARE @CODUSUARIO NUMERIC(9) " & _
                        " DECLARE @CODSUCURSAL NUMERIC(9) " & _
                        " DECLARE @CODASIENTO NUMERIC(25) " & _
                        " DECLARE @CODMODULO NUMERIC(9) " & _
                        " DECLARE @CODSISTEMAS NUMERIC(9) " & _
                        " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) " & _
                        " DECLARE @COTIZACION1P NUMERIC(18,5) " & _
                        " DECLARE @COTIZACION2P NUMERIC(18,5) " & _
                        " DECLARE @FECHAASIENTO DATETIME " & _
                        " DECLARE @CONTADOR NUMERIC(25) " & _
                        " DECLARE @CODCENTROCOSTO NUMERIC(9) " & _
                        " DECLARE @CANDECIMALESIMPORTE NUMERIC(9) " & _
                        " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & _
                        " DECLARE @CODEGRESO NUMERIC(25) " & _
                        " DECLARE @COLUMNA INT " & _
                        " DECLARE @FECHAEGRESO DATETIME " & _
                        " DECLARE @IMPORTE NUMERIC(18,5) " & _
                        " DECLARE @CODPLANCUENTA NUMERIC(25) " & _
                        " DECLARE @CODDETASIENTO NUMERIC(18) " & _
                        " DECLARE @FECHAANTERIOR DATETIME " & _
                        " DECLARE @COMENTARIOD CHAR(80) " & _
                        " DECLARE @PRIMERO  INT " & _
                        " DECLARE @FECHA DATETIME " & _
                        " DECLARE @ASO VARCHAR(80) " & _
                        " SET @CONTADOR = 0 " & _
                        " SET @CODSUCURSAL =  " & codSucursal & " " & _
                        " SET @CODEMPRESA =   " & codEmpresa & " " & _
                        " SET @CODUSUARIO =    " & codUsuario & " " & _
                        " SET @CODCENTROCOSTO =   " & centroCosto & " " & _
                        " SET @CANDECIMALESIMPORTE =  " & canDecimalesImporte & "  " & _
                        " SET @CODMONEDAPRINCIPAL  = " & codMonedaPrincipal & " " & _
                        " SET @COTIZACION1P = " & cotVenta1 & " " & _
                        " SET @COTIZACION2P = " & cotVenta2 & " " & _
                        " DECLARE ENTREGAPRESTAMOASO CURSOR STATIC FOR " & _
                        " SELECT 1 AS COLUMNA, CE.FECHAEGRESO AS FECHAEGRESO, " & _
                            " SUM((PC.CAPITAL * PC.COTIZACION1)) AS IMPORTE, " & _
                            " A.CTACLIENTE AS CODPLANCUENTA, '' AS ASO " & _
                            " FROM PRESTAMOCAJAEGRESO CE " & _
                            " INNER JOIN ASOCIACIONPRESTAMOCAB PC ON CE.CODPRESTAMOASO = PC.CODPRESTAMO " & _
                            " INNER JOIN ASOCIACION A ON PC.CODASOCIACION = A.CODASOCIACION " & _
                            " INNER JOIN PRESTAMOCAJACONCEPTO PCA ON CE.CODCONCEPTO = PCA.CODCONCEPTO " & _
                            " INNER JOIN SUCURSAL S ON CE.CODSUCURSAL = S.CODSUCURSAL " & _
                            " WHERE CE.ELIMINADO = 0 AND CE.CODEMPRESA = @CODEMPRESA " & _
                            " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = CE.CODEGRESO) = 0 " & condiciones & " " & _
                            " AND A.CTACLIENTE IS NOT NULL " & _
                            " AND A.CTAINTERESAVENCER IS NOT NULL " & _
                            " AND PCA.CODPLANCUENTA IS NOT NULL " & _
                            " AND (SELECT CTARETENCION " & _
                            " FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & _
                            " AND A.CTAINTDOCADEVENGAR IS NOT NULL " & _
                            " GROUP BY CE.FECHAEGRESO, A.CTACLIENTE " & _
                            " UNION ALL " & _
                            " SELECT 2 AS COLUMNA, CE.FECHAEGRESO AS FECHAEGRESO, " & _
                            " SUM((PC.INTERES * PC.COTIZACION1)) AS IMPORTE, " & _
                            " A.CTAINTERESAVENCER AS CODPLANCUENTA, '' AS ASO " & _
                            " FROM PRESTAMOCAJAEGRESO CE " & _
                            " INNER JOIN ASOCIACIONPRESTAMOCAB PC ON CE.CODPRESTAMOASO = PC.CODPRESTAMO " & _
                            " INNER JOIN ASOCIACION A ON PC.CODASOCIACION = A.CODASOCIACION " & _
                            " INNER JOIN PRESTAMOCAJACONCEPTO PCA ON CE.CODCONCEPTO = PCA.CODCONCEPTO " & _
                            " INNER JOIN SUCURSAL S ON CE.CODSUCURSAL = S.CODSUCURSAL " & _
                            " WHERE CE.ELIMINADO = 0 AND CE.CODEMPRESA = @CODEMPRESA " & _
                            " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = CE.CODEGRESO) = 0 " & condiciones & " " & _
                            " AND A.CTACLIENTE IS NOT NULL " & _
                            " AND A.CTAINTERESAVENCER IS NOT NULL " & _
                            " AND PCA.CODPLANCUENTA IS NOT NULL " & _
                            " AND (SELECT CTARETENCION " & _
                            " FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & _
                            " AND A.CTAINTDOCADEVENGAR IS NOT NULL " & _
                            " GROUP BY CE.FECHAEGRESO, A.CTAINTERESAVENCER " & _
                        " UNION ALL " & _
                            " SELECT 3 AS COLUMNA, CE.FECHAEGRESO AS FECHAEGRESO, " & _
                            " SUM((CE.IMPORTE * CE.COTIZACION1)) AS IMPORTE, " & _
                            " PCA.CODPLANCUENTA AS CODPLANCUENTA,'' AS ASO " & _
                            " FROM PRESTAMOCAJAEGRESO CE " & _
                            " INNER JOIN ASOCIACIONPRESTAMOCAB PC ON CE.CODPRESTAMOASO = PC.CODPRESTAMO " & _
                            " INNER JOIN ASOCIACION A ON PC.CODASOCIACION = A.CODASOCIACION " & _
                            " INNER JOIN PRESTAMOCAJACONCEPTO PCA ON CE.CODCONCEPTO = PCA.CODCONCEPTO " & _
                            " INNER JOIN SUCURSAL S ON CE.CODSUCURSAL = S.CODSUCURSAL " & _
                            " WHERE CE.ELIMINADO = 0 AND CE.CODEMPRESA = @CODEMPRESA " & _
                            " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = CE.CODEGRESO) = 0 " & condiciones & " " & _
                            " AND A.CTACLIENTE IS NOT NULL " & _
                            " AND A.CTAINTERESAVENCER IS NOT NULL " & _
                            " AND PCA.CODPLANCUENTA IS NOT NULL " & _
                            " AND (SELECT CTARETENCION " & _
                            " FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & _
                            " AND A.CTAINTDOCADEVENGAR IS NOT NULL " & _
                            " GROUP BY CE.FECHAEGRESO, PCA.CODPLANCUENTA " & _
                        " UNION ALL " & _
                            " SELECT 4 AS COLUMNA, CE.FECHAEGRESO AS FECHAEGRESO, " & _
                            " SUM((CE.RETENCION * CE.COTIZACION1)) AS IMPORTE, " & _
                            " (SELECT CTARETENCION " & _
                            " FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA, RTRIM(MAX(A.DESCRIPCION)) AS ASO " & _
                            " FROM PRESTAMOCAJAEGRESO CE " & _
                            " INNER JOIN ASOCIACIONPRESTAMOCAB PC ON CE.CODPRESTAMOASO = PC.CODPRESTAMO " & _
                            " INNER JOIN ASOCIACION A ON PC.CODASOCIACION = A.CODASOCIACION " & _
                            " INNER JOIN PRESTAMOCAJACONCEPTO PCA ON CE.CODCONCEPTO = PCA.CODCONCEPTO " & _
                            " INNER JOIN SUCURSAL S ON CE.CODSUCURSAL = S.CODSUCURSAL " & _
                            " WHERE CE.ELIMINADO = 0 AND CE.CODEMPRESA = @CODEMPRESA " & _
                            " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = CE.CODEGRESO) = 0 " & condiciones & " " & _
                            " AND A.CTACLIENTE IS NOT NULL " & _
                            " AND A.CTAINTERESAVENCER IS NOT NULL " & _
                            " AND PCA.CODPLANCUENTA IS NOT NULL " & _
                            " AND (SELECT CTARETENCION " & _
                            " FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & _
                            " AND A.CTAINTDOCADEVENGAR IS NOT NULL " & _
                            " GROUP BY CE.FECHAEGRESO, A.CODASOCIACION " & _
                            " HAVING SUM((CE.RETENCION * CE.COTIZACION1)) > 0 " & _
                        " UNION ALL " & _
                            " SELECT 5 AS COLUMNA, CE.FECHAEGRESO AS FECHAEGRESO, " & _
                            " SUM((PC.INTERES * PC.COTIZACION1)) AS IMPORTE, " & _
                            " A.CTAINTDOCADEVENGAR AS CODPLANCUENTA, '' AS ASO " & _
                            " FROM PRESTAMOCAJAEGRESO CE " & _
                            " INNER JOIN ASOCIACIONPRESTAMOCAB PC ON CE.CODPRESTAMOASO = PC.CODPRESTAMO " & _
                            " INNER JOIN ASOCIACION A ON PC.CODASOCIACION = A.CODASOCIACION " & _
                            " INNER JOIN PRESTAMOCAJACONCEPTO PCA ON CE.CODCONCEPTO = PCA.CODCONCEPTO " & _
                            " INNER JOIN SUCURSAL S ON CE.CODSUCURSAL = S.CODSUCURSAL " & _
                            " WHERE CE.ELIMINADO = 0 AND CE.CODEMPRESA = @CODEMPRESA " & _
                            " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = CE.CODEGRESO) = 0 " & condiciones & " " & _
                            " AND A.CTACLIENTE IS NOT NULL " & _
                            " AND A.CTAINTERESAVENCER IS NOT NULL " & _
                            " AND PCA.CODPLANCUENTA IS NOT NULL " & _
                            " AND (SELECT CTARETENCION " & _
                            " FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & _
                            " AND A.CTAINTDOCADEVENGAR IS NOT NULL " & _
                            " GROUP BY CE.FECHAEGRESO, A.CTAINTDOCADEVENGAR " & _
                            " ORDER BY CE.FECHAEGRESO, COLUMNA, CODPLANCUENTA " & _
                            " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & _
                            " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) FROM MOVIASIENTO) " & _
                            " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '3' AND CODEMPRESA = @CODEMPRESA) " & _
                            " SET @CODMODULO = (SELECT MAX(CODMODULO) FROM MODULOS WHERE DESMODULO = 'Préstamo - Asociación' AND CODEMPRESA = @CODEMPRESA) " & _
                            " OPEN ENTREGAPRESTAMOASO " & _
                            " FETCH NEXT FROM ENTREGAPRESTAMOASO INTO @COLUMNA, @FECHAEGRESO, @IMPORTE, @CODPLANCUENTA, @ASO " & _
                            " SET @PRIMERO = 0 " & _
                            " SET @FECHA = @FECHAEGRESO " & _
                            " WHILE @@FETCH_STATUS = 0 " & _
                            " BEGIN " & _
                                " IF @FECHA <> @FECHAEGRESO " & _
                                " BEGIN " & _
                                    " SET @PRIMERO = 0 " & _
                                " END " & _
                                " IF @PRIMERO = 0 " & _
                                " BEGIN " & _
                                    " SET @CODASIENTO = @CODASIENTO + 1 " & _
                                    " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
                                    " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                                    " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) " & _
                                    " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & _
                                    " @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, @FECHAEGRESO, @COTIZACION1P, @COTIZACION2P, NULL) " & _
                                    " SET @CODDETASIENTO = 1 " & _
                                    " SET @COMENTARIOD = 'Préstamos Concedidos por Asociación del ' + CONVERT(VARCHAR(10), @FECHAEGRESO, 103) " & _
                                    " DECLARE CURSORMOVIASIENTOMOVI CURSOR " & _
                                    " FOR " & _
                                    " SELECT CE.CODEGRESO AS CODEGRESO " & _
                                        " FROM PRESTAMOCAJAEGRESO CE " & _
                                        " INNER JOIN ASOCIACIONPRESTAMOCAB PC ON CE.CODPRESTAMOASO = PC.CODPRESTAMO " & _
                                        " INNER JOIN ASOCIACION A ON PC.CODASOCIACION = A.CODASOCIACION " & _
                                        " INNER JOIN PRESTAMOCAJACONCEPTO PCA ON CE.CODCONCEPTO = PCA.CODCONCEPTO " & _
                                        " INNER JOIN SUCURSAL S ON CE.CODSUCURSAL = S.CODSUCURSAL " & _
                                        " WHERE CE.ELIMINADO = 0 AND CE.CODEMPRESA = @CODEMPRESA " & _
                                        " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = CE.CODEGRESO) = 0 " & condiciones & " " & _
                                        " AND A.CTACLIENTE IS NOT NULL " & _
                                        " AND A.CTAINTERESAVENCER IS NOT NULL " & _
                                        " AND PCA.CODPLANCUENTA IS NOT NULL " & _
                                        " AND (SELECT CTARETENCION " & _
                                        " FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & _
                                        " AND A.CTAINTDOCADEVENGAR IS NOT NULL " & _
                                        " AND CAST(CE.FECHAEGRESO AS DATETIME) = @FECHAEGRESO " & _
                                    " OPEN CURSORMOVIASIENTOMOVI " & _
                                    " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODEGRESO " & _
                                    " WHILE @@FETCH_STATUS = 0 " & _
                                    " BEGIN " & _
                                        " INSERT INTO MOVIASIENTOMOVI(CODEGRESO, CODASIENTO) " & _
                                        " VALUES(@CODEGRESO, @CODASIENTO) " & _
                                        " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODEGRESO " & _
                                    " END " & _
                                    " CLOSE CURSORMOVIASIENTOMOVI " & _
                                    " DEALLOCATE CURSORMOVIASIENTOMOVI " & _
                                    " SET @FECHA = @FECHAEGRESO " & _
                                " END " & _
                                " IF (@COLUMNA = 1 " & _
                                " OR @COLUMNA = 2) AND @IMPORTE > 0 " & _
                                " BEGIN " & _
                                    " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                                    " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, @IMPORTE, 0) " & _
                                    " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                                " END " & _
                                " IF @COLUMNA <> 1" & _
                                " AND @COLUMNA <> 2 AND @IMPORTE > 0 " & _
                                " BEGIN " & _
                                    " IF @COLUMNA = 4 " & _
                                    " BEGIN " & _
                                        " SET @COMENTARIOD = 'Por Retención ' + RTRIM(@ASO)+ ' del ' + CONVERT(VARCHAR(10), @FECHAEGRESO, 103) " & _
                                        " SET @COMENTARIOD = SUBSTRING(@COMENTARIOD, 1,80) " & _
                                    " END " & _
                                    " ELSE " & _
                                    " BEGIN " & _
                                        " SET @COMENTARIOD = 'Préstamos Concedidos por Asociación del ' + CONVERT(VARCHAR(10), @FECHAEGRESO, 103) " & _
                                    " END " & _
                                    " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                                    " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, @IMPORTE) " & _
                                    " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                                " END " & _
                                " SET @PRIMERO = @PRIMERO + 1 " & _
                                " SET @CONTADOR = @CONTADOR + 1 " & _
                                " FETCH NEXT FROM ENTREGAPRESTAMOASO INTO @COLUMNA, @FECHAEGRESO, @IMPORTE, @CODPLANCUENTA, @ASO " & _
                            " END " & _
                            " CLOSE ENTREGAPRESTAMOASO " & _
                            " DEALLOCATE ENTREGAPRESTAMOASO " & _
                            " IF @CONTADOR > 0 " & _
                            " BEGIN " & _
                            " DECLARE CURSORMOVIASIENTOMOVI CURSOR " & _
                            " FOR " & _
                            " SELECT CE.CODEGRESO AS CODEGRESO " & _
                            " FROM PRESTAMOCAJAEGRESO CE " & _
                            " INNER JOIN ASOCIACIONPRESTAMOCAB PC ON CE.CODPRESTAMOASO = PC.CODPRESTAMO " & _
                            " INNER JOIN ASOCIACION A ON PC.CODASOCIACION = A.CODASOCIACION " & _
                            " INNER JOIN PRESTAMOCAJACONCEPTO PCA ON CE.CODCONCEPTO = PCA.CODCONCEPTO " & _
                            " INNER JOIN SUCURSAL S ON CE.CODSUCURSAL = S.CODSUCURSAL " & _
                            " WHERE CE.ELIMINADO = 0 AND CE.CODEMPRESA = @CODEMPRESA " & _
                            " AND (SELECT COUNT(M.CODEGRESO) FROM MOVIASIENTOMOVI M WHERE M.CODEGRESO = CE.CODEGRESO) = 0 " & condiciones & " " & _
                            " AND A.CTACLIENTE IS NOT NULL " & _
                            " AND A.CTAINTERESAVENCER IS NOT NULL " & _
                            " AND PCA.CODPLANCUENTA IS NOT NULL " & _
                            " AND (SELECT CTARETENCION " & _
                            " FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & _
                            " AND A.CTAINTDOCADEVENGAR IS NOT NULL " & _
                            " AND CAST(CE.FECHAEGRESO AS DATETIME) = @FECHAEGRESO " & _
                            " OPEN CURSORMOVIASIENTOMOVI " & _
                            " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODEGRESO " & _
                            " WHILE @@FETCH_STATUS = 0 " & _
                            " BEGIN " & _
                                " INSERT INTO MOVIASIENTOMOVI(CODEGRESO, CODASIENTO) " & _
                                " VALUES(@CODEGRESO, @CODASIENTO) " & _
                                    " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODEGRESO " & _
                            " END " & _
                            " CLOSE CURSORMOVIASIENTOMOVI " & _
                            " DEALLOCATE CURSORMOVIASIENTOMOVI " & _
                            " SET @FECHA = @FECHAEGRESO " & _
                            " END " & vbCrLf & _
                        " SELECT @CONTADOR AS CONTADOR "




            ' This batch uses no parameters, but the shared cmd may still hold parameters added by
            ' an earlier DevengadoPlanillaAso call on this instance.
            cmd.CommandText = sql

            ' CommandTimeout is in seconds, so 300000 allows the batch to run about 83 hours
            ' before ADO.NET cancels it.
            cmd.CommandTimeout = 300000

            ' All inserts happen during this call, inside myTrans; nothing is visible to other
            ' readless-than-read-uncommitted sessions until Commit.
            dr = cmd.ExecuteReader

            Dim contador As Long
            ' Any failure while reading is rethrown to the outer Catch, which rolls back. The
            ' Finally still closes the reader first, because the connection can't commit or roll
            ' back while a reader is open on it.
            Try
                dr.Read()
                ' The NUMERIC value arrives as Decimal and is converted implicitly to Long.
                contador = dr.Item("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                dr.Close()
            End Try

            ' A count of 0 means the loop never ran and the trailing block was skipped, so the
            ' batch inserted nothing. Returning without Commit leaves nothing pending that
            ' matters, and closing the connection in Finally ends the transaction.
            If contador = 0 Then
                Return 0
            Else
                ' Commit makes every header, line and link permanent together. The returned count
                ' includes cursor rows whose sum was not positive and that wrote no line.
                myTrans.Commit()

                Return contador

            End If

        Catch ex As Exception
            ' Rolling back with the transaction's own name undoes the whole transaction, including
            ' any inserts the batch completed before failing.
            Try
                myTrans.Rollback("EntregaPrestamoAso")
            Catch ex2 As Exception
                ' When Rollback fails and the transaction still has a connection, 0 is returned
                ' with no message. Otherwise execution falls through to show the original
                ' exception.
                If myTrans.Connection IsNot Nothing Then
                    Return 0
                End If
            End Try
            ' Shows the full exception text to the user. Callers get 0 both here and when nothing
            ' qualified, so the return value alone can't tell the two apart.
            MsgBox(ex.ToString)
            Return 0
        Finally
            ' Runs on every path, including the early return without Commit. Closing a
            ' SqlConnection rolls back any transaction still pending on it.
            ser.Cerrar(sqlc)
        End Try

    End Function

#End Region

#Region "DEVENGADO DE PLANILLA"
    ''' <summary>
    ''' Builds one asiento per association for the company's loan installments
    ''' (ASOCIACIONPRESTAMODET) that have no MOVIASIENTOMOVI link by CODPRESTAMO and NUMCUOTA yet.
    ''' fechaAsiento becomes the header date and mes becomes part of the comment. The return value
    ''' follows the same rules as EntregaPrestamosAso. condiciones must be empty or start with AND,
    ''' and it may use the aliases P, PD, A, S and SU.
    ''' </summary>
    Public Function DevengadoPlanillaAso(ByVal condiciones As String, ByVal codMonedaPrincipal As Long, ByVal centroCosto As Long, _
                               ByVal fechaAsiento As String, ByVal mes As String, ByVal canDecimalesImporte As String, ByVal codSucursal As Long, _
                               ByVal codUsuario As Long, ByVal codEmpresa As Long) As Long
        ' The connection is opened and the transaction started outside the Try, so failures here
        ' reach the caller directly.
        ser.Abrir(sqlc)
        ' Rollback in the Catch uses this same transaction name.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "DevengadoPlanillaAso")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            dt = New DataTable
            ' The quote of the current date is used for every asiento header, whatever value
            ' fechaAsiento has.
            dt = funcion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

            Dim cotVenta1 As String = dt.Rows(0).Item("Cotizacion1venta")
            ' Removing '.' before turning ',' into '.' yields a SQL literal; for example, "3,75"
            ' becomes "3.75" and "1.050,5" becomes "1050.5".
            cotVenta1 = cotVenta1.Replace(".", "")
            cotVenta1 = cotVenta1.Replace(",", ".")

            Dim cotVenta2 As String = dt.Rows(0).Item("Cotizacion2venta")
            ' Same conversion for the second quote.
            cotVenta2 = cotVenta2.Replace(".", "")
            cotVenta2 = cotVenta2.Replace(",", ".")

            sql = ""

            ' Numeric arguments and quotes are embedded as literals, while the date and the month
            ' arrive as the parameters @FECHAASIENTOP and @MESP added below. The batch refers to
            ' those two names directly and does not declare them.
            sql = " DECLARE @CODEMPRESA NUMERIC(9) " & _
                        " DECLARE @CODUSUARIO NUMERIC(9) " & _
                        " DECLARE @CODSUCURSAL NUMERIC(9) " & _
                        " DECLARE @CODASIENTO NUMERIC(25) " & _
                        " DECLARE @CODMODULO NUMERIC(9) " & _
                        " DECLARE @CODSISTEMAS NUMERIC(9) " & _
                        " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) " & _
                        " DECLARE @COTIZACION1P NUMERIC(18,5) " & _
                        " DECLARE @COTIZACION2P NUMERIC(18,5) " & _
                        " DECLARE @FECHAASIENTO DATETIME " & _
                        " DECLARE @CONTADOR NUMERIC(25) " & _
                        " DECLARE @CONTADORBONIF NUMERIC(25) " & _
                        " DECLARE @CODCENTROCOSTO NUMERIC(9) " & _
                        " DECLARE @CANDECIMALESIMPORTE NUMERIC(9) " & _
                        " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & _
                        " DECLARE @CODASOCIACION NUMERIC(18) " & _
                        " DECLARE @DESASOCIACION VARCHAR(80) " & _
                        " DECLARE @CODPRESTAMO NUMERIC(25) " & _
                        " DECLARE @NUMCUOTA NUMERIC(9) " & _
                        " DECLARE @COLUMNA INT " & _
                        " DECLARE @IMPORTE NUMERIC(18,5) " & _
                        " DECLARE @CODPLANCUENTA NUMERIC(25) " & _
                        " DECLARE @CODDETASIENTO NUMERIC(18) " & _
                        " DECLARE @ASOANTERIOR NUMERIC(18) " & _
                        " DECLARE @COMENTARIOD CHAR(80) " & _
                        " DECLARE @PRIMERO  INT " & _
                        " DECLARE @ASOCIACION NUMERIC(18) " & _
                        " DECLARE @TABLAASO TABLE (CODASO NUMERIC(18)) " & _
                        " SET @CONTADOR = 0 " & _
                        " SET @CONTADORBONIF = 0 " & _
                        " SET @CODSUCURSAL =  " & codSucursal & " " & _
                        " SET @CODEMPRESA =   " & codEmpresa & " " & _
                        " SET @CODUSUARIO =    " & codUsuario & " " & _
                        " SET @CODCENTROCOSTO =   " & centroCosto & " " & _
                        " SET @CANDECIMALESIMPORTE =  " & canDecimalesImporte & "  " & _
                        " SET @CODMONEDAPRINCIPAL  = " & codMonedaPrincipal & " " & _
                        " SET @COTIZACION1P = " & cotVenta1 & " " & _
                        " SET @COTIZACION2P = " & cotVenta2 & " " & _
                        " DECLARE COBROPLANILLA CURSOR STATIC FOR " & _
                        " SELECT " & _
                        " 1 AS COLUMNA, " & _
                        " MAX(A.CTADEUDORESVARIOS) AS CODPLANCUENTA, " & _
                        " SUM(PD.CUOTA * P.COTIZACION1) - ( ROUND(((SUM(PD.CUOTA * P.COTIZACION1) *" & _
                        " (ISNULL((SELECT CC.BONIPORCEN FROM ASOCIACIONCONTRATO CC " & _
                        " WHERE CC.CODCONTRATO = " & _
                        " (SELECT MAX(AC.CODCONTRATO) FROM ASOCIACIONCONTRATO AC  " & _
                        " WHERE(AC.CODASOCIACION = P.CODASOCIACION) " & _
                        " AND AC.FECHAVENCIMIENTO = (SELECT MAX(ACC.FECHAVENCIMIENTO) FROM ASOCIACIONCONTRATO ACC " & _
                        " WHERE ACC.CODASOCIACION = P.CODASOCIACION))),0))) /100),0)) AS IMPORTE, " & _
                        " P.CODASOCIACION AS CODASOCIACION, " & _
                        " RTRIM(MAX(A.DESCRIPCION)) AS DESASOCIACION " & _
                        " FROM ASOCIACIONPRESTAMODET PD " & _
                        " INNER JOIN ASOCIACIONPRESTAMOCAB P " & _
                        " ON P.CODPRESTAMO = PD.CODPRESTAMO " & _
                        " INNER JOIN ASOCIACION A ON P.CODASOCIACION = A.CODASOCIACION " & _
                        " INNER JOIN ASOCIACIONSOLICITUDPRESTAMO S ON P.CODSOLICITUD = S.CODSOLICITUD " & _
                        " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & _
                        " WHERE P.ELIMINADO = 0 AND P.CODEMPRESA = @CODEMPRESA " & _
                        " AND A.CTACLIENTE IS NOT NULL " & _
                        " AND A.CTAINTERESAVENCER IS NOT NULL " & _
                        " AND A.CTADEUDORESVARIOS IS NOT NULL " & _
                        " AND A.CTABONIFIPAGADA IS NOT NULL " & _
                        " AND A.CTAINTERESCOBRADO IS NOT NULL " & _
                        " AND A.CTAINTDOCADEVENGAR IS NOT NULL " & _
                        " AND (SELECT COUNT(M.CODPRESTAMO) FROM MOVIASIENTOMOVI M WHERE M.CODPRESTAMO = PD.CODPRESTAMO AND M.NUMCUOTA = PD.NUMCUOTA) = 0 " & _
                         " " & condiciones & " " & _
                        " GROUP BY P.CODASOCIACION " & _
                        " UNION ALL " & _
                        " SELECT " & _
                        " 2 AS COLUMNA, " & _
                        " MAX(A.CTABONIFIPAGADA) AS CODPLANCUENTA, " & _
                        " ROUND(((SUM(PD.CUOTA * P.COTIZACION1) * (ISNULL((SELECT CC.BONIPORCEN FROM ASOCIACIONCONTRATO CC " & _
                        " WHERE CC.CODCONTRATO = " & _
                        " (SELECT MAX(AC.CODCONTRATO) FROM ASOCIACIONCONTRATO AC " & _
                        " WHERE AC.CODASOCIACION = P.CODASOCIACION " & _
                        " AND AC.FECHAVENCIMIENTO = (SELECT MAX(ACC.FECHAVENCIMIENTO) FROM ASOCIACIONCONTRATO ACC " & _
                        " WHERE ACC.CODASOCIACION = P.CODASOCIACION))),0))) /100),0) AS IMPORTE, " & _
                        " P.CODASOCIACION AS CODASOCIACION, " & _
                        " RTRIM(MAX(A.DESCRIPCION)) AS DESASOCIACION " & _
                        " FROM ASOCIACIONPRESTAMODET PD " & _
                        " INNER JOIN ASOCIACIONPRESTAMOCAB P " & _
                        " ON P.CODPRESTAMO = PD.CODPRESTAMO " & _
                        " INNER JOIN ASOCIACION A ON P.CODASOCIACION = A.CODASOCIACION " & _
                        " INNER JOIN ASOCIACIONSOLICITUDPRESTAMO S ON P.CODSOLICITUD = S.CODSOLICITUD " & _
                        " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & _
                        " WHERE  P.ELIMINADO = 0 AND P.CODEMPRESA = @CODEMPRESA " & _
                        " AND A.CTACLIENTE IS NOT NULL " & _
                        " AND A.CTAINTERESAVENCER IS NOT NULL " & _
                        " AND A.CTADEUDORESVARIOS IS NOT NULL " & _
                        " AND A.CTABONIFIPAGADA IS NOT NULL " & _
                        " AND A.CTAINTERESCOBRADO IS NOT NULL " & _
                        " AND A.CTAINTDOCADEVENGAR IS NOT NULL " & _
                        " AND (SELECT COUNT(M.CODPRESTAMO) FROM MOVIASIENTOMOVI M WHERE M.CODPRESTAMO = PD.CODPRESTAMO AND M.NUMCUOTA = PD.NUMCUOTA) = 0 " & condiciones & " " & _
                        " GROUP BY P.CODASOCIACION " & _
                        " UNION ALL " & _
                        " SELECT " & _
                        " 3 AS COLUMNA, MAX(A.CTAINTDOCADEVENGAR) AS CODPLANCUENTA, " & _
                        " SUM(PD.INTERES * P.COTIZACION1) AS IMPORTE, " & _
                        " P.CODASOCIACION AS CODASOCIACION, " & _
                        " RTRIM(MAX(A.DESCRIPCION)) AS DESASOCIACION " & _
                        " FROM ASOCIACIONPRESTAMODET PD " & _
                        " INNER JOIN ASOCIACIONPRESTAMOCAB P " & _
                        " ON P.CODPRESTAMO = PD.CODPRESTAMO " & _
                        " INNER JOIN ASOCIACION A ON P.CODASOCIACION = A.CODASOCIACION " & _
                        " INNER JOIN ASOCIACIONSOLICITUDPRESTAMO S ON P.CODSOLICITUD = S.CODSOLICITUD " & _
                        " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & _
                        " WHERE  P.ELIMINADO = 0 AND P.CODEMPRESA = " & _
                        " @CODEMPRESA " & _
                        " AND A.CTACLIENTE IS NOT NULL " & _
                        " AND A.CTAINTERESAVENCER IS NOT NULL " & _
                        " AND A.CTADEUDORESVARIOS IS NOT NULL " & _
                        " AND A.CTABONIFIPAGADA IS NOT NULL " & _
                        " AND A.CTAINTERESCOBRADO IS NOT NULL " & _
                        " AND A.CTAINTDOCADEVENGAR IS NOT NULL " & _
                        " AND (SELECT COUNT(M.CODPRESTAMO) FROM MOVIASIENTOMOVI M WHERE M.CODPRESTAMO = PD.CODPRESTAMO AND M.NUMCUOTA = PD.NUMCUOTA) = 0 " & condiciones & " " & _
                        " GROUP BY P.CODASOCIACION " & _
                        " UNION ALL " & _
                        " SELECT " & _
                        " 4 AS COLUMNA, MAX(A.CTACLIENTE) AS CODPLANCUENTA, " & _
                        " SUM(PD.AMORTIZACION * P.COTIZACION1) AS IMPORTE, " & _
                        " P.CODASOCIACION AS CODASOCIACION, " & _
                        " RTRIM(MAX(A.DESCRIPCION)) AS DESASOCIACION " & _
                        " FROM ASOCIACIONPRESTAMODET PD " & _
                        " INNER JOIN ASOCIACIONPRESTAMOCAB P " & _
                        " ON P.CODPRESTAMO = PD.CODPRESTAMO " & _
                        " INNER JOIN ASOCIACION A ON P.CODASOCIACION = A.CODASOCIACION " & _
                        " INNER JOIN ASOCIACIONSOLICITUDPRESTAMO S ON P.CODSOLICITUD = S.CODSOLICITUD " & _
                        " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & _
                        " WHERE P.ELIMINADO = 0 AND P.CODEMPRESA = " & _
                        " @CODEMPRESA " & _
                        " AND A.CTACLIENTE IS NOT NULL " & _
                        " AND A.CTAINTERESAVENCER IS NOT NULL " & _
                        " AND A.CTADEUDORESVARIOS IS NOT NULL " & _
                        " AND A.CTABONIFIPAGADA IS NOT NULL " & _
                        " AND A.CTAINTERESCOBRADO IS NOT NULL " & _
                        " AND A.CTAINTDOCADEVENGAR IS NOT NULL " & _
                        " AND (SELECT COUNT(M.CODPRESTAMO) FROM MOVIASIENTOMOVI M WHERE M.CODPRESTAMO = PD.CODPRESTAMO AND M.NUMCUOTA = PD.NUMCUOTA) = 0 " & _
                         " " & condiciones & " " & _
                        " GROUP BY P.CODASOCIACION " & _
                        " UNION ALL " & _
                        " SELECT " & _
                        " 5 AS COLUMNA, MAX(A.CTAINTERESAVENCER) AS CODPLANCUENTA, " & _
                        " SUM(PD.INTERES * P.COTIZACION1) AS IMPORTE, " & _
                        " P.CODASOCIACION AS CODASOCIACION, " & _
                        " RTRIM(MAX(A.DESCRIPCION)) AS DESASOCIACION " & _
                        " FROM ASOCIACIONPRESTAMODET PD " & _
                        " INNER JOIN ASOCIACIONPRESTAMOCAB P " & _
                        " ON P.CODPRESTAMO = PD.CODPRESTAMO " & _
                        " INNER JOIN ASOCIACION A ON P.CODASOCIACION = A.CODASOCIACION " & _
                        " INNER JOIN ASOCIACIONSOLICITUDPRESTAMO S ON P.CODSOLICITUD = S.CODSOLICITUD " & _
                        " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & _
                        " WHERE  P.ELIMINADO = 0 AND P.CODEMPRESA = " & _
                        " @CODEMPRESA " & _
                        " AND A.CTACLIENTE IS NOT NULL " & _
                        " AND A.CTAINTERESAVENCER IS NOT NULL " & _
                        " AND A.CTADEUDORESVARIOS IS NOT NULL " & _
                        " AND A.CTABONIFIPAGADA IS NOT NULL " & _
                        " AND A.CTAINTERESCOBRADO IS NOT NULL " & _
                        " AND A.CTAINTDOCADEVENGAR IS NOT NULL " & _
                        " AND (SELECT COUNT(M.CODPRESTAMO) FROM MOVIASIENTOMOVI M WHERE M.CODPRESTAMO = PD.CODPRESTAMO AND M.NUMCUOTA = PD.NUMCUOTA) = 0 " & _
                         " " & condiciones & " " & _
                        " GROUP BY P.CODASOCIACION " & _
                        " UNION ALL /**/ " & _
                        " SELECT " & _
                        " 6 AS COLUMNA, MAX(A.CTAINTERESCOBRADO) AS CODPLANCUENTA, " & _
                        " SUM(PD.INTERES * P.COTIZACION1) AS IMPORTE, " & _
                        " P.CODASOCIACION AS CODASOCIACION, " & _
                        " RTRIM(MAX(A.DESCRIPCION)) AS DESASOCIACION " & _
                        " FROM ASOCIACIONPRESTAMODET PD " & _
                        " INNER JOIN ASOCIACIONPRESTAMOCAB P " & _
                        " ON P.CODPRESTAMO = PD.CODPRESTAMO " & _
                        " INNER JOIN ASOCIACION A ON P.CODASOCIACION = A.CODASOCIACION " & _
                        " INNER JOIN ASOCIACIONSOLICITUDPRESTAMO S ON P.CODSOLICITUD = S.CODSOLICITUD " & _
                        " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & _
                        " WHERE  P.ELIMINADO = 0 AND P.CODEMPRESA = " & _
                        " @CODEMPRESA " & _
                        " AND A.CTACLIENTE IS NOT NULL " & _
                        " AND A.CTAINTERESAVENCER IS NOT NULL " & _
                        " AND A.CTADEUDORESVARIOS IS NOT NULL " & _
                        " AND A.CTABONIFIPAGADA IS NOT NULL " & _
                        " AND A.CTAINTERESCOBRADO IS NOT NULL " & _
                        " AND A.CTAINTDOCADEVENGAR IS NOT NULL " & _
                        " AND (SELECT COUNT(M.CODPRESTAMO) FROM MOVIASIENTOMOVI M WHERE M.CODPRESTAMO = PD.CODPRESTAMO AND M.NUMCUOTA = PD.NUMCUOTA) = 0 " & condiciones & " " & _
                        " GROUP BY P.CODASOCIACION " & _
                        " ORDER BY DESASOCIACION, COLUMNA, CODPLANCUENTA " & _
                        " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & _
                        " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0)  " & _
                        " FROM MOVIASIENTO) " & _
                        " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " & _
                        " SET @CODMODULO = (SELECT MAX(CODMODULO) FROM MODULOS WHERE DESMODULO = 'Planilla de Descuentos - Asociación' AND CODEMPRESA = @CODEMPRESA) " & _
                        " OPEN COBROPLANILLA " & _
                        " FETCH NEXT FROM COBROPLANILLA INTO @COLUMNA, @CODPLANCUENTA, @IMPORTE, @CODASOCIACION, @DESASOCIACION " & _
                        " SET @PRIMERO = 0 " & _
                        " SET @ASOCIACION = @CODASOCIACION " & _
                        " WHILE @@FETCH_STATUS = 0 " & _
                        " BEGIN " & _
                            " IF @ASOCIACION <> @CODASOCIACION " & _
                            " BEGIN " & _
                                " SET @PRIMERO = 0 " & _
                            " END " & _
                            " IF @PRIMERO = 0 " & _
                            " BEGIN " & _
                                " SET @CODASIENTO = @CODASIENTO + 1 " & _
                                " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
                                " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                                " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) " & _
                                " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & _
                                " @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, @FECHAASIENTOP, @COTIZACION1P, @COTIZACION2P, NULL) " & _
                                " SET @CODDETASIENTO = 1 " & _
                                " SET @COMENTARIOD = 'Devengado de Plan. de ' + @MESP + '- ' + RTRIM(@DESASOCIACION) " & _
                                " /*TABLA DE ASOCIACIONES*/ " & _
                                " INSERT INTO @TABLAASO(CODASO) " & _
                                " VALUES (@CODASOCIACION) " & _
                                    " DECLARE CURSORMOVIASIENTOMOVI CURSOR " & _
                                    " FOR " & _
                                    " SELECT PD.CODPRESTAMO AS CODPRESTAMO, PD.NUMCUOTA AS NUMCUOTA " & _
                                    " FROM ASOCIACIONPRESTAMODET PD " & _
                                    " INNER JOIN ASOCIACIONPRESTAMOCAB P " & _
                                    " ON P.CODPRESTAMO = PD.CODPRESTAMO " & _
                                    " INNER JOIN ASOCIACION A ON P.CODASOCIACION = A.CODASOCIACION " & _
                                    " INNER JOIN ASOCIACIONSOLICITUDPRESTAMO S ON P.CODSOLICITUD = S.CODSOLICITUD " & _
                                    " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & _
                                    " WHERE P.ELIMINADO = 0 AND P.CODEMPRESA = " & _
                                    " @CODEMPRESA " & _
                                    " AND A.CTACLIENTE IS NOT NULL " & _
                                    " AND A.CTAINTERESAVENCER IS NOT NULL " & _
                                    " AND A.CTADEUDORESVARIOS IS NOT NULL " & _
                                    " AND A.CTABONIFIPAGADA IS NOT NULL " & _
                                    " AND A.CTAINTERESCOBRADO IS NOT NULL " & _
                                    " AND A.CTAINTDOCADEVENGAR IS NOT NULL " & _
                                    " AND (SELECT COUNT(M.CODPRESTAMO) FROM MOVIASIENTOMOVI M WHERE M.CODPRESTAMO = PD.CODPRESTAMO AND M.NUMCUOTA = PD.NUMCUOTA) = 0 " & condiciones & " " & _
                                    " AND P.CODASOCIACION = @CODASOCIACION " & _
                                    " GROUP BY PD.CODPRESTAMO, PD.NUMCUOTA " & _
                                    " OPEN CURSORMOVIASIENTOMOVI " & _
                                    " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODPRESTAMO, @NUMCUOTA " & _
                                    " WHILE @@FETCH_STATUS = 0 " & _
                                    " BEGIN " & _
                                        " INSERT INTO MOVIASIENTOMOVI(CODASIENTO, CODPRESTAMO, NUMCUOTA) " & _
                                        " VALUES(@CODASIENTO, @CODPRESTAMO, @NUMCUOTA) " & _
                                        " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODPRESTAMO, @NUMCUOTA " & _
                                    " END " & _
                                    " CLOSE CURSORMOVIASIENTOMOVI " & _
                                    " DEALLOCATE CURSORMOVIASIENTOMOVI " & _
                                    " SET @ASOCIACION = @CODASOCIACION " & _
                            " END " & _
                            " IF (@COLUMNA = 1 OR @COLUMNA = 2 OR @COLUMNA = 3) AND @IMPORTE > 0 " & _
                            " BEGIN " & _
                                " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                                " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, @IMPORTE, 0) " & _
                                " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                            " END " & _
                            " IF @COLUMNA <> 1 AND @COLUMNA <> 2 AND @COLUMNA <> 3 AND @IMPORTE > 0 " & _
                            " BEGIN " & _
                                " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                                " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, @IMPORTE) " & _
                                    " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                            " END " & _
                            " SET @PRIMERO = @PRIMERO + 1 " & _
                            " SET @CONTADOR = @CONTADOR + 1 " & _
                            " FETCH NEXT FROM COBROPLANILLA INTO @COLUMNA, @CODPLANCUENTA, @IMPORTE, @CODASOCIACION, @DESASOCIACION " & _
                        " END " & _
                        " CLOSE COBROPLANILLA " & _
                        " DEALLOCATE COBROPLANILLA " & _
                        " IF @CONTADOR > 0 " & _
                        " BEGIN " & _
                            " DECLARE CURSORMOVIASIENTOMOVI CURSOR " & _
                            " FOR " & _
                            " SELECT PD.CODPRESTAMO AS CODPRESTAMO, PD.NUMCUOTA AS NUMCUOTA " & _
                            " FROM ASOCIACIONPRESTAMODET PD " & _
                            " INNER JOIN ASOCIACIONPRESTAMOCAB P " & _
                            " ON P.CODPRESTAMO = PD.CODPRESTAMO " & _
                            " INNER JOIN ASOCIACION A ON P.CODASOCIACION = A.CODASOCIACION " & _
                            " INNER JOIN ASOCIACIONSOLICITUDPRESTAMO S ON P.CODSOLICITUD = S.CODSOLICITUD " & _
                            " INNER JOIN SUCURSAL SU ON P.CODSUCURSAL = SU.CODSUCURSAL " & _
                            " WHERE P.ELIMINADO = 0 AND P.CODEMPRESA = " & _
                            " @CODEMPRESA " & _
                            " AND A.CTACLIENTE IS NOT NULL " & _
                            " AND A.CTAINTERESAVENCER IS NOT NULL " & _
                            " AND A.CTADEUDORESVARIOS IS NOT NULL " & _
                            " AND A.CTABONIFIPAGADA IS NOT NULL " & _
                            " AND A.CTAINTERESCOBRADO IS NOT NULL " & _
                            " AND A.CTAINTDOCADEVENGAR IS NOT NULL " & _
                            " AND (SELECT COUNT(M.CODPRESTAMO) FROM MOVIASIENTOMOVI M WHERE M.CODPRESTAMO = PD.CODPRESTAMO AND M.NUMCUOTA = PD.NUMCUOTA) = 0 " & condiciones & " " & _
                            " AND P.CODASOCIACION = @CODASOCIACION " & _
                            " GROUP BY PD.CODPRESTAMO, PD.NUMCUOTA " & _
                            " OPEN CURSORMOVIASIENTOMOVI " & _
                            " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODPRESTAMO, @NUMCUOTA " & _
                            " WHILE @@FETCH_STATUS = 0 " & _
                            " BEGIN " & _
                                " INSERT INTO MOVIASIENTOMOVI(CODASIENTO, CODPRESTAMO, NUMCUOTA) " & _
                                " VALUES(@CODASIENTO, @CODPRESTAMO, @NUMCUOTA) " & _
                                " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODPRESTAMO, @NUMCUOTA " & _
                            " END " & _
                            " CLOSE CURSORMOVIASIENTOMOVI " & _
                            " DEALLOCATE CURSORMOVIASIENTOMOVI " & _
                            " SET @ASOCIACION = @CODASOCIACION " & _
                        " END " & _
                        " SELECT @CONTADOR AS CONTADOR "


            ' The assembled batch goes into the shared command.
            cmd.CommandText = sql
            ' The shared command keeps parameters between calls, so they are cleared here. Without
            ' this, a second call would add @FECHAASIENTOP and @MESP again and the server would
            ' reject the duplicate declarations.
            cmd.Parameters.Clear()
            ' AddWithValue infers an nvarchar type from the String. If() turns Nothing into empty
            ' text so the parameter still has a value. The server converts this text when it
            ' inserts it as the header date.
            cmd.Parameters.AddWithValue("@FECHAASIENTOP", If(fechaAsiento, ""))
            ' @MESP is concatenated into the CHAR(80) comment, so a long month text shortens the
            ' room left for the association description.
            cmd.Parameters.AddWithValue("@MESP", If(mes, ""))

            ' The timeout is in seconds; 300000 seconds is about 83 hours.
            cmd.CommandTimeout = 300000

            ' Runs every insert inside myTrans; the only result set is the CONTADOR row.
            dr = cmd.ExecuteReader

            Dim contador As Long
            ' A read failure is rethrown to the outer Catch, and the Finally closes the reader
            ' first so the rollback there can run on the connection.
            Try
                dr.Read()
                ' The NUMERIC(25) count arrives as Decimal and is narrowed implicitly to Long.
                contador = dr.Item("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                dr.Close()
            End Try

            ' A count of 0 means the batch inserted nothing, so the method returns without
            ' committing and Finally closes the connection.
            If contador = 0 Then
                Return 0
            Else
                ' Commits every header, line and installment link together. The returned count
                ' includes rows with non-positive sums that wrote no line.
                myTrans.Commit()

                Return contador

            End If
        Catch ex As Exception
            Try
                ' The named rollback undoes everything the batch inserted before the failure.
                myTrans.Rollback("DevengadoPlanillaAso")
            Catch ex2 As Exception
                ' A failed rollback while the transaction still has a connection returns 0 without
                ' a message. Otherwise the original exception is shown.
                If myTrans.Connection IsNot Nothing Then
                    Return 0
                End If
            End Try
            ' The exception text goes to a message box, and the caller receives the same 0 used
            ' for "nothing to post".
            MsgBox(ex.ToString)
            Return 0
        Finally
            ' Always closes the connection. A transaction left uncommitted on the early-return
            ' path is rolled back by the close.
            ser.Cerrar(sqlc)
        End Try

    End Function

#End Region


#Region "PRESTAMOS ASOCIACION"

#Region "CANCELACION ANTICIPADA"
    ''' <summary>
    ''' Builds one asiento per non-deleted cobro (ASOCIACIONCOBROCAB) of the company that has
    ''' DESCUENTO &gt; 0 and no MOVIASIENTOMOVI link yet, and returns a status text instead of a
    ''' count. condiciones must be empty or start with AND, and it may use the aliases C, ASO, S and
    ''' T. fechaAsiento is accepted but the batch dates each header from the cobro itself.
    ''' </summary>
    Public Function CancelacionAnticipadaAso(ByVal condiciones As String, ByVal codMonedaPrincipal As Long, ByVal centroCosto As Long, _
                                ByVal fechaAsiento As String, ByVal canDecimalesImporte As String, ByVal codSucursal As Long, _
                                ByVal codUsuario As Long, ByVal codEmpresa As Long) As String
        ' Opening the connection and starting the transaction happen before the Try, so errors
        ' there propagate to the caller.
        ser.Abrir(sqlc)
        ' The Catch passes the same name to Rollback.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "CancelacionAnticipadaAso")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans

        Try
            dt = New DataTable
            ' Uses the quote of the current date for every header, whatever day the cobro was
            ' recorded.
            dt = funcion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

            Dim cotVenta1 As String = dt.Rows(0).Item("Cotizacion1venta")
            ' Example: "1.234,56" loses its '.' to give "1234,56", then its ',' becomes '.',
            ' giving "1234.56", a valid T-SQL numeric literal.
            cotVenta1 = cotVenta1.Replace(".", "")
            cotVenta1 = cotVenta1.Replace(",", ".")

            Dim cotVenta2 As String = dt.Rows(0).Item("Cotizacion2venta")
            ' The same conversion feeds COTIZACION2 of each header.
            cotVenta2 = cotVenta2.Replace(".", "")
            cotVenta2 = cotVenta2.Replace(",", ".")

            sql = ""

            ' Numeric arguments and quotes are concatenated as literals, so each must be valid
            ' numeric text or the batch fails and the Catch rolls back.
            sql = " DECLARE @CODEMPRESA NUMERIC(9) " & _
                        " DECLARE @CODUSUARIO NUMERIC(9) " & _
                        " DECLARE @CODSUCURSAL NUMERIC(9) " & _
                        " DECLARE @CODASIENTO NUMERIC(25) " & _
                        " DECLARE @CODMODULO NUMERIC(9) " & _
                        " DECLARE @CODSISTEMAS NUMERIC(9) " & _
                        " DECLARE @CODMONEDAPRINCIPAL NUMERIC(9) " & _
                        " DECLARE @COTIZACION1P NUMERIC(18,5) " & _
                        " DECLARE @COTIZACION2P NUMERIC(18,5) " & _
                        " DECLARE @FECHAASIENTO DATETIME " & _
                        " DECLARE @CONTADOR NUMERIC(25) " & _
                        " DECLARE @CODCENTROCOSTO NUMERIC(9) " & _
                        " DECLARE @CANDECIMALESIMPORTE NUMERIC(9) " & _
                        " DECLARE @NUMMOVIMIENTO NUMERIC(18) " & _
                        " DECLARE @CODCOBRO NUMERIC(25) " & _
                        " DECLARE @COLUMNA INT " & _
                        " DECLARE @FECHACANCELACION VARCHAR(10) " & _
                        " DECLARE @IMPORTE NUMERIC(18,5) " & _
                        " DECLARE @CODPLANCUENTA NUMERIC(25) " & _
                        " DECLARE @CODDETASIENTO NUMERIC(18) " & _
                        " DECLARE @FECHAANTERIOR DATETIME " & _
                        " DECLARE @COMENTARIOD VARCHAR(80) " & _
                        " DECLARE @PRIMERO  INT " & _
                        " DECLARE @COBRO NUMERIC(25) " & _
                        " DECLARE @SOCIO VARCHAR(100) " & _
                        " DECLARE @NUMCOMPROBANTE VARCHAR(25) " & _
                        " SET @CONTADOR = 0 " & _
                        " SET @CODSUCURSAL =  " & codSucursal & " " & _
                        " SET @CODEMPRESA =   " & codEmpresa & " " & _
                        " SET @CODUSUARIO =    " & codUsuario & " " & _
                        " SET @CODCENTROCOSTO =   " & centroCosto & " " & _
                        " SET @CANDECIMALESIMPORTE =  " & canDecimalesImporte & " " & _
                        " SET @CODMONEDAPRINCIPAL  = " & codMonedaPrincipal & " " & _
                        " SET @COTIZACION1P = " & cotVenta1 & " " & _
                        " SET @COTIZACION2P = " & cotVenta2 & " " & _
                        " DECLARE CANCELACIONPRESTAMOASO CURSOR STATIC FOR " & _
                        " /*CAPITAL  + GASTOS + INTERES DEVENGADO (CTACREDITOAUTILIZAR DE PRESTAMOCONFIGURACION)*/ " & _
                        " SELECT 1 AS COLUMNA, C.CODCOBRO AS CODCOBRO, MAX(C.NUMCOMPROBANTE) AS NUMCOMPROBANTE, " & _
                        " ISNULL((SELECT RTRIM(MAX(SO.APELLIDO)) + ', ' + RTRIM(MAX(SO.NOMBRE)) " & _
                        " FROM ASOCIACIONSOCIOS SO " & _
                        " INNER JOIN ASOCIACIONPRESTAMOCAB PC ON PC.CODSOCIO = SO.CODSOCIO " & _
                        " WHERE PC.CODPRESTAMO = (SELECT MAX(CD.CODPRESTAMO) FROM ASOCIACIONCOBRODET CD WHERE CD.CODCOBRO = C.CODCOBRO)),'') AS SOCIO, " & _
                        " CONVERT(VARCHAR(10),MAX(C.FECGRA),103) AS FECHACANCELACION, " & _
                        " SUM(C.CAPITAL * C.COTIZACION1)+ SUM(C.GASTOS * C.COTIZACION1) + SUM(C.INTERESDEVUELTO * C.COTIZACION1) AS IMPORTE, " & _
                        " (SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) AS CODPLANCUENTA " & _
                        " FROM ASOCIACIONCOBROCAB C " & _
                        " INNER JOIN ASOCIACION ASO ON C.CODASOCIACION = ASO.CODASOCIACION " & _
                        " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & _
                        " INNER JOIN TIPOCOMPROBANTE T ON C.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                        " WHERE C.CODEMPRESA = @CODEMPRESA " & _
                        " AND C.DESCUENTO > 0 " & _
                        " AND C.ELIMINADO = 0 " & _
                        " AND (SELECT COUNT(M.CODCOBRO) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRO = C.CODCOBRO) = 0 " & condiciones & " " & _
                        " AND(SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & _
                        " AND ASO.CTAINTDOCADEVENGAR IS NOT NULL " & _
                        " AND ASO.CTACLIENTE IS NOT NULL " & _
                        " AND ASO.CTAINTERESAVENCER  IS NOT NULL " & _
                        " AND ASO.CTAINTERESCOBRADO  IS NOT NULL " & _
                        " AND T.CODPLANCUENTA IS NOT NULL " & _
                        " GROUP BY C.CODCOBRO " & _
                        " UNION ALL " & _
                        " /*SALDO DE INTERES (CTADOCADEVENGAR DE ASOCIACION)*/ " & _
                        " SELECT 2 AS COLUMNA, C.CODCOBRO AS CODCOBRO, MAX(C.NUMCOMPROBANTE) AS NUMCOMPROBANTE, " & _
                        " ISNULL((SELECT RTRIM(MAX(SO.APELLIDO)) + ', ' + RTRIM(MAX(SO.NOMBRE)) " & _
                        " FROM ASOCIACIONSOCIOS SO " & _
                        " INNER JOIN ASOCIACIONPRESTAMOCAB PC ON PC.CODSOCIO = SO.CODSOCIO " & _
                        " WHERE PC.CODPRESTAMO = (SELECT MAX(CD.CODPRESTAMO) FROM ASOCIACIONCOBRODET CD WHERE CD.CODCOBRO = C.CODCOBRO)),'') AS SOCIO, " & _
                        " CONVERT(VARCHAR(10),MAX(C.FECGRA),103) AS FECHACANCELACION, " & _
                        " SUM(C.INTERES * C.COTIZACION1)  AS IMPORTE, " & _
                        " MAX(ASO.CTAINTDOCADEVENGAR)  AS CODPLANCUENTA " & _
                        " FROM ASOCIACIONCOBROCAB C " & _
                        " INNER JOIN ASOCIACION ASO ON C.CODASOCIACION = ASO.CODASOCIACION " & _
                        " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & _
                        " INNER JOIN TIPOCOMPROBANTE T ON C.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                        " WHERE C.CODEMPRESA = @CODEMPRESA " & _
                        " AND C.DESCUENTO > 0 " & _
                        " AND C.ELIMINADO = 0 " & _
                        " AND (SELECT COUNT(M.CODCOBRO) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRO = C.CODCOBRO) = 0 " & condiciones & " " & _
                        " AND(SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & _
                        " AND ASO.CTAINTDOCADEVENGAR IS NOT NULL " & _
                        " AND ASO.CTACLIENTE IS NOT NULL " & _
                        " AND ASO.CTAINTERESAVENCER  IS NOT NULL " & _
                        " AND ASO.CTAINTERESCOBRADO  IS NOT NULL " & _
                        " AND T.CODPLANCUENTA IS NOT NULL " & _
                        " GROUP BY C.CODCOBRO " & _
                        " UNION ALL " & _
                        " /*HABER*/ " & _
                        " /* CAPITAL A ASOCIACION (CTACLIENTE DE ASOCIACION)*/ " & _
                        " SELECT 3 AS COLUMNA, C.CODCOBRO AS CODCOBRO, MAX(C.NUMCOMPROBANTE) AS NUMCOMPROBANTE, " & _
                        " ISNULL((SELECT RTRIM(MAX(SO.APELLIDO)) + ', ' + RTRIM(MAX(SO.NOMBRE)) " & _
                        " FROM ASOCIACIONSOCIOS SO " & _
                        " INNER JOIN ASOCIACIONPRESTAMOCAB PC ON PC.CODSOCIO = SO.CODSOCIO " & _
                        " WHERE PC.CODPRESTAMO = (SELECT MAX(CD.CODPRESTAMO) FROM ASOCIACIONCOBRODET CD WHERE CD.CODCOBRO = C.CODCOBRO)),'') AS SOCIO, " & _
                        " CONVERT(VARCHAR(10),MAX(C.FECGRA),103) AS FECHACANCELACION, " & _
                        " SUM(C.CAPITAL * C.COTIZACION1) AS IMPORTE, " & _
                        " MAX(ASO.CTACLIENTE)  AS CODPLANCUENTA " & _
                        " FROM ASOCIACIONCOBROCAB C " & _
                        " INNER JOIN ASOCIACION ASO ON C.CODASOCIACION = ASO.CODASOCIACION " & _
                        " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & _
                        " INNER JOIN TIPOCOMPROBANTE T ON C.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                        " WHERE C.CODEMPRESA = @CODEMPRESA " & _
                        " AND C.DESCUENTO > 0 " & _
                        " AND C.ELIMINADO = 0 " & _
                        " AND (SELECT COUNT(M.CODCOBRO) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRO = C.CODCOBRO) = 0 " & condiciones & " " & _
                        " AND (SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & _
                        " AND ASO.CTAINTDOCADEVENGAR IS NOT NULL " & _
                        " AND ASO.CTACLIENTE IS NOT NULL " & _
                        " AND ASO.CTAINTERESAVENCER  IS NOT NULL " & _
                        " AND ASO.CTAINTERESCOBRADO  IS NOT NULL " & _
                        " AND T.CODPLANCUENTA IS NOT NULL " & _
                        " GROUP BY C.CODCOBRO " & _
                        " UNION ALL " & _
                        " /* INTERES A VENCER (CTAINTAVENCER DE ASOCIACION)*/ " & _
                        " SELECT 4 AS COLUMNA, C.CODCOBRO AS CODCOBRO, MAX(C.NUMCOMPROBANTE) AS NUMCOMPROBANTE, " & _
                        " ISNULL((SELECT RTRIM(MAX(SO.APELLIDO)) + ', ' + RTRIM(MAX(SO.NOMBRE)) " & _
                        " FROM ASOCIACIONSOCIOS SO " & _
                        " INNER JOIN ASOCIACIONPRESTAMOCAB PC ON PC.CODSOCIO = SO.CODSOCIO " & _
                        " WHERE PC.CODPRESTAMO = (SELECT MAX(CD.CODPRESTAMO) FROM ASOCIACIONCOBRODET CD WHERE CD.CODCOBRO = C.CODCOBRO)),'') AS SOCIO, " & _
                        " CONVERT(VARCHAR(10),MAX(C.FECGRA),103) AS FECHACANCELACION, " & _
                        " SUM(C.INTERES * C.COTIZACION1) AS IMPORTE, " & _
                        " MAX(ASO.CTAINTERESAVENCER) AS CODPLANCUENTA " & _
                        " FROM ASOCIACIONCOBROCAB C " & _
                        " INNER JOIN ASOCIACION ASO ON C.CODASOCIACION = ASO.CODASOCIACION " & _
                        " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & _
                        " INNER JOIN TIPOCOMPROBANTE T ON C.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                        " WHERE C.CODEMPRESA = @CODEMPRESA " & _
                        " AND C.DESCUENTO > 0 " & _
                        " AND C.ELIMINADO = 0 " & _
                        " AND (SELECT COUNT(M.CODCOBRO) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRO = C.CODCOBRO) = 0 " & condiciones & " " & _
                        " AND(SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & _
                        " AND ASO.CTAINTDOCADEVENGAR IS NOT NULL " & _
                        " AND ASO.CTACLIENTE IS NOT NULL " & _
                        " AND ASO.CTAINTERESAVENCER  IS NOT NULL " & _
                        " AND ASO.CTAINTERESCOBRADO  IS NOT NULL " & _
                        " AND T.CODPLANCUENTA IS NOT NULL " & _
                        " GROUP BY C.CODCOBRO " & _
                        " UNION ALL " & _
                        " /* GASTOS  + INTERES DEVENGADO (CTAINTERESCOBRADO DE ASOCIACION)*/ " & _
                        " SELECT 5 AS COLUMNA, C.CODCOBRO AS CODCOBRO, MAX(C.NUMCOMPROBANTE) AS NUMCOMPROBANTE, " & _
                        " ISNULL((SELECT RTRIM(MAX(SO.APELLIDO)) + ', ' + RTRIM(MAX(SO.NOMBRE)) " & _
                        " FROM ASOCIACIONSOCIOS SO " & _
                        " INNER JOIN ASOCIACIONPRESTAMOCAB PC ON PC.CODSOCIO = SO.CODSOCIO " & _
                        " WHERE PC.CODPRESTAMO = (SELECT MAX(CD.CODPRESTAMO) FROM ASOCIACIONCOBRODET CD WHERE CD.CODCOBRO = C.CODCOBRO)),'') AS SOCIO, " & _
                        " CONVERT(VARCHAR(10),MAX(C.FECGRA),103) AS FECHACANCELACION, " & _
                        " SUM(C.GASTOS * C.COTIZACION1) + SUM(C.INTERESDEVUELTO * C.COTIZACION1)  AS IMPORTE, " & _
                        " MAX(ASO.CTAINTERESCOBRADO) AS CODPLANCUENTA " & _
                        " FROM ASOCIACIONCOBROCAB C " & _
                        " INNER JOIN ASOCIACION ASO ON C.CODASOCIACION = ASO.CODASOCIACION " & _
                        " INNER JOIN SUCURSAL S ON C.CODSUCURSAL = S.CODSUCURSAL " & _
                        " INNER JOIN TIPOCOMPROBANTE T ON C.CODCOMPROBANTE = T.CODCOMPROBANTE " & _
                        " WHERE C.CODEMPRESA = @CODEMPRESA " & _
                        " AND C.DESCUENTO > 0 " & _
                        " AND C.ELIMINADO = 0 " & _
                        " AND (SELECT COUNT(M.CODCOBRO) FROM MOVIASIENTOMOVI M WHERE M.CODCOBRO = C.CODCOBRO) = 0  " & condiciones & " " & _
                        " AND(SELECT CTACREDITOAUTILIZAR FROM PRESTAMOCONFIGURACION WHERE CODEMPRESA = @CODEMPRESA) IS NOT NULL " & _
                        " AND ASO.CTAINTDOCADEVENGAR IS NOT NULL " & _
                        " AND ASO.CTACLIENTE IS NOT NULL " & _
                        " AND ASO.CTAINTERESAVENCER  IS NOT NULL " & _
                        " AND ASO.CTAINTERESCOBRADO  IS NOT NULL " & _
                        " AND T.CODPLANCUENTA IS NOT NULL " & _
                        " GROUP BY C.CODCOBRO " & _
                        " ORDER BY C.CODCOBRO, COLUMNA, CODPLANCUENTA " & _
                        " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) FROM MOVIASIENTO) " & _
                        " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0)  " & _
                        " FROM MOVIASIENTO) " & _
                        " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '2' AND CODEMPRESA = @CODEMPRESA) " & _
                        " SET @CODMODULO = (SELECT MAX(CODMODULO) FROM MODULOS WHERE DESMODULO = 'Cancelación Anticipada' AND CODEMPRESA = @CODEMPRESA) " & _
                        " OPEN CANCELACIONPRESTAMOASO " & _
                        " FETCH NEXT FROM CANCELACIONPRESTAMOASO INTO @COLUMNA, @CODCOBRO, @NUMCOMPROBANTE, @SOCIO, @FECHACANCELACION, @IMPORTE, @CODPLANCUENTA " & _
                        " SET @PRIMERO = 0 " & _
                        " SET @COBRO= @CODCOBRO " & _
                        " WHILE @@FETCH_STATUS = 0 " & _
                        " BEGIN " & _
                            " IF @COBRO <> @CODCOBRO " & _
                            " BEGIN " & _
                                " SET @PRIMERO = 0 " & _
                            " END " & _
                            " IF @PRIMERO = 0 " & _
                            " BEGIN " & _
                                " SET @CODASIENTO = @CODASIENTO + 1 " & _
                                " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & _
                                " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & _
                                " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, CODASIENTOCONTA) " & _
                                " VALUES(@CODASIENTO, @CODSUCURSAL, @CODSISTEMAS, @CODMODULO, @CODUSUARIO, @CODEMPRESA, " & _
                                " @CODCENTROCOSTO, @NUMMOVIMIENTO, GETDATE(), @CODMONEDAPRINCIPAL, @FECHACANCELACION, @COTIZACION1P, @COTIZACION2P, NULL) " & _
                                " SET @CODDETASIENTO = 1 " & _
                                " SET @COMENTARIOD = SUBSTRING(('Canc. Antic. Nº:' + @NUMCOMPROBANTE + ' ' + @SOCIO + ' liq. al '+ CONVERT(VARCHAR(10), @FECHACANCELACION, 103)),1,80) " & _
                                " /*MOVIASIENTOMOVI*/ " & _
                                " INSERT INTO MOVIASIENTOMOVI(CODCOBRO, CODASIENTO) " & _
                                " VALUES(@CODCOBRO, @CODASIENTO) " & _
                                " SET @COBRO = @CODCOBRO " & _
                            " END " & _
                            " IF (@COLUMNA = 1 " & _
                            " OR @COLUMNA = 2) AND @IMPORTE > 0 " & _
                            " BEGIN " & _
                                " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                                " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, @IMPORTE, 0) " & _
                                " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                            " END " & _
                            " IF @COLUMNA <> 1" & _
                            " AND @COLUMNA <> 2 AND @IMPORTE > 0 " & _
                            " BEGIN " & _
                                " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & _
                                " VALUES (@CODDETASIENTO, @CODASIENTO, @CODPLANCUENTA, @COMENTARIOD, 0, @IMPORTE) " & _
                                " SET @CODDETASIENTO = @CODDETASIENTO + 1 " & _
                            " END " & _
                            " SET @PRIMERO = @PRIMERO + 1 " & _
                            " SET @CONTADOR = @CONTADOR + 1 " & _
                            " FETCH NEXT FROM CANCELACIONPRESTAMOASO INTO @COLUMNA, @CODCOBRO, @NUMCOMPROBANTE, @SOCIO, @FECHACANCELACION, @IMPORTE, @CODPLANCUENTA " & _
                        " END " & _
                        " CLOSE CANCELACIONPRESTAMOASO " & _
                        " DEALLOCATE CANCELACIONPRESTAMOASO " & _
                        " SELECT @CONTADOR AS CONTADOR "


            ' This batch declares no parameters, though the shared command may still hold those
            ' added by an earlier DevengadoPlanillaAso call.
            cmd.CommandText = sql

            ' CommandTimeout is in seconds, so this allows roughly 83 hours.
            cmd.CommandTimeout = 300000

            ' All headers, lines and links are inserted during this call, inside myTrans.
            dr = cmd.ExecuteReader

            Dim contador As Long
            ' A read failure is rethrown to the outer Catch. The Finally closes the reader first
            ' so the rollback can use the connection.
            Try
                dr.Read()
                ' The NUMERIC value arrives as Decimal and is converted implicitly to Long.
                contador = dr.Item("CONTADOR")
            Catch ex As Exception
                Throw
            Finally
                dr.Close()
            End Try

            ' A count of 0 means the cursor returned no rows and nothing was inserted, so the
            ' method returns the message without committing.
            If contador = 0 Then
                Return "No existen registros para generar"
            Else
                ' Commits all asientos of the run together; the caller receives text rather than
                ' the count.
                myTrans.Commit()

                Return "Registros generados"

            End If
        Catch ex As Exception
            Try
                ' Rolling back by the transaction's name undoes every insert the batch made before
                ' failing.
                myTrans.Rollback("CancelacionAnticipadaAso")
            Catch ex2 As Exception
                ' If Rollback itself fails while the transaction still has a connection, the
                ' method returns the failure text without showing the original error.
                If myTrans.Connection IsNot Nothing Then
                    Return "Registros no fueron generados"
                End If
            End Try
            ' The full exception is shown in a message box before the failure text is returned.
            MsgBox(ex.ToString)
            Return "Registros no fueron generados"
        Finally
            ' Runs on every path. Closing the connection ends any transaction left uncommitted by
            ' the early return.
            ser.Cerrar(sqlc)
        End Try

    End Function
#End Region

#End Region


End Class
