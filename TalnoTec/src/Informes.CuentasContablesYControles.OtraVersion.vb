Imports System
Imports BD
Imports Funcion
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class Informes

#Region "Campos de la clase"

    '------------------------------------------------------------------------
    '------------------------------------------------------------------------

#End Region

#Region "Informe de Proveedores con cta. contable"

    ''' <summary>
    ''' Builds the supplier report with its ledger account: one Detalle row per supplier of company
    ''' EmpCodigo and one Cabecera row holding the company name and the row count. Proveedor_desde,
    ''' proveedor_hasta, zona_desde, zona_hasta, fecha_desde and fecha_hasta are not read here, so
    ''' any range filtering has to arrive already written in condiciones.
    ''' </summary>
    Public Function InfProveedoresconcta(ByVal Direccion As String, ByVal Proveedor_desde As String, ByVal proveedor_hasta As String, ByVal zona_desde As String, ByVal zona_hasta As String, ByVal fecha_desde As String, ByVal fecha_hasta As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, Optional ByVal condiciones As String = "") As DataSet
        Dim ds As New DataSet
        Dim dr As DataRow
        Dim CantRegistros As Long = 0

        ' Direccion names an XML file whose tables must include Detalle and Cabecera with the
        ' Campo and Numero columns filled below; a file without them fails at the first NewRow
        ' call.
        ds.ReadXml(Direccion)

        ' cnn, cmd, dar and sql are not declared in this method, so every report here reuses the
        ' same connection, command, reader and query-text variables, and each call overwrites
        ' whatever a previous call left in them.
        cnn = ser.Abrir

        sql = ""
        ' The two scalar subqueries return the account number and name for the supplier's
        ' CODPLANCUENTA, with ISNULL giving '' when the supplier has no account. The INNER JOIN on
        ' ZONA leaves out suppliers whose zone is missing. FECGRA is formatted with style 103 as
        ' dd/mm/yyyy, and the name becomes NULL if either NOMBRE or APELLIDO is NULL.
        sql = " SELECT " & _
                   "P.NUMPROVEEDOR AS CODIGO, " & _
                   "RTRIM(P.NOMBRE)+' '+RTRIM(P.APELLIDO) AS RAZONSOCIAL, " & _
                   " Z.DESZONA AS ZONA, " & _
                   " ISNULL(CAST((SELECT C.NUMPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = P.CODPLANCUENTA)AS VARCHAR), '') AS NUMCUENTAPROVEEDOR, " & _
                   " ISNULL((SELECT C.DESPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = P.CODPLANCUENTA), '') AS DESCUENTAPROVEEDOR, " & _
                   " CONVERT(VARCHAR(10),P.FECGRA,103) AS FECHAINGRESO " & _
               " FROM PROVEEDOR P " & _
               " INNER JOIN ZONA Z ON Z.CODZONA = P.CODZONA " & _
               " WHERE P.CODEMPRESA = " & EmpCodigo & " " & _
               " "

        ' condiciones is appended as raw SQL after the company filter, so it must begin with AND
        ' (or ORDER BY). For example, with EmpCodigo 3 and condiciones "AND Z.NUMZONA = '1'", the
        ' query ends "WHERE P.CODEMPRESA = 3  AND Z.NUMZONA = '1'". Without an ORDER BY there, row
        ' order is whatever the server returns.
        If condiciones.Trim.Length <> 0 Then
            sql = sql & condiciones
        End If

        ' The outer Try has no Catch, so an error while creating or running the command reaches
        ' the caller after the outer Finally has run. Only errors raised while reading rows or
        ' building Cabecera are shown by the inner Catch.
        Try
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader
            Try
                While dar.Read
                    ' The reader's columns go to Detalle by position: code, name, zone, account
                    ' number, account name and entry date fill Campo1 to Campo6.
                    dr = ds.Tables("Detalle").NewRow
                    dr("Campo1") = dar("CODIGO")
                    dr("Campo2") = dar("RAZONSOCIAL")
                    dr("Campo3") = dar("ZONA")
                    dr("Campo4") = dar("NUMCUENTAPROVEEDOR")
                    dr("Campo5") = dar("DESCUENTAPROVEEDOR")
                    dr("campo6") = dar("FECHAINGRESO")
                    ds.Tables("Detalle").Rows.Add(dr)
                    CantRegistros = CantRegistros + 1
                End While

                ' Exactly one Cabecera row is added, after the loop, so Numero1 holds the final
                ' count of Detalle rows. It is 0 when the query returns nothing.
                dr = ds.Tables("Cabecera").NewRow
                dr("Campo1") = EmpDescripcion
                dr("Numero1") = CantRegistros
                ds.Tables("Cabecera").Rows.Add(dr)

            Catch ex As Exception
                ' The error is shown in a message box rather than rethrown, so the caller still
                ' receives the DataSet, possibly with only some Detalle rows and no Cabecera row.
                MsgBox(ex.ToString)
            Finally
                dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
            ser.Cerrar(cnn)
        End Try

        Return ds


    End Function

