Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Asientos de préstamos de asociaciones (SentAsientosAso) y personales (SentAsientosPer) generados desde unas pocas filas,
''' con las condiciones que arman sus pantallas, en la sucursal 81 de la empresa 81.
''' </summary>
Public Class AsientosTests

    Private Shared Sub Preparar()
        Ejecutar("DELETE FROM MOVIASIENTODET WHERE CODASIENTO IN (SELECT CODASIENTO FROM MOVIASIENTO WHERE CODEMPRESA = @0); " & _
                 "DELETE FROM MOVIASIENTO WHERE CODEMPRESA = @0", 81)
        Fila("SUCURSAL", "CODSUCURSAL,CODEMPRESA,NUMSUCURSAL,DESSUCURSAL", 8101, 81, "81", "SUCURSAL PRUEBA")
    End Sub

    ''' <summary>Asientos de la empresa: fecha, cantidad de renglones, total del debe y del haber.</summary>
    Private Shared Function AsientosGenerados() As DataRowCollection
        Return Consultar("SELECT M.FECHAASIENTO, COUNT(*), SUM(D.IMPORTEDEBE), SUM(D.IMPORTEHABER) FROM MOVIASIENTO M " & _
                         "INNER JOIN MOVIASIENTODET D ON D.CODASIENTO = M.CODASIENTO WHERE M.CODEMPRESA = @0 GROUP BY M.CODASIENTO, M.FECHAASIENTO", 81)
    End Function

    ''' <summary>Renglones del asiento del movimiento (columna de MOVIASIENTOMOVI y código) en su orden: "cuenta debe haber|...".</summary>
    Private Shared Function Renglones(ByVal columna As String, ByVal codigo As Integer) As String
        Return String.Join("|", Consultar("SELECT D.CODPLANCUENTA, D.IMPORTEDEBE, D.IMPORTEHABER FROM MOVIASIENTODET D INNER JOIN MOVIASIENTOMOVI M ON M.CODASIENTO = D.CODASIENTO " & _
            "WHERE M." & columna & " = @0 ORDER BY D.CODDETASIENTO", codigo).Cast(Of DataRow).Select(Function(r) String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0} {1:0.#####} {2:0.#####}", r.ItemArray)))
    End Function

    ''' <summary>Corre el proceso cerrando el MsgBox de su camino de error, para que la prueba falle y no se cuelgue.</summary>
    Friend Shared Function SinMensajes(Of T)(ByVal proceso As Func(Of T)) As T
        Using reloj As New Threading.Timer(Sub(estado) Array.ForEach(Application.OpenForms.Cast(Of Form).ToArray, Sub(f) f.BeginInvoke(New MethodInvoker(AddressOf f.Close))), Nothing, 300, 300)
            Return proceso()
        End Using
    End Function

    ''' <summary>
    ''' Los préstamos 8101 y 8102 de la clienta 8101 (cuenta 8131), con gastos administrativos (concepto
    ''' 8103, cuenta 8133) y la cuota 1; la solicitud del 8102 tiene un detalle de 300.000 al concepto 8104
    ''' (cuenta 8134). El concepto 86 (cobro de cuotas) va a la caja 8141; la configuración de préstamos y el IVA 10 % (8145).
    ''' </summary>
    Private Shared Sub Prestamos()
        Fila("PRESTAMOCLIENTE", "CODCLIENTE,CODEMPRESA,NOMBRE,APELLIDO,CODPLANCUENTA", 8101, 81, "ANA", "PRUEBA", 8131)
        For Each concepto As Object() In New Object()() {New Object() {86, 8141, "COBRO DE CUOTAS"}, New Object() {8102, 8132, "ENTREGA"}, _
                                                          New Object() {8103, 8133, "GASTOS ADMINISTRATIVOS"}, New Object() {8104, 8134, "SEGURO"}}
            Fila("PRESTAMOCAJACONCEPTO", "CODCONCEPTO,CODEMPRESA,CODPLANCUENTA,DESCONCEPTO", concepto(0), 81, concepto(1), concepto(2))
        Next
        Fila("PRESTAMOCONFIGURACION", "CODEMPRESA,CTAINTERESAVENCER,CTAINTERESADEVENGAR,CTAINTERESMORATORIO,CTAINTERESCOBRADO,CTAGASTOSADMINISTRATIVOS,CONCEPTOGASTOSADMINISTRATIVOS,CTAINTERESPUNITORIO", _
             81, 8125, 8126, 8127, 8128, 8129, 8103, 8130)
        Fila("IVA", "CODIVA,CODEMPRESA,PORCENTAJEIVA,CUENTADEBE", 8101, 81, 10, 8145)
        Fila("PRESTAMOSOLICITUDDETALLE", "CODSOLICITUD,CODCONCEPTO,IMPORTE", 8102, 8104, 300000)
        For Each prestamo As Integer In New Integer() {8101, 8102}
            Dim veces As Integer = prestamo - 8100
            Fila("PRESTAMOSOLICITUD", "CODSOLICITUD", prestamo)
            Fila("PRESTAMOCABECERA", "CODPRESTAMO,CODCLIENTE,CODSOLICITUD,NUMPRESTAMO,CAPITAL,INTERES,GASTOADMINISTRATIVO,COTIZACION1,ELIMINADO", _
                 prestamo, 8101, prestamo, prestamo, veces * 1000000, veces * 200000, veces * 50000, 1, 0)
            Fila("PRESTAMODETALLE", "CODPRESTAMO,NUMCUOTA,GASTOADMINISTRATIVO", prestamo, "1", veces * 55000)
        Next
    End Sub

    <Fact>
    Public Sub LaEntregaDeUnPrestamoConDetalleEnLaSolicitudDaSuAsientoConLosDemas()
        Preparar()
        Prestamos()
        ' El préstamo 8103 está eliminado; su egreso sigue en la caja del mismo día.
        Fila("PRESTAMOSOLICITUD", "CODSOLICITUD", 8103)
        Fila("PRESTAMOCABECERA", "CODPRESTAMO,CODCLIENTE,CODSOLICITUD,NUMPRESTAMO,CAPITAL,INTERES,GASTOADMINISTRATIVO,COTIZACION1,ELIMINADO", _
             8103, 8101, 8103, 8103, 3000000, 600000, 150000, 1, 1)
        For Each prestamo As Integer In New Integer() {8101, 8102, 8103}
            Fila("PRESTAMOCAJAEGRESO", "CODEGRESO,CODEMPRESA,CODSUCURSAL,CODPRESTAMOPER,CODCONCEPTO,CODMONEDA,COTIZACION1,COTIZACION2,ELIMINADO,FECHAEGRESO,IMPORTE", _
                 prestamo, 81, 8101, prestamo, 8102, 1, 1, 1, 0, New Date(2026, 3, 10), (prestamo - 8100) * 1000000)
            Ejecutar("DELETE FROM MOVIASIENTOMOVI WHERE CODEGRESO = @0", prestamo)
        Next
        Dim condicion As String = "AND S.NUMSUCURSAL >= '81' AND S.NUMSUCURSAL <= '81' " & _
            " AND CE.FECHAEGRESO >= CAST('10/03/2026 00:00:00 ' AS DATETIME) AND CE.FECHAEGRESO <= CAST('10/03/2026 23:59:59 ' AS DATETIME) "

        Dim asientos As New SentAsientosPer.SentAsientosPer
        Assert.Equal(5L, SinMensajes(Function() asientos.EntregaPrestamoPer(condicion, 1, 1, 8101, "0", 1, 81)))
        ' Al debe la clienta por capital más interés; al haber el interés a devengar, la caja por lo
        ' entregado menos los gastos administrativos y los gastos; el detalle de la solicitud sale de la caja a su cuenta.
        Assert.Equal("8131 1200000 0|8126 0 200000|8132 0 950000|8133 0 50000", Renglones("CODEGRESO", 8101))
        Assert.Equal("8131 2400000 0|8126 0 400000|8132 0 1600000|8133 0 100000|8134 0 300000", Renglones("CODEGRESO", 8102))
        Assert.Equal("Préstamo Personal Concedido Nro. 8102 - ANA PRUEBA", _
            Valor("SELECT MAX(RTRIM(D.COMENTARIO)) FROM MOVIASIENTODET D INNER JOIN MOVIASIENTOMOVI M ON M.CODASIENTO = D.CODASIENTO WHERE M.CODEGRESO = @0", 8102))
        ' El egreso del préstamo eliminado no queda como contabilizado en el asiento de otro.
        Assert.Equal(0, Valor("SELECT COUNT(*) FROM MOVIASIENTOMOVI WHERE CODEGRESO = @0", 8103))
    End Sub

    <Fact>
    Public Sub ElCobroDeUnaCuotaDeUnPrestamoConDetalleEnLaSolicitudDaSuAsientoConLosDemas()
        Preparar()
        Prestamos()
        ' La venta del cobro del 8102 factura los gastos administrativos: pasan de no devengados a ganados.
        Fila("PRESTAMOVENTAS", "CODVENTA,CODINGRESO", 8101, 8112)
        Fila("PRESTAMOVENTASDETALLE", "CODVENTA,CODCONCEPTO", 8101, 8103)
        For Each prestamo As Integer In New Integer() {8101, 8102}
            Dim ingreso As Integer = prestamo + 10, veces As Integer = prestamo - 8100
            Fila("PRESTAMOCAJAINGRESOCAB", "CODINGRESO,CODEMPRESA,CODSUCURSAL,CODMONEDA,COTIZACION1,ELIMINADO,FECHAINGRESO,IMPORTE", _
                 ingreso, 81, 8101, 1, 1, 0, New Date(2026, 3, 25), veces * 555000)
            Fila("PRESTAMOCAJAINGRESODET", "CODINGRESO,CODINGRESODET,CODCONCEPTO,CODPRESTAMO,IMPORTE", ingreso, 1, 86, prestamo, veces * 555000)
            Fila("PRESTAMOCOBRO", "CODINGRESO,CODPRESTAMO,NUMCUOTA,INTERES,MORA,PUNITORIO", ingreso, prestamo, "1", veces * 55000, 0, 0)
            Ejecutar("DELETE FROM MOVIASIENTOMOVI WHERE CODINGRESO = @0", ingreso)
        Next
        Dim condicion As String = "AND S.NUMSUCURSAL >= '81' AND S.NUMSUCURSAL <= '81' " & _
            " AND I.FECHAINGRESO >= CAST('25/03/2026 00:00:00 ' AS DATETIME) AND I.FECHAINGRESO <= CAST('25/03/2026 23:59:59 ' AS DATETIME) "

        Dim asientos As New SentAsientosPer.SentAsientosPer
        Assert.Equal("10", SinMensajes(Function() asientos.CobroPrestamoPer(condicion, 1, 1, 8101, "0", 1, 81)))
        ' Al debe el interés a devengar (y los gastos no devengados) y la caja; al haber la clienta por la
        ' cuota, los gastos administrativos y su IVA, el interés cobrado y su IVA.
        Assert.Equal("8126 55000 0|8141 555000 0|8131 0 555000|8128 0 50000|8145 0 5000", Renglones("CODINGRESO", 8111))
        Assert.Equal("8126 110000 0|8133 110000 0|8141 1110000 0|8131 0 1110000|8129 0 100000|8145 0 10000|8128 0 100000|8145 0 10000", Renglones("CODINGRESO", 8112))

        ' Al día siguiente, en dólares (cotización 7.000), la cuota del 8101 con un renglón de intereses judiciales
        ' (sin préstamo) y punitorio sin mora: la clienta por la cuota menos el punitorio, todo a la cotización, y el punitorio sin IVA.
        Fila("PRESTAMOCAJAINGRESOCAB", "CODINGRESO,CODEMPRESA,CODSUCURSAL,CODMONEDA,COTIZACION1,ELIMINADO,FECHAINGRESO,IMPORTE", 8113, 81, 8101, 2, 7000, 0, New Date(2026, 3, 26), 121)
        Ejecutar("DELETE FROM PRESTAMOCAJAINGRESODET WHERE CODINGRESO = @0; DELETE FROM MOVIASIENTOMOVI WHERE CODINGRESO = @0; " & _
                 "INSERT INTO PRESTAMOCAJAINGRESODET (CODINGRESO, CODINGRESODET, CODCONCEPTO, CODPRESTAMO, IMPORTE) VALUES (@0, 1, 86, 8101, 110), (@0, 2, 8104, NULL, 11)", 8113)
        Fila("PRESTAMOCOBRO", "CODINGRESO,CODPRESTAMO,NUMCUOTA,INTERES,MORA,PUNITORIO", 8113, 8101, "1", 0, 0, 11)
        SinMensajes(Function() asientos.CobroPrestamoPer(condicion.Replace("25/03/2026", "26/03/2026"), 1, 1, 8101, "0", 1, 81))
        Assert.Contains("8131 0 693000|", Renglones("CODINGRESO", 8113))
        Assert.Contains("8130 0 70000", Renglones("CODINGRESO", 8113))
    End Sub

    <Fact>
    Public Sub ElCobroAnteriorA2022DeUnIngresoConDosPrestamosDebitaLaCajaUnaSolaVez()
        Preparar()
        Prestamos()
        ' Un ingreso de 300.000 paga la cuota 2 (sin gastos administrativos) de los dos préstamos, un renglón cada uno.
        Fila("PRESTAMOCAJAINGRESOCAB", "CODINGRESO,CODEMPRESA,CODSUCURSAL,CODMONEDA,COTIZACION1,ELIMINADO,FECHAINGRESO,IMPORTE", 32501, 81, 8101, 1, 1, 0, New Date(2026, 3, 27), 300000)
        Ejecutar("DELETE FROM PRESTAMOCAJAINGRESODET WHERE CODINGRESO = @0; DELETE FROM PRESTAMOCOBRO WHERE CODINGRESO = @0; DELETE FROM MOVIASIENTOMOVI WHERE CODINGRESO = @0; " & _
                 "INSERT INTO PRESTAMOCAJAINGRESODET (CODINGRESO, CODINGRESODET, CODCONCEPTO, CODPRESTAMO, IMPORTE) VALUES (@0, 1, 86, 8101, 100000), (@0, 2, 86, 8102, 200000); " & _
                 "INSERT INTO PRESTAMOCOBRO (CODINGRESO, CODPRESTAMO, NUMCUOTA, INTERES, MORA, PUNITORIO) VALUES (@0, 8101, '2', 0, 0, 0), (@0, 8102, '2', 0, 0, 0)", 32501)
        Dim condicion As String = "AND S.NUMSUCURSAL >= '81' AND S.NUMSUCURSAL <= '81' " & _
            " AND I.FECHAINGRESO >= CAST('27/03/2026 00:00:00 ' AS DATETIME) AND I.FECHAINGRESO <= CAST('27/03/2026 23:59:59 ' AS DATETIME) "

        Dim asientos As New SentAsientosPer.SentAsientosPer
        SinMensajes(Function() asientos.CobroPrestamoPerANTES2022(condicion, 1, 1, 8101, "0", 1, 81))
        ' La caja por el ingreso, una vez; la clienta por el renglón de cada préstamo.
        Assert.Equal(New Object() {New Date(2026, 3, 27), 3, 300000D, 300000D}, AsientosGenerados()(0).ItemArray)
    End Sub

    <Fact>
    Public Sub ElDevengadoDePlanillaDeUnaAsociacionDaUnAsientoBalanceadoUnaSolaVez()
        Preparar()
        Fila("ASOCIACION", "CODASOCIACION,CODEMPRESA,NUMASOCIACION,DESCRIPCION,CTACLIENTE,CTAINTERESAVENCER,CTADEUDORESVARIOS,CTABONIFIPAGADA,CTAINTERESCOBRADO,CTAINTDOCADEVENGAR", _
             8101, 81, "8101", "ASOCIACION PRUEBA", 8101, 8102, 8103, 8104, 8105, 8106)
        Fila("ASOCIACIONSOLICITUDPRESTAMO", "CODSOLICITUD", 8101)
        Fila("ASOCIACIONCONTRATO", "CODCONTRATO,CODASOCIACION,BONIPORCEN,FECHAVENCIMIENTO", 8101, 8101, 10, New Date(2026, 12, 31))
        Fila("ASOCIACIONPRESTAMOCAB", "CODPRESTAMO,CODASOCIACION,CODEMPRESA,CODSOLICITUD,CODSUCURSAL,COTIZACION1,ELIMINADO", 8101, 8101, 81, 8101, 8101, 1, 0)
        Ejecutar("DELETE FROM MOVIASIENTOMOVI WHERE CODPRESTAMO = @0; DELETE FROM ASOCIACIONPRESTAMODET WHERE CODPRESTAMO = @0; " & _
                 "INSERT INTO ASOCIACIONPRESTAMODET (CODPRESTAMO, NUMCUOTA, CUOTA, AMORTIZACION, INTERES) VALUES (@0, 1, 110000, 100000, 10000), (@0, 2, 110000, 100000, 10000)", 8101)
        Dim condicion As String = " AND A.NUMASOCIACION >= '8101'  AND A.NUMASOCIACION <= '8101' "

        Dim asientos As New SentAsientosAso.SentAsientosAso
        Assert.Equal(6L, asientos.DevengadoPlanillaAso(condicion, 1, 1, "31/03/2026", "Marzo de 2026", "0", 8101, 1, 81))
        ' Debe: cuotas menos la bonificación del contrato, la bonificación y el interés a devengar;
        ' haber: amortización, interés a vencer e interés cobrado.
        Assert.Equal(New Object() {New Date(2026, 3, 31), 6, 240000D, 240000D}, AsientosGenerados()(0).ItemArray)
        Assert.Equal(New Object() {198000D, "Devengado de Plan. de Marzo de 2026- ASOCIACION PRUEBA"}, _
            Consultar("SELECT D.IMPORTEDEBE, RTRIM(D.COMENTARIO) FROM MOVIASIENTODET D INNER JOIN MOVIASIENTO M ON M.CODASIENTO = D.CODASIENTO WHERE M.CODEMPRESA = @0 AND D.CODPLANCUENTA = 8103", 81)(0).ItemArray)
        Assert.Equal(2, Valor("SELECT COUNT(*) FROM MOVIASIENTOMOVI WHERE CODPRESTAMO = @0", 8101))

        ' Las cuotas ya devengadas no se vuelven a generar.
        Assert.Equal(0L, asientos.DevengadoPlanillaAso(condicion, 1, 1, "31/03/2026", "Marzo de 2026", "0", 8101, 1, 81))
        Assert.Equal(1, AsientosGenerados().Count)
    End Sub

    <Fact>
    Public Sub LosCobrosPorCancelacionDeUnDiaDanUnAsientoBalanceado()
        Preparar()
        Fila("PRESTAMOCAJACONCEPTO", "CODCONCEPTO,CODEMPRESA,CODPLANCUENTA,DESCONCEPTO", 8101, 81, 8111, "CANCELACION")
        Fila("PRESTAMOCONFIGURACION", "CODEMPRESA,CTACREDITOAUTILIZAR,CONCEPTOCANCELACION", 81, 8112, 8101)
        For Each ingreso As Object() In New Object()() {New Object() {8101, 500000, 20}, New Object() {8102, 250000, 20}, New Object() {8103, 90000, 21}}
            Fila("PRESTAMOCAJAINGRESOCAB", "CODINGRESO,CODEMPRESA,CODSUCURSAL,CODMONEDA,COTIZACION1,ELIMINADO,FECHAINGRESO,IMPORTE", _
                 ingreso(0), 81, 8101, 1, 1, 0, New Date(2026, 3, ingreso(2)), ingreso(1))
            Fila("PRESTAMOCAJAINGRESODET", "CODINGRESO,CODINGRESODET,CODCONCEPTO,IMPORTE", ingreso(0), 1, 8101, ingreso(1))
            Ejecutar("DELETE FROM MOVIASIENTOMOVI WHERE CODINGRESO = @0", ingreso(0))
        Next
        ' Como arma la condición la pantalla: rango de sucursales y de fechas.
        Dim condicion As String = "AND S.NUMSUCURSAL >= '81' AND S.NUMSUCURSAL <= '81' " & _
            " AND I.FECHAINGRESO >= CAST('20/03/2026 00:00:00 ' AS DATETIME) AND I.FECHAINGRESO <= CAST('20/03/2026 23:59:59 ' AS DATETIME) "

        Dim asientos As New SentAsientosPer.SentAsientosPer
        Assert.Equal(2L, asientos.CobroPrestamoPerPorCancelacion(condicion, 1, 1, 8101, "0", 1, 81))
        Dim filas As DataRowCollection = AsientosGenerados()
        Assert.Equal(1, filas.Count)
        Assert.Equal(New Object() {New Date(2026, 3, 20), 2, 750000D, 750000D}, filas(0).ItemArray)
        Assert.Equal(New Object() {8101D, 8102D}, Consultar("SELECT CODINGRESO FROM MOVIASIENTOMOVI WHERE CODINGRESO IN (8101, 8102, 8103) ORDER BY CODINGRESO").Cast(Of DataRow).Select(Function(r) r(0)).ToArray)
    End Sub

    <Fact>
    Public Sub LaCancelacionAnticipadaSinResumenDaUnAsientoPorCancelacion()
        Preparar()
        Fila("PRESTAMOCLIENTE", "CODCLIENTE,CODEMPRESA,NOMBRE,APELLIDO,CODPLANCUENTA", 8101, 81, "ANA", "PRUEBA", 8131)
        Fila("PRESTAMOCONFIGURACION", "CODEMPRESA,CTACREDITOAUTILIZAR,CTAINTERESNOCOBRADO,CTAINTERESAVENCER", 81, 8112, 8113, 8125)
        Fila("PRESTAMOCABECERA", "CODPRESTAMO,CODCLIENTE", 8101, 8101)
        Fila("PRESTAMOCANCELACION", "CODCANCELACION,CODEMPRESA,CODSUCURSAL,CODPRESTAMOCANCELADO,NUMEROCANCELACION,FECHACANCELACION,CAPITALCANCELADO,INTERESCANCELADO,COTIZACION1", _
             8101, 81, 8101, 8101, "8101", New Date(2026, 3, 16), 1000000, 200000, 1)
        Ejecutar("DELETE FROM MOVIASIENTOMOVI WHERE CODCANCELACION = @0", 8101)
        Dim condicion As String = "AND S.NUMSUCURSAL >= '81' AND S.NUMSUCURSAL <= '81' " & _
            " AND C.FECHACANCELACION >= CAST('16/03/2026 00:00:00 ' AS DATETIME) AND C.FECHACANCELACION <= CAST('16/03/2026 23:59:59 ' AS DATETIME) "

        Dim asientos As New SentAsientosPer.SentAsientosPer
        Assert.Equal("Registros generados", SinMensajes(Function() asientos.CancelacionAnticipadaPrestamoPer(condicion, 1, 1, 0, 8101, "0", 1, 81)))
        ' Al debe el crédito a utilizar y el interés no cobrado; al haber el interés a vencer y la clienta.
        Assert.Equal("8112 1000000 0|8113 200000 0|8125 0 200000|8131 0 1000000", Renglones("CODCANCELACION", 8101))
    End Sub

End Class
