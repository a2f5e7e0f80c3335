Imports System.Data
Imports System.Data.SqlClient
Imports SentFuncion = Funcion.Funcion

Namespace WelriTix
Partial Public Class IntegracionContable


#Region "Cuentas a Cobrar"

#Region "Transferencias de Caja"
	''' <summary>
	''' Turns each pending cash-box transfer egress into one accounting entry in a single T-SQL
	''' batch, run inside a named transaction, and returns a status text for the user. Each egress
	''' is paired with its receiving CAJAINGRESOS row through CODINGRESOTRANSF. Each side's account
	''' is the CODPLANCUENTA of the sending or receiving CAJA. condicionesCobranzas is appended
	''' verbatim after the last WHERE predicate, so it must be empty or begin with AND.
	''' </summary>
	Public Function TransferenciaCaja(ByVal codEmpresa As Long, ByVal codUsuario As Long, ByVal CodModulo As Long, _
	  ByVal candecimalesimporte As Integer, ByVal codMonedaPrincipal As Long, _
	  ByVal CodSucursal As Long, ByVal CodCentroCosto As Long, _
	  ByVal condicionesCobranzas As String, ByVal Tipo As Byte) As String

		dt = New DataTable
		' Gets today's quotation for the main currency, passing the date as short-date text in the
		' current culture, and keeps the table named "Table" from the returned DataSet.
		dt = sentFuncion.Moneda_Cotizacion(codEmpresa, codMonedaPrincipal, Now.ToShortDateString).Tables("Table")
		' Row 0 must exist. With no quotation for today this throws before the Try below, so no
		' connection is opened and the exception reaches the caller without the message box.
		cotizacion1 = dt.Rows(0).Item("Cotizacion1venta")
		' Dots are removed before the comma becomes a dot, so "7.250,50" turns into "7250,50" and
		' then "7250.50", a literal T-SQL accepts. Swapping the two steps would delete the decimal
		' point too.
		cotizacion1 = cotizacion1.Replace(".", "")
		cotizacion1 = cotizacion1.Replace(",", ".")

		' Quote 2 gets the same conversion. Both literals become @COTIZACION1P and @COTIZACION2P
		' and are written on every header this run inserts.
		cotizacion2 = dt.Rows(0).Item("Cotizacion2venta")
		cotizacion2 = cotizacion2.Replace(".", "")
		cotizacion2 = cotizacion2.Replace(",", ".")

		' sql is not declared in this method, so it is emptied before the batch is assembled.
		sql = ""

		' A STATIC cursor takes, by movement date, the company's egresses that point to a
		' receiving CAJAINGRESOS row, have an account on both boxes, and have no MOVIASIENTOMOVI
		' row yet, so a rerun never posts them twice. @CODASIENTO and @NUMMOVIMIENTO start at
		' MAX+1 of MOVIASIENTO and rise by one per egress. Each egress gets a header dated on the
		' egress with TIPASIE 0, a link row, a debit line on the receiving box account and a
		' credit line on the sending box account, each SUM(IMPORTE * COTIZACION1). For example,
		' 100 at 7250 gives 725000 on both sides.
		sql = " DECLARE @CODEGRESO NUMERIC(18),@CODMONEDA NUMERIC(18), @CODINGRESOTRANSF NUMERIC(18) " & vbCrLf & _
		" DECLARE @CODSUCURSAL NUMERIC(5), @CODCLIENTE NUMERIC(18) " & vbCrLf & _
		" DECLARE @CODCOMPROBANTE NUMERIC(18), @FECHAEGRESO DATETIME, @FECHAPROCESO DATETIME " & vbCrLf & _
		" DECLARE @COTIZACION1 NUMERIC(18,5), @COTIZACION2 NUMERIC(18,5) " & vbCrLf & _
		" DECLARE @COTIZACION1P NUMERIC(18,5), @COTIZACION2P NUMERIC(18,5),@CODMONEDAP NUMERIC(18) " & vbCrLf & _
		" DECLARE @EMPRESA NUMERIC(18),@USUARIO NUMERIC(18), @CENTROCOSTO NUMERIC(9) " & vbCrLf & _
		" DECLARE @CANDECIMALES INTEGER, @CANDECIMALESIMPORTE INTEGER, @DECIMALES INTEGER " & vbCrLf & _
		" DECLARE @CODASIENTO NUMERIC(18), @COMENTARIOD VARCHAR(300),@COMENTARIOH VARCHAR(300) " & vbCrLf & _
		" DECLARE @CUENTAHABER  NUMERIC(18), @CUENTADEBE NUMERIC(18), @ORDENFECHA DATETIME " & vbCrLf & _
		" DECLARE @MONEDAPRINCIPAL NUMERIC(18), @NUMMOVIMIENTO NUMERIC(18), @CODSISTEMAS NUMERIC(18) " & vbCrLf & _
		" DECLARE @CODMODULO NUMERIC(18), @CODDETASIENTO NUMERIC(18), @IMPORTEDEBE NUMERIC(18,5), @IMPORTEHABER NUMERIC(18,5), @CLIENTE VARCHAR(80) " & vbCrLf & _
		" DECLARE @CONTADOR NUMERIC(18),@TIPOASIENTO INT " & vbCrLf & _
		" SET @CONTADOR = 0 " & vbCrLf & _
		" SET @EMPRESA = " & codEmpresa & " " & vbCrLf & _
		" SET @USUARIO =  " & codUsuario & " " & vbCrLf & _
		" SET @CANDECIMALESIMPORTE =  " & candecimalesimporte & " " & vbCrLf & _
		" SET @MONEDAPRINCIPAL =  " & codMonedaPrincipal & " " & vbCrLf & _
		" SET @COTIZACION1P = " & cotizacion1 & " " & vbCrLf & _
		" SET @COTIZACION2P = " & cotizacion2 & " " & vbCrLf & _
		"" & vbCrLf & _
		" /*CAJA INGRESOS*/ " & vbCrLf & _
		"" & vbCrLf & _
		" DECLARE CURSOREGRESOS CURSOR STATIC FOR " & vbCrLf & _
		" SELECT (CE.CODEGRESO) AS CODEGRESO, " & vbCrLf & _
		"" & vbCrLf & _
		" SU.CODSUCURSAL AS CODSUCURSAL, " & vbCrLf & _
		"" & vbCrLf & _
		" (CE.FECHAMOVIMIENTO) AS FECHAEGRESO, (CE.FECHAMOVIMIENTO) AS FECHAPROCESO, " & vbCrLf & _
		" CAST((CE.FECHAMOVIMIENTO) AS DATETIME) AS ORDENFECHA, '' AS CLIENTE, " & vbCrLf & _
		" 0 AS TIPOASIENTO, CE.CODINGRESOTRANSF AS CODINGRESOTRANSF " & vbCrLf & _
		" FROM CAJAEGRESOS CE " & vbCrLf & _
		" INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CE.CODFORCOBRO " & vbCrLf & _
		" INNER JOIN TIPOEGRESO TE ON TE.CODTIPOEGRESO = CE.CODTIPOEGRESO " & vbCrLf & _
		" INNER JOIN CAJA CA ON CA.NUMCAJA = CE.NUMCAJA " & vbCrLf & _
		" INNER JOIN SUCURSAL SU ON CA.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
		" INNER JOIN CAJAINGRESOS CI ON CI.CODINGRESO=CE.CODINGRESOTRANSF " & vbCrLf & _
		"  INNER JOIN CAJA CAI ON CAI.NUMCAJA = CI.NUMCAJA " & vbCrLf & _
		" WHERE CE.CODEMPRESA = @EMPRESA  " & vbCrLf & _
		" AND CA.CODPLANCUENTA IS NOT NULL" & vbCrLf & _
		" AND CAI.CODPLANCUENTA IS NOT NULL " & condicionesCobranzas & " " & vbCrLf & _
		" AND (SELECT COUNT(MA.CODEGRESO) FROM MOVIASIENTOMOVI MA WHERE MA.CODEGRESO = CE.CODEGRESO AND MA.CODEGRESO IS NOT NULL) = 0 " & vbCrLf & _
		" ORDER BY ORDENFECHA " & vbCrLf & _
		" SET @CODASIENTO = (SELECT ISNULL(MAX(CODASIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
		" SET @NUMMOVIMIENTO = (SELECT ISNULL(MAX(NUMMOVIMIENTO),0) + 1 FROM MOVIASIENTO) " & vbCrLf & _
		" SET @CODSISTEMAS = (SELECT MAX(CODSISTEMAS) FROM SISTEMAS WHERE NUMSISTEMAS = '8' AND CODEMPRESA = @EMPRESA) " & vbCrLf & _
		" SET @CODMODULO =  " & CodModulo & " " & vbCrLf & _
		" OPEN CURSOREGRESOS " & vbCrLf & _
		" FETCH NEXT FROM CURSOREGRESOS INTO @CODEGRESO, @CODSUCURSAL, @FECHAEGRESO, @FECHAPROCESO, @ORDENFECHA, @CLIENTE, @TIPOASIENTO, @CODINGRESOTRANSF " & vbCrLf & _
		" WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
		" BEGIN " & vbCrLf & _
		" /*SET @CENTROCOSTO = (SELECT MAX(CODCENTRO) FROM CENTROCOSTO WHERE PRIORIDAD = 1 ) */" & vbCrLf & _
		" SET @CENTROCOSTO = " & CodCentroCosto & " " & vbCrLf & _
		" SET @CONTADOR = @CONTADOR + 1 " & vbCrLf & _
		" SELECT @DECIMALES = DECIMALES FROM MONEDA WHERE  CODMONEDA = @CODMONEDA AND CODEMPRESA = @EMPRESA " & vbCrLf & _
		" SET @CANDECIMALES = 0 " & vbCrLf & _
		" SET @CODDETASIENTO = 0 " & vbCrLf & _
		" /*MOVIASIENTO*/ " & vbCrLf & _
		" INSERT INTO MOVIASIENTO(CODASIENTO, CODSUCURSAL, CODSISTEMAS, CODMODULO, CODUSUARIO, CODEMPRESA, " & vbCrLf & _
		" CODCENTRO, NUMMOVIMIENTO, FECGRA, CODMONEDA, FECHAASIENTO, COTIZACION1, COTIZACION2, TIPASIE) " & vbCrLf & _
		" VALUES(@CODASIENTO,@CODSUCURSAL,@CODSISTEMAS, @CODMODULO, @USUARIO,@EMPRESA, " & vbCrLf & _
		" @CENTROCOSTO, @NUMMOVIMIENTO,GETDATE(),@MONEDAPRINCIPAL,@FECHAEGRESO,@COTIZACION1P,@COTIZACION2P, @TIPOASIENTO) " & vbCrLf & _
		" /*MOVIASIENTOMOVI*/ " & vbCrLf & _
		" INSERT INTO MOVIASIENTOMOVI(CODEGRESO, CODASIENTO, CODINGRESO) " & vbCrLf & _
		" VALUES(@CODEGRESO, @CODASIENTO, @CODINGRESOTRANSF) " & vbCrLf & _
		" /* Cursor Detalle DEBE */ " & vbCrLf & _
		" DECLARE CURSORDETALLEDEBE CURSOR STATIC FOR " & vbCrLf & _
		" SELECT CAI.CODPLANCUENTA AS CUENTAHABER, " & vbCrLf & _
		" SUM(CE.IMPORTE * CE.COTIZACION1) AS IMPORTEHABER, " & vbCrLf & _
		" /*CASE CI.OBSERVACION WHEN '' THEN " & vbCrLf & _
		" (SELECT 'Tranf. Caja ' + CAE.NUMEROCAJA + ' a caja ' + CAI.NUMEROCAJA " & vbCrLf & _
		" FROM CAJAEGRESOS CEG INNER JOIN CAJAINGRESOS CIN ON CEG.CODINGRESOTRANSF = CIN.CODINGRESO " & vbCrLf & _
		" INNER JOIN CAJA CAE ON CAE.NUMCAJA = CEG.NUMCAJA INNER JOIN CAJA CAI ON CAI.NUMCAJA = CIN.NUMCAJA  " & vbCrLf & _
		" WHERE CEG.CODEGRESO = @CODEGRESO) ELSE SUBSTRING(RTRIM(CI.OBSERVACION), 24, LEN(CI.OBSERVACION)) END*/  CE.OBSERVACION AS COMENTARIOD " & vbCrLf & _
		" FROM CAJAEGRESOS CE " & vbCrLf & _
		" INNER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO  = TE.CODTIPOEGRESO " & vbCrLf & _
		" INNER JOIN CAJAINGRESOS CI ON CI.CODINGRESO=CE.CODINGRESOTRANSF " & vbCrLf & _
		" INNER JOIN CAJA CA ON CA.NUMCAJA = CE.NUMCAJA " & vbCrLf & _
		" INNER JOIN CAJA CAI ON CAI.NUMCAJA = CI.NUMCAJA " & vbCrLf & _
		" WHERE CE.CODEGRESO = @CODEGRESO " & vbCrLf & _
		" AND CA.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
		" AND CAI.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
		" GROUP BY CAI.CODPLANCUENTA, CE.OBSERVACION " & vbCrLf & _
		" OPEN CURSORDETALLEDEBE " & vbCrLf & _
		" FETCH NEXT FROM CURSORDETALLEDEBE INTO @CUENTADEBE, @IMPORTEDEBE, @COMENTARIOH " & vbCrLf & _
		" WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
		" BEGIN " & vbCrLf & _
		" /*MOVIASIENTODET*/ " & vbCrLf & _
		" SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
		" INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
		" VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTADEBE, @COMENTARIOH, @IMPORTEDEBE, 0) " & vbCrLf & _
		" FETCH NEXT FROM CURSORDETALLEDEBE INTO @CUENTADEBE, @IMPORTEDEBE, @COMENTARIOH " & vbCrLf & _
		" END " & vbCrLf & _
		" CLOSE CURSORDETALLEDEBE " & vbCrLf & _
		" DEALLOCATE CURSORDETALLEDEBE " & vbCrLf & _
		" /* Cursor Detalle HABER */ " & vbCrLf & _
		" DECLARE CURSORDETALLE CURSOR STATIC FOR " & vbCrLf & _
		" SELECT CAE.CODPLANCUENTA AS CUENTADEBE, SUM(CE.IMPORTE * CE.COTIZACION1) AS IMPORTEDEBE,  " & vbCrLf & _
		" /*CASE CE.OBSERVACION WHEN '' " & vbCrLf & _
		" THEN  (SELECT 'Tranf. Caja ' + CAE.NUMEROCAJA + ' a caja ' + CAI.NUMEROCAJA " & vbCrLf & _
		" FROM CAJAEGRESOS CEG INNER JOIN CAJAINGRESOS CIN ON CEG.CODINGRESOTRANSF = CIN.CODINGRESO " & vbCrLf & _
		" INNER JOIN CAJA CAE ON CAE.NUMCAJA = CEG.NUMCAJA INNER JOIN CAJA CAI ON CAI.NUMCAJA = CIN.NUMCAJA " & vbCrLf & _
		" WHERE CEG.CODEGRESO = @CODEGRESO) " & vbCrLf & _
		" ELSE SUBSTRING(RTRIM(CE.OBSERVACION), 23, LEN(CE.OBSERVACION)) END*/  CE.OBSERVACION AS COMENTARIOH " & vbCrLf & _
		" FROM CAJAEGRESOS CE " & vbCrLf & _
		" INNER JOIN TIPOFORMACOBRO TC ON TC.CODFORCOBRO = CE.CODFORCOBRO " & vbCrLf & _
		" INNER JOIN CAJAINGRESOS CI ON CI.CODINGRESO = CE.CODINGRESOTRANSF " & vbCrLf & _
		" INNER JOIN CAJA CA ON CA.NUMCAJA = CE.NUMCAJA " & vbCrLf & _
		" INNER JOIN CAJA CAE ON CAE.NUMCAJA = CE.NUMCAJA " & vbCrLf & _
		" WHERE CE.CODEGRESO = @CODEGRESO " & vbCrLf & _
		" AND CA.CODPLANCUENTA IS NOT NULL AND CAE.CODPLANCUENTA IS NOT NULL " & vbCrLf & _
		" GROUP BY CAE.CODPLANCUENTA, CE.OBSERVACION " & vbCrLf & _
		" OPEN CURSORDETALLE " & vbCrLf & _
		" FETCH NEXT FROM CURSORDETALLE INTO @CUENTAHABER, @IMPORTEHABER, @COMENTARIOH " & vbCrLf & _
		" WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
		" BEGIN " & vbCrLf & _
		" /*MOVIASIENTODET*/ " & vbCrLf & _
		" SET @CODDETASIENTO = @CODDETASIENTO + 1 " & vbCrLf & _
		" INSERT INTO MOVIASIENTODET(CODDETASIENTO, CODASIENTO, CODPLANCUENTA, COMENTARIO, IMPORTEDEBE, IMPORTEHABER) " & vbCrLf & _
		" VALUES (@CODDETASIENTO, @CODASIENTO, @CUENTAHABER, @COMENTARIOH, 0, @IMPORTEHABER) " & vbCrLf & _
		" FETCH NEXT FROM CURSORDETALLE INTO @CUENTAHABER, @IMPORTEHABER, @COMENTARIOH " & vbCrLf & _
		" END " & vbCrLf & _
		" CLOSE CURSORDETALLE " & vbCrLf & _
		" DEALLOCATE CURSORDETALLE " & vbCrLf & _
		" SET @CODASIENTO = @CODASIENTO + 1 " & vbCrLf & _
		" FETCH NEXT FROM CURSOREGRESOS INTO @CODEGRESO, @CODSUCURSAL, @FECHAEGRESO, @FECHAPROCESO, @ORDENFECHA, @CLIENTE, @TIPOASIENTO, @CODINGRESOTRANSF " & vbCrLf & _
		" SET @NUMMOVIMIENTO = @NUMMOVIMIENTO + 1 " & vbCrLf & _
		" END " & vbCrLf & _
		" CLOSE CURSOREGRESOS " & vbCrLf & _
		" DEALLOCATE CURSOREGRESOS " & vbCrLf & _
		" SELECT @CONTADOR AS CONTADOR "
		' Connection and command setup sit inside the Try, so any failure from here on goes
		' through the rollback path and the Finally still closes the connection.
		Try
			ser = New BD.ABD
			cnn = New SqlClient.SqlConnection
			' Abrir returns the connection actually used, already open as BeginTransaction
			' requires. The object created on the line before is replaced by it.
			cnn = ser.Abrir
			' A named ReadCommitted transaction. The Catch rolls back using the same name, and the
			' batch reads its MAX+1 entry numbers inside it.
			myTrans = cnn.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "IntegracionTransfereciasCajas")
			cmd.Connection = cnn
			' SqlClient only executes a command on a connection with an open local transaction
			' when Transaction is set to that transaction.
			cmd.Transaction = myTrans
			cmd.CommandText = sql
			' CommandTimeout is in seconds, so 300000 allows about 83 hours instead of the default
			' 30 seconds.
			cmd.CommandTimeout = 300000

			' Inserts and cursor fetches return no result sets, so the reader's first result set
			' is the closing SELECT @CONTADOR.
			dr = cmd.ExecuteReader
			Dim mensaje As String = ""
			Dim contador As Long
			Try
				dr.Read()
				' CONTADOR is the number of egresses posted, one entry each. The NUMERIC value is
				' converted to Long.
				contador = dr("CONTADOR")
			Catch ex As Exception
				' Rethrowing sends the failure to the outer Catch, which rolls back. The Finally
				' below still closes the reader first.
				Throw
			Finally
				' The reader has to be closed before Commit, because the connection is busy while
				' a reader is open.
				dr.Close()
			End Try

			' Zero means no egress met the filters. The transaction is still committed, with
			' nothing written.
			If contador = 0 Then
				mensaje = "No existen comprobantes para la integración!"
			ElseIf detalleDevolucion = True Then
				' detalleDevolucion comes from outside this method and only picks the counted
				' text. For example, 4 egresses give "Se han Integrado 4 Comprobantes...".
				mensaje = "Se han Integrado " & contador & " Comprobantes..."
			Else
				mensaje = "Registros Generados..."
			End If
			' Commit runs only after the count was read, so headers, lines and links appear
			' together.
			myTrans.Commit()

			Return mensaje

		Catch ex As Exception
			' The full exception text is shown to the user before rollback is attempted.
			MsgBox(ex.ToString)
			Try
				' Rolling back by name undoes every insert of the batch, so the egresses stay
				' eligible. If myTrans is Nothing this throws, and the handler below takes it.
				myTrans.Rollback("IntegracionTransfereciasCajas")
			Catch ex2 As Exception
				' Both outcomes of this check end in the same error text. It only decides whether
				' the return happens here or after the Try.
				If myTrans IsNot Nothing AndAlso Not myTrans.Connection Is Nothing Then
					Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
				End If
			Finally
			End Try
			Return "Ha ocurrido un error al iniciar la integración. Verifique los parametros!"
		Finally

			' Cerrar runs on every exit, including the Returns inside the Try and Catch.
			ser.Cerrar(cnn)
		End Try

	End Function

#End Region


#End Region


End Class
End Namespace