#End Region

#Region "Informe de Comprobantes con cta contable"

    ''' <summary>
    ''' Builds the same layout as the supplier report for voucher types: code, description, account
    ''' number and account name in Campo1 to Campo4, then the company and count in Cabecera.
    ''' Comprobante_desde and Comprobante_hasta are not read; range filters come through
    ''' condiciones.
    ''' </summary>
    Public Function InfComproConCta(ByVal Direccion As String, ByVal Comprobante_desde As String, ByVal Comprobante_hasta As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, Optional ByVal condiciones As String = "") As DataSet
        Dim ds As New DataSet
        Dim dr As DataRow
        Dim CantRegistros As Long = 0

        ds.ReadXml(Direccion)

        cnn = ser.Abrir

        sql = ""

        ' Reads TIPOCOMPROBANTE alone for the company, with no join. A voucher type without an
        ' account still appears, with '' in both account columns.
        sql = " SELECT " & _
                   "TC.NUMTIPOCOMPRO as CODIGO, " & _
                   "RTRIM(TC.DESCOMPROBANTE) AS DESTIPOCOMPRO, " & _
                   " ISNULL(CAST((SELECT CP.NUMPLANCUENTA FROM PLANCUENTAS CP WHERE CP.CODPLANCUENTA = TC.CODPLANCUENTA)AS VARCHAR), '') AS NUMCUENTACOMPRO, " & _
                   " ISNULL((SELECT CP.DESPLANCUENTA FROM PLANCUENTAS CP WHERE CP.CODPLANCUENTA = TC.CODPLANCUENTA), '') AS DESCUENTACOMPRO " & _
               " FROM TIPOCOMPROBANTE TC " & _
               " WHERE TC.CODEMPRESA = " & EmpCodigo & " " & _
               " "

        If condiciones.Trim.Length <> 0 Then
            sql = sql & condiciones
        End If

        Try
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader
            Try
                While dar.Read
                    dr = ds.Tables("Detalle").NewRow
                    dr("Campo1") = dar("CODIGO")
                    dr("Campo2") = dar("DESTIPOCOMPRO")
                    dr("Campo3") = dar("NUMCUENTACOMPRO")
                    dr("Campo4") = dar("DESCUENTACOMPRO")
                    ds.Tables("Detalle").Rows.Add(dr)
                    CantRegistros = CantRegistros + 1
                End While

                dr = ds.Tables("Cabecera").NewRow
                dr("Campo1") = EmpDescripcion
                dr("Numero1") = CantRegistros
                ds.Tables("Cabecera").Rows.Add(dr)

            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
            ser.Cerrar(cnn)
        End Try

        Return ds

    End Function

#End Region

