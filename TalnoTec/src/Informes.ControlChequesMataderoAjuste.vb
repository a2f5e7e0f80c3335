Imports System.Data.SqlClient.SqlDataReader
Imports System.Data.SqlClient.SqlCommand
Imports System.Data.SqlClient.SqlConnection

Partial Public Class Informes

#If False Then ' Repetida: se compila la copia de Informes.vb
    ''' <summary>
    ''' Builds the supplier payment control report. It loads the report DataSet from the XML file at
    ''' direccion, adds one Detalle row per payment of company empCodigo that passes condiciones,
    ''' then adds one Cabecera row with the company, the branch range and the date range. The XML
    ''' must define tables Detalle and Cabecera with the Campo and Numero1 columns written below.
    ''' </summary>
    Public Function infControlPagosProveedores(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet
        Dim dts As New DataSet
        Dim dtr As DataRow
        ' ReadXml runs before the connection is taken and outside the Try, so a missing or
        ' malformed file reaches the caller with no connection left to close.
        dts.ReadXml(direccion)
        cnn = ser.Abrir

        ' sql, cnn, cmd and dar are not declared in this method, so every report in the class
        ' reuses them; sql is reset here before the query text is built.
        sql = ""
        ' GROUP BY P.CODPAGANZAS gives one row per payment, and every other column is wrapped in
        ' MAX so it is valid under the grouping. The first column pads the voucher number with
        ' zeros to 20 characters so that text sorting follows numeric order: "9" becomes 19 zeros
        ' plus "9" and "10" becomes 18 zeros plus "10", so "9" sorts first. CONTABILIZADO is 'Si'
        ' when at least one MOVIASIENTOMOVI row refers to the payment.
        sql = "SELECT " & _
                "REPLICATE('0',20-LEN(RTRIM(MAX(P.NUMCOMPROBANTE)))) + LTRIM(RTRIM(MAX(P.NUMCOMPROBANTE))) AS NUMPAGOORDEN, " & _
                "RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSAL, " & _
                "RTRIM(MAX(S.DESSUCURSAL)) AS DESSUCURSAL, " & _
                "RTRIM(MAX(TC.NUMTIPOCOMPRO)) AS NUMCOMPROBANTE, " & _
                "RTRIM(MAX(P.NUMCOMPROBANTE))AS NUMCOMPROBANTE, " & _
                "RTRIM (MAX(TC.DESCOMPROBANTE)) AS DESCOMPROBANTE," & _
                "MAX(P.CODMONEDA), " & _
                "RTRIM(MAX(PR.NUMPROVEEDOR)) AS NUMPROVEEDOR, " & _
                "RTRIM(MAX(PR.APELLIDO)) + ' ' + RTRIM(MAX(PR.NOMBRE)) AS PROVEEDOR, " & _
                "CONVERT(VARCHAR(10), MAX(P.FECHAPAGO), 103) AS FECHAPAGO, " & _
                "CAST(MAX(P.FECHAPAGO) AS DATETIME) AS FECHAPAGOORDEN, " & _
                "RTRIM(MAX(P.NUMCOMPROBANTE)) AS NUMPAGO, RTRIM(MAX(M.NUMMONEDA)) AS MONEDA, " & _
                "MAX(P.IMPORTERECIBO)AS IMPORTERECIBO, " & _
                "CASE WHEN (SELECT COUNT(MA.CODPAGANZAS) " & _
                "FROM MOVIASIENTOMOVI MA " & _
                "WHERE MA.CODPAGANZAS = P.CODPAGANZAS) > 0 THEN 'Si' " & _
                "ELSE 'No' " & _
                "END AS CONTABILIZADO " & _
                "FROM PAGANZAS P, " & _
                "SUCURSAL S, " & _
            "TIPOCOMPROBANTE TC, " & _
            "PROVEEDOR PR, " & _
            "MONEDA M " & _
            "WHERE " & _
            "P.CODSUCURSAL = S.CODSUCURSAL AND " & _
            "P.CODCOMPROBANTE = TC.CODCOMPROBANTE AND " & _
            "P.CODPROVEEDOR = PR.CODPROVEEDOR AND " & _
            "P.CODMONEDA = M.CODMONEDA AND " & _
            "P.CODEMPRESA = " & empCodigo & " " & condiciones & _
            " GROUP BY P.CODPAGANZAS " & _
            " ORDER BY NUMSUCURSAL, FECHAPAGOORDEN, NUMPAGOORDEN "

        Try
            ' grupo stays 0 when the query returns no rows and becomes 1 after the first detail
            ' row. It is stored in the header's Numero1 so the report can tell an empty result
            ' from a filled one.
            Dim grupo As Long = 0
            cmd = New SqlClient.SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' Each name read from dar below must match an alias in the query; a name that does not
            ' match throws, and the Catch reports it.
            dar = cmd.ExecuteReader
            Do While dar.Read()
                dtr = dts.Tables("Detalle").NewRow
                dtr.Item("Campo1") = dar.Item("NUMSUCURSAL")
                dtr.Item("Campo2") = dar.Item("DESSUCURSAL")
                dtr.Item("Campo3") = dar.Item("FECHAPAGO")
                dtr.Item("Campo4") = dar.Item("NUMCOMPROBANTE")
                dtr.Item("Campo6") = dar.Item("NUMPROVEEDOR")
                dtr.Item("Campo7") = dar.Item("PROVEEDOR")
                dtr.Item("Campo8") = dar.Item("NUMPAGO")
                dtr.Item("Campo11") = dar.Item("MONEDA")
                dtr.Item("Campo10") = dar.Item("NUMCOMPROBANTE")
                dtr.Item("Campo12") = dar.Item("CONTABILIZADO")
                dtr.Item("Numero1") = dar.Item("IMPORTERECIBO")
                dts.Tables("Detalle").Rows.Add(dtr)
                grupo = 1
            Loop
            ' Carga el DataRow para Cabecera
            dtr = dts.Tables("Cabecera").NewRow
            ' The header row is added even when no detail row was read. Each branch bound is the
            ' code followed by its description, for example "01" and "Central" give "01 Central".
            dtr.Item("Campo1") = empDescripcion
            dtr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dtr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dtr.Item("Campo4") = desdeFecha
            dtr.Item("Campo5") = hastaFecha
            dtr.Item("Numero1") = grupo
            dts.Tables("Cabecera").Rows.Add(dtr)
        Catch E As Exception
            ' A failure in the query or while filling rows is only shown in a message box. The
            ' method still returns the DataSet with whatever rows were added before the error.
            MsgBox(E.ToString)
        Finally
            ' The reader is closed before the connection is handed to ser.Cerrar, so the
            ' connection is released with no reader still open on it.
            dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return dts
    End Function
#End If

    ''' <summary>
    ''' Builds the bank debit control report: one Detalle row per DEBITOS row of the company that
    ''' passes condiciones, ordered by due date and slip number, followed by one Cabecera row.
    ''' Unlike the branch reports, it takes no branch bounds, so the header holds only the company
    ''' and the date range.
    ''' </summary>
    Public Function infControlBancoCheques(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal condiciones As String) As DataSet

        Dim dts As New DataSet
        Dim dtr As DataRow
        dts.ReadXml(direccion)
        ' The connection is taken outside the Try, so a failure here goes to the caller and the
        ' Finally below does not run.
        cnn = ser.Abrir

        sql = ""
        ' The bank account join matches on both CODBANCO and NUMCUENTA, and the currency comes
        ' from the account, not from the debit. A debit with ANULADO = 1 is still listed, with "
        ' (Anulado)" appended to the beneficiary name. condiciones is raw SQL placed between the
        ' company filter and ORDER BY with no separator after it, so it must be empty or start
        ' with AND and end with a space.
        sql = "SELECT " & _
                "RTRIM(D.NUMCUENTA) AS NUMCUENTA, " & _
                "CONVERT(VARCHAR(10), D.FECHAVENCIMIENTO, 103) AS FECHAVENCIMIENTO, " & _
                "CAST(D.FECHAVENCIMIENTO AS DATETIME) AS FECHAVENCIMIENTOORDEN, " & _
                "RTRIM(TD.DESTIPODEBITO) AS TIPODEBITO, " & _
                "D.NUMBOLETA AS NUMBOLETA, " & _
                "RTRIM(D.NOMBREBENE) +  CASE WHEN D.ANULADO = 1 THEN ' (Anulado)' ELSE '' END AS BENEFICIARIO, " & _
                "D.IMPORTE AS IMPORTE, " & _
                "RTRIM(B.NUMBANCO) AS NUMBANCO, " & _
                "RTRIM(B.DESBANCO) AS DESBANCO, " & _
                "RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                "RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                "CASE WHEN (SELECT COUNT(MA.CODDEBITO) " & _
                "FROM MOVIASIENTOMOVI MA " & _
                "WHERE MA.CODDEBITO = D.CODDEBITO) > 0 THEN 'Si' " & _
                "ELSE 'No' " & _
                "END AS CONTABILIZADO " & _
                "FROM DEBITOS D " & _
                "INNER JOIN CUENTABANCARIA CB ON D.CODBANCO = CB.CODBANCO AND D.NUMCUENTA = CB.NUMCUENTA " & _
                "INNER JOIN BANCO B ON B.CODBANCO = CB.CODBANCO " & _
                "INNER JOIN TIPODEBITO TD ON D.CODTIPODEBITO = TD.CODTIPODEBITO " & _
                "INNER JOIN MONEDA M ON CB.CODMONEDA = M.CODMONEDA " & _
                "WHERE D.CODEMPRESA = " & empCodigo & " " & condiciones & _
                "ORDER BY FECHAVENCIMIENTOORDEN, NUMBOLETA "
        Try
            ' Same header flag as in the other reports: 0 when no debit was read, 1 otherwise.
            Dim grupo As Long = 0
            cmd = New SqlClient.SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader
            Do While dar.Read()
                dtr = dts.Tables("Detalle").NewRow
                ' The bank number and name go in Campo1 and Campo2, the account in Campo4, the
                ' currency in Campo6, the beneficiary in Campo7, the slip number in Campo8, and
                ' the amount in Numero1.
                dtr.Item("Campo1") = dar.Item("NUMBANCO")
                dtr.Item("Campo2") = dar.Item("DESBANCO")
                dtr.Item("Campo3") = dar.Item("FECHAVENCIMIENTO")
                dtr.Item("Campo4") = dar.Item("NUMCUENTA")
                dtr.Item("Campo8") = dar.Item("NUMBOLETA")
                dtr.Item("Campo6") = dar.Item("NUMMONEDA")
                dtr.Item("Campo7") = dar.Item("BENEFICIARIO")
                dtr.Item("Campo12") = dar.Item("CONTABILIZADO")
                dtr.Item("Numero1") = dar.Item("IMPORTE")
                dts.Tables("Detalle").Rows.Add(dtr)
                grupo = 1
            Loop
            ' Carga el DataRow para Cabecera
            dtr = dts.Tables("Cabecera").NewRow
            dtr.Item("Campo1") = empDescripcion
            dtr.Item("Campo4") = desdeFecha
            dtr.Item("Campo5") = hastaFecha
            dtr.Item("Numero1") = grupo
            dts.Tables("Cabecera").Rows.Add(dtr)
        Catch E As Exception
            MsgBox(E.ToString)
        Finally
            ' dar is checked for Nothing because the Finally also runs when the failure happens
            ' before any reader has been assigned to it.
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return dts

    End Function

#If False Then ' Repetida: se compila la copia de Informes.vb
    ''' <summary>
    ''' Builds the production order control report: one Detalle row per ORDENPRODUCCION row of the
    ''' company that passes condiciones, followed by the Cabecera row with the company, the branch
    ''' range and the date range.
    ''' </summary>
    Public Function infControlOrdenProduccion(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet
        Dim dts As New DataSet
        Dim dtr As DataRow
        dts.ReadXml(direccion)
        cnn = ser.Abrir

        sql = ""

        ' TOTALORDENPRODUCCION sums COSTO * CANTIDAD over the order's detail lines and rounds the
        ' sum to whole units. For example, lines of 2 x 10.40 and 1 x 5.30 add up to 26.1, which
        ' becomes 26. Rows are ordered by branch, by the datetime copy of FECHAOP, then by order
        ' number.
        sql = " SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & _
               "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
               " RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, " & _
               "OP.NUMEROOP AS NUMEROOP, " & _
               " RTRIM(PR.NUMPROVEEDOR) AS NUMPROVEEDOR, " & _
               "(RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR, " & _
               " CONVERT(VARCHAR(10), OP.FECHAOP, 103) AS FECHAOP, " & _
               " CAST(OP.FECHAOP AS DATETIME) AS FECHAOPORDEN, " & _
               " RTRIM(M.NUMMONEDA) AS MONEDA, " & _
               " ROUND((SELECT SUM(D.COSTO * D.CANTIDAD) FROM ORDENPRODUCCIONDETALLE D " & _
               "WHERE D.CODORDENPRODUCCION = OP.CODORDENPRODUCCION),0) AS TOTALORDENPRODUCCION, " & _
               " CASE " & _
               " WHEN (SELECT COUNT(MA.CODORDENPRODUCCION) FROM MOVIASIENTOMOVI MA " & _
               "WHERE MA.CODORDENPRODUCCION = OP.CODORDENPRODUCCION) > 0 THEN 'Si' " & _
               " ELSE 'No' " & _
               " END AS CONTABILIZADO " & _
               " FROM ORDENPRODUCCION OP " & _
               " INNER JOIN SUCURSAL S ON OP.CODSUCURSAL = S.CODSUCURSAL " & _
               " INNER JOIN TIPOCOMPROBANTE TC ON OP.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
               " INNER JOIN PROVEEDOR PR ON OP.CODPROVEEDOR = PR.CODPROVEEDOR " & _
               " INNER JOIN MONEDA M ON OP.CODMONEDA = M.CODMONEDA " & _
               " WHERE OP.CODEMPRESA = " & empCodigo & " " & _
               " " & condiciones & _
               "  ORDER BY NUMSUCURSAL, FECHAOPORDEN, NUMEROOP "


        Try
            Dim grupo As Long = 0
            cmd = New SqlClient.SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader
            Do While dar.Read()
                dtr = dts.Tables("Detalle").NewRow
                dtr.Item("Campo1") = dar.Item("NUMSUCURSAL")
                dtr.Item("Campo2") = dar.Item("DESSUCURSAL")
                dtr.Item("Campo3") = dar.Item("FECHAOP")
                dtr.Item("Campo4") = dar.Item("NUMCOMPROBANTE")
                dtr.Item("Campo5") = dar.Item("NUMEROOP")
                dtr.Item("Campo6") = dar.Item("NUMPROVEEDOR")
                dtr.Item("Campo7") = dar.Item("PROVEEDOR")
                dtr.Item("Campo11") = dar.Item("MONEDA")
                dtr.Item("Campo12") = dar.Item("CONTABILIZADO")
                ' Numero1 takes the rounded order total computed by the subquery.
                dtr.Item("Numero1") = dar.Item("TOTALORDENPRODUCCION")
                dts.Tables("Detalle").Rows.Add(dtr)
                grupo = 1
            Loop
            ' Carga el DataRow para Cabecera
            dtr = dts.Tables("Cabecera").NewRow
            dtr.Item("Campo1") = empDescripcion
            dtr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dtr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dtr.Item("Campo4") = desdeFecha
            dtr.Item("Campo5") = hastaFecha
            dtr.Item("Numero1") = grupo
            dts.Tables("Cabecera").Rows.Add(dtr)
        Catch E As Exception
            MsgBox(E.ToString)
        Finally
            dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return dts
    End Function
#End If

    ''' <summary>
    ''' Builds the slaughterhouse production control report: one Detalle row per PRODUCCIONMATADERO
    ''' row of the company that passes condiciones, ordered by branch, production date and
    ''' production number. It ends with the Cabecera row holding the company, the branch range and
    ''' the date range.
    ''' </summary>
    Public Function infControlProduccionMatadero(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim dts As New DataSet
        Dim dtr As DataRow
        dts.ReadXml(direccion)
        cnn = ser.Abrir

        sql = ""

        ' TOTALPRODUCCION adds two separately rounded sums over the production's input lines.
        ' Lines tied to a purchase (CODCOMPRA not null) are valued as PESO * COSTO, and the others
        ' as CANTIDAD * COSTO. ISNULL turns an empty subquery into 0, so a production with only
        ' one kind of line still gets a total. For example, purchase lines weighing 100.4 at cost
        ' 2 give 200.8, rounded to 201; with 3 units at cost 10 giving 30, the total is 231.
        sql = " SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & _
               "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
               " P.NUMPRODUCCION AS NUMPRODUCCION, " & _
               " CONVERT(VARCHAR(10), P.FECHAPRODUCCION, 103) AS FECHAPRODUCCION, " & _
               " CAST(P.FECHAPRODUCCION AS DATETIME) AS FECHAPRODUCCIONORDEN, " & _
               " RTRIM(M.NUMMONEDA) AS MONEDA, " & _
               " ISNULL(ROUND((SELECT SUM(D.PESO * D.COSTO) FROM PRODUCCIONMATADEROINGRESO D " & _
                " WHERE D.CODPRODUCCION = P.CODPRODUCCION AND D.CODCOMPRA IS NOT NULL),0),0) + " & _
                " ISNULL(ROUND((SELECT SUM(D.CANTIDAD * D.COSTO) FROM PRODUCCIONMATADEROINGRESO D " & _
                " WHERE D.CODPRODUCCION = P.CODPRODUCCION AND D.CODCOMPRA IS NULL),0),0) AS TOTALPRODUCCION, " & _
               " CASE " & _
               " WHEN (SELECT COUNT(MA.CODPRODUCCIONMATADERO) FROM MOVIASIENTOMOVI MA " & _
               "WHERE MA.CODPRODUCCIONMATADERO = P.CODPRODUCCION) > 0 THEN 'Si' " & _
               " ELSE 'No' " & _
               " END AS CONTABILIZADO " & _
               " FROM PRODUCCIONMATADERO P " & _
               " INNER JOIN SUCURSAL S ON P.CODSUCURSAL = S.CODSUCURSAL " & _
               " INNER JOIN MONEDA M ON P.CODMONEDA = M.CODMONEDA " & _
               " WHERE P.CODEMPRESA = " & empCodigo & " " & _
               " " & condiciones & _
               "  ORDER BY NUMSUCURSAL, FECHAPRODUCCIONORDEN, NUMPRODUCCION "


        Try
            Dim grupo As Long = 0
            cmd = New SqlClient.SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader
            Do While dar.Read()
                dtr = dts.Tables("Detalle").NewRow
                dtr.Item("Campo1") = dar.Item("NUMSUCURSAL")
                dtr.Item("Campo2") = dar.Item("DESSUCURSAL")
                dtr.Item("Campo3") = dar.Item("FECHAPRODUCCION")
                dtr.Item("Campo4") = dar.Item("NUMPRODUCCION")
                dtr.Item("Campo11") = dar.Item("MONEDA")
                dtr.Item("Campo12") = dar.Item("CONTABILIZADO")
                ' Because of the ISNULL wrappers, Numero1 always receives a number here, 0 when
                ' the production has no input lines.
                dtr.Item("Numero1") = dar.Item("TOTALPRODUCCION")
                dts.Tables("Detalle").Rows.Add(dtr)
                grupo = 1
            Loop
            ' Carga el DataRow para Cabecera
            dtr = dts.Tables("Cabecera").NewRow
            dtr.Item("Campo1") = empDescripcion
            dtr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dtr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dtr.Item("Campo4") = desdeFecha
            dtr.Item("Campo5") = hastaFecha
            ' Numero1 in the header is 1 only if the loop above read at least one production.
            dtr.Item("Numero1") = grupo
            dts.Tables("Cabecera").Rows.Add(dtr)
        Catch E As Exception
            MsgBox(E.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return dts

    End Function

#If False Then ' Repetida: se compila la copia de Informes.vb
    ''' <summary>
    ''' Builds the bank deposit control report: one Detalle row per CREDITOS row of the company that
    ''' passes condiciones, ordered by deposit date and deposit number, then a Cabecera row with the
    ''' company and the date range.
    ''' </summary>
    Public Function infControlBancoDeposito(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal condiciones As String) As DataSet

        Dim dts As New DataSet
        Dim dtr As DataRow
        dts.ReadXml(direccion)
        cnn = ser.Abrir

        sql = ""
        ' IMPORTE adds the credit amount and the cash amount; for example, IMPORTE 1500 and
        ' EFECTIVO 500 show 2000. If either column is NULL, the sum is NULL. FECHAORDEN, the
        ' datetime copy of FECHA, is what keeps the ordering chronological.
        sql = "SELECT " & _
                "RTRIM(CB.NUMCUENTA) AS NUMCUENTA, " & _
                "RTRIM(C.NUMDEPOSITO) AS NUMDEPOSITO, " & _
                "RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                "(C.IMPORTE + C.EFECTIVO) AS IMPORTE, " & _
                "RTRIM(TC.DESTIPOCREDITO) AS DESTIPOCREDITO, " & _
                "CONVERT(VARCHAR(10), C.FECHA, 103) AS FECHA, " & _
                "CAST(C.FECHA AS DATETIME) AS FECHAORDEN, " & _
                "CASE WHEN (SELECT COUNT(MA.CODCREDITO) " & _
                "FROM MOVIASIENTOMOVI MA " & _
                "WHERE MA.CODCREDITO = C.CODCREDITO) > 0 THEN 'Si' " & _
                "ELSE 'No' " & _
                "END AS CONTABILIZADO " & _
                "FROM CREDITOS C " & _
                "INNER JOIN CUENTABANCARIA CB ON C.NUMCUENTA = CB.NUMCUENTA AND C.CODBANCO = CB.CODBANCO " & _
                "INNER JOIN BANCO B ON CB.CODBANCO = B.CODBANCO " & _
                "INNER JOIN MONEDA M ON CB.CODMONEDA = M.CODMONEDA " & _
                "INNER JOIN TIPOCREDITO TC ON C.CODTIPOCREDITO = TC.CODTIPOCREDITO " & _
                "WHERE C.CODEMPRESA = " & empCodigo & " " & condiciones & _
                "ORDER BY FECHAORDEN, NUMDEPOSITO "
        Try
            Dim grupo As Long = 0
            cmd = New SqlClient.SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader
            Do While dar.Read()
                dtr = dts.Tables("Detalle").NewRow
                dtr.Item("Campo3") = dar.Item("FECHA")
                dtr.Item("Campo8") = dar.Item("NUMCUENTA")
                dtr.Item("Campo6") = dar.Item("NUMDEPOSITO")
                dtr.Item("Campo10") = dar.Item("NUMMONEDA")
                dtr.Item("Campo12") = dar.Item("CONTABILIZADO")
                dtr.Item("Numero1") = dar.Item("IMPORTE")
                dtr.Item("Campo5") = dar.Item("DESTIPOCREDITO")
                dts.Tables("Detalle").Rows.Add(dtr)
                grupo = 1
            Loop
            ' Carga el DataRow para Cabecera
            dtr = dts.Tables("Cabecera").NewRow
            dtr.Item("Campo1") = empDescripcion
            dtr.Item("Campo4") = desdeFecha
            dtr.Item("Campo5") = hastaFecha
            dtr.Item("Numero1") = grupo
            dts.Tables("Cabecera").Rows.Add(dtr)
        Catch E As Exception
            MsgBox(E.ToString)
        Finally
            dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return dts

    End Function
#End If

    ''' <summary>
    ''' Builds the stock adjustment control report: one Detalle row per AJUSTE row of the company
    ''' that passes condiciones, then the Cabecera row with the company, the branch range and the
    ''' date range.
    ''' </summary>
    Public Function infControlAjuste(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim dts As New DataSet
        Dim dtr As DataRow
        dts.ReadXml(direccion)
        cnn = ser.Abrir

        sql = ""

        ' TIPOAJUSTE 1 is shown as "(+)", and any other value, NULL included, as "(-)". The ORDER
        ' BY uses the table column A.FECHAAJUSTE rather than the dd/mm/yyyy alias of the same
        ' name, so adjustments sort chronologically within each branch. As in the other reports,
        ' condiciones is raw SQL placed right before ORDER BY.
        sql = "SELECT " & _
                "RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, " & _
                "RTRIM(A.NUMAJUSTE) AS NUMAJUSTE, " & _
                "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & _
                "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL," & _
                "RTRIM(C.DESCONCEPTO) AS DESCONCEPTO, " & _
                "RTRIM(M.NUMMONEDA) AS MONEDA, " & _
                "A.TOTALCOSTOAJUSTE AS TOTALAJUSTE, " & _
                "CONVERT(VARCHAR(10), A.FECHAAJUSTE, 103) AS FECHAAJUSTE, " & _
                "CASE WHEN TIPOAJUSTE = 1 THEN '(+)' ELSE '(-)' END AS TIPOAJUSTE , " & _
                "CASE WHEN (SELECT COUNT(MA.CODAJUSTE) " & _
                "FROM MOVIASIENTOMOVI MA " & _
                "WHERE MA.CODAJUSTE = A.CODAJUSTE) > 0 THEN 'Si' " & _
                "ELSE 'No' " & _
                "END AS CONTABILIZADO " & _
                "FROM AJUSTE A " & _
                "INNER JOIN TIPOCOMPROBANTE TC ON A.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
                "INNER JOIN SUCURSAL S ON A.CODSUCURSAL = S.CODSUCURSAL " & _
                "INNER JOIN CONCEPTO C ON A.CODCONCEPTO = C.CODCONCEPTO " & _
                "INNER JOIN MONEDA M ON A.CODMONEDA = M.CODMONEDA " & _
                "WHERE A.CODEMPRESA = " & empCodigo & " " & condiciones & _
                "ORDER BY NUMSUCURSAL, A.FECHAAJUSTE, NUMAJUSTE "

        Try
            Dim grupo As Long = 0
            cmd = New SqlClient.SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader
            Do While dar.Read()
                dtr = dts.Tables("Detalle").NewRow
                dtr.Item("Campo1") = dar.Item("NUMSUCURSAL")
                dtr.Item("Campo2") = dar.Item("DESSUCURSAL")
                dtr.Item("Campo3") = dar.Item("FECHAAJUSTE")
                dtr.Item("Campo4") = dar.Item("NUMCOMPROBANTE")
                dtr.Item("Campo5") = dar.Item("NUMAJUSTE")
                dtr.Item("Campo7") = dar.Item("DESCONCEPTO")
                ' The sign marker goes in Campo8. Numero1 below takes TOTALCOSTOAJUSTE as stored,
                ' since the query applies no sign from TIPOAJUSTE to it.
                dtr.Item("Campo8") = dar.Item("TIPOAJUSTE")
                dtr.Item("Campo11") = dar.Item("MONEDA")
                dtr.Item("Campo12") = dar.Item("CONTABILIZADO")
                dtr.Item("Numero1") = dar.Item("TOTALAJUSTE")
                dts.Tables("Detalle").Rows.Add(dtr)
                grupo = 1
            Loop
            ' Carga el DataRow para Cabecera
            dtr = dts.Tables("Cabecera").NewRow
            dtr.Item("Campo1") = empDescripcion
            dtr.Item("Campo2") = desdeSucursal & " " & desSucursal1
            dtr.Item("Campo3") = hastaSucursal & " " & desSucursal2
            dtr.Item("Campo4") = desdeFecha
            dtr.Item("Campo5") = hastaFecha
            dtr.Item("Numero1") = grupo
            dts.Tables("Cabecera").Rows.Add(dtr)
        Catch E As Exception
            MsgBox(E.ToString)
        Finally
            ' The reader is closed only if one was assigned, then the connection is released
            ' whether or not the query succeeded.
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return dts
    End Function

End Class
