Imports BD.Funcion
Imports BD
Imports System.Data.SqlClient
Partial Public Class Informes

#If False Then ' Repetidas: se compilan las copias de Informes.vb
    ''' <summary>
    ''' Builds the transfer control report: one Detalle row per transfer, valued at average cost
    ''' times transferred quantity, and one Cabecera row that describes the filters. The surrounding
    ''' #If False keeps it out of the build, so edits here have no effect.
    ''' </summary>
    Public Function infControlTransferencia(ByVal direccion As String, ByVal empCodigo As Long, _
                                  ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, _
                                  ByVal hastaFecha As String, ByVal desSucursal1 As String, _
                                  ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim dsPresentacion As New DataSet
        Dim Detalle, Cabecera As DataRow
        Dim cont As Long

        ' The file at direccion must define Detalle and Cabecera tables holding every Campo and
        ' Numero column written below, or the assignments throw. Any rows that file already
        ' contains stay ahead of the new ones.
        dsPresentacion.ReadXml(direccion)

        ' cnn, sql, cmd and dar are declared outside the method and shared by the report methods,
        ' so each call overwrites what the previous report left in them. Because the connection is
        ' opened before the Try, a failure here goes to the caller instead of the message box.
        cnn = ser.Abrir()
        sql = ""

        'Agregado 13/04/2011
        sql = "SELECT RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & vbCrLf & _
        "RTRIM(TR.NUMTRANSFERENCIA) AS NUMTRANSFERENCIA, " & vbCrLf & _
        "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL," & vbCrLf & _
        "RTRIM(SD.DESSUCURSAL) AS DESSUCURSALDESTINO, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
        "ROUND((SELECT SUM(TRD.COSTOPROMEDIO * TRD.CANTIDADTRANFERENCIA) FROM TRANSFERENCIASDETALLE TRD WHERE TRD.CODTRANSFERENCIA = TR.CODTRANSFERENCIA),0) AS TOTALTRANSFERENCIA, " & vbCrLf & _
        "CONVERT(VARCHAR(10), TR.FECHATRANSFERENCIA, 103) AS FECHATRANSFERENCIA, " & vbCrLf & _
        "CAST(TR.FECHATRANSFERENCIA AS DATETIME) AS FECHATRANSFERENCIAORDEN, " & vbCrLf & _
        "CASE " & vbCrLf & _
        "WHEN (SELECT COUNT(MA.CODTRANSFERENCIA) FROM MOVIASIENTOMOVI MA WHERE MA.CODTRANSFERENCIA = TR.CODTRANSFERENCIA) > 0 THEN 'Si' " & vbCrLf & _
        "ELSE 'No' " & vbCrLf & _
        "END AS CONTABILIZADO " & vbCrLf & _
        "FROM TRANFERENCIA TR " & vbCrLf & _
        "INNER JOIN TIPOCOMPROBANTE TC ON TR.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbCrLf & _
        "INNER JOIN SUCURSAL S ON TR.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
        "INNER JOIN MONEDA M ON TR.CODMONEDA = M.CODMONEDA " & vbCrLf & _
        "INNER JOIN SUCURSAL SU ON TR.CODSUCURSAL = SU.CODSUCURSAL " & vbCrLf & _
        "INNER JOIN SUCURSAL SD ON TR.SUCURSALDESTINO = SD.CODSUCURSAL " & vbCrLf & _
        "WHERE TR.CODEMPRESA = " & empCodigo & " " & condiciones & vbCrLf & _
        "ORDER BY NUMSUCURSAL, FECHATRANSFERENCIAORDEN, NUMTRANSFERENCIA"

        Try

            ' cont is a flag, not a counter: it ends as 1 when the reader returned at least one
            ' row and 0 otherwise. Cabecera.Numero1 carries it so the layout can recognise an
            ' empty report.
            cont = 0

            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql

            ' The rows come back already ordered by branch, date and transfer number, and Detalle
            ' keeps that order.
            dar = cmd.ExecuteReader
            Do While dar.Read

                ' Campo6 gets the voucher description and Campo5 the transfer number, so the field
                ' numbers do not follow the order of the SELECT.
                Detalle = dsPresentacion.Tables("Detalle").NewRow

                Detalle("Campo1") = dar("NUMSUCURSAL")
                Detalle("Campo2") = dar("DESSUCURSAL")
                Detalle("Campo3") = dar("FECHATRANSFERENCIA")
                Detalle("Campo4") = dar("NUMCOMPROBANTE")
                Detalle("Campo6") = dar("DESCOMPROBANTE")
                Detalle("Campo5") = dar("NUMTRANSFERENCIA")
                Detalle("Campo7") = dar("DESSUCURSALDESTINO")
                Detalle("Campo11") = dar("NUMMONEDA")
                Detalle("Campo12") = dar("CONTABILIZADO")
                Detalle("Numero1") = dar("TOTALTRANSFERENCIA")

                dsPresentacion.Tables("Detalle").Rows.Add(Detalle)
                cont = 1
            Loop

            Cabecera = dsPresentacion.Tables("Cabecera").NewRow

            Cabecera("Campo1") = empDescripcion
            ' Each of Campo2 and Campo3 joins a range bound with its description, for example '01'
            ' and 'Central' give '01 Central'; with an empty description a trailing space remains.
            Cabecera("Campo2") = desdeSucursal & " " & desSucursal1
            Cabecera("Campo3") = hastaSucursal & " " & desSucursal2
            Cabecera("Campo4") = desdeFecha
            Cabecera("Campo5") = hastaFecha
            Cabecera("Numero1") = cont

            dsPresentacion.Tables("Cabecera").Rows.Add(Cabecera)

        Catch ex As Exception
            ' On any failure the exception text is shown and the DataSet is still returned. It
            ' holds the Detalle rows added so far, and no Cabecera row when the error came before
            ' it.
            MsgBox(ex.ToString)
        Finally
            dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return dsPresentacion


    End Function

    '/*ControlDevolucionCompras*/ 
    Public Function infControlDevolucionCompras(ByVal direccion As String, ByVal empCodigo As Long, _
                           ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, _
                           ByVal hastaFecha As String, ByVal desSucursal1 As String, _
                           ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim dsPresentacion As New DataSet
        Dim Detalle, Cabecera As DataRow
        Dim cont As Long

        dsPresentacion.ReadXml(direccion)

        cnn = ser.Abrir()
        sql = ""


        'Agregado 13/04/2011
        sql = "SELECT REPLICATE('0',20-LEN(RTRIM(D.NUMDEVOLUCION))) + LTRIM(RTRIM(D.NUMDEVOLUCION)) AS NUMDEVOLUCIONORDEN, "
        sql = sql & "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, "
        sql = sql & "RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, D.NUMDEVOLUCION, "
        sql = sql & "RTRIM(PR.NUMPROVEEDOR) AS NUMPROVEEDOR, (RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR, "
        sql = sql & "CONVERT(VARCHAR(10), D.FECHADEVOLUCION, 103) AS FECHADEVOLUCION, "
        ' CONVERT style 103 yields day/month/year text, which would sort by day first, so ORDER BY
        ' uses the DATETIME cast instead.
        sql = sql & "CAST(D.FECHADEVOLUCION AS DATETIME) AS FECHADEVOLUCIONORDEN, "
        sql = sql & "RTRIM(M.NUMMONEDA) AS MONEDA, D.TOTALDEVOLUCION AS TOTALDEVOLUCION, "
        sql = sql & "RTRIM(D.NUMDEVOLUCION) AS NUMDEVOLUCION, "
        sql = sql & "CASE "
        sql = sql & "WHEN (SELECT COUNT(MA.CODDEVOLUCIONCOMPRA) "
        sql = sql & "FROM MOVIASIENTOMOVI MA WHERE MA.CODDEVOLUCIONCOMPRA = D.CODDEVOLUCION) > 0 THEN 'Si' "
        sql = sql & "ELSE 'No' "
        sql = sql & "END AS CONTABILIZADO "
        ' Listing the tables with the join conditions in WHERE behaves as inner joins, so a return
        ' missing its branch, voucher type, supplier or currency row does not appear.
        sql = sql & "FROM DEVOLUCIONCOMPRA D, SUCURSAL S, TIPOCOMPROBANTE TC, PROVEEDOR PR, MONEDA M "
        sql = sql & "WHERE D.CODSUCURSAL = S.CODSUCURSAL AND D.CODCOMPROBANTE = TC.CODCOMPROBANTE "
        sql = sql & "AND D.CODPROVEEDOR = PR.CODPROVEEDOR AND D.CODMONEDA = M.CODMONEDA "
        ' condiciones is spliced in verbatim after the company filter and directly before ORDER
        ' BY, with no space between. It must therefore be empty or begin with AND, and end with a
        ' space.
        sql = sql & "AND D.CODEMPRESA = " & empCodigo & " " & condiciones
        ' NUMDEVOLUCIONORDEN left-pads the number with zeros to 20 characters, so text order
        ' follows numeric order. '45' becomes 18 zeros plus '45' and sorts before 17 zeros plus
        ' '123', whereas plain '45' would sort after '123'.
        sql = sql & "ORDER BY NUMSUCURSAL, FECHADEVOLUCIONORDEN, NUMDEVOLUCIONORDEN"

        Try

            cont = 0

            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql

            dar = cmd.ExecuteReader
            Do While dar.Read

                Detalle = dsPresentacion.Tables("Detalle").NewRow

                Detalle("Campo1") = dar("NUMSUCURSAL")
                Detalle("Campo2") = dar("DESSUCURSAL")
                Detalle("Campo3") = dar("FECHADEVOLUCION")
                Detalle("Campo4") = dar("NUMCOMPROBANTE")
                Detalle("Campo5") = dar("NUMDEVOLUCION")
                Detalle("Campo6") = dar("NUMPROVEEDOR")
                Detalle("Campo7") = dar("PROVEEDOR")
                ' Campo5 and Campo8 both receive NUMDEVOLUCION, and Campo6 holds the supplier
                ' number rather than the voucher description used by the transfer report.
                Detalle("Campo8") = dar("NUMDEVOLUCION")


                Detalle("Campo11") = dar("MONEDA")
                Detalle("Campo12") = dar("CONTABILIZADO")
                Detalle("Numero1") = dar("TOTALDEVOLUCION")

                dsPresentacion.Tables("Detalle").Rows.Add(Detalle)
                cont = 1
            Loop

            Cabecera = dsPresentacion.Tables("Cabecera").NewRow

            Cabecera("Campo1") = empDescripcion
            Cabecera("Campo2") = desdeSucursal & " " & desSucursal1
            Cabecera("Campo3") = hastaSucursal & " " & desSucursal2
            Cabecera("Campo4") = desdeFecha
            Cabecera("Campo5") = hastaFecha
            Cabecera("Numero1") = cont

            dsPresentacion.Tables("Cabecera").Rows.Add(Cabecera)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return dsPresentacion


    End Function
#End If


    '/*ControlOrdenProduccionDerivado*/ 
    Public Function infControlOrdenProduccionDerivado(ByVal direccion As String, ByVal empCodigo As Long, _
                           ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, _
                           ByVal hastaFecha As String, ByVal desSucursal1 As String, _
                           ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        ' Lists derived production orders with their supplier, a total valued from
        ' ORDENPRODUCCIONDERIVADODETALLE and whether each was posted to accounting. It fills one
        ' Detalle row per order and then one Cabecera row, like the other reports here.
        Dim dsPresentacion As New DataSet
        Dim Detalle, Cabecera As DataRow
        Dim cont As Long

        dsPresentacion.ReadXml(direccion)

        cnn = ser.Abrir()
        sql = ""


        'Agregado 13/04/2011
        sql = " SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, "
        sql = sql & " RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, OP.NUMEROOP AS NUMEROOP, "
        sql = sql & " RTRIM(PR.NUMPROVEEDOR) AS NUMPROVEEDOR, (RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR, "
        sql = sql & " CONVERT(VARCHAR(10), OP.FECHAOP, 103) AS FECHAOP, "
        sql = sql & " CAST(OP.FECHAOP AS DATETIME) AS FECHAOPORDEN, "
        sql = sql & " RTRIM(M.NUMMONEDA) AS MONEDA, "
        ' The total is summed per order from its detail lines as cost times quantity and rounded
        ' to whole units: 10.4 × 3 + 2.25 × 2 = 35.7 gives 36. An order with no detail lines gives
        ' NULL, which reaches Numero1 as DBNull.
        sql = sql & " ROUND((SELECT SUM(D.COSTO * D.CANTIDAD) FROM ORDENPRODUCCIONDERIVADODETALLE D WHERE D.CODORDENPRODUCCION = OP.CODORDENPRODUCCION),0) AS TOTALORDENPRODUCCION, "
        sql = sql & " CASE "
        ' CONTABILIZADO is 'Si' as soon as one MOVIASIENTOMOVI row references the order through
        ' CODORDENPRODUCCIONDERIVADO, otherwise 'No'; the count is only compared with zero.
        sql = sql & " WHEN (SELECT COUNT(MA.CODORDENPRODUCCIONDERIVADO) FROM MOVIASIENTOMOVI MA WHERE MA.CODORDENPRODUCCIONDERIVADO = OP.CODORDENPRODUCCION) > 0 THEN 'Si' "
        sql = sql & " ELSE 'No' "
        sql = sql & " END AS CONTABILIZADO "
        sql = sql & " FROM ORDENPRODUCCIONDERIVADO OP "
        ' These inner joins leave out any order whose branch, voucher type, supplier or currency
        ' row is missing.
        sql = sql & " INNER JOIN SUCURSAL S ON OP.CODSUCURSAL = S.CODSUCURSAL "
        sql = sql & " INNER JOIN TIPOCOMPROBANTE TC ON OP.CODCOMPROBANTE = TC.CODCOMPROBANTE "
        sql = sql & " INNER JOIN PROVEEDOR PR ON OP.CODPROVEEDOR = PR.CODPROVEEDOR "
        sql = sql & " INNER JOIN MONEDA M ON OP.CODMONEDA = M.CODMONEDA "
        sql = sql & " WHERE OP.CODEMPRESA = " & empCodigo & " "
        ' Here condiciones is padded with spaces on both sides, so it only needs to be empty or
        ' begin with AND.
        sql = sql & " " & condiciones & " "
        sql = sql & " ORDER BY NUMSUCURSAL, FECHAOPORDEN, NUMEROOP "

        Try

            cont = 0

            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql

            dar = cmd.ExecuteReader
            Do While dar.Read

                Detalle = dsPresentacion.Tables("Detalle").NewRow

                Detalle("Campo1") = dar("NUMSUCURSAL")
                Detalle("Campo2") = dar("DESSUCURSAL")
                Detalle("Campo3") = dar("FECHAOP")
                Detalle("Campo4") = dar("NUMCOMPROBANTE")
                Detalle("Campo5") = dar("NUMEROOP")
                Detalle("Campo6") = dar("NUMPROVEEDOR")
                Detalle("Campo7") = dar("PROVEEDOR")

                Detalle("Campo11") = dar("MONEDA")
                Detalle("Campo12") = dar("CONTABILIZADO")
                ' In every report here Numero1 takes the document amount; here it is the rounded
                ' order total.
                Detalle("Numero1") = dar("TOTALORDENPRODUCCION")

                dsPresentacion.Tables("Detalle").Rows.Add(Detalle)
                cont = 1
            Loop

            Cabecera = dsPresentacion.Tables("Cabecera").NewRow

            Cabecera("Campo1") = empDescripcion
            Cabecera("Campo2") = desdeSucursal & " " & desSucursal1
            Cabecera("Campo3") = hastaSucursal & " " & desSucursal2
            Cabecera("Campo4") = desdeFecha
            Cabecera("Campo5") = hastaFecha
            Cabecera("Numero1") = cont

            dsPresentacion.Tables("Cabecera").Rows.Add(Cabecera)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return dsPresentacion


    End Function


    '/*ControlOrdenProduccionFabrica*/ 
    Public Function infControlOrdenProduccionFabrica(ByVal direccion As String, ByVal empCodigo As Long, _
                           ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, _
                           ByVal hastaFecha As String, ByVal desSucursal1 As String, _
                           ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        ' Follows the same steps and Detalle layout as the derived-order report, but draws on
        ' ORDENPRODUCCIONFABRICA and its ORDENPRODUCCIONDETALLEFABRICA lines.
        Dim dsPresentacion As New DataSet
        Dim Detalle, Cabecera As DataRow
        Dim cont As Long

        dsPresentacion.ReadXml(direccion)

        cnn = ser.Abrir()
        sql = ""

        'Agregado 13/04/2011
        sql = " SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, "
        sql = sql & " RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, OP.NUMEROOP AS NUMEROOP, "
        sql = sql & " RTRIM(PR.NUMPROVEEDOR) AS NUMPROVEEDOR, (RTRIM(PR.APELLIDO) + ' ' + RTRIM(PR.NOMBRE)) AS PROVEEDOR, "
        sql = sql & " CONVERT(VARCHAR(10), OP.FECHAOP, 103) AS FECHAOP, "
        sql = sql & " CAST(OP.FECHAOP AS DATETIME) AS FECHAOPORDEN, "
        sql = sql & " RTRIM(M.NUMMONEDA) AS MONEDA, "
        ' As above, an order without detail lines yields a NULL total rather than 0.
        sql = sql & " ROUND((SELECT SUM(D.COSTO * D.CANTIDAD) FROM ORDENPRODUCCIONDETALLEFABRICA D WHERE D.CODORDENPRODUCCION = OP.CODORDENPRODUCCION),0) AS TOTALORDENPRODUCCION, "
        sql = sql & " CASE "
        ' The accounting flag counts MOVIASIENTOMOVI rows on CODORDENPRODUCCIONFABRICA, a
        ' different link column from the derived orders, so each kind of order is checked on its
        ' own.
        sql = sql & " WHEN (SELECT COUNT(MA.CODORDENPRODUCCIONFABRICA) FROM MOVIASIENTOMOVI MA WHERE MA.CODORDENPRODUCCIONFABRICA = OP.CODORDENPRODUCCION) > 0 THEN 'Si' "
        sql = sql & " ELSE 'No' "
        sql = sql & " END AS CONTABILIZADO "
        sql = sql & " FROM ORDENPRODUCCIONFABRICA OP "
        sql = sql & " INNER JOIN SUCURSAL S ON OP.CODSUCURSAL = S.CODSUCURSAL "
        sql = sql & " INNER JOIN TIPOCOMPROBANTE TC ON OP.CODCOMPROBANTE = TC.CODCOMPROBANTE "
        sql = sql & " INNER JOIN PROVEEDOR PR ON OP.CODPROVEEDOR = PR.CODPROVEEDOR "
        sql = sql & " INNER JOIN MONEDA M ON OP.CODMONEDA = M.CODMONEDA "
        sql = sql & " WHERE OP.CODEMPRESA = " & empCodigo & " "
        sql = sql & " " & condiciones & " "
        sql = sql & " ORDER BY NUMSUCURSAL, FECHAOPORDEN, NUMEROOP "

        Try

            cont = 0

            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql

            dar = cmd.ExecuteReader
            Do While dar.Read

                Detalle = dsPresentacion.Tables("Detalle").NewRow

                Detalle("Campo1") = dar("NUMSUCURSAL")
                Detalle("Campo2") = dar("DESSUCURSAL")
                Detalle("Campo3") = dar("FECHAOP")
                Detalle("Campo4") = dar("NUMCOMPROBANTE")
                Detalle("Campo5") = dar("NUMEROOP")
                Detalle("Campo6") = dar("NUMPROVEEDOR")
                Detalle("Campo7") = dar("PROVEEDOR")

                Detalle("Campo11") = dar("MONEDA")
                Detalle("Campo12") = dar("CONTABILIZADO")
                Detalle("Numero1") = dar("TOTALORDENPRODUCCION")

                dsPresentacion.Tables("Detalle").Rows.Add(Detalle)
                cont = 1
            Loop

            Cabecera = dsPresentacion.Tables("Cabecera").NewRow

            Cabecera("Campo1") = empDescripcion
            Cabecera("Campo2") = desdeSucursal & " " & desSucursal1
            Cabecera("Campo3") = hastaSucursal & " " & desSucursal2
            Cabecera("Campo4") = desdeFecha
            Cabecera("Campo5") = hastaFecha
            Cabecera("Numero1") = cont

            dsPresentacion.Tables("Cabecera").Rows.Add(Cabecera)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return dsPresentacion


    End Function


    ''' <summary>
    ''' Lists every sale with ESTADO = 0, with the cost of its goods summed over its detail lines at
    ''' average cost, and whether the sale was posted to accounting.
    ''' </summary>
    Public Function infControlCostoVentasConDetalle(ByVal direccion As String, ByVal empCodigo As Long, _
                            ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, _
                            ByVal hastaFecha As String, ByVal desSucursal1 As String, _
                            ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet


        Dim dsPresentacion As New DataSet
        Dim Detalle, Cabecera As DataRow
        Dim cont As Long


        sql = ""

        'MODIFICADO 23-09-2010
        'Se agrego al SELECT para que aparezca el costo promedio

        sql = " SELECT MAX(RTRIM(S.NUMSUCURSAL)) AS NUMSUCURSAL, MAX(RTRIM(S.DESSUCURSAL)) AS DESSUCURSAL, "
        sql = sql & " RTRIM(MAX(TC.NUMTIPOCOMPRO)) AS COMPROBANTE, MAX(V.NUMVENTA) AS NUMVENTA, "
        sql = sql & " RTRIM(MAX(CL.NUMCLIENTE)) AS NUMCLIENTE, (MAX(RTRIM(CL.APELLIDO)) + ' ' + RTRIM(MAX(CL.NOMBRE))) AS CLIENTE, "
        sql = sql & " CONVERT(VARCHAR(10), MAX(V.FECHAVENTA), 103) AS FECHAVENTA, "
        sql = sql & " CAST(MAX(V.FECHAVENTA) AS DATETIME) AS FECHAORDEN, "
        ' MODALIDADPAGO 0 maps to Contado and 1 to Credito; any other value falls through the CASE
        ' and gives NULL.
        sql = sql & " CASE MAX(V.MODALIDADPAGO) "
        sql = sql & " WHEN 0 THEN 'Contado' "
        sql = sql & " WHEN 1 THEN 'Credito' "
        sql = sql & " END AS MODALIDADPAGO, "
        sql = sql & " RTRIM(MAX(M.NUMMONEDA)) AS MONEDA, "
        sql = sql & " SUM(D.COSTOPROMEDIO * D.CANTIDADVENTA) AS TOTALCOSTO, "
        sql = sql & " CASE "
        ' The correlated subquery may refer to V.CODVENTA inside the grouped query because it is
        ' the grouping key.
        sql = sql & " WHEN (SELECT COUNT(CV.CODVENTA) FROM MOVIASIENTOMOVI CV WHERE CV.CODVENTA = V.CODVENTA AND CV.CODVENTA IS NOT NULL) > 0 THEN 'Si' "
        sql = sql & " ELSE 'No' "
        sql = sql & " END AS CONTABILIZADO "
        sql = sql & " FROM VENTAS V "
        sql = sql & " INNER JOIN SUCURSAL S "
        sql = sql & " ON V.CODSUCURSAL = S.CODSUCURSAL "
        sql = sql & " INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE "
        sql = sql & " INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE "
        sql = sql & " INNER JOIN MONEDA M "
        sql = sql & " ON V.CODMONEDA = M.CODMONEDA "
        ' The inner join to VENTASDETALLE drops sales that have no detail lines.
        sql = sql & " INNER JOIN VENTASDETALLE D ON V.CODVENTA = D.CODVENTA "
        sql = sql & " WHERE V.ESTADO = 0 "
        ' condiciones follows the company filter with spaces around it, so it must be empty or
        ' begin with AND. It may filter on any of the joined aliases, such as V or S.
        sql = sql & " AND V.CODEMPRESA =  " & empCodigo & " " & condiciones & " "
        ' GROUP BY V.CODVENTA makes one row per sale. The header columns are the same on every
        ' line of a sale, so MAX only picks that value, while SUM adds the lines: 4 units at 5
        ' plus 2 units at 2.5 give a TOTALCOSTO of 25, not rounded here.
        sql = sql & " GROUP BY V.CODVENTA "
        sql = sql & " ORDER BY NUMSUCURSAL, FECHAORDEN "

        Try

            cont = 0

            ' Unlike the other reports in this file, the layout load and the connection open sit
            ' inside the Try. A missing file or a failed connection is therefore reported in the
            ' message box instead of reaching the caller.
            dsPresentacion.ReadXml(direccion)

            cnn = ser.Abrir()

            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            dar = cmd.ExecuteReader
            Do While dar.Read
                Detalle = dsPresentacion.Tables("Detalle").NewRow

                Detalle("Campo1") = dar("NUMSUCURSAL")
                Detalle("Campo2") = dar("DESSUCURSAL")
                Detalle("Campo3") = dar("FECHAVENTA")
                Detalle("Campo4") = dar("COMPROBANTE")
                Detalle("Campo5") = dar("NUMVENTA")
                Detalle("Campo6") = dar("NUMCLIENTE")
                Detalle("Campo7") = dar("CLIENTE")

                ' Campo10 carries the payment mode, which only this report in the file fills.
                Detalle("Campo10") = dar("MODALIDADPAGO")
                Detalle("Campo11") = dar("MONEDA")
                Detalle("Campo12") = dar("CONTABILIZADO")
                Detalle("Numero1") = dar("TOTALCOSTO")

                dsPresentacion.Tables("Detalle").Rows.Add(Detalle)
                cont = 1
            Loop

            Cabecera = dsPresentacion.Tables("Cabecera").NewRow

            Cabecera("Campo1") = empDescripcion
            Cabecera("Campo2") = desdeSucursal & " " & desSucursal1
            Cabecera("Campo3") = hastaSucursal & " " & desSucursal2
            Cabecera("Campo4") = desdeFecha
            Cabecera("Campo5") = hastaFecha
            ' As elsewhere, Numero1 is 1 if any sale was listed and 0 otherwise, not the number of
            ' sales.
            Cabecera("Numero1") = cont

            dsPresentacion.Tables("Cabecera").Rows.Add(Cabecera)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return dsPresentacion


    End Function

    ''' <summary>
    ''' Lists PRODUCCIONMATADEROSUB entries with a total valued from their
    ''' PRODUCCIONMATADEROSUBINGRESO lines and whether each was posted to accounting; this source
    ''' has no voucher type or supplier.
    ''' </summary>
    Public Function infControlProduccionGraseria(ByVal direccion As String, ByVal empCodigo As Long, _
                           ByVal empDescripcion As String, ByVal desdeSucursal As String, ByVal hastaSucursal As String, ByVal desdeFecha As String, _
                           ByVal hastaFecha As String, ByVal desSucursal1 As String, _
                           ByVal desSucursal2 As String, ByVal condiciones As String) As DataSet

        Dim dsPresentacion As New DataSet
        Dim Detalle, Cabecera As DataRow
        Dim cont As Long

        dsPresentacion.ReadXml(direccion)

        cnn = ser.Abrir()
        sql = ""

        sql = " SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, "
        sql = sql & " P.NUMPRODUCCIONSUB AS NUMPRODUCCION, "
        sql = sql & " CONVERT(VARCHAR(10), P.FECHAPRODSUB, 103) AS FECHAPRODUCCION, "
        sql = sql & " CAST(P.FECHAPRODSUB AS DATETIME) AS FECHAPRODUCCIONORDEN, "
        sql = sql & " RTRIM(M.NUMMONEDA) AS MONEDA, "
        ' The outer ISNULL turns an entry with no ingreso rows into a total of 0, where the order
        ' reports above give NULL. For example, rows of 2 × 7.5 and 1 × 0.4 sum to 15.4 and round
        ' to 15.
        sql = sql & " ISNULL(ROUND((SELECT SUM(D.CANTIDAD * D.COSTO) FROM PRODUCCIONMATADEROSUBINGRESO D "
        sql = sql & " WHERE D.CODPRODUCCIONSUB = P.CODPRODUCCIONSUB),0),0) AS TOTALPRODUCCION, "
        sql = sql & " CASE "
        sql = sql & " WHEN (SELECT COUNT(MA.CODPRODUCCIONMATADEROSUB) FROM MOVIASIENTOMOVI MA WHERE MA.CODPRODUCCIONMATADEROSUB = P.CODPRODUCCIONSUB) > 0 THEN 'Si' "
        sql = sql & " ELSE 'No' "
        sql = sql & " END AS CONTABILIZADO "
        sql = sql & " FROM PRODUCCIONMATADEROSUB P "
        sql = sql & " INNER JOIN SUCURSAL S ON P.CODSUCURSAL = S.CODSUCURSAL "
        sql = sql & " INNER JOIN MONEDA M ON P.CODMONEDA = M.CODMONEDA "
        sql = sql & " WHERE P.CODEMPRESA = " & empCodigo & " "
        sql = sql & " " & condiciones & " "
        sql = sql & " ORDER BY NUMSUCURSAL, FECHAPRODUCCIONORDEN, NUMPRODUCCION "


        Try

            cont = 0

            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql

            dar = cmd.ExecuteReader
            Do While dar.Read

                Detalle = dsPresentacion.Tables("Detalle").NewRow

                ' Each row fills only Campo1 to Campo4, Campo11, Campo12 and Numero1, so the
                ' supplier and voucher fields used by other reports stay empty.
                Detalle("Campo1") = dar("NUMSUCURSAL")
                Detalle("Campo2") = dar("DESSUCURSAL")
                Detalle("Campo3") = dar("FECHAPRODUCCION")
                Detalle("Campo4") = dar("NUMPRODUCCION")

                Detalle("Campo11") = dar("MONEDA")
                Detalle("Campo12") = dar("CONTABILIZADO")
                Detalle("Numero1") = dar("TOTALPRODUCCION")

                dsPresentacion.Tables("Detalle").Rows.Add(Detalle)
                cont = 1
            Loop

            Cabecera = dsPresentacion.Tables("Cabecera").NewRow

            Cabecera("Campo1") = empDescripcion
            Cabecera("Campo2") = desdeSucursal & " " & desSucursal1
            Cabecera("Campo3") = hastaSucursal & " " & desSucursal2
            Cabecera("Campo4") = desdeFecha
            Cabecera("Campo5") = hastaFecha
            Cabecera("Numero1") = cont

            dsPresentacion.Tables("Cabecera").Rows.Add(Cabecera)

        Catch ex As Exception
            ' A failure shows the exception and returns the partly filled DataSet, as in the other
            ' reports.
            MsgBox(ex.ToString)
        Finally
            If dar IsNot Nothing Then dar.Close()
            ser.Cerrar(cnn)
        End Try
        Return dsPresentacion


    End Function

End Class