#Region "Infirme rme de Gasto con Cuenta Contable"

    ''' <summary>
    ''' Builds the expense-type report with accounts, one Detalle row per TIPOGASTODET row of the
    ''' company, then the usual Cabecera row with the company name and count. TipoGasto_desde and
    ''' TipoGasto_hasta are not read.
    ''' </summary>
    Public Function InfGastoConCta(ByVal Direccion As String, ByVal TipoGasto_desde As String, ByVal TipoGasto_hasta As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, Optional ByVal condiciones As String = "") As DataSet
        Dim ds As New DataSet
        Dim dr As DataRow
        Dim CantRegistros As Long = 0

        ds.ReadXml(Direccion)

        cnn = ser.Abrir

        sql = ""
        ' The INNER JOIN keeps only detail rows whose CODTIPOGASTO exists in TIPOGASTO. The
        ' company filter is on the detail table TG, and the account subqueries also use TG's
        ' CODPLANCUENTA.
        sql = " SELECT " & _
                   "TG.NUMTIPOGASTODET AS CODIGO, " & _
                   "RTRIM(DESTIPOGASTODET) AS DESCRIPCION, " & _
                   " ISNULL(CAST((SELECT C.NUMPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = TG.CODPLANCUENTA)AS VARCHAR), '') AS NUMCUENTAGASTO, " & _
                   " ISNULL((SELECT C.DESPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = TG.CODPLANCUENTA), '') AS DESCUENTAGASTO " & _
               " FROM TIPOGASTO G " & _
               " INNER JOIN TIPOGASTODET TG ON TG.CODTIPOGASTO = G.CODTIPOGASTO " & _
               " WHERE TG.CODEMPRESA = " & EmpCodigo & " " & _
               " "

        If condiciones.Trim.Length <> 0 Then
            sql = sql & condiciones
        End If

        Try
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader
            Try
                While dar.Read
                    dr = ds.Tables("Detalle").NewRow
                    dr("Campo1") = dar("CODIGO")
                    dr("Campo2") = dar("DESCRIPCION")
                    dr("Campo3") = dar("NUMCUENTAGASTO")
                    dr("Campo4") = dar("DESCUENTAGASTO")
                    ds.Tables("Detalle").Rows.Add(dr)
                    CantRegistros = CantRegistros + 1
                End While

                dr = ds.Tables("Cabecera").NewRow
                dr("Campo1") = EmpDescripcion
                dr("Numero1") = CantRegistros
                ds.Tables("Cabecera").Rows.Add(dr)

            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
            ser.Cerrar(cnn)
        End Try

        Return ds
    End Function

#End Region

#Region "Informe de Cuenta Contable x Tipo Credito"

    ''' <summary>
    ''' Lists credit types with their ledger account and a Si/No default flag, ordered by the choice
    ''' in tipo. The Cabecera row carries titulo and the desde/hasta labels for the report heading
    ''' instead of a count. orden is not read, and condiciones must begin with AND or be empty
    ''' because ORDER BY follows it directly.
    ''' </summary>
    Public Function infCtaContableTipoCredito(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, _
                                 ByVal desdeTipoCredito As String, ByVal hastaTipoCredito As String, ByVal titulo As Byte, ByVal condiciones As String, _
                                 ByVal orden As String, ByVal tipo As Byte) As DataSet      'tipo 1 por numero, dos por codigo.

        Dim ds As New DataSet
        Dim dr As DataRow
        Dim CantRegistros As Long

        ds.ReadXml(Direccion)
        ' Clear removes every row the XML file loaded but keeps the tables and columns, so the
        ' report starts from an empty Detalle and Cabecera.
        ds.Clear()

        cnn = ser.Abrir

        sql = ""
        ' NUMERO left-pads the code with zeros to five characters, so "42" becomes "00042" and
        ' text order matches numeric order ("00009" before "00010", while "10" sorts before "9" as
        ' CODIGO). For a code longer than five characters, REPLICATE gets a negative count and
        ' NUMERO becomes NULL. PRIORIDAD 0 shows 'No'; any other value, including NULL, shows
        ' 'Si'.
        sql = "SELECT " & _
                "REPLICATE('0',5-LEN(RTRIM(NUMTIPOCREDITO)))+LTRIM(RTRIM(NUMTIPOCREDITO)) AS NUMERO, " & _
                "RTRIM(NUMTIPOCREDITO) AS CODIGO, " & _
                "RTRIM(DESTIPOCREDITO) AS DESCRIPCION, " & _
                " CASE WHEN T.PRIORIDAD = 0 THEN 'No' ElSE 'Si' END AS PREDETERMINADO, " & _
                "ISNULL(RTRIM(P.NUMPLANCUENTA),'') AS NUMPLANCUENTA, " & _
                "ISNULL(RTRIM(P.DESPLANCUENTA),'') AS DESPLANCUENTA " & _
                "FROM TIPOCREDITO T " & _
                "LEFT OUTER JOIN PLANCUENTAS P ON T.CODPLANCUENTA = P.CODPLANCUENTA " & _
                "WHERE T.CODEMPRESA = " & EmpCodigo & " " & condiciones & _
                " ORDER BY "

        ' Only tipo 1 sorts by the padded NUMERO; every other value, 2 or otherwise, sorts by the
        ' raw text CODIGO.
        If tipo = 1 Then
            sql = sql & " NUMERO"
        Else
            sql = sql & " CODIGO"
        End If

        Try
            ds.ReadXml(Direccion)
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader

            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr("Campo1") = dar("CODIGO")
                dr("Campo2") = dar("DESCRIPCION")
                ' Both parts come out of ISNULL as strings, so + concatenates them with three
                ' spaces between. A credit type with no account (kept by the LEFT OUTER JOIN)
                ' shows only the three spaces.
                dr("Campo3") = dar("NUMPLANCUENTA") + "   " + dar("DESPLANCUENTA")
                dr("Campo4") = dar("PREDETERMINADO")
                ds.Tables("Detalle").Rows.Add(dr)
            End While

            ' titulo goes to Numero2 as a number. desdeTipoCredito and hastaTipoCredito are copied
            ' only as heading text and do not filter any rows.
            dr = ds.Tables("Cabecera").NewRow
            dr("Numero2") = titulo
            dr("Campo1") = EmpDescripcion
            dr("Campo2") = desdeTipoCredito
            dr("Campo3") = hastaTipoCredito
            ds.Tables("Cabecera").Rows.Add(dr)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            dar.Close()
            ser.Cerrar(cnn)
        End Try

        Return ds

    End Function

#End Region

#Region "Informe de Cuenta Contable al Plan x Tipo Debito"

    ''' <summary>
    ''' Same as the credit-type report, applied to TIPODEBITO. The parameters keep the credit names:
    ''' desdeTipoCredito and hastaTipoCredito here carry the debit-type range labels for the
    ''' heading, and tipo 1 again selects the zero-padded order.
    ''' </summary>
    Public Function infCtaContableTipoDebito(ByVal Direccion As String, ByVal EmpCodigo As Long, ByVal EmpDescripcion As String, _
                                 ByVal desdeTipoCredito As String, ByVal hastaTipoCredito As String, ByVal titulo As Byte, ByVal condiciones As String, _
                                 ByVal orden As String, ByVal tipo As Byte) As DataSet      'tipo 1 por numero, dos por codigo.

        Dim ds As New DataSet
        Dim dr As DataRow
        Dim CantRegistros As Long

        ds.ReadXml(Direccion)
        ds.Clear()

        cnn = ser.Abrir

        sql = ""
        ' Zero-padding, the Si/No rule for PRIORIDAD and the LEFT OUTER JOIN to PLANCUENTAS behave
        ' exactly as in the credit-type query, so debit types without an account are listed with
        ' blank account fields.
        sql = "SELECT " & _
                "REPLICATE('0',5-LEN(RTRIM(NUMTIPODEBITO)))+LTRIM(RTRIM(NUMTIPODEBITO)) AS NUMERO, " & _
                "RTRIM(NUMTIPODEBITO) AS CODIGO, " & _
                "RTRIM(DESTIPODEBITO) AS DESCRIPCION, " & _
                " CASE WHEN T.PRIORIDAD = 0 THEN 'No' ElSE 'Si' END AS PREDETERMINADO, " & _
                "ISNULL(RTRIM(P.NUMPLANCUENTA),'') AS NUMPLANCUENTA, " & _
                "ISNULL(RTRIM(P.DESPLANCUENTA),'') AS DESPLANCUENTA " & _
                "FROM TIPODEBITO T " & _
                "LEFT OUTER JOIN PLANCUENTAS P ON T.CODPLANCUENTA = P.CODPLANCUENTA " & _
                "WHERE T.CODEMPRESA = " & EmpCodigo & " " & condiciones & _
                " ORDER BY "

        If tipo = 1 Then
            sql = sql & " NUMERO"
        Else
            sql = sql & " CODIGO"
        End If

        Try
            ds.ReadXml(Direccion)
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader

            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr("Campo1") = dar("CODIGO")
                dr("Campo2") = dar("DESCRIPCION")
                dr("Campo3") = dar("NUMPLANCUENTA") + "   " + dar("DESPLANCUENTA")
                dr("Campo4") = dar("PREDETERMINADO")
                ds.Tables("Detalle").Rows.Add(dr)
            End While

            dr = ds.Tables("Cabecera").NewRow
            dr("Numero2") = titulo
            dr("Campo1") = EmpDescripcion
            dr("Campo2") = desdeTipoCredito
            dr("Campo3") = hastaTipoCredito
            ds.Tables("Cabecera").Rows.Add(dr)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            dar.Close()
            ser.Cerrar(cnn)
        End Try

        Return ds

    End Function

