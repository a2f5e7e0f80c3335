Imports Xunit

''' <summary>
''' Asientos de préstamos de asociaciones (004) y personales (012) generados desde unas pocas filas,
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

End Class
