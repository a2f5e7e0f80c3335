Option Strict Off
Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math

Namespace WelriTix
Partial Public Class IntegracionContable

    '><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><>
    '><                     DECLARACION DE VARIABLES                          ><
    '><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><>


    '><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><>
    '><                          FUNCIONES                                    ><
    '><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><><>
    Public Function LiquidacionAnticipo(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, ByVal condicionesLiquidacion As String, ByVal Tipo As Byte) As String

        Dim contador As Long

        dt = New DataTable
        ' Loads the main currency's selling rates for today's date. Only the first row of the
        ' table named Table is read, so an empty result makes Rows(0) throw before any SQL runs.
        dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")

        ' The rate arrives with '.' as thousands separator and ',' as decimal mark. Removing the
        ' dots first and then turning the comma into a dot gives a literal SQL Server can parse:
        ' 1.234,56 becomes 1234,56 and then 1234.56. Swapping the two steps would strip the new
        ' decimal point as well.
        cotizacion1 = CType(dt.Rows(0).Item("Cotizacion1venta"), String)
        cotizacion1 = cotizacion1.Replace(".", "")
        cotizacion1 = cotizacion1.Replace(",", ".")
        ' Same normalization for the second selling rate, which ends up in @COTIZACION2P.
        cotizacion2 = CType(dt.Rows(0).Item("Cotizacion2venta"), String)
        cotizacion2 = cotizacion2.Replace(".", "")
        cotizacion2 = cotizacion2.Replace(",", ".")

        sql = ""
        ' The whole posting runs as one T-SQL batch sent in a single command. Its variables and
        ' cursors exist only for that execution, and every insert joins the transaction opened
        ' below.
        sql = " DECLARE @CODLIQUIDACION NUMERIC(18), @CODEMPLEADO NUMERIC(18), @CODMONEDA NUMERIC(18) " _
        & " DECLARE @CODSUCURSAL NUMERIC(5),@CODUSUARIO NUMERIC(5),@CODEMPRESA NUMERIC(5) " _
        & " DECLARE @FECHADESDE DATETIME, @FECHAHASTA DATETIME " _
        & " DECLARE @MONEDAPRINCIPAL NUMERIC(18), @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " _
        & " DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " _
        & " DECLARE @CENTROCOSTO NUMERIC(18), @COMENTARIOD VARCHAR(100),@COMENTARIOH VARCHAR(100) " _
        & " DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18) " _
        & " DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " _
        & " DECLARE @CODASIENTO NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18) " _
        & " DECLARE @CODSISTEMAS NUMERIC(18), @CODMODULO NUMERIC(18) " _
        & " DECLARE @CODDETASIENTO NUMERIC(18), @CUENTA NUMERIC(18), @IMPORTE NUMERIC(18,5), @CONTADOR NUMERIC(18) " _
        & " DECLARE @ORDEN INT, @SUCURSAL NUMERIC(9), @MES INT, @AÑO NUMERIC(9), @IMPORTECAJA NUMERIC(18,5), @CUENTACAJA NUMERIC(25) "

        ' Caller values are spliced in as literals, so they must be plain numbers, and the rate
        ' strings rely on the normalization above to form valid decimals. @CONTADOR starts at
        ' zero, so the final SELECT reports 0 when no month qualifies.
        sql = sql & " SET @CONTADOR = 0 " _
        & " SET @EMPRESA = " & codEmpresa & " " _
        & " SET @USUARIO = " & codUsuario & " " _
        & " SET @CENTROCOSTO =  " & CodCentroCosto & " " _
        & " SET @CANDECIMALESIMPORTE = " & candecimalesimporte & " " _
        & " SET @MONEDAPRINCIPAL = " & codMonedaPrincipal & " " _
        & " SET @COTIZACION1P = " & cotizacion1 & " " _
        & " SET @COTIZACION2P = " & cotizacion2 & " "

        ' The outer cursor yields one row per year and month of FECHAHASTA. It covers type 2 bank
        ' liquidations whose department has an advance account, whose bank account has a ledger
        ' account and that are not yet in MOVIASIENTOMOVI; each month's latest dates, currency and
        ' rates stand for the group. ORDER BY uses the FECHAHASTA alias, so months post oldest
        ' first. condicionesLiquidacion must be empty or start with AND and may use only the
        ' aliases L, E, D and CB. It is repeated in every inner query so they all see the same
        ' rows.
        sql = sql & " /*LIQUIDACION DE ANTICIPO*/ " _
        & " DECLARE CURSORLIQUIDACION CURSOR STATIC FOR " _
        & " SELECT CAST(MAX(L.FECHADESDE) AS DATETIME) AS FECHADESDE, " _
        & " CAST(MAX(L.FECHAHASTA) AS DATETIME) AS FECHAHASTA, " _
        & " MAX(L.CODMONEDA) AS CODMONEDA, " _
        & " MAX(L.COTIZACION1) AS COTIZACION1, MAX(L.COTIZACION2) AS COTIZACION2, " _
        & " MONTH(L.FECHAHASTA) AS MES " _
        & " FROM LIQUIDACIONBANCO L " _
        & " INNER JOIN EMPLEADO E ON L.CODEMPLEADO = E.CODEMPLEADO " _
        & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " _
        & " INNER JOIN CUENTABANCARIA CB ON L.CODBANCO = CB.CODBANCO AND L.NUMCUENTA = CB.NUMCUENTA " _
        & " WHERE L.CODEMPRESA = @EMPRESA " _
        & " AND L.TIPO = 2 " _
        & " " & condicionesLiquidacion & " " _
        & " AND D.CUENTAANTICIPOSUELDO IS NOT NULL " _
        & " AND CB.CODPLANCUENTA IS NOT NULL " _
        & " AND (SELECT COUNT(MA.CODLIQUIDACION) FROM MOVIASIENTOMOVI MA WHERE MA.CODLIQUIDACION = L.CODLIQUIDACION AND MA.CODEMPLEADOLIQ = L.CODEMPLEADO) = 0 " _
        & " GROUP BY YEAR(FECHAHASTA), MONTH(FECHAHASTA) " _
        & " ORDER BY FECHAHASTA "

        ' Entry and movement numbers are seeded once as the current maximum plus one and rise per
        ' month, so with MAX(CODASIENTO) 40 the months get 41, 42. Each month inserts a header,
        ' restarts line numbers at 1 and reads debit rows (ORDEN 1) and credit rows (ORDEN 2). If
        ' the month's MOVISUELDODETALLE total for the SUELDOCONFIG.MOVI15 type exceeds the bank
        ' total, the debit takes that total and the gap becomes a credit to the CONFIGURACION cash
        ' account. So 1200 against 1000 gives debit 1200 and credits 1000 and 200, while 800 gives
        ' debit 1000 and no cash line.
        sql = sql & " SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " _
        & " SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " _
        & " SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '11' AND CODEMPRESA = @EMPRESA) " _
        & " SET @CODMODULO =  " & CodModulo & " " _
        & " SET @SUCURSAL = (SELECT CODSUCURSAL FROM SUCURSAL WHERE NUMSUCURSAL = '1101' AND CODEMPRESA = @EMPRESA) " _
        & " OPEN CURSORLIQUIDACION " _
        & " FETCH NEXT FROM CURSORLIQUIDACION INTO @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2, @MES " _
        & " WHILE @@FETCH_STATUS = 0 " _
        & " BEGIN " _
        & " SET @CONTADOR = @CONTADOR + 1 " _
        & " SET @AÑO = YEAR(@FECHAHASTA) " _
        & " /*MOVIASIENTO*/ " _
        & " INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " _
        & " CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2) " _
        & " VALUES(@CODASIENTO,@SUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " _
        & " @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@CODMONEDA,@FECHAHASTA,@COTIZACION1,@COTIZACION2) " _
        & " SET @CODDETASIENTO = 0 " _
        & " SET @COMENTARIOD = SUBSTRING('Liquidación de Anticipo de ' + DATENAME(MONTH,@FECHAHASTA),1,80) " _
        & " SET @COMENTARIOH = SUBSTRING('Liquidación de Anticipo de ' + DATENAME(MONTH,@FECHAHASTA),1,80) " _
        & " DECLARE CURSORDETALLE CURSOR STATIC FOR " _
        & " /*Debe*/ /*Anticipo de Sueldo*/ " _
        & " SELECT 1 AS ORDEN, D.CUENTAANTICIPOSUELDO AS CUENTA, " _
        & " CASE WHEN " _
        & " ISNULL((SELECT SUM(MD.IMPORTE) FROM MOVISUELDODETALLE MD " _
        & " INNER JOIN MOVISUELDO M ON M.CODMOVI = MD.CODMOVI " _
        & " INNER JOIN EMPLEADO E ON E.CODEMPLEADO = MD.CODEMPLEADO " _
        & " INNER JOIN DEPARTAMENTOEMPRESA DE ON DE.CODDEPARTAMENTO = E.CODDEPARTAMENTO " _
        & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON M.CODTIPOMOV = TM.CODTIPOMOV " _
        & " WHERE DE.CUENTAANTICIPOSUELDO = D.CUENTAANTICIPOSUELDO " _
        & " AND MONTH(FECHAMOVI) = @MES " _
        & " AND YEAR(FECHAMOVI) = @AÑO " _
        & " AND M.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) ),0) " _
        & " > " _
        & " SUM(L.IMPORTE * L.COTIZACION1) " _
        & " THEN (ISNULL((SELECT SUM(MD.IMPORTE) FROM MOVISUELDODETALLE MD " _
        & " INNER JOIN MOVISUELDO M ON M.CODMOVI = MD.CODMOVI " _
        & " INNER JOIN EMPLEADO E ON E.CODEMPLEADO = MD.CODEMPLEADO " _
        & " INNER JOIN DEPARTAMENTOEMPRESA DE ON DE.CODDEPARTAMENTO = E.CODDEPARTAMENTO " _
        & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON M.CODTIPOMOV = TM.CODTIPOMOV " _
        & " WHERE DE.CUENTAANTICIPOSUELDO = D.CUENTAANTICIPOSUELDO " _
        & " AND MONTH(FECHAMOVI) = @MES " _
        & " AND YEAR(FECHAMOVI) = @AÑO " _
        & " AND M.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) ),0) " _
        & " - SUM(L.IMPORTE * L.COTIZACION1)) + " _
        & " SUM(L.IMPORTE * L.COTIZACION1) " _
        & " ELSE SUM(L.IMPORTE * L.COTIZACION1) END AS IMPORTE, " _
        & " 0 AS CUENTACAJA, 0 AS IMPORTECAJA " _
        & " FROM LIQUIDACIONBANCO L " _
        & " INNER JOIN EMPLEADO E ON L.CODEMPLEADO = E.CODEMPLEADO " _
        & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " _
        & " INNER JOIN CUENTABANCARIA CB ON L.CODBANCO = CB.CODBANCO AND L.NUMCUENTA = CB.NUMCUENTA " _
        & " WHERE MONTH(L.FECHAHASTA) =  @MES AND YEAR(L.FECHAHASTA) = @AÑO AND L.CODEMPRESA = @EMPRESA " _
        & " AND L.TIPO = 2 " _
        & " " & condicionesLiquidacion & " " _
        & " AND D.CUENTAANTICIPOSUELDO IS NOT NULL " _
        & " AND CB.CODPLANCUENTA IS NOT NULL " _
        & " AND (SELECT COUNT(MA.CODLIQUIDACION) FROM MOVIASIENTOMOVI MA WHERE MA.CODLIQUIDACION = L.CODLIQUIDACION AND MA.CODEMPLEADOLIQ = L.CODEMPLEADO) = 0 " _
        & " GROUP BY D.CUENTAANTICIPOSUELDO " _
        & " UNION ALL " _
        & " /*Haber*/ /* Cuenta Bancaria*/ " _
        & " SELECT 2 AS ORDEN, CB.CODPLANCUENTA AS CUENTA, " _
        & " SUM(L.IMPORTE * L.COTIZACION1) AS IMPORTE, " _
        & " @CUENTACAJA AS CUENTACAJA, " _
        & " CASE WHEN " _
        & " ISNULL((SELECT SUM(MD.IMPORTE) FROM MOVISUELDODETALLE MD " _
        & " INNER JOIN MOVISUELDO M ON M.CODMOVI = MD.CODMOVI " _
        & " INNER JOIN EMPLEADO E ON E.CODEMPLEADO = MD.CODEMPLEADO " _
        & " INNER JOIN DEPARTAMENTOEMPRESA DE ON DE.CODDEPARTAMENTO = E.CODDEPARTAMENTO " _
        & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON M.CODTIPOMOV = TM.CODTIPOMOV " _
        & " WHERE DE.CUENTAANTICIPOSUELDO = D.CUENTAANTICIPOSUELDO " _
        & " AND MONTH(FECHAMOVI) = @MES " _
        & " AND YEAR(FECHAMOVI) = @AÑO " _
        & " AND M.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) ),0) " _
        & " > " _
        & " SUM(L.IMPORTE * L.COTIZACION1) " _
        & " THEN ISNULL((SELECT SUM(MD.IMPORTE) FROM MOVISUELDODETALLE MD " _
        & " INNER JOIN MOVISUELDO M ON M.CODMOVI = MD.CODMOVI " _
        & " INNER JOIN EMPLEADO E ON E.CODEMPLEADO = MD.CODEMPLEADO " _
        & " INNER JOIN DEPARTAMENTOEMPRESA DE ON DE.CODDEPARTAMENTO = E.CODDEPARTAMENTO " _
        & " INNER JOIN TIPOMOVIMIENTOSUELDO TM ON M.CODTIPOMOV = TM.CODTIPOMOV " _
        & " WHERE DE.CUENTAANTICIPOSUELDO = D.CUENTAANTICIPOSUELDO " _
        & " AND MONTH(FECHAMOVI) = @MES " _
        & " AND YEAR(FECHAMOVI) = @AÑO " _
        & " AND M.CODTIPOMOV = (SELECT MOVI15 FROM SUELDOCONFIG WHERE CODEMPRESA = @EMPRESA) ),0) " _
        & " - " _
        & " SUM(L.IMPORTE * L.COTIZACION1) ELSE 0 END AS IMPORTECAJA " _
        & " FROM LIQUIDACIONBANCO L " _
        & " INNER JOIN EMPLEADO E ON L.CODEMPLEADO = E.CODEMPLEADO " _
        & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " _
        & " INNER JOIN CUENTABANCARIA CB ON L.CODBANCO = CB.CODBANCO AND L.NUMCUENTA = CB.NUMCUENTA " _
        & " WHERE MONTH(L.FECHAHASTA) =  @MES AND YEAR(L.FECHAHASTA) = @AÑO AND L.CODEMPRESA = @EMPRESA " _
        & " AND L.TIPO = 2 " _
        & " " & condicionesLiquidacion & " " _
        & " AND D.CUENTAANTICIPOSUELDO IS NOT NULL " _
        & " AND CB.CODPLANCUENTA IS NOT NULL " _
        & " AND (SELECT COUNT(MA.CODLIQUIDACION) FROM MOVIASIENTOMOVI MA WHERE MA.CODLIQUIDACION = L.CODLIQUIDACION AND MA.CODEMPLEADOLIQ = L.CODEMPLEADO) = 0 " _
        & " GROUP BY D.CUENTAANTICIPOSUELDO, CB.CODPLANCUENTA " _
        & " ORDER BY ORDEN " _
        & " OPEN CURSORDETALLE " _
        & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE, @CUENTACAJA, @IMPORTECAJA " _
        & " WHILE @@FETCH_STATUS = 0 " _
        & " BEGIN " _
        & " IF @ORDEN = 1 " _
        & " BEGIN " _
        & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " _
        & " /*MoviAsientoDet Debe */ " _
        & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " _
        & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOD, @IMPORTE, 0) " _
        & " END " _
        & " ELSE " _
        & " BEGIN " _
        & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " _
        & " /*MoviAsientoDet Haber */ " _
        & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " _
        & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTA, @COMENTARIOH,0, @IMPORTE) " _
        & " IF @IMPORTECAJA > 0 " _
        & " BEGIN " _
        & " SET @CUENTACAJA = (SELECT CUENTACAJA FROM CONFIGURACION WHERE CODEMPRESA = @EMPRESA) " _
        & " SET @CODDETASIENTO = @CODDETASIENTO + 1 " _
        & " INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " _
        & " VALUES(@CODDETASIENTO, @CODASIENTO, @CUENTACAJA, @COMENTARIOH,0, @IMPORTECAJA) " _
        & " END " _
        & " END " _
        & " FETCH NEXT FROM CURSORDETALLE INTO @ORDEN, @CUENTA, @IMPORTE, @CUENTACAJA, @IMPORTECAJA " _
        & " END " _
        & " CLOSE CURSORDETALLE " _
        & " DEALLOCATE CURSORDETALLE " _
        & " DECLARE CURSORMOVIASIENTOMOVI CURSOR " _
        & " FOR " _
        & " SELECT L.CODLIQUIDACION AS CODLIQUIDACION, L.CODEMPLEADO " _
        & " FROM LIQUIDACIONBANCO L " _
        & " INNER JOIN EMPLEADO E ON L.CODEMPLEADO = E.CODEMPLEADO " _
        & " INNER JOIN DEPARTAMENTOEMPRESA D ON E.CODDEPARTAMENTO = D.CODDEPARTAMENTO " _
        & " INNER JOIN CUENTABANCARIA CB ON L.CODBANCO = CB.CODBANCO AND L.NUMCUENTA = CB.NUMCUENTA " _
        & " WHERE MONTH(L.FECHAHASTA) = @MES AND YEAR(L.FECHAHASTA) = @AÑO AND L.CODEMPRESA = @EMPRESA " _
        & " AND L.TIPO = 2 " _
        & " " & condicionesLiquidacion & " " _
        & " AND D.CUENTAANTICIPOSUELDO IS NOT NULL " _
        & " AND CB.CODPLANCUENTA IS NOT NULL " _
        & " AND (SELECT COUNT(MA.CODLIQUIDACION) FROM MOVIASIENTOMOVI MA WHERE MA.CODLIQUIDACION = L.CODLIQUIDACION AND MA.CODEMPLEADOLIQ = L.CODEMPLEADO) = 0 " _
        & " OPEN CURSORMOVIASIENTOMOVI " _
        & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODLIQUIDACION, @CODEMPLEADO " _
        & " WHILE @@FETCH_STATUS = 0 " _
        & " BEGIN " _
        & " INSERT INTO MOVIASIENTOMOVI(CODLIQUIDACION, CODEMPLEADOLIQ, CODASIENTO) " _
        & " VALUES(@CODLIQUIDACION, @CODEMPLEADO, @CODASIENTO) " _
        & " FETCH NEXT FROM CURSORMOVIASIENTOMOVI INTO @CODLIQUIDACION, @CODEMPLEADO " _
        & " END " _
        & " CLOSE CURSORMOVIASIENTOMOVI " _
        & " DEALLOCATE CURSORMOVIASIENTOMOVI "

        ' The entry number advances only after the month's lines and MOVIASIENTOMOVI links are
        ' written, so they all carry the header's @CODASIENTO. Links come after the detail cursor
        ' because both filter on liquidations missing from MOVIASIENTOMOVI, and linking first
        ' would leave the entry without lines. The outer cursor is STATIC, working on a copy taken
        ' at OPEN, so these links do not change which months it still returns.
        sql = sql & " SET @CODASIENTO = @CODASIENTO + 1 " _
        & " FETCH NEXT FROM CURSORLIQUIDACION INTO @FECHADESDE, @FECHAHASTA, @CODMONEDA, @COTIZACION1, @COTIZACION2, @MES " _
        & " SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " _
        & " END " _
        & " CLOSE CURSORLIQUIDACION " _
        & " DEALLOCATE CURSORLIQUIDACION " _
        & " SELECT @CONTADOR AS CONTADOR "

        Try
            ser = New BD.ABD
            cnn = New SqlClient.SqlConnection
            ' The connection in use is the one returned by ser.Abrir, and it is handed to
            ' ser.Cerrar in the outer Finally on every exit path.
            cnn = ser.Abrir()
            ' One named transaction wraps the whole batch, so headers, lines and links of every
            ' month are committed or rolled back together. The same name is passed to Rollback
            ' below.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "LiquidacionAnticipo")
            ' SqlClient refuses to run a command on a connection with a pending transaction unless
            ' the command's Transaction is set, hence both assignments.
            cmd.Connection = cnn
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            ' SqlCommand reads CommandTimeout in seconds, so 5 * 60000 allows 300000 seconds for
            ' the cursor loops.
            cmd.CommandTimeout = 5 * 60000

            ' Inserts and FETCH INTO produce no result sets, so the only result the reader sees is
            ' the final SELECT @CONTADOR.
            dr = cmd.ExecuteReader
            Dim mensaje As String = ""
            Try
                ' One Read reaches the single CONTADOR row. Any failure while reading it is shown
                ' and rethrown, so the outer handler rolls the whole batch back.
                dr.Read()
                contador = dr.Item("CONTADOR")
            Catch ex As Exception
                MsgBox(ex.ToString)
                Throw
            Finally
                ' The reader is closed on both paths because the connection cannot commit or roll
                ' back while a reader is open on it.
                dr.Close()
            End Try

            ' Zero means no month had unlinked liquidations and nothing was inserted; the empty
            ' transaction is still committed.
            If contador = 0 Then
                mensaje = "No existen comprobantes para la integración!"
            Else
                ' detalleDevolucion only decides whether the number of entries appears in the
                ' message.
                If detalleDevolucion Then
                    mensaje = "Se han Integrado " & contador & " Comprobantes..."
                Else
                    mensaje = "Registros Generados..."
                End If
            End If

            ' Commit runs after the reader is closed, so the chosen message is returned only once
            ' the batch is committed.
            myTrans.Commit()
            Return mensaje
        Catch ex As Exception
            ' Any failure, from opening the connection through the commit, is shown to the user
            ' and the transaction is rolled back by name.
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("LiquidacionAnticipo")
            Catch ex2 As Exception
                ' If Rollback itself throws, the same error text is returned whether or not the
                ' transaction still has a connection. The caller gets a message rather than an
                ' exception from this path.
                If Not myTrans Is Nothing AndAlso Not myTrans.Connection Is Nothing Then
                    Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
                End If
            Finally
            End Try
            Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
        Finally
            ' Runs after each Return above, closing the connection obtained from ser.Abrir.
            ser.Cerrar(cnn)
        End Try

    End Function


End Class
End Namespace