#End Region

#Region "Informe de Control Costo Ventas"

    ''' <summary>
    ''' Lists active sales (ESTADO 0) per branch with their total average cost and whether any
    ''' accounting movement references them. The Cabecera row shows the branch range as number plus
    ''' description and the date range as text. The dates and branches are not applied as filters
    ''' here unless they are written into condiciones.
    ''' </summary>
    Public Function infControlCostoVentas(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, _
                                          ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, _
                                          ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, _
                                          ByVal condiciones As String) As DataSet
        Dim ds As New DataSet
        Dim dr As DataRow

        sql = ""

        ' condiciones is placed directly before "ORDER BY" with no space added, so a non-empty
        ' value needs a trailing space. FECHAORDEN keeps the real datetime for sorting, because
        ' the dd/mm/yyyy text in FECHAVENTA would put 02/01 after 01/02 of a later year.
        ' MODALIDADPAGO values other than 0 or 1 come out as NULL.
        sql = "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
        "RTRIM(TC.NUMTIPOCOMPRO) AS COMPROBANTE, " & _
        "V.NUMVENTA, RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, (RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, " & _
        "CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, CAST(V.FECHAVENTA AS DATETIME) AS FECHAORDEN, " & _
        "CASE MODALIDADPAGO WHEN 0 THEN 'Contado' WHEN 1 THEN 'Credito' END AS MODALIDADPAGO, " & _
        "RTRIM(M.NUMMONEDA) AS MONEDA, " & _
        "(SELECT SUM(D.COSTOPROMEDIO * D.CANTIDADVENTA) FROM VENTASDETALLE D WHERE D.CODVENTA = V.CODVENTA) AS TOTALCOSTO, " & _
        "CASE WHEN (SELECT COUNT(CV.CODVENTA) FROM MOVIASIENTOMOVI CV WHERE CV.CODVENTA = V.CODVENTA AND CV.CODVENTA IS NOT NULL) > 0 " & _
        "THEN 'Si' ELSE 'No' END AS CONTABILIZADO " & _
        "FROM VENTAS V, SUCURSAL S, TIPOCOMPROBANTE TC, CLIENTES CL, MONEDA M " & _
        "WHERE V.CODSUCURSAL = S.CODSUCURSAL " & _
        "AND V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
        "AND V.CODCLIENTE = CL.CODCLIENTE " & _
        "AND V.CODMONEDA = M.CODMONEDA " & _
        "AND V.ESTADO = 0 " & _
        "AND V.CODEMPRESA = " & empCodigo & " " & condiciones & "ORDER BY NUMSUCURSAL, FECHAORDEN"

        ' Unlike the other reports, the XML load and the connection opening sit inside the Try, so
        ' a missing file or a failed connection goes to the message box instead of the caller.
        Try
            Dim cantRegistros1 As Long = 0
            ds.ReadXml(direccion)

            cnn = ser.Abrir
            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader

            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr("Campo1") = dar("NUMSUCURSAL")
                dr("Campo2") = dar("DESSUCURSAL")
                dr("Campo3") = dar("FECHAVENTA")
                dr("Campo4") = dar("COMPROBANTE")
                dr("Campo5") = dar("NUMVENTA")
                dr("Campo6") = dar("NUMCLIENTE")
                dr("Campo7") = dar("CLIENTE")
                dr("Campo10") = dar("MODALIDADPAGO")
                dr("Campo11") = dar("MONEDA")
                dr("Campo12") = dar("CONTABILIZADO")
                dr("Numero1") = dar("TOTALCOSTO")
                ds.Tables("Detalle").Rows.Add(dr)
                cantRegistros1 = cantRegistros1 + 1
            End While
            ' Numero1 is the count of Detalle rows. Campo2 and Campo3 join each branch number with
            ' its description by a single space, for example "01 Central".
            dr = ds.Tables("Cabecera").NewRow
            dr("Campo1") = empDescripcion
            dr("Campo2") = desdeSucursal & " " & desSucursal1
            dr("Campo3") = hastaSucursal & " " & desSucursal2
            dr("Campo4") = desdeFecha
            dr("Campo5") = hastaFecha
            dr("Numero1") = cantRegistros1
            ds.Tables("Cabecera").Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            dar.Close()
            ser.Cerrar(cnn)

        End Try
        Return ds

    End Function
