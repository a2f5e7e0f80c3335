Imports System.Data.SqlClient
Imports BD.Tablas

Partial Public Class Informes
    ''' <summary>
    ''' Lists PAGORETENCION records with voucher type, number, concept and amount. A record is
    ''' flagged 'Si' when any MOVIASIENTOMOVI row references it through CODRETENCION. It fills
    ''' Detalle and then one Cabecera row, like the other reports.
    ''' </summary>
    Public Function infControlRetenciones(ByVal direccion As String, ByVal empCodigo As Int64, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, _
                                            ByVal condiciones As String) As DataSet
        Dim ds As New DataSet
        ' The layout file at direccion must already define Detalle and Cabecera with the columns
        ' written below.
        ds.ReadXml(direccion)

        ' The connection, command, reader and SQL text are declared outside the method and shared
        ' with the other reports. The connection is opened outside the Try, so a failure to open
        ' goes to the caller.
        cnn = ser.Abrir()
        sql = ""

        ' condiciones lands between the company filter and ORDER BY with no space after it, so it
        ' must be empty or begin with AND and end with a space. ORDENFECHA, the DATETIME cast, is
        ' the sort key because the style 103 text would order by day first.
        sql = "SELECT " _
                & "RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, " _
                & "RTRIM(A.NUMRETEN) AS NUMRETEN, " _
                & "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " _
                & "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL," _
                & "RTRIM(M.NUMMONEDA) AS MONEDA, " _
                & "A.IMPORTE AS IMPORTE, " _
                & "A.CONCEPTO AS DESCONCEPTO, " _
                & "CONVERT(VARCHAR(10), A.FECHAEMISION, 103) AS FECHARETEN, " _
                & "CASE WHEN (SELECT COUNT(MA.CODRETENCION) " _
                & "FROM MOVIASIENTOMOVI MA " _
                & "WHERE MA.CODRETENCION = A.CODRETEN) > 0 THEN 'Si' " _
                & "ELSE " _
                & "'No' " _
                & "END AS CONTABILIZADO, " _
                & "CAST(A.FECHAEMISION AS DATETIME) AS ORDENFECHA " _
                & "FROM PAGORETENCION A " _
                & "INNER JOIN TIPOCOMPROBANTE TC ON A.CODCOMPROBANTE = TC.CODCOMPROBANTE " _
                & "INNER JOIN SUCURSAL S ON A.CODSUCURSAL = S.CODSUCURSAL " _
                & "INNER JOIN MONEDA M ON A.CODMONEDA = M.CODMONEDA " _
                & "WHERE A.CODEMPRESA = " & empCodigo & " " _
                & condiciones _
                & "ORDER BY NUMSUCURSAL, ORDENFECHA, NUMRETEN "

        Try
            Dim dr As DataRow
            ' sum is a flag rather than a total: it is set to 1 on the first row and written to
            ' Cabecera.Numero1, so the header holds 1 or 0, never a row count.
            Dim sum As Int64 = 0
            cmd = New SqlClient.SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader

            While dar.Read
                ' Each retention becomes one Detalle row: Campo7 gets the concept text and Campo6
                ' stays empty because there is no supplier.
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar.Item("NUMSUCURSAL")
                dr.Item("Campo2") = dar.Item("DESSUCURSAL")
                dr.Item("Campo3") = dar.Item("FECHARETEN")
                dr.Item("Campo4") = dar.Item("NUMCOMPROBANTE")
                dr.Item("Campo5") = dar.Item("NUMRETEN")
                dr.Item("Campo7") = dar.Item("DESCONCEPTO")
                dr.Item("Campo11") = dar.Item("MONEDA")
                dr.Item("Campo12") = dar.Item("CONTABILIZADO")
                dr.Item("Numero1") = dar.Item("IMPORTE")
                ds.Tables("Detalle").Rows.Add(dr)
                sum = 1
            End While


            ' The single Cabecera row is added after the loop, so it exists even when no retention
            ' matched, with Numero1 = 0.
            dr = ds.Tables("Cabecera").NewRow
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = sum
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            ' Errors are shown as text and the DataSet is returned anyway, possibly without its
            ' Cabecera row.
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Lists ORDENPRODCOCINADO orders with their supplier, a total valued from their
    ''' ORDENPRODCOCINADODET lines and the accounting flag, following the same steps as the other
    ''' order reports.
    ''' </summary>
    Public Function infControlOrdenProduccionCocinados(ByVal direccion As String, ByVal empCodigo As Int64, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, _
                                               ByVal condiciones As String) As DataSet
        Dim ds As New DataSet
        ds.ReadXml(direccion)

        cnn = ser.Abrir()
        sql = ""

        ' The total is cost times quantity summed over the order's detail lines and rounded to
        ' whole units, for example 3 × 1.25 + 1 × 0.6 = 4.35 gives 4. An order without lines gets
        ' NULL, which is written to Numero1 as DBNull. condiciones is space-padded, so it only
        ' needs a leading AND.
        sql = " SELECT " _
                & "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " _
                & "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " _
                & " RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, " _
                & "OP.NUMEROOP AS NUMEROOP, " _
                & " RTRIM(PR.NUMPROVEEDOR) AS NUMPROVEEDOR, " _
                & "(RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR, " _
                & " CONVERT(VARCHAR(10), OP.FECHAOP, 103) AS FECHAOP, " _
                & " CAST(OP.FECHAOP AS DATETIME) AS FECHAOPORDEN, " _
                & " RTRIM(M.NUMMONEDA) AS MONEDA, " _
                & " ROUND((SELECT SUM(D.COSTO * D.CANTIDAD) " _
                & "FROM ORDENPRODCOCINADODET D " _
                & "WHERE D.CODORDENPROD = OP.CODORDENPROD),0) AS TOTALORDENPRODUCCION, " _
                & " CASE " _
                & " WHEN (SELECT COUNT(MA.CODORDENPRODCOCINADO) " _
                & "FROM MOVIASIENTOMOVI MA " _
                & "WHERE MA.CODORDENPRODCOCINADO = OP.CODORDENPROD) > 0 THEN 'Si' " _
                & " ELSE " _
                & "'No' " _
                & " END AS CONTABILIZADO " _
                & " FROM ORDENPRODCOCINADO OP " _
                & " INNER JOIN SUCURSAL S ON OP.CODSUCURSAL = S.CODSUCURSAL " _
                & " INNER JOIN TIPOCOMPROBANTE TC ON OP.CODCOMPROBANTE = TC.CODCOMPROBANTE " _
                & " INNER JOIN PROVEEDOR PR ON OP.CODPROVEEDOR = PR.CODPROVEEDOR " _
                & " INNER JOIN MONEDA M ON OP.CODMONEDA = M.CODMONEDA " _
                & " WHERE OP.CODEMPRESA = " & empCodigo & " " _
                & " " & condiciones & " " _
                & " ORDER BY NUMSUCURSAL, FECHAOPORDEN, NUMEROOP "

        Try
            Dim dr As DataRow
            Dim sum As Int64 = 0
            cmd = New SqlClient.SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader

            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar.Item("NUMSUCURSAL")
                dr.Item("Campo2") = dar.Item("DESSUCURSAL")
                dr.Item("Campo3") = dar.Item("FECHAOP")
                dr.Item("Campo4") = dar.Item("NUMCOMPROBANTE")
                dr.Item("Campo5") = dar.Item("NUMEROOP")
                dr.Item("Campo6") = dar.Item("NUMPROVEEDOR")
                dr.Item("Campo7") = dar.Item("PROVEEDOR")
                dr.Item("Campo11") = dar.Item("MONEDA")
                dr.Item("Campo12") = dar.Item("CONTABILIZADO")
                dr.Item("Numero1") = dar.Item("TOTALORDENPRODUCCION")
                ds.Tables("Detalle").Rows.Add(dr)
                sum = 1
            End While


            dr = ds.Tables("Cabecera").NewRow
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = sum
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Traces bank debits posted in accounting back to the purchases they paid. Each row links a
    ''' debit to its bank, account and beneficiary, and through payment-order cheques to the
    ''' purchase, its accounting entry and the payment. The five extra strings are only copied into
    ''' the header.
    ''' </summary>
    Public Function infSeguimientoCheques(ByVal direccion As String, ByVal empCodigo As Int64, ByVal empDescripcion As String,
                                          ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String,
                                          ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String,
                                          ByVal condiciones As String, ByVal conciliado As String, ByVal modalidad As String, ByVal recibos As String,
                                          ByVal paganzas As String, ByVal ordenpago As String) As DataSet
        Dim ds As New DataSet
        ds.ReadXml(direccion)

        cnn = ser.Abrir()
        sql = ""

        ' The query starts from accounting detail lines tied to a debit, so a debit appears once
        ' per matching MOVIASIENTODET row and again per ORDENPAGOCHEQUE link. The outer joins keep
        ' debits without an order or purchase, and ISNULL turns their missing keys and entry
        ' numbers into 0 for the checks below.
        sql = "SELECT ISNULL(OP.NROORDEN, 0) AS NROORDEN, ISNULL(C.CODCOMPRA, 0) AS CODCOMPRA,  " _
              & " C.NUMCOMPRA,CONVERT(VARCHAR(10), C.FECHACOMPRA, 103) AS FECHACOMPRA, TC.NUMTIPOCOMPRO AS COMPROBANTE, TC.DESCOMPROBANTE, " _
        & " ISNULL(((C.TOTALEXENTA + C.TOTALGRAVADA + C.TOTALIVA) * C.COTIZACION1),0) AS TOTALFACTURA," _
        & " RTRIM(P.APELLIDO) + ' ' + RTRIM(P.NOMBRE) AS PROVEEDOR, " _
        & " PL.NUMPLANCUENTA, RTRIM(PL.DESPLANCUENTA) AS DESPLANCUENTA, " _
        & " RTRIM(M.SIMBOLO) AS MONEDA, " _
        & " ISNULL((SELECT AA.NUMASIENTO " _
        & " FROM CONCOMPRAS CC " _
        & " INNER JOIN ASIENTOS AA ON AA.CODASIENTO = CC.CODASIENTO " _
        & " WHERE CC.CODCOMPRA = C.CODCOMPRA),0) AS NUMASIENTOCOMPRA," _
        & " CASE MODALIDADPAGO WHEN 0 THEN 'CON' WHEN 1 THEN 'CRE' END AS MODALIDADPAGO," _
        & " LTRIM(RTRIM(DB.NUMBOLETA)) AS NUMBOLETA," _
        & " CONVERT(VARCHAR(10), DB.FECHA, 103) AS FECHADEBITO," _
        & " ISNULL(A.NUMASIENTO,0) AS NUMASIENTODEBITO,LTRIM(RTRIM(DB.NOMBREBENE)) AS BENEFICIARIO," _
        & " LTRIM(RTRIM(B.NUMBANCO)) + ' ' + LTRIM(RTRIM(B.DESBANCO)) AS BANCO," _
        & " ISNULL(PA.NUMCOMPROBANTE, 0) AS NUMCOMPROBANTE ," _
        & " ISNULL(CONVERT(VARCHAR(10), PA.FECHAPAGO, 103),'') AS FECHAPAGO," _
        & " ISNULL((OPC.IMPORTE * OPC.COTIZACION1),0) AS IMPORTEAFECTADO," _
        & " ISNULL((SELECT AA.NUMASIENTO" _
        & " FROM MOVIASIENTOMOVI MMM" _
        & " INNER JOIN MOVIASIENTO MAA ON MAA.CODASIENTO = MMM.CODASIENTO" _
        & " INNER JOIN ASIENTOS AA ON AA.CODASIENTO = MAA.CODASIENTOCONTA" _
        & " WHERE MMM.CODPAGANZAS = PA.CODPAGANZAS),0) AS NUMASIENTOPAGO, " _
        & " ISNULL(CONVERT(VARCHAR(10), DB.FECHACONCILIACION, 103),'') AS FECHACONCILIACION , " _
        & " (DB.IMPORTE * DB.COTIZACION1) AS IMPORTE ," _
        & " ISNULL(PA.CODPAGANZAS, 0) AS CODPAGANZAS ," _
        & " DB.CODBANCO" _
        & " FROM " _
        & " MOVIASIENTODET MD" _
        & " INNER JOIN MOVIASIENTOMOVI MM ON MM.CODASIENTO = MD.CODASIENTO" _
        & " INNER JOIN MOVIASIENTO MA ON MA.CODASIENTO = MD.CODASIENTO" _
        & " INNER JOIN ASIENTOS A ON A.CODASIENTO = MA.CODASIENTOCONTA" _
        & " INNER JOIN DEBITOS DB ON DB.CODDEBITO = MM.CODDEBITO" _
        & " INNER JOIN BANCO B ON B.CODBANCO = DB.CODBANCO" _
        & " LEFT OUTER JOIN ORDENPAGOCHEQUE OPC ON OPC.CODDEBITO = DB.CODDEBITO" _
        & " LEFT OUTER JOIN ORDENPAGO OP ON OP.NROORDEN = OPC.NROORDEN" _
        & " LEFT OUTER JOIN COMPRAS C ON C.CODCOMPRA = OP.CODCOMPRA" _
        & " LEFT OUTER JOIN PROVEEDOR P ON P.CODPROVEEDOR = C.CODPROVEEDOR" _
        & " LEFT OUTER JOIN MONEDA M ON M.CODMONEDA = C.CODMONEDA" _
        & " LEFT OUTER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE" _
        & " INNER JOIN PLANCUENTAS PL ON PL.CODPLANCUENTA = MD.CODPLANCUENTA" _
        & " LEFT OUTER JOIN CHEQUEEMITIDO CH ON CH.CODBANCO = DB.CODBANCO AND CH.NUMEROCHEQUE = DB.NUMBOLETA " _
        & " LEFT OUTER JOIN PAGANZAS PA ON PA.CODPAGANZAS = CH.CODPAGANZAS AND PA.CODTIPOPAGO = CH.CODTIPOPAGO" _
        & " INNER JOIN TIPODEBITO TE ON TE.CODTIPODEBITO = DB.CODTIPODEBITO " _
        & " WHERE DB.CODEMPRESA = " & empCodigo & " " _
        & condiciones _
        & " AND DB.ANULADO = 0 " _
        & " ORDER BY NUMPLANCUENTA, DB.FECHA, DB.NUMBOLETA, C.FECHACOMPRA, C.NUMCOMPRA "
        Try
            Dim dr As DataRow
            ' As in the other reports, sum only marks that at least one debit row was read.
            Dim sum As Int64 = 0

            cmd = New SqlClient.SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' CommandTimeout is in seconds, so this lets the large join run for practically as
            ' long as it needs.
            cmd.CommandTimeout = 600000000
            dar = cmd.ExecuteReader

            While dar.Read
                ' Campo1 and Campo2 stay empty here; the query orders rows first by NUMPLANCUENTA,
                ' which lands in Campo16.
                dr = ds.Tables("Detalle").NewRow

                dr.Item("Campo3") = dar.Item("FECHACOMPRA")
                dr.Item("Campo4") = dar.Item("COMPROBANTE")
                dr.Item("Campo5") = dar.Item("DESCOMPROBANTE")
                dr.Item("Campo6") = dar.Item("NUMCOMPRA")
                dr.Item("Campo7") = dar.Item("PROVEEDOR")
                dr.Item("Campo10") = dar.Item("MODALIDADPAGO")
                dr.Item("Campo11") = dar.Item("MONEDA")
                dr.Item("Campo22") = dar.Item("BANCO")
                dr.Item("Campo23") = dar.Item("BENEFICIARIO")
                dr.Item("Campo24") = dar.Item("FECHACONCILIACION")
                ' TOTALFACTURA is (TOTALEXENTA + TOTALGRAVADA + TOTALIVA) × COTIZACION1, for
                ' example (100 + 1000 + 100) × 1 = 1200, and it is 0 when the row has no purchase.
                ' IMPORTE and IMPORTEAFECTADO are converted the same way.
                dr.Item("Numero1") = dar.Item("TOTALFACTURA")
                dr.Item("Numero10") = dar.Item("IMPORTE")
                dr.Item("Numero20") = dar.Item("IMPORTEAFECTADO")
                dr.Item("Campo12") = dar.Item("NUMASIENTOCOMPRA")
                ' A zero entry number is the ISNULL placeholder for a missing accounting entry. It
                ' is blanked so the report shows nothing instead of 0, and the same is done for
                ' Campo13 and Campo15.
                If dr.Item("Campo12") = "0" Then
                    dr.Item("Campo12") = ""
                End If
                dr.Item("Campo13") = dar.Item("NUMASIENTODEBITO")
                If dr.Item("Campo13") = "0" Then
                    dr.Item("Campo13") = ""
                End If

                ' These names differ in case from the aliases NUMBOLETA and NUMASIENTOPAGO;
                ' SqlDataReader falls back to a case-insensitive match, so the columns are still
                ' found.
                dr.Item("Campo18") = dar.Item("numboleta")
                dr.Item("Campo20") = dar.Item("FECHADEBITO")
                dr.Item("Campo14") = dar.Item("FECHAPAGO")
                dr.Item("Campo15") = dar.Item("NUMasientoPAGO")
                If dr.Item("Campo15") = "0" Then
                    dr.Item("Campo15") = ""
                End If


                ' Campo19 starts with the payment's NUMCOMPROBANTE and is replaced only when that
                ' number is 0.
                dr.Item("Campo19") = dar.Item("NUMCOMPROBANTE")

                ' A zero NUMCOMPROBANTE means the cheque join found no payment, so the code tries
                ' to reach the payment through the purchase instead.
                If dar.Item("NUMCOMPROBANTE") = 0 Then
                    Dim codpaganzas As String = "0"
                    Dim numerocheque As String = "0"
                    ' The fallback runs only when no payment code came through the join and the
                    ' row has a purchase. Otherwise both codes stay "0" and Campo19 keeps the 0
                    ' already set.
                    If dar.Item("CODPAGANZAS") = 0 And dar.Item("CODCOMPRA") <> 0 Then
                        'Buscamos codpaganza
                        codpaganzas = Funcion.Descripcion_Tabla("CODPAGANZAS", "FACTURAPAGOAFECTADA", "CODCOMPRA", dar.Item("CODCOMPRA"), empCodigo)
                        ' The cheque number is searched in CHEQUEEMITIDO for the same bank, a
                        ' number containing this debit's NUMBOLETA, and the payment code found
                        ' just before.
                        numerocheque = Funcion.Descripcion_Tabla("NUMEROCHEQUE", "CHEQUEEMITIDO", " NUMEROCHEQUE LIKE '%" & dar.Item("NUMBOLETA") & "%' AND CODBANCO = " & dar.Item("CODBANCO") & " AND CODPAGANZAS", codpaganzas, empCodigo)
                    End If
                    Dim numerocomprobante As String = ""
                    ' Only when both lookups returned something other than "0" is the payment's
                    ' NUMCOMPROBANTE read and shown with the cheque number in brackets; for
                    ' example, 1520 and 004318 give 1520(004318).
                    If numerocheque <> "0" And codpaganzas <> "0" Then
                        numerocomprobante = Funcion.Descripcion_Tabla("NUMCOMPROBANTE", "PAGANZAS", "CODPAGANZAS", codpaganzas, empCodigo)
                        dr.Item("Campo19") = numerocomprobante & "(" & numerocheque & ")"
                    Else
                        dr.Item("Campo19") = dar.Item("NUMCOMPROBANTE")
                    End If
                End If

                dr.Item("Campo16") = dar.Item("NUMPLANCUENTA")
                dr.Item("Campo17") = dar.Item("DESPLANCUENTA")
                ' NROORDEN is 0 for debits that no payment order references.
                dr.Item("Campo21") = dar.Item("NROORDEN")

                ds.Tables("Detalle").Rows.Add(dr)
                sum = 1
            End While

            dr = ds.Tables("Cabecera").NewRow
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            ' Campo6 to Campo10 take the conciliado, modalidad, recibos, paganzas and ordenpago
            ' arguments unchanged; they only describe the selection and never enter the query.
            dr.Item("Campo6") = conciliado
            dr.Item("Campo7") = modalidad
            dr.Item("Campo8") = recibos
            dr.Item("Campo9") = paganzas
            dr.Item("Campo10") = ordenpago
            dr.Item("Numero1") = sum
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn2)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Lists receipt applications from APLICACIONRECIBO, limited to COBRANZAS whose voucher type
    ''' has COBROS = 1. Each row shows the client, application date and amount, with the accounting
    ''' flag taken through CODAPLICACIONC.
    ''' </summary>
    Public Function infControlCobroAnticipos(ByVal direccion As String, ByVal empCodigo As Int64, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, _
                                          ByVal condiciones As String) As DataSet
        Dim ds As New DataSet
        ds.ReadXml(direccion)

        cnn = ser.Abrir()
        sql = ""

        ' GROUP BY AR.CODAPLICACION, C.CODCOBRANZA gives one row per application, with per-receipt
        ' values picked by MAX. NUMCOBROORDEN pads the receipt number with zeros to 20 characters
        ' so '98' sorts before '100'. The unnamed MAX(C.CODMONEDA) column is never read.
        ' condiciones is followed directly by GROUP BY, so it must be empty or start with AND and
        ' end with a space.
        sql = "SELECT " _
                    & "REPLICATE('0',20-LEN(RTRIM(MAX(C.NUMCOMPROBANTE)))) + LTRIM(RTRIM(MAX(C.NUMCOMPROBANTE))) AS NUMCOBROORDEN, " _
                    & "RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSAL, " _
                    & "RTRIM(MAX(S.DESSUCURSAL)) AS DESSUCURSAL, " _
                    & "RTRIM(MAX(TC.NUMTIPOCOMPRO)) AS NUMCOMPROBANTE, " _
                    & "RTRIM (MAX(TC.DESCOMPROBANTE)) AS DESCOMPROBANTE, " _
                    & "MAX(C.CODMONEDA), " _
                    & "RTRIM(MAX(CL.NUMCLIENTE)) AS NUMCLIENTE, " _
                    & "RTRIM(MAX(CL.APELLIDO)) + ' ' + RTRIM(MAX(CL.NOMBRE)) AS CLIENTE, " _
                    & "CONVERT(VARCHAR(10), MAX(AR.FECHAAPLICACION), 103) AS FECHACOBRO, " _
                    & "CAST(MAX(AR.FECHAAPLICACION) AS DATETIME) AS FECHACOBROORDEN, " _
                    & "RTRIM(MAX(C.NUMCOMPROBANTE)) AS NUMCOBRO, " _
                    & "RTRIM(MAX(M.NUMMONEDA)) AS MONEDA, " _
                    & "MAX(AR.IMPMONCOBRO)AS IMPORTERECIBO, " _
                        & "CASE " _
                        & "WHEN (SELECT COUNT(CV.CODAPLICACIONC) " _
                        & "FROM MOVIASIENTOMOVI CV " _
                        & "WHERE CV.CODAPLICACIONC = AR.CODAPLICACION) > 0 THEN 'Si' " _
                        & "ELSE " _
                        & "'No' " _
                        & "END AS CONTABILIZADO " _
                    & "FROM APLICACIONRECIBO AR, " _
                    & "COBRANZAS C, " _
                    & "SUCURSAL S, " _
                    & "TIPOCOMPROBANTE TC, " _
                    & "CLIENTES CL, " _
                    & "MONEDA M " _
                    & "WHERE C.CODSUCURSAL = S.CODSUCURSAL " _
                    & "AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE " _
                    & "AND C.CODCLIENTE = CL.CODCLIENTE " _
                    & "AND C.CODMONEDA = M.CODMONEDA " _
                    & "AND C.CODCOBRANZA = AR.CODCOBRANZA " _
                    & "AND TC.COBROS = 1 " _
                    & "AND C.CODEMPRESA = " & empCodigo & " " _
                    & condiciones _
                    & "GROUP BY AR.CODAPLICACION, C.CODCOBRANZA " _
                    & "ORDER BY NUMSUCURSAL, FECHACOBROORDEN, NUMCOBROORDEN "

        Try
            Dim dr As DataRow
            Dim sum As Int64 = 0
            cmd = New SqlClient.SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader

            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr.Item("Campo1") = dar.Item("NUMSUCURSAL")
                dr.Item("Campo2") = dar.Item("DESSUCURSAL")
                ' Campo3 shows the application date rather than a date of the receipt itself, and
                ' Campo8 the receipt number; Campo5 is left empty.
                dr.Item("Campo3") = dar.Item("FECHACOBRO")
                dr.Item("Campo4") = dar.Item("NUMCOMPROBANTE")
                dr.Item("Campo6") = dar.Item("NUMCLIENTE")
                dr.Item("Campo7") = dar.Item("CLIENTE")
                dr.Item("Campo8") = dar.Item("NUMCOBRO")
                dr.Item("Campo11") = dar.Item("MONEDA")
                dr.Item("Campo12") = dar.Item("CONTABILIZADO")
                dr.Item("Numero1") = dar.Item("IMPORTERECIBO")
                ds.Tables("Detalle").Rows.Add(dr)
                ' As in the other reports, sum only records that at least one row was read.
                sum = 1
            End While


            dr = ds.Tables("Cabecera").NewRow
            dr.Item("Campo1") = empDescripcion
            dr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dr.Item("Campo4") = desdeFecha
            dr.Item("Campo5") = hastaFecha
            dr.Item("Numero1") = sum
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

End Class
