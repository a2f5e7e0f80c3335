Imports System.Data.SqlClient
Imports Funcion

Partial Public Class Informes
#If False Then ' Repetidas: se compilan las copias de Informes.vb
#Region " Tesorería "
    Public Function infPropuestaAsiento(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal Sistema As String, ByVal Movimiento As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal codMoneda As Long, ByVal moneda As String, ByVal cotizacion As String, ByVal canDecimales As Integer, ByVal condiciones As String, ByVal grupoSucursal As Byte, ByVal grupoFecha As Byte, ByVal titulo As Byte) As DataSet
        Dim DS As New DataSet
        ' ReadXml fills DS from the file at direccion, which must define Detalle and Cabecera
        ' tables with every Campo and Numero column written below. A missing table or column makes
        ' the row code throw. That error is raised inside the Try, so it only reaches the message
        ' box.
        DS.ReadXml(direccion)
        Dim fila As DataRow
        ' cnn, sql, cmd and dar are not declared in this method, so each call overwrites whatever
        ' the previous report left in them.
        cnn = ser.Abrir()
        sql = ""
        ' condiciones is pasted straight after the company filter and before ORDER BY, so it must
        ' be empty or start with AND. FECHAASIENTO is dd/mm/yyyy text (style 103) for display.
        ' FECHAORDEN keeps the datetime so sorting is chronological. As text, "03/02" would sort
        ' before "10/01".
        sql = "SELECT RTRIM(SU.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(SU.DESSUCURSAL) AS DESSUCURSAL, " & _
        "RTRIM(S.NUMSISTEMAS) AS NUMSISTEMAS, RTRIM(S.DESSISTEMAS) AS DESSISTEMAS, " & _
        "RTRIM(MO.DESMODULO) AS DESMODULO,CONVERT(VARCHAR(10), MA.FECHAASIENTO, 103) AS FECHAASIENTO, " & _
        "CAST(MA.FECHAASIENTO AS DATETIME) AS FECHAORDEN, " & _
        "MA.NUMMOVIMIENTO AS NUMERO, MD.CODDETASIENTO AS CODIGO, P.NUMPLANCUENTA AS PLANCUENTA, RTRIM(P.DESPLANCUENTA) AS DESPLANCUENTA, " & _
        "IMPORTEDEBE AS IMPORTEDEBE, IMPORTEHABER AS IMPORTEHABER, RTRIM(LTRIM(COMENTARIO)) AS COMENTARIO " & _
        "FROM MOVIASIENTO MA, SUCURSAL SU, SISTEMAS S, MOVIASIENTODET MD, PLANCUENTAS P, MODULOS MO " & _
        "WHERE MA.CODSUCURSAL = SU.CODSUCURSAL AND MA.CODSISTEMAS = S.CODSISTEMAS AND " & _
        "MA.CODASIENTO = MD.CODASIENTO AND MD.CODPLANCUENTA = P.CODPLANCUENTA AND " & _
        "MO.CODMODULO = MA.CODMODULO AND MA.CODEMPRESA = " & empCodigo & " " & condiciones
        ' DESMODULO always leads and NUMERO, CODIGO always close, so the lines of one movement
        ' stay together. The flags only insert NUMSUCURSAL and FECHAORDEN between them. Values
        ' other than 0 or 1 fall to the Else branch, so grupoSucursal 2 with grupoFecha 1 loses
        ' the date ordering.
        If grupoSucursal = 1 And grupoFecha = 1 Then
            sql = sql & " ORDER BY  DESMODULO, NUMSUCURSAL, FECHAORDEN, NUMERO, CODIGO "
        ElseIf grupoSucursal = 1 And grupoFecha = 0 Then
            sql = sql & " ORDER BY  DESMODULO, NUMSUCURSAL, NUMERO, CODIGO "
        ElseIf grupoSucursal = 0 And grupoFecha = 1 Then
            sql = sql & " ORDER BY  DESMODULO, FECHAORDEN, NUMERO, CODIGO "
        Else
            sql = sql & " ORDER BY  DESMODULO, NUMERO, CODIGO "
        End If
        Try
            ' cant works as a flag, not a count. It becomes 1 once any row is read, so Cabecera
            ' Numero1 is 1 when there is data and 0 when the query returns nothing.
            Dim cant As Long = 0
            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader
            While dar.Read
                fila = DS.Tables("Detalle").NewRow()
                fila("Campo1") = dar("NUMSUCURSAL")
                fila("Campo2") = dar("DESSUCURSAL")
                fila("Campo3") = dar("FECHAASIENTO")
                fila("Campo4") = dar("PLANCUENTA")
                fila("Campo5") = dar("DESPLANCUENTA")
                fila("Campo6") = dar("COMENTARIO")
                fila("Campo7") = dar("NUMSISTEMAS")
                fila("Campo8") = dar("DESSISTEMAS")
                fila("Campo9") = dar("DESMODULO")
                fila("Numero1") = dar("NUMERO")
                fila("Numero2") = dar("CODIGO")
                fila("Numero3") = dar("IMPORTEDEBE")
                fila("Numero4") = dar("IMPORTEHABER")
                ' Numero5 and Numero6 restate the amounts in the chosen currency by dividing by
                ' cotizacion and rounding to canDecimales places. A debit of 1000 with cotizacion
                ' "3" and 2 decimals gives 333.33. Math.Round rounds midpoints to even, so 0.125
                ' becomes 0.12.
                fila("Numero5") = Math.Round(dar("IMPORTEDEBE") / cotizacion, canDecimales)
                fila("Numero6") = Math.Round(dar("IMPORTEHABER") / cotizacion, canDecimales)
                DS.Tables("Detalle").Rows.Add(fila)
                cant = 1
            End While
            ' The single Cabecera row is added only after the loop ends, and it echoes the filter
            ' texts. The branch range is split between Campo2 and Campo8.
            fila = DS.Tables("Cabecera").NewRow()
            fila("Campo1") = empDescripcion
            fila("Campo2") = desdeSucursal
            fila("Campo8") = hastaSucursal
            fila("Campo3") = Sistema
            fila("Campo4") = Movimiento
            fila("Campo5") = desdeFecha
            fila("Campo6") = hastaFecha
            fila("Campo7") = moneda
            fila("Numero1") = cant
            fila("Numero2") = cotizacion
            fila("Numero3") = grupoSucursal
            fila("Numero4") = grupoFecha
            fila("Numero10") = titulo
            DS.Tables("Cabecera").Rows.Add(fila)
        Catch ex As Exception
            ' Errors are shown in a message box and swallowed, so DS is still returned. It may
            ' hold a partly filled Detalle and no Cabecera row.
            MsgBox(ex.ToString)
        Finally
            ' dar is not reset at the start. If ExecuteReader throws, this check sees whatever
            ' reader the field held before. The reader is closed before the connection is handed
            ' back to ser.Cerrar.
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return DS
    End Function