#End Region

#Region "Informe de Control Cobro Clientes"

    ''' <summary>
    ''' Lists customer collections per branch with the receipt amount and a Si/No flag showing
    ''' whether any accounting movement references the collection, then a Cabecera row like the
    ''' cost-of-sales report. As there, condiciones needs a trailing space because GROUP BY follows
    ''' it directly.
    ''' </summary>
    Public Function infControlCobroClientes(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, _
                                            ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, _
                                            ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, _
                                            ByVal condiciones As String) As DataSet
        Dim ds As New DataSet
        Dim dr As DataRow

        ds.ReadXml(direccion)

        cnn = ser.Abrir

        sql = ""

        ' GROUP BY C.CODCOBRANZA yields one row per collection. Every other column is wrapped in
        ' MAX so it can appear in the select list; each joined table contributes one row per
        ' collection, so MAX returns that row's value. NUMCOBROORDEN pads the number to 20
        ' characters ("7" becomes 19 zeros then 7) so that, within a branch and date, numbers sort
        ' numerically. The unnamed MAX(C.CODMONEDA) column is not read below.
        sql = "SELECT REPLICATE('0',20-LEN(RTRIM(MAX(C.NUMCOMPROBANTE)))) + LTRIM(RTRIM(MAX(C.NUMCOMPROBANTE))) AS NUMCOBROORDEN, " & _
        "RTRIM(MAX(S.NUMSUCURSAL)) AS NUMSUCURSAL, " & _
        "RTRIM(MAX(S.DESSUCURSAL)) AS DESSUCURSAL, " & _
        "RTRIM(MAX(TC.NUMTIPOCOMPRO)) AS NUMCOMPROBANTE, " & _
        "RTRIM (MAX(TC.DESCOMPROBANTE)) AS DESCOMPROBANTE, " & _
        "MAX(C.CODMONEDA), " & _
        "RTRIM(MAX(CL.NUMCLIENTE)) AS NUMCLIENTE, " & _
        "RTRIM(MAX(CL.APELLIDO)) + ' ' + RTRIM(MAX(CL.NOMBRE)) AS CLIENTE, " & _
        "CONVERT(VARCHAR(10), MAX(C.FECHACOBRO), 103) AS FECHACOBRO, " & _
        "CAST(MAX(C.FECHACOBRO) AS DATETIME) AS FECHACOBROORDEN, " & _
        "RTRIM(MAX(C.NUMCOMPROBANTE)) AS NUMCOBRO, " & _
        "RTRIM(MAX(M.NUMMONEDA)) AS MONEDA, " & _
        "MAX(C.IMPORTERECIBO)AS IMPORTERECIBO, " & _
        "CASE WHEN " & _
        "(SELECT COUNT(CV.CODCOBRANZA) FROM MOVIASIENTOMOVI CV WHERE CV.CODCOBRANZA = C.CODCOBRANZA) > 0 " & _
        "THEN 'Si' ELSE 'No' END AS CONTABILIZADO " & _
        "FROM COBRANZAS C, SUCURSAL S, TIPOCOMPROBANTE TC, CLIENTES CL, MONEDA M " & _
        "WHERE C.CODSUCURSAL = S.CODSUCURSAL " & _
        "AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
        "AND C.CODCLIENTE = CL.CODCLIENTE " & _
        "AND C.CODMONEDA = M.CODMONEDA " & _
        "AND C.CODEMPRESA = " & empCodigo & " " & condiciones & "GROUP BY C.CODCOBRANZA ORDER BY NUMSUCURSAL, FECHACOBROORDEN, NUMCOBROORDEN "

        Try
            Dim cantreg As Long = 0

            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader

            ' Campo5 stays empty in this report; the collection number goes to Campo8 and the
            ' amount to Numero1.
            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr("Campo1") = dar("NUMSUCURSAL")
                dr("Campo2") = dar("DESSUCURSAL")
                dr("Campo3") = dar("FECHACOBRO")
                dr("Campo4") = dar("NUMCOMPROBANTE")
                dr("Campo6") = dar("NUMCLIENTE")
                dr("Campo7") = dar("CLIENTE")
                dr("Campo8") = dar("NUMCOBRO")
                dr("Campo11") = dar("MONEDA")
                dr("Campo12") = dar("CONTABILIZADO")
                dr("Numero1") = dar("IMPORTERECIBO")
                ds.Tables("Detalle").Rows.Add(dr)
                cantreg = cantreg + 1
            End While

            dr = ds.Tables("Cabecera").NewRow
            dr("Campo1") = empDescripcion
            dr("Campo2") = desdeSucursal & " " & desSucursal1
            dr("Campo3") = hastaSucursal & " " & desSucursal2
            dr("Campo4") = desdeFecha
            dr("Campo5") = hastaFecha
            dr("Numero1") = cantreg
            ds.Tables("Cabecera").Rows.Add(dr)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            dar.Close()
            ser.Cerrar(cnn)
        End Try

        Return ds

    End Function

