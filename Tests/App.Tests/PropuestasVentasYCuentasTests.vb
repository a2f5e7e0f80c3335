Imports System.Windows.Forms
Imports Integracion_Contable
Imports IntegracionContable
Imports Xunit

''' <summary>
''' Las pantallas que el menú principal abre con otro nombre y las de informe que no tenían su
''' informe. Cada prueba carga sus filas con claves 97xx y fechas de 2037, abre la pantalla con su
''' opción del menú, la llena, aprieta el botón (contestando que sí a la confirmación) y mira la
''' base o los datos que quedaron en el visor de informes.
''' </summary>
Public Class PropuestasVentasYCuentasTests
    Implements IDisposable

    ''' <summary>Cada prueba cierra la ventana principal que abrió, para no dejarla a las que siguen.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Integracion is the shared field that Menu assigns; the check covers a run where it was
        ' never assigned, and closing it keeps one test's main window from lingering into the
        ' next.
        If Integracion IsNot Nothing Then Integracion.Close()
    End Sub

    ''' <summary>La ventana principal con la sesión que deja el ingreso, y la sucursal, sistema y módulo 97.</summary>
    Private Shared Function Menu() As MDIIntegracion
        ' The number T97 is what the tests type into both ends of the range boxes, and code 9701
        ' is the CODSUCURSAL that every proposal and sale row below carries.
        Sesion(9701, "T97", "Sucursal 97")
        ' System 9701, numbered S97, is the system range the delete test types, and module 9701
        ' points back to it through CODSISTEMAS; account 9701, numbered 1.97, is the account that
        ' every detail line, client and product below uses.
        Fila("SISTEMAS", "CODSISTEMAS,NUMSISTEMAS,DESSISTEMAS,CODEMPRESA", 9701, "S97", "Préstamos 97", 1)
        Fila("MODULOS", "CODMODULO,DESMODULO,CODSISTEMAS,CODEMPRESA", 9701, "Préstamos Concedidos 97", 9701, 1)
        Fila("PLANCUENTAS", "CODPLANCUENTA,NUMPLANCUENTA,DESPLANCUENTA,CODEMPRESA", 9701, "1.97", "Caja 97", 1)
        ' The window goes into the shared field before it is shown, so Confirmar, the message
        ' checks and Dispose all reach the same instance.
        Integracion = New MDIIntegracion
        Integracion.Show()
        Return Integracion
    End Function

    ''' <summary>Aprieta el botón contestando que sí a cada diálogo; devuelve el mensaje de la ventana principal.</summary>
    Private Shared Function Confirmar(ByVal boton As Button) As String
        ' Clearing the message first makes the returned text come only from this click; otherwise
        ' a message left by an earlier step, such as "Registros Eliminados", could satisfy an
        ' assertion on its own.
        Integracion.WinPopup1.WinPopupMensaje = ""
        ' Once the click returns, the form that holds the button is closed, so a caller never has
        ' to close a screen it checked through Confirmar.
        Apretar(boton, DialogResult.Yes)
        boton.FindForm.Close()
        Return Integracion.WinPopup1.WinPopupMensaje
    End Function

    ''' <summary>Una propuesta de asiento del módulo 97 por la entrega de préstamo del mismo número, sin asiento contable.</summary>
    Private Shared Sub Propuesta(ByVal codigo As Integer, ByVal fecha As Date)
        ' The same code is the proposal's CODASIENTO, its NUMMOVIMIENTO and the loan payout's
        ' CODEGRESO, which ties proposal and payout one to one; Propuesta(9711, ...) links asiento
        ' 9711 to egreso 9711.
        Fila("MOVIASIENTO", "CODASIENTO,CODSUCURSAL,CODCENTRO,CODSISTEMAS,CODMODULO,CODMONEDA,COTIZACION1,COTIZACION2,FECHAASIENTO,NUMMOVIMIENTO,CODEMPRESA", _
             codigo, 9701, 1, 9701, 9701, 1, 1, 1, fecha, codigo, 1)
        ' Detail and link rows are deleted before they are inserted, so a rerun with the same code
        ' doesn't pile up lines; the two lines of 100 debit and 100 credit give the detail count
        ' of 2 and the sum of 200 that the tests expect.
        Ejecutar("DELETE FROM MOVIASIENTODET WHERE CODASIENTO = @0; DELETE FROM MOVIASIENTOMOVI WHERE CODASIENTO = @0; " & _
                 "INSERT INTO MOVIASIENTODET (CODASIENTO,CODDETASIENTO,CODPLANCUENTA,COMENTARIO,IMPORTEDEBE,IMPORTEHABER) VALUES (@0, 1, 9701, 'Préstamo', 100, 0), (@0, 2, 9701, 'Préstamo', 0, 100); " & _
                 "INSERT INTO MOVIASIENTOMOVI (CODASIENTO,CODEGRESO) VALUES (@0, @0)", codigo)
        ' The payout gets the same date and amount as the proposal, with ELIMINADO 0.
        Fila("PRESTAMOCAJAEGRESO", "CODEGRESO,CODSUCURSAL,FECHAEGRESO,IMPORTE,ELIMINADO,CODEMPRESA", codigo, 9701, fecha, 100, 0, 1)
    End Sub

    ''' <summary>
    ''' Integra las ventas de septiembre de 2037 de la sucursal 97 desde la pantalla que abre la opción,
    ''' con el centro de costo 1 en el diálogo de datos; devuelve lo que informó la integración.
    ''' </summary>
    Private Shared Function IntegrarVentas(ByVal opcion As ToolStripMenuItem) As String
        ' The callback fills resultado, and it stays Nothing if no IntegracionDatos dialog is
        ' found during the click.
        Dim resultado As String = Nothing
        Dim pantalla As frmIntegracionContableVentasClientes = Abrir(Of frmIntegracionContableVentasClientes)(opcion)
        ' Dates are typed as day/month/year and cover September 2037, the month of the sales in
        ' the last test.
        pantalla.TextBox2.Text = "01/09/2037" : pantalla.TextBox3.Text = "30/09/2037"
        ' The callback is registered before the click that opens the dialog; it returns False
        ' while no IntegracionDatos is open and True once it has processed, read and closed it.
        Contestar(Function()
                      Dim datos As IntegracionDatos = Abierta(Of IntegracionDatos)()
                      If datos Is Nothing Then Return False
                      datos.TextBox1.Tag = 1
                      datos.cmdProcesar.PerformClick()
                      resultado = datos.txtResultado.Text
                      datos.Close()
                      Return True
                  End Function)
        pantalla.cmdIntegrar.PerformClick()
        pantalla.Close()
        Return resultado
    End Function

    Private Shared Function Integradas(ByVal tabla As String, ByVal venta As Integer) As Integer
        Return CInt(Valor("SELECT COUNT(*) FROM " & tabla & " WHERE CODVENTA = @0", venta))
    End Function

    <Fact>
    Public Sub EliminarPropuestasBorraLasDelRangoConSuDetalle()
        ' Proposals fall in February and March, and the date range 01/02–28/02 selects only 9711;
        ' 9712 has to keep its two detail lines.
        Dim principal As MDIIntegracion = Menu()
        Propuesta(9711, New Date(2037, 2, 10))
        Propuesta(9712, New Date(2037, 3, 10))
        Dim pantalla As EliminarPropuestaAsiento = Abrir(Of EliminarPropuestaAsiento)(principal.EliminarPropuestasDeAsientosToolStripMenuItem)
        pantalla.TextBox1.Text = "T97" : pantalla.TextBox2.Text = "T97"
        pantalla.TextBox4.Text = "S97" : pantalla.TextBox5.Text = "S97"
        pantalla.Fecha1.Text = "01/02/2037" : pantalla.Fecha2.Text = "28/02/2037"

        Assert.Equal("Registros Eliminados", Confirmar(pantalla.cmdEliminar))
        ' The sum of the two counts is zero only when both the detail lines and the header of 9711
        ' are gone.
        Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM MOVIASIENTODET WHERE CODASIENTO = 9711")) + CInt(Valor("SELECT COUNT(*) FROM MOVIASIENTO WHERE CODASIENTO = 9711")))
        Assert.Equal(2, CInt(Valor("SELECT COUNT(*) FROM MOVIASIENTODET WHERE CODASIENTO = 9712")))
    End Sub

    <Fact>
    Public Sub GenerarAsientosPasaLaPropuestaALaContabilidadYRevertirLaDevuelve()
        ' One April proposal is generated into the accounts and then reverted over the same range
        ' and module.
        Dim principal As MDIIntegracion = Menu()
        Propuesta(9721, New Date(2037, 4, 10))
        ' La numeración sigue al último asiento contable, que en una base nueva no existe.
        Fila("ASIENTOS", "CODASIENTO,NUMASIENTO,FECHAASIENTO,CODEMPRESA", 9700, 1, New Date(2037, 1, 1), 1)
        ' Module 9701 is given as a Decimal literal.
        Dim generar As frmTraspasoContabilidad = Abrir(Of frmTraspasoContabilidad)(principal.GeneraciónDeAsientosToolStripMenuItem)
        generar.TextBox1.Text = "T97" : generar.TextBox2.Text = "T97"
        generar.Fecha1.Text = "01/04/2037" : generar.Fecha2.Text = "30/04/2037"
        generar.FlatComboBox1.SelectedValue = 9701D

        Assert.Equal("Registros traspasados", Confirmar(generar.cmdTraspasar))
        ' CODASIENTOCONTA is the link from the proposal to the generated entry; its DETASIENTO
        ' lines add up to 200, the 100 debit plus 100 credit of the proposal's two lines.
        Dim asiento As Object = Valor("SELECT CODASIENTOCONTA FROM MOVIASIENTO WHERE CODASIENTO = 9721")
        Assert.Equal(200, CInt(Valor("SELECT SUM(IMPORTED + IMPORTEH) FROM DETASIENTO WHERE CODASIENTO = @0", asiento)))

        Dim revertir As ReversionAsientos = Abrir(Of ReversionAsientos)(principal.ReversiónDeAsientosToolStripMenuItem)
        revertir.TextBox1.Text = "T97" : revertir.TextBox2.Text = "T97"
        revertir.Fecha1.Text = "01/04/2037" : revertir.Fecha2.Text = "30/04/2037"
        revertir.FlatComboBox1.SelectedValue = 9701D

        ' The entry code was read before reverting because reverting sets CODASIENTOCONTA back to
        ' DBNull, and that saved value is what lets the last check see the ASIENTOS row gone.
        Assert.Equal("Registros eliminados", Confirmar(revertir.cmdRevertir))
        Assert.Equal(DBNull.Value, Valor("SELECT CODASIENTOCONTA FROM MOVIASIENTO WHERE CODASIENTO = 9721"))
        Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM ASIENTOS WHERE CODASIENTO = @0", asiento)))
    End Sub

    <Fact>
    Public Sub RevertirAsientosDeUnModuloSinPrestamosBorraLosDelRangoDeNumeros()
        ' Module 9702 has no loan payouts: its proposals link to sales through CODVENTA in
        ' MOVIASIENTOMOVI instead of CODEGRESO.
        Dim principal As MDIIntegracion = Menu()
        Fila("MODULOS", "CODMODULO,DESMODULO,CODSISTEMAS,CODEMPRESA", 9702, "Costos de Ventas 97", 9701, 1)
        ' Two proposals of a sale passed to the accounts as entries 9781 and 9782.
        For Each asiento As Integer In {9781, 9782}
            ' CODASIENTOCONTA and NUMASIENTO both equal the proposal code, so the number range
            ' typed later matches entry 9781 by its NUMASIENTO.
            Fila("MOVIASIENTO", "CODASIENTO,CODSUCURSAL,CODSISTEMAS,CODMODULO,FECHAASIENTO,CODASIENTOCONTA,CODEMPRESA", asiento, 9701, 9701, 9702, New Date(2037, 10, 10), asiento, 1)
            Ejecutar("DELETE FROM MOVIASIENTOMOVI WHERE CODASIENTO = @0; INSERT INTO MOVIASIENTOMOVI (CODASIENTO,CODVENTA) VALUES (@0, @0)", asiento)
            Fila("ASIENTOS", "CODASIENTO,NUMASIENTO,FECHAASIENTO,CODEMPRESA", asiento, asiento, New Date(2037, 10, 10), 1)
            Fila("DETASIENTO", "CODASIENTO,CODDETASIENTO,CODPLANCUENTA,IMPORTED,IMPORTEH", asiento, 1, 9701, 100, 0)
        Next
        ' No branch or system range is typed here, only dates, module and numbers. Both entries
        ' are dated in October, so only the number range 9781–9781 leaves 9782 untouched.
        Dim revertir As ReversionAsientos = Abrir(Of ReversionAsientos)(principal.ReversiónDeAsientosToolStripMenuItem)
        revertir.Fecha1.Text = "01/10/2037" : revertir.Fecha2.Text = "31/10/2037"
        revertir.FlatComboBox1.SelectedValue = 9702D
        revertir.TextBox7.Text = "9781" : revertir.TextBox8.Text = "9781"

        Assert.Equal("Registros eliminados", Confirmar(revertir.cmdRevertir))
        Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM ASIENTOS WHERE CODASIENTO = 9781")) + CInt(Valor("SELECT COUNT(*) FROM DETASIENTO WHERE CODASIENTO = 9781")))
        Assert.Equal(DBNull.Value, Valor("SELECT CODASIENTOCONTA FROM MOVIASIENTO WHERE CODASIENTO = 9781"))
        Assert.Equal(9782, CInt(Valor("SELECT CODASIENTOCONTA FROM MOVIASIENTO WHERE CODASIENTO = 9782")))
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM DETASIENTO WHERE CODASIENTO = 9782")))
    End Sub

    <Fact>
    Public Sub PropuestasDeAsientosMuestraLasDelRango()
        ' 9731 falls in May and 9732 in June, and the range covers only May.
        Dim principal As MDIIntegracion = Menu()
        Propuesta(9731, New Date(2037, 5, 10))
        Propuesta(9732, New Date(2037, 6, 10))
        Dim pantalla As PropuestaAsiento = Abrir(Of PropuestaAsiento)(principal.PropuestasDeAsientosToolStripMenuItem)
        pantalla.TextBox1.Text = "T97" : pantalla.TextBox2.Text = "T97"
        pantalla.Fecha1.Text = "01/05/2037" : pantalla.Fecha2.Text = "31/05/2037"

        ' The expected Numero1 values list 9731 twice, the same count as the two detail lines
        ' Propuesta writes, and nothing from 9732.
        Assert.Equal({"9731", "9731"}, Informe(pantalla.cmdMostrar, "Numero1"))
    End Sub

    <Fact>
    Public Sub ControlDeVentasMuestraLasVentasDelRangoYRechazaFechasInvertidas()
        ' Both sales have ESTADO 5 and different months; the July range must show only V9741 in
        ' Campo5.
        Dim principal As MDIIntegracion = Menu()
        Fila("ZONA", "CODZONA,NUMZONA,DESZONA", 9701, "Z97", "Zona 97")
        Fila("CLIENTES", "CODCLIENTE,NUMCLIENTE,APELLIDO,NOMBRE,CODZONA,CODPLANCUENTA,FECHAINGRESO,CODEMPRESA", 9741, "C9741", "Cliente", "Con Cuenta", 9701, 9701, New Date(2001, 1, 1), 1)
        Fila("TIPOCOMPROBANTE", "CODCOMPROBANTE,NUMTIPOCOMPRO,DESCOMPROBANTE,CODPLANCUENTA,CODEMPRESA", 9701, "F97", "Factura 97", 9701, 1)
        For Each venta As Object() In {New Object() {9741, New Date(2037, 7, 10)}, New Object() {9742, New Date(2037, 8, 10)}}
            Fila("VENTAS", "CODVENTA,NUMVENTA,CODSUCURSAL,CODCOMPROBANTE,CODCLIENTE,CODMONEDA,FECHAVENTA,MODALIDADPAGO,ESTADO,TOTALEXENTA,TOTALGRAVADA,TOTALIVA,TOTALDESCUENTO,CODEMPRESA", _
                 venta(0), "V" & venta(0), 9701, 9701, 9741, 1, venta(1), 1, 5, 0, 1000, 100, 0, 1)
        Next
        Dim pantalla As VentasContabilidad = Abrir(Of VentasContabilidad)(principal.VentasToolStripMenuItem2)
        pantalla.TextBox3.Text = "T97" : pantalla.TextBox4.Text = "T97"
        pantalla.Fecha1.Text = "01/07/2037" : pantalla.Fecha2.Text = "31/07/2037"

        Assert.Equal({"V9741"}, Informe(pantalla.cmdMostrar, "Campo5"))
        ' The screen is closed and opened again so the second check starts with empty branch boxes
        ' and only reversed dates.
        pantalla.Close()

        pantalla = Abrir(Of VentasContabilidad)(principal.VentasToolStripMenuItem2)
        pantalla.Fecha1.Text = "31/07/2037" : pantalla.Fecha2.Text = "01/07/2037"
        ' Ver is reset so that the report from the first click can't be what the Null check sees;
        ' with dates reversed no report may appear and the screen's own popup carries the error.
        Ver = Nothing
        pantalla.cmdMostrar.PerformClick()
        Assert.Null(Ver)
        Assert.Equal("La fecha hasta debe ser mayor a la fecha desde", pantalla.WinPopup2.WinPopupMensaje)
        pantalla.Close()
    End Sub

    <Fact>
    Public Sub CuentasContablesMuestranLosDelRangoConOSinCuenta()
        ' Each pair of rows differs only in having CODPLANCUENTA or Nothing, so every report has
        ' to tell the rows with an account from those without one.
        Dim principal As MDIIntegracion = Menu()
        Fila("ZONA", "CODZONA,NUMZONA,DESZONA", 9701, "Z97", "Zona 97")
        Fila("CLIENTES", "CODCLIENTE,NUMCLIENTE,APELLIDO,NOMBRE,CODZONA,CODPLANCUENTA,FECHAINGRESO,CODEMPRESA", 9741, "C9741", "Cliente", "Con Cuenta", 9701, 9701, New Date(2001, 1, 1), 1)
        Fila("CLIENTES", "CODCLIENTE,NUMCLIENTE,APELLIDO,NOMBRE,CODZONA,CODPLANCUENTA,FECHAINGRESO,CODEMPRESA", 9742, "C9742", "Cliente", "Sin Cuenta", 9701, Nothing, New Date(2001, 1, 1), 1)
        Fila("TIPOCREDITO", "CODTIPOCREDITO,NUMTIPOCREDITO,DESTIPOCREDITO,CODPLANCUENTA,PRIORIDAD,CODEMPRESA", 9761, "K9761", "Crédito con cuenta", 9701, 0, 1)
        Fila("TIPOCREDITO", "CODTIPOCREDITO,NUMTIPOCREDITO,DESTIPOCREDITO,CODPLANCUENTA,PRIORIDAD,CODEMPRESA", 9762, "K9762", "Crédito sin cuenta", Nothing, 0, 1)
        Fila("TIPODEBITO", "CODTIPODEBITO,NUMTIPODEBITO,DESTIPODEBITO,CODPLANCUENTA,PRIORIDAD,CODEMPRESA", 9761, "D9761", "Débito con cuenta", 9701, 0, 1)
        Fila("FAMILIA", "CODFAMILIA,DESFAMILIA", 9701, "Familia 97")
        Fila("LINEA", "CODLINEA,DESLINEA", 9701, "Línea 97")
        Fila("RUBRO", "CODRUBRO,DESRUBRO", 9701, "Rubro 97")
        Fila("PRODUCTOS", "CODPRODUCTO,CODIGOBARRA,DESPRODUCTO,CODFAMILIA,CODLINEA,CODRUBRO,CUENTAMERCADERIA,PRODUCTOACTIVO,CODEMPRESA", 9751, "B9751", "Producto 97", 9701, 9701, 9701, 9701, 1, 1)

        Dim clientes As RangoClientesConCta = Abrir(Of RangoClientesConCta)(principal.ClientesToolStripMenuItem1)
        clientes.TextBox1.Text = "C9741" : clientes.TextBox2.Text = "C9742"
        ' With CheckBox2 checked, the range C9741–C9742 lists only C9742, the client whose
        ' CODPLANCUENTA is null.
        clientes.CheckBox2.Checked = True
        Assert.Equal({"C9742"}, Informe(clientes.cmdMostrar, "Campo1"))
        ' Sin Hasta, el rango queda abierto hacia arriba (la zona deja fuera los clientes de otras pruebas).
        clientes.TextBox2.Text = "" : clientes.TextBox3.Text = "Z97" : clientes.TextBox4.Text = "Z97"
        Assert.Equal({"C9742"}, Informe(clientes.cmdMostrar, "Campo1"))

        Dim productos As RangoProductosCuentaContable = Abrir(Of RangoProductosCuentaContable)(principal.ProductosToolStripMenuItem)
        productos.TextBox1.Text = "B9751" : productos.TextBox2.Text = "B9751"
        ' Campo5 shows the account number 1.97 of account 9701, set as CUENTAMERCADERIA.
        Assert.Equal({"1.97"}, Informe(productos.cmdMostrar, "Campo5"))

        Dim creditos As Integracion_Contable.RangoCtaContableTipoCredito = Abrir(Of Integracion_Contable.RangoCtaContableTipoCredito)(principal.TipoDeCréditoToolStripMenuItem)
        creditos.TextBox1.Text = "K9761" : creditos.TextBox2.Text = "K9762"
        ' With no option touched, the range K9761–K9762 lists only K9762, the type without an
        ' account.
        Assert.Equal({"K9762"}, Informe(creditos.cmdMostrar, "Campo1"))
        ' La otra pantalla de tipos de crédito describe y busca tipos de crédito, no conceptos de caja.
        Dim miembro As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' The fully qualified name picks the class of the same name in the IntegracionContable
        ' namespace; this one is created directly, not through the menu.
        Dim otra As New IntegracionContable.RangoCtaContableTipoCredito
        otra.Show()
        otra.TextBox1.Text = "K9761"
        ' Validating TextBox1 with K9761 has to put that type's description in Label2.
        GetType(Control).GetMethod("OnValidated", miembro).Invoke(otra.TextBox1, {EventArgs.Empty})
        Assert.Equal("Crédito con cuenta", otra.Label2.Text)
        ' The search grid is filtered by K9762 and the first row's NUMERO cell is accepted; with
        ' no rows it cancels instead, which leaves TextBox2 unfilled and makes the next assertion
        ' fail.
        Contestar(Function()
                      Dim buscador As BuscadoresGrilla = Abierta(Of BuscadoresGrilla)()
                      If buscador Is Nothing Then Return False
                      buscador.txtBuscar.Text = "K9762"
                      If buscador.dgBuscar.RowCount = 0 Then buscador.DialogResult = DialogResult.Cancel : Return True
                      buscador.dgBuscar.CurrentCell = buscador.dgBuscar.Rows(0).Cells("NUMERO")
                      buscador.cmdAceptar.PerformClick()
                      Return True
                  End Function)
        ' A '*' key press in TextBox2 is what brings up the search grid answered above.
        GetType(Control).GetMethod("OnKeyPress", miembro).Invoke(otra.TextBox2, {New KeyPressEventArgs("*"c)})
        Assert.Equal("K9762 Crédito sin cuenta", otra.TextBox2.Text & " " & otra.Label4.Text)
        otra.Close()

        Dim debitos As RangoCtaContableTipoDebito = Abrir(Of RangoCtaContableTipoDebito)(principal.TipoDeDébitoToolStripMenuItem)
        debitos.TextBox1.Text = "D9761" : debitos.TextBox2.Text = "D9761"
        ' FlatCheckBox2 on and FlatCheckBox3 off; Campo3 then shows account number and name joined
        ' by three spaces.
        debitos.FlatCheckBox2.Checked = True : debitos.FlatCheckBox3.Checked = False
        Assert.Equal({"1.97   Caja 97"}, Informe(debitos.cmdMostrar, "Campo3"))
    End Sub

    <Fact>
    Public Sub ElTraspasoDeCajaComparaLosNumerosDeMovimientoComoNumeros()
        ' Menu is called only for its session and rows and for the shared window; this screen is
        ' created directly.
        Menu()
        Dim pantalla As New frmTraspasoContabilidadCaja
        pantalla.Show()
        ' Una sucursal sin propuestas y sin fechas: el traspaso corre sin asentar nada.
        pantalla.TextBox2.Text = "T324" : pantalla.TextBox3.Text = "T324" : pantalla.Fecha2.Text = ""
        ' As text "9" sorts after "10", but as numbers 9 is below 10, so the range from 9 to 10
        ' only works when it is compared numerically.
        pantalla.TextBox5.Text = "9" : pantalla.TextBox8.Text = "10"
        Integracion.WinPopup1.WinPopupMensaje = ""
        ' The expected text is what Apretar returns for this click, and the main window's message
        ' staying empty shows that neither a result nor an error was posted.
        Assert.Equal("Generación de Asientos;", Apretar(pantalla.cmdTraspasar, DialogResult.OK))
        Assert.Equal("", Integracion.WinPopup1.WinPopupMensaje)
        pantalla.Close()
    End Sub

    <Fact>
    Public Sub VentasStockClientesYCostosIntegranLasVentasDeSuOpcion()
        ' 9771 is a clients invoice and 9772 a stock sale, both dated in September and each
        ' integrated from a different menu option.
        Dim principal As MDIIntegracion = Menu()
        Fila("ZONA", "CODZONA,NUMZONA,DESZONA", 9701, "Z97", "Zona 97")
        Fila("CLIENTES", "CODCLIENTE,NUMCLIENTE,APELLIDO,NOMBRE,CODZONA,CODPLANCUENTA,RUC,FECHAINGRESO,CODEMPRESA", 9771, "C9771", "Cliente", "Ventas", 9701, 9701, "80000001-1", New Date(2001, 1, 1), 1)
        Fila("TIPOCOMPROBANTE", "CODCOMPROBANTE,NUMTIPOCOMPRO,DESCOMPROBANTE,CODPLANCUENTA,CODEMPRESA", 9701, "F97", "Factura 97", 9701, 1)
        Fila("PRODUCTOS", "CODPRODUCTO,CODIGOBARRA,DESPRODUCTO,CUENTAMERCADERIA,CUENTACOSTO,CUENTAVENTA,CONTROLASTOCK,PRODUCTOACTIVO,CODEMPRESA", 9771, "B9771", "Producto 97", 9701, 9701, 9701, 1, 1, 1)
        ' 9771 es una factura de clientes (estado 5, sin detalle); 9772 una venta de stock con su producto.
        For Each venta As Object() In {New Object() {9771, 5}, New Object() {9772, 0}}
            ' Old links and detail rows are removed first so the counts checked below start at
            ' zero even when the test runs again.
            Ejecutar("DELETE FROM CONVENTAS WHERE CODVENTA = @0; DELETE FROM MOVIASIENTOMOVI WHERE CODVENTA = @0; DELETE FROM VENTASDETALLE WHERE CODVENTA = @0", venta(0))
            Fila("VENTAS", "CODVENTA,NUMVENTA,CODSUCURSAL,CODCOMPROBANTE,CODCLIENTE,CODMONEDA,COTIZACION1,COTIZACION2,FECHAVENTA,MODALIDADPAGO,ESTADO,TOTALEXENTA,TOTALGRAVADA,TOTALIVA,TOTALDESCUENTO,CODEMPRESA", _
                 venta(0), "V" & venta(0), 9701, 9701, 9771, 1, 1, 1, New Date(2037, 9, 10), 1, venta(1), 1000, 0, 0, 0, 1)
        Next
        ' The single detail line gives 9772 a product with COSTOPROMEDIO 600, the cost that the
        ' costs option can post.
        Ejecutar("INSERT INTO VENTASDETALLE (CODVENTA,CODPRODUCTO,CANTIDADVENTA,PRECIOVENTABRUTO,PRECIOVENTANETO,[DESC],IVA,CANTIDADMINIMA,COSTOPROMEDIO) VALUES (9772, 9771, 1, 1000, 1000, 0, 0, 0, 600)")

        ' The clients option integrates 9771 but not 9772, so it yields {1, 0}; stock then takes
        ' 9772, and costs links only 9772 through MOVIASIENTOMOVI.
        IntegrarVentas(principal.ClientesToolStripMenuItem)
        Assert.Equal({1, 0}, {Integradas("CONVENTAS", 9771), Integradas("CONVENTAS", 9772)})
        IntegrarVentas(principal.StockToolStripMenuItem1)
        Assert.Equal(1, Integradas("CONVENTAS", 9772))
        IntegrarVentas(principal.CostosToolStripMenuItem)
        Assert.Equal({0, 1}, {Integradas("MOVIASIENTOMOVI", 9771), Integradas("MOVIASIENTOMOVI", 9772)})

        ' Costos sin fecha de asiento la pide en vez de abrir el diálogo.
        Dim costos As frmIntegracionContableVentasClientes = Abrir(Of frmIntegracionContableVentasClientes)(principal.CostosToolStripMenuItem)
        ' With the entry-date box emptied, the click returns an empty string from Apretar and the
        ' screen's popup asks for a date.
        costos.TextBox5.Text = ""
        Assert.Equal("", Apretar(costos.cmdIntegrar, DialogResult.Cancel))
        Assert.Equal("Ingrese una fecha para el asiento", costos.WinPopup1.WinPopupMensaje)
        costos.Close()
    End Sub

End Class