#End Region

#Region " Facturación "

    Public Function infVentasContabilidad(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet
        Dim DS As New DataSet
        DS.ReadXml(direccion)
        Dim fila As DataRow
        cnn = ser.Abrir()
        sql = ""
        ' SISTEMA maps ESTADO 0 and 1 to Stock and 5 to Clientes, and any other ESTADO gives NULL.
        ' Only ESTADO 1 is marked Anulado. TOTALFACTURA is exempt plus taxable plus IVA minus
        ' discount, so 100 + 500 + 105 - 5 = 700. CONTABILIZADO is Si when CONVENTAS has at least
        ' one row for the sale. A non-empty condiciones must end in a space, because ORDER BY
        ' follows it directly.
        sql = "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
        "RTRIM(TC.NUMTIPOCOMPRO) AS COMPROBANTE, V.NUMVENTA, RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " & _
        "(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, " & _
        "CAST(V.FECHAVENTA AS DATETIME) AS FECHAORDEN, " & _
        "CASE MODALIDADPAGO WHEN 0 THEN 'Contado' WHEN 1 THEN 'Credito' END AS MODALIDADPAGO, " & _
        "CASE V.ESTADO WHEN 0 THEN 'Stock' WHEN 1 THEN 'Stock' WHEN 5 THEN 'Clientes' END AS SISTEMA, " & _
        "CASE V.ESTADO WHEN 1 THEN 'Anulado' ELSE '' END AS ESTADO, RTRIM(M.NUMMONEDA) AS MONEDA, " & _
        " (V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) AS TOTALFACTURA, " & _
        "CASE WHEN (SELECT COUNT(CV.CODVENTA) FROM CONVENTAS CV WHERE CV.CODVENTA = V.CODVENTA) > 0 " & _
        "THEN 'Si' ELSE 'No' END AS CONTABILIZADO " & _
        "FROM VENTAS V, SUCURSAL S, TIPOCOMPROBANTE TC, CLIENTES CL, MONEDA M " & _
        "WHERE V.CODSUCURSAL = S.CODSUCURSAL AND V.CODCOMPROBANTE = TC.CODCOMPROBANTE AND " & _
        "V.CODCLIENTE = CL.CODCLIENTE AND V.CODMONEDA = M.CODMONEDA AND " & _
        "V.CODEMPRESA = " & empCodigo & " " & condiciones & "ORDER BY NUMSUCURSAL, SISTEMA, FECHAORDEN"
        Try
            Dim cant As Long = 0
            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader
            While dar.Read
                fila = DS.Tables("Detalle").NewRow()
                fila("Campo1") = dar("NUMSUCURSAL")
                fila("Campo2") = dar("DESSUCURSAL")
                fila("Campo3") = dar("FECHAVENTA")
                fila("Campo4") = dar("COMPROBANTE")
                fila("Campo5") = dar("NUMVENTA")
                fila("Campo6") = dar("NUMCLIENTE")
                fila("Campo7") = dar("CLIENTE")
                fila("Campo8") = dar("SISTEMA")
                fila("Campo9") = dar("ESTADO")
                fila("Campo10") = dar("MODALIDADPAGO")
                fila("Campo11") = dar("MONEDA")
                fila("Campo12") = dar("CONTABILIZADO")
                fila("Numero1") = dar("TOTALFACTURA")
                DS.Tables("Detalle").Rows.Add(fila)
                ' As in the other reports, cant only marks that at least one row was read.
                cant = 1
            End While
            fila = DS.Tables("Cabecera").NewRow()
            fila("Campo1") = empDescripcion
            ' Each header bound joins the code and the description with one space, so "01" and
            ' "Central" become "01 Central".
            fila("Campo2") = desdeSucursal & " " & desSucursal1
            fila("Campo3") = hastaSucursal & " " & desSucursal2
            fila("Campo4") = desdeFecha
            fila("Campo5") = hastaFecha
            fila("Numero1") = cant

            DS.Tables("Cabecera").Rows.Add(fila)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return DS
    End Function

#End Region
#Region " Compras "

    Public Function infComprasContabilidad(ByVal direccion As String, ByVal empCodigo As Long, ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, ByVal hastaFecha As String, ByVal desSucursal1 As String, ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet
        Dim DS As New DataSet
        DS.ReadXml(direccion)
        Dim fila As DataRow
        cnn = ser.Abrir()
        sql = ""
        ' The two branches split COMPRAS by ESTADO. NULL rows are labelled Stock and count as
        ' posted when CODCONCOMPRA is set. Non-NULL rows are labelled Proveedores and count as
        ' posted when CONCOMPRAS has a matching CODCOMPRA. Because ESTADO is either NULL or not,
        ' each purchase appears in exactly one branch. condiciones is inserted into both branches,
        ' so it must be valid in each. The final ORDER BY sorts the whole union by alias.
        sql = " /*Compras - Stock */" & _
        "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
        "RTRIM(TC.NUMTIPOCOMPRO) AS COMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, C.NUMCOMPRA, " & _
        "RTRIM(P.NUMPROVEEDOR) AS NUMPROVEEDOR, (RTRIM(P.APELLIDO) + ' ' + RTRIM(P.NOMBRE)) AS PROVEEDOR, " & _
        "CONVERT(VARCHAR(10), C.FECHACOMPRA, 103) AS FECHACOMPRA, " & _
        "CAST(C.FECHACOMPRA AS DATETIME) AS FECHAORDEN, " & _
        "CASE MODALIDADPAGO WHEN 0 THEN 'Contado' WHEN 1 THEN 'Credito' END AS MODALIDADPAGO, " & _
        "'Stock' AS SISTEMA, RTRIM(M.NUMMONEDA) AS MONEDA, (C.TOTALEXENTA + C.TOTALGRAVADA + C.TOTALIVA - C.TOTALDESCUENTO) AS TOTALFACTURA, " & _
        "CASE WHEN C.CODCONCOMPRA IS NOT NULL THEN 'Si' ELSE 'No' END AS CONTABILIZADO " & _
        "FROM COMPRAS C, SUCURSAL S, TIPOCOMPROBANTE TC, PROVEEDOR P, MONEDA M " & _
        "WHERE C.CODSUCURSAL = S.CODSUCURSAL AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE AND " & _
        "C.CODPROVEEDOR = P.CODPROVEEDOR AND C.CODMONEDA = M.CODMONEDA AND " & _
        "C.ESTADO IS NULL AND C.CODEMPRESA = " & empCodigo & " " & condiciones & "  " & _
        "UNION ALL  " & _
        "/*Compras - Stock */" & _
        "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
        "RTRIM(TC.NUMTIPOCOMPRO) AS COMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, C.NUMCOMPRA, " & _
        "RTRIM(P.NUMPROVEEDOR) AS NUMPROVEEDOR, (RTRIM(P.APELLIDO) + ' ' + RTRIM(P.NOMBRE)) AS PROVEEDOR, " & _
        "CONVERT(VARCHAR(10), C.FECHACOMPRA, 103) AS FECHACOMPRA, " & _
        "CAST(C.FECHACOMPRA AS DATETIME) AS FECHAORDEN, " & _
        "CASE MODALIDADPAGO WHEN 0 THEN 'Contado' WHEN 1 THEN 'Credito' END AS MODALIDADPAGO, " & _
        " 'Proveedores' AS SISTEMA, RTRIM(M.NUMMONEDA) AS MONEDA, (C.TOTALEXENTA + C.TOTALGRAVADA + C.TOTALIVA - C.TOTALDESCUENTO) AS TOTALFACTURA, " & _
        "CASE WHEN (SELECT COUNT(CC.CODCOMPRA) FROM CONCOMPRAS CC WHERE CC.CODCOMPRA = C.CODCOMPRA) > 0 " & _
        "THEN 'Si' ELSE 'No' END AS CONTABILIZADO " & _
        "FROM COMPRAS C, SUCURSAL S, TIPOCOMPROBANTE TC, PROVEEDOR P, MONEDA M " & _
        "WHERE C.CODSUCURSAL = S.CODSUCURSAL AND C.CODCOMPROBANTE = TC.CODCOMPROBANTE AND " & _
        "C.CODPROVEEDOR = P.CODPROVEEDOR AND C.CODMONEDA = M.CODMONEDA AND " & _
        "C.ESTADO IS NOT NULL AND C.CODEMPRESA = " & empCodigo & " " & condiciones & " " & _
        "ORDER BY NUMSUCURSAL, SISTEMA, FECHAORDEN"
        Try
            Dim cant As Long = 0
            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader
            While dar.Read
                fila = DS.Tables("Detalle").NewRow()
                fila("Campo1") = dar("NUMSUCURSAL")
                fila("Campo2") = dar("DESSUCURSAL")
                fila("Campo3") = dar("FECHACOMPRA")
                fila("Campo4") = dar("COMPROBANTE")
                fila("Campo5") = dar("DESCOMPROBANTE")
                fila("Campo6") = dar("NUMCOMPRA")
                fila("Campo7") = dar("PROVEEDOR")
                fila("Campo8") = dar("SISTEMA")
                ' Campo9 is left unset here, because purchases carry no annulled-state column.
                fila("Campo10") = dar("MODALIDADPAGO")
                fila("Campo11") = dar("MONEDA")
                fila("Campo12") = dar("CONTABILIZADO")
                fila("Numero1") = dar("TOTALFACTURA")
                DS.Tables("Detalle").Rows.Add(fila)
                cant = 1
            End While
            fila = DS.Tables("Cabecera").NewRow()
            fila("Campo1") = empDescripcion
            fila("Campo2") = desdeSucursal & " " & desSucursal1
            fila("Campo3") = hastaSucursal & " " & desSucursal2
            fila("Campo4") = desdeFecha
            fila("Campo5") = hastaFecha
            fila("Numero1") = cant
            DS.Tables("Cabecera").Rows.Add(fila)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return DS
    End Function
#End Region
#End If
#Region " Clientes "
    Public Function Infclientesconcta(ByVal Direccion As String, _
                                    ByVal Cliente_desde As String, _
                                   ByVal Cliente_hasta As String, _
                                   ByVal Zona_desde As String, _
                                   ByVal Zona_hasta As String, _
                                   ByVal Fecha_desde As String, _
                                   ByVal Fecha_hasta As String, _
                                   ByVal EmpCodigo As Long, _
                                   ByVal EmpDescripcion As String, _
                                   Optional ByVal condiciones As String = "") As DataSet
        Dim DS As New DataSet
        DS.ReadXml(Direccion)
        Dim fila As DataRow
        cnn = ser.Abrir()
        sql = ""
        ' The LEFT JOIN to VENTAS repeats a client once per sale. GROUP BY CODCLIENTE collapses
        ' those rows back to one per client, and the MAX wrappers let the ungrouped columns be
        ' selected. Clients without a matching ZONA row are dropped by the inner join. A missing
        ' account yields '' through ISNULL. RAZONSOCIAL is name then surname, and the result is
        ' sorted by it.
        sql = " SELECT MAX(C.NUMCLIENTE) AS CODIGO, " & _
        "RTRIM(MAX(C.NOMBRE))+' '+RTRIM(MAX(C.APELLIDO)) AS RAZONSOCIAL, " & _
        " MAX(Z.DESZONA) AS ZONA, " & _
        " ISNULL(RTRIM(MAX(PL.NUMPLANCUENTA)),'') AS NUMCUENTACLIENTE, " & _
        " ISNULL(MAX(PL.DESPLANCUENTA),'') AS DESCUENTACLIENTE,  " & _
        " CONVERT(VARCHAR(10),MAX(C.FECHAINGRESO),103) AS FECHAINGRESO, RTRIM(MAX(C.RUC)) AS RUC " & _
        " FROM CLIENTES C " & _
        " INNER JOIN ZONA Z ON Z.CODZONA = C.CODZONA " & _
        " LEFT OUTER JOIN VENTAS V ON C.CODCLIENTE = V.CODCLIENTE " & _
        " LEFT OUTER JOIN PLANCUENTAS PL ON PL.CODPLANCUENTA = C.CODPLANCUENTA " & _
        " WHERE C.CODEMPRESA = " & EmpCodigo & "  " & condiciones & "   GROUP BY C.CODCLIENTE ORDER BY RAZONSOCIAL "
        ' The outer Try covers building the command and ExecuteReader. The inner Try covers
        ' reading, so a reader exists whenever the inner Finally closes it.
        Try
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader
            Try
                Dim cant As Long = 0
                While dar.Read
                    fila = DS.Tables("Detalle").NewRow()
                    fila("Campo1") = dar("CODIGO")
                    fila("Campo2") = dar("RAZONSOCIAL")
                    fila("Campo3") = dar("RUC")
                    fila("Campo4") = dar("NUMCUENTACLIENTE")
                    fila("Campo5") = dar("DESCUENTACLIENTE")
                    ' The lowercase name still finds Campo6, because DataColumnCollection falls
                    ' back to a case-insensitive match when there is no exact one.
                    fila("campo6") = dar("FECHAINGRESO")
                    DS.Tables("Detalle").Rows.Add(fila)
                    ' Here cant is a real count, so three clients give Cabecera Numero1 = 3.
                    cant = cant + 1
                End While
                fila = DS.Tables("Cabecera").NewRow()
                fila("Campo1") = EmpDescripcion
                fila("Numero1") = cant
                DS.Tables("Cabecera").Rows.Add(fila)
            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                dar.Close()
                ser.Cerrar(cnn)
                ' On the normal path ser.Cerrar is called three times for the same connection:
                ' twice here and once in the outer Finally.
                ser.Cerrar(cnn)
            End Try
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ' This outer Finally hands the connection back even when the command or ExecuteReader
            ' fails before the inner Try is entered.
            ser.Cerrar(cnn)
        End Try
        Return DS
    End Function
#End Region
#If False Then ' Repetida: se compila la copia de Informes.vb
#Region " Producto "

    Public Function InfProductosCuentaContable(ByVal Direccion As String, _
                                               ByVal EmpCodigo As Long, _
                                               ByVal EmpDescripcion As String, _
                                               Optional ByVal condiciones As String = "", _
                                               Optional ByVal PRODUCTO1 As String = "", _
                                               Optional ByVal PRODUCTO2 As String = "", _
                                               Optional ByVal PRODUCTO3 As String = "") As DataSet
        Dim DS As New DataSet
        DS.ReadXml(Direccion)
        Dim fila As DataRow
        cnn = ser.Abrir()
        sql = ""
        ' The inner joins drop products with no matching FAMILIA, LINEA or RUBRO row. Each of the
        ' three accounts (merchandise, sales, cost) is looked up twice, once for its number and
        ' once for its description. ISNULL turns an unset or missing account into ''. CAST to
        ' VARCHAR without a length uses 30 characters.
        sql = " SELECT RTRIM(F.DESFAMILIA) AS DESFAMILIA, RTRIM(L.DESLINEA) AS DESLINEA, RTRIM(R.DESRUBRO) AS DESRUBRO, " & _
        " RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " & _
        " ISNULL(CAST((SELECT C.NUMPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = P.CUENTAMERCADERIA)AS VARCHAR), '') AS NUMCUENTAMERCADERIA, " & _
        " ISNULL((SELECT C.DESPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = P.CUENTAMERCADERIA), '') AS DESCUENTAMERCADERIA, " & _
        " ISNULL(CAST((SELECT C.NUMPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = P.CUENTAVENTA) AS VARCHAR), '') AS NUMCUENTAVENTA, " & _
        " ISNULL((SELECT C.DESPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = P.CUENTAVENTA), '') AS DESCUENTAVENTA, " & _
        " ISNULL(CAST((SELECT C.NUMPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = P.CUENTACOSTO) AS VARCHAR), '') AS NUMCUENTACOSTO, " & _
        " ISNULL((SELECT C.DESPLANCUENTA FROM PLANCUENTAS C WHERE C.CODPLANCUENTA = P.CUENTACOSTO), '') AS DESCUENTACOSTO " & _
        " FROM PRODUCTOS P INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " & _
        " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA " & _
        " INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO " & _
        " WHERE P.CODEMPRESA = " & EmpCodigo & " " & _
        " AND P.PRODUCTOACTIVO = 1 "
        ' condiciones is appended only when it is not blank, and no ORDER BY is added. Any
        ' ordering must therefore come inside condiciones.
        If condiciones.Trim.Length <> 0 Then
            sql = sql & condiciones
        End If
        Try
            cmd = New SqlCommand(sql, cnn)
            dar = cmd.ExecuteReader
            Try
                Dim cant As Long = 0
                While dar.Read
                    fila = DS.Tables("Detalle").NewRow()
                    ' Campo1 holds the barcode and Campo11 the description, so the report layout
                    ' must read the product name from Campo11.
                    fila("Campo1") = dar("CODIGOBARRA")
                    fila("Campo11") = dar("DESPRODUCTO")
                    fila("Campo2") = dar("DESFAMILIA")
                    fila("Campo3") = dar("DESLINEA")
                    fila("Campo4") = dar("DESRUBRO")
                    fila("Campo5") = dar("NUMCUENTAMERCADERIA")
                    fila("Campo6") = dar("DESCUENTAMERCADERIA")
                    fila("Campo7") = dar("NUMCUENTAVENTA")
                    fila("Campo8") = dar("DESCUENTAVENTA")
                    fila("Campo9") = dar("NUMCUENTACOSTO")
                    fila("Campo10") = dar("DESCUENTACOSTO")
                    DS.Tables("Detalle").Rows.Add(fila)
                    cant = cant + 1
                End While
                fila = DS.Tables("Cabecera").NewRow()
                fila("Campo1") = EmpDescripcion
                ' PRODUCTO1 to PRODUCTO3 are copied to the header unchanged and do not affect the
                ' query.
                fila("Campo2") = PRODUCTO1
                fila("Campo3") = PRODUCTO2
                fila("Campo4") = PRODUCTO3
                fila("Numero1") = cant
                DS.Tables("Cabecera").Rows.Add(fila)
            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                dar.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return DS
    End Function

#End Region
#End If

End Class