#End Region

#Region "Informe de Control Devolucion de Ventas"

    ''' <summary>
    ''' Lists customer returns per branch with their total and a Si/No flag showing whether any
    ''' accounting movement references the return, then the same Cabecera layout with the branch and
    ''' date ranges and the row count. As in the other two control reports, condiciones needs a
    ''' trailing space.
    ''' </summary>
    Public Function infControlDevolucionVentas(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, _
                                               ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, _
                                               ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, _
                                               ByVal condiciones As String) As DataSet
        Dim ds As New DataSet
        Dim dr As DataRow

        ds.ReadXml(direccion)

        cnn = ser.Abrir

        sql = ""
        ' Sorting uses the branch number, then the real datetime FECHADEVOLUCIONORDEN, then the
        ' 20-character zero-padded return number, so "9" sorts before "10" on the same day. No
        ' GROUP BY is used because each DEVOLUCION row joins to one row of each lookup table.
        sql = "SELECT REPLICATE('0',20-LEN(RTRIM(D.NUMDEVOLUCION))) + LTRIM(RTRIM(D.NUMDEVOLUCION)) AS NUMDEVOLUCIONORDEN, " & _
        "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & _
        "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
        "RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, " & _
        "RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
        "D.NUMDEVOLUCION, " & _
        "RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " & _
        "(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, " & _
        "CONVERT(VARCHAR(10), D.FECHADEVOLUCION, 103) AS FECHADEVOLUCION, " & _
        "CAST(D.FECHADEVOLUCION AS DATETIME) AS FECHADEVOLUCIONORDEN, " & _
        "RTRIM(M.NUMMONEDA) AS MONEDA, " & _
        "D.TOTALDEVOLUCION AS TOTALDEVOLUCION, " & _
        "RTRIM(D.NUMDEVOLUCION) AS NUMDEVOLUCION, " & _
        "CASE WHEN " & _
        "(SELECT COUNT(MA.CODDEVOLUCION) FROM MOVIASIENTOMOVI MA WHERE MA.CODDEVOLUCION = D.CODDEVOLUCION) > 0 " & _
        "THEN 'Si' ELSE 'No' END AS CONTABILIZADO " & _
        "FROM DEVOLUCION D, SUCURSAL S, TIPOCOMPROBANTE TC, CLIENTES CL, MONEDA M " & _
        "WHERE D.CODSUCURSAL = S.CODSUCURSAL " & _
        "AND D.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
        "AND D.CODCLIENTE = CL.CODCLIENTE " & _
        "AND D.CODMONEDA = M.CODMONEDA " & _
        "AND D.CODEMPRESA = " & empCodigo & " " & condiciones & "ORDER BY NUMSUCURSAL, FECHADEVOLUCIONORDEN, NUMDEVOLUCIONORDEN"

        Try
            Dim cantReg As Long = 0

            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader

            While dar.Read
                dr = ds.Tables("Detalle").NewRow
                dr("Campo1") = dar("NUMSUCURSAL")
                dr("Campo2") = dar("DESSUCURSAL")
                dr("Campo3") = dar("FECHADEVOLUCION")
                dr("Campo4") = dar("NUMCOMPROBANTE")
                ' Two result columns are named NUMDEVOLUCION (the raw D.NUMDEVOLUCION and the
                ' RTRIM one). Lookup by name resolves to one of them, and Campo5 and Campo8 both
                ' receive that same value.
                dr("Campo5") = dar("NUMDEVOLUCION")
                dr("Campo6") = dar("NUMCLIENTE")
                dr("Campo7") = dar("CLIENTE")
                dr("Campo8") = dar("NUMDEVOLUCION")
                dr("Campo11") = dar("MONEDA")
                dr("Campo12") = dar("CONTABILIZADO")
                dr("Numero1") = dar("TOTALDEVOLUCION")
                ds.Tables("Detalle").Rows.Add(dr)
                cantReg = cantReg + 1
            End While

            dr = ds.Tables("Cabecera").NewRow
            dr("Campo1") = empDescripcion
            dr("Campo2") = desdeSucursal & " " & desSucursal1
            dr("Campo3") = hastaSucursal & " " & desSucursal2
            dr("Campo4") = desdeFecha
            dr("Campo5") = hastaFecha
            dr("Numero1") = cantReg
            ds.Tables("Cabecera").Rows.Add(dr)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            dar.Close()
            ser.Cerrar(cnn)
        End Try

        Return ds

    End Function

#End Region

End Class
