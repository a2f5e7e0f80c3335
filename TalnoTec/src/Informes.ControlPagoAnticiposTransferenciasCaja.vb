Imports System.Data
Imports System.Data.SqlClient
Imports System.Object
Imports Funcion.Varios
Imports Funcion.Fechas
Imports BD

Partial Public Class Informes

    ''' <summary>
    ''' Builds the payment application control report: one Detalle row per application of a supplier
    ''' payment (APLICACIONRECIBOPAGO joined to PAGANZAS) for the company, then a Cabecera row with
    ''' the company, the branch range and the date range.
    ''' </summary>
    Public Function infControlPagoAnticipos(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet
        Dim ds As New DataSet
        Dim nuevoReg As DataRow
        Dim existeReg As Long

        ds.ReadXml(direccion)

        cnn = ser.Abrir
        sql = ""

        ' Only voucher types with TC.PAGOS = 1 are included. Grouping by AR.CODAPLICACION and
        ' C.CODPAGANZAS yields one row per application, so the date and amount come from the
        ' application (FECHAAPLICACION, IMPMONPAGO) rather than from the payment. The CLIENTE and
        ' NUMCLIENTE aliases carry supplier data. GROUP BY follows condiciones with no separator,
        ' so condiciones must be empty or start with AND and end with a space.
        sql = "SELECT REPLICATE('0',20-LEN(RTRIM(MAX(C.NUMCOMPROBANTE)))) + LTRIM(RTRIM(MAX(C.NUMCOMPROBANTE))) AS NUMCOBROORDEN, " &
        "RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSAL, " &
        "RTRIM(MAX(S.DESSUCURSAL)) AS DESSUCURSAL, " &
        "RTRIM(MAX(TC.NUMTIPOCOMPRO)) AS NUMCOMPROBANTE, " &
        "RTRIM (MAX(TC.DESCOMPROBANTE)) AS DESCOMPROBANTE, " &
        "MAX(C.CODMONEDA), " &
        "RTRIM(MAX(CL.NUMPROVEEDOR)) AS NUMCLIENTE, " &
        "RTRIM(MAX(CL.APELLIDO)) + ' ' + RTRIM(MAX(CL.NOMBRE)) AS CLIENTE, " &
        "CONVERT(VARCHAR(10), MAX(AR.FECHAAPLICACION), 103) AS FECHACOBRO, " &
        "CAST(MAX(AR.FECHAAPLICACION) AS DATETIME) AS FECHACOBROORDEN, " &
        "RTRIM(MAX(C.NUMCOMPROBANTE)) AS NUMCOBRO, " &
        "RTRIM(MAX(M.NUMMONEDA)) AS MONEDA, " &
        "MAX(AR.IMPMONPAGO)AS IMPORTERECIBO, " &
        "CASE WHEN (SELECT COUNT(CV.CODAPLICACION) FROM MOVIASIENTOMOVI CV WHERE CV.CODAPLICACION = AR.CODAPLICACION) > 0 THEN 'Si' ELSE 'No' END AS CONTABILIZADO " &
        "FROM APLICACIONRECIBOPAGO AR, PAGANZAS C, SUCURSAL S, TIPOCOMPROBANTE TC, PROVEEDOR CL, MONEDA M " &
        "WHERE C.CODSUCURSAL = S.CODSUCURSAL AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE AND " &
        "C.CODPROVEEDOR = CL.CODPROVEEDOR AND C.CODMONEDA = M.CODMONEDA AND " &
        "C.CODPAGANZAS = AR.CODPAGANZAS AND " &
        "TC.PAGOS = 1 " &
        "AND C.CODEMPRESA = " & empCodigo & " " &
        condiciones &
        "GROUP BY AR.CODAPLICACION, C.CODPAGANZAS ORDER BY NUMSUCURSAL, FECHACOBROORDEN, NUMCOBROORDEN "


        Try
            ' incremento is 0 until the first detail row is read and 1 afterwards; it ends up in
            ' the header's Numero1.
            Dim incremento As Long = 0
            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader
            Do While dar.Read
                nuevoReg = ds.Tables("Detalle").NewRow
                nuevoReg("Campo1") = dar("NUMSUCURSAL")
                nuevoReg("Campo2") = dar("DESSUCURSAL")
                nuevoReg("Campo3") = dar("FECHACOBRO")
                nuevoReg("Campo4") = dar("NUMCOMPROBANTE")
                nuevoReg("Campo6") = dar("NUMCLIENTE")
                nuevoReg("Campo7") = dar("CLIENTE")
                nuevoReg("Campo8") = dar("NUMCOBRO")
                nuevoReg("Campo11") = dar("MONEDA")
                nuevoReg("Campo12") = dar("CONTABILIZADO")
                ' Numero1 holds the amount applied (IMPMONPAGO), not the total of the payment.
                nuevoReg("Numero1") = dar("IMPORTERECIBO")
                ds.Tables("Detalle").Rows.Add(nuevoReg)
                incremento = 1
            Loop
            nuevoReg = ds.Tables("Cabecera").NewRow
            nuevoReg("Campo1") = empDescripcion
            nuevoReg("Campo2") = desdeSucursal & " " & desSucursal1
            nuevoReg("Campo3") = hastaSucursal & " " & desSucursal2
            nuevoReg("Campo4") = desdeFecha
            nuevoReg("Campo5") = hastaFecha
            nuevoReg("Numero1") = incremento
            ds.Tables("Cabecera").Rows.Add(nuevoReg)

        Catch ex As Exception
            ' Errors are only shown in a message box; the partly filled DataSet is still returned.
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Builds the cash transfer control report: one Detalle row per cash egress that moved money
    ''' into another cash box, written into the same Detalle and Cabecera columns as
    ''' infControlPagoAnticipos.
    ''' </summary>
    Public Function infControlTransferenciasCaja(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet
        Dim ds As New DataSet
        Dim nuevoReg As DataRow
        Dim existeReg As Long

        ds.ReadXml(direccion)

        cnn = ser.Abrir
        sql = ""

        ' The inner join on CE.CODINGRESOTRANSF keeps only egresses that have a matching income
        ' entry, so egresses without a transfer target drop out. NUMCLIENTE and CLIENTE read as
        ' "origin / destination" cash box numbers and collector names, and the branch is the
        ' origin box's. NUMCOBROORDEN is the numeric CODEGRESO, so it sorts correctly without zero
        ' padding. CONTABILIZADO requires a MOVIASIENTOMOVI row matching both the egress and its
        ' income entry. The vbCrLf pieces only add whitespace to the SQL.
        sql = " SELECT (CE.CODEGRESO) AS NUMCOBROORDEN, " & vbCrLf &
              vbCrLf &
              "RTRIM((S.NUMSUCURSAL)) AS NUMSUCURSAL, " &
              "RTRIM((S.DESSUCURSAL)) AS DESSUCURSAL, " &
              "RTRIM((tf.NUMFORCOBRO)) AS NUMCOMPROBANTE, " &
              "RTRIM ((tf.DESFORCOBRO)) AS DESCOMPROBANTE, " &
              "(CE.CODMONEDA), " &
              "RTRIM((CA.NUMEROCAJA)) + ' / ' + RTRIM((CAI.NUMEROCAJA))  AS NUMCLIENTE, " &
              "RTRIM((CL.DESCOBRADOR)) + ' / ' + RTRIM((CLI.DESCOBRADOR))  AS CLIENTE, " &
              "CONVERT(VARCHAR(10), (CE.FECHAMOVIMIENTO), 103) AS FECHACOBRO, " &
              "CAST((CE.FECHAMOVIMIENTO) AS DATETIME) AS FECHACOBROORDEN, " &
              "RTRIM((CI.CODINGRESO)) AS NUMCOBRO, " &
              "RTRIM((M.NUMMONEDA)) AS MONEDA, " &
              "(CE.IMPORTE)AS IMPORTERECIBO, " &
              "CASE WHEN (SELECT COUNT(CV.CODEGRESO) FROM MOVIASIENTOMOVI CV WHERE CV.CODEGRESO = CE.CODEGRESO AND CV.CODINGRESO = CI.CODINGRESO) > 0 THEN 'Si' ELSE 'No' END AS CONTABILIZADO " &
              " FROM CAJAEGRESOS CE " & vbCrLf &
              " INNER JOIN MONEDA M ON M.CODMONEDA = CE.CODMONEDA " & vbCrLf &
              " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = CE.CODFORCOBRO " & vbCrLf &
              " INNER JOIN TIPOEGRESO TE ON TE.CODTIPOEGRESO = CE.CODTIPOEGRESO " & vbCrLf &
              " INNER JOIN CAJA CA ON CA.NUMCAJA = CE.NUMCAJA " & vbCrLf &
              " INNER JOIN COBRADOR CL ON CL.CODCOBRADOR = CA.CODCOBRADOR " & vbCrLf &
              " INNER JOIN SUCURSAL S ON CA.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf &
              " INNER JOIN CAJAINGRESOS CI ON CI.CODINGRESO=CE.CODINGRESOTRANSF " & vbCrLf &
              "  INNER JOIN CAJA CAI ON CAI.NUMCAJA = CI.NUMCAJA " & vbCrLf &
              " INNER JOIN COBRADOR CLI ON CLI.CODCOBRADOR = CAI.CODCOBRADOR " & vbCrLf &
              " LEFT OUTER JOIN CUENTACAJA CCI ON CCI.NUMCAJA = CI.NUMCAJA AND CCI.CODFORCOBRO = Ce.CODFORCOBRO " & vbCrLf &
              " LEFT OUTER JOIN CUENTACAJA CCE ON CCE.NUMCAJA = CI.NUMCAJA AND CCE.CODFORCOBRO = Ce.CODFORCOBRO " & vbCrLf &
              " WHERE CE.CODEMPRESA = " & empCodigo & " " & condiciones & "  " & vbCrLf &
              " ORDER BY NUMSUCURSAL, FECHACOBROORDEN, NUMCOBROORDEN "

        Try
            ' As in the other reports, incremento flags in the header whether any transfer was
            ' read.
            Dim incremento As Long = 0
            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader
            Do While dar.Read
                nuevoReg = ds.Tables("Detalle").NewRow
                nuevoReg("Campo1") = dar("NUMSUCURSAL")
                nuevoReg("Campo2") = dar("DESSUCURSAL")
                nuevoReg("Campo3") = dar("FECHACOBRO")
                nuevoReg("Campo4") = dar("NUMCOMPROBANTE")
                nuevoReg("Campo6") = dar("NUMCLIENTE")
                nuevoReg("Campo7") = dar("CLIENTE")
                ' NUMCOBRO carries the destination income code, placed in the column where the
                ' payment report puts the payment number.
                nuevoReg("Campo8") = dar("NUMCOBRO")
                nuevoReg("Campo11") = dar("MONEDA")
                nuevoReg("Campo12") = dar("CONTABILIZADO")
                ' Numero1 takes the egress amount CE.IMPORTE.
                nuevoReg("Numero1") = dar("IMPORTERECIBO")
                ds.Tables("Detalle").Rows.Add(nuevoReg)
                incremento = 1
            Loop
            nuevoReg = ds.Tables("Cabecera").NewRow
            nuevoReg("Campo1") = empDescripcion
            nuevoReg("Campo2") = desdeSucursal & " " & desSucursal1
            nuevoReg("Campo3") = hastaSucursal & " " & desSucursal2
            nuevoReg("Campo4") = desdeFecha
            nuevoReg("Campo5") = hastaFecha
            nuevoReg("Numero1") = incremento
            ds.Tables("Cabecera").Rows.Add(nuevoReg)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' The reader is closed only if one was assigned, and the connection is always handed
            ' back to ser.Cerrar.
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

End Class
