Imports System.Windows.Forms
Imports Xunit
Imports Integracion_Contable

''' <summary>
''' Configuración, Monedas y Cotización, Usuarios y Madre, abiertas como las abre el menú. Las
''' monedas y la configuración se prueban en una empresa propia (910), sin filas de las otras pruebas.
''' </summary>
Public Class ConfiguracionMonedasYUsuariosTests

    ''' <summary>
    ''' Company code for the currency and configuration tests, kept apart from other tests' rows;
    ''' the blank-description test uses 911 (EMPRESA + 1) instead.
    ''' </summary>
    Private Const EMPRESA As Long = 910

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with company 1, user 1 and
    ''' NumSistemas "9" in the shared session values; tests that need another company overwrite
    ''' EmpCodigo before they open a screen.
    ''' </summary>
    Public Sub New()
        EmpCodigo = 1
        UsuCodigo = 1
        NumSistemas = "9"
        ' Los tamaños, colores y el formato de fecha que AsignarEventos aplica a cada pantalla.
        CargarConfiguraciones()
    End Sub

    ''' <summary>Contesta la próxima pregunta de frmMensaje, dentro de su ShowDialog.</summary>
    Private Shared Sub Responder(ByVal respuesta As DialogResult)
        ' The function finds the open frmMensaje and sets its DialogResult, which ends a modal
        ' ShowDialog; it returns True only when a question was found and answered.
        Contestar(Function()
                      Dim pregunta As frmMensaje = Abierta(Of frmMensaje)()
                      If pregunta IsNot Nothing Then pregunta.DialogResult = respuesta
                      Return pregunta IsNot Nothing
                  End Function)
    End Sub

    ''' <summary>
    ''' Two clicks on cmdNuevo add a currency: the first starts a new record, the second saves the
    ''' number in TextBox1 and the description in TextBox2; the blank-description test shows that
    ''' the second click can refuse to save.
    ''' </summary>
    Private Shared Sub Agregar(ByVal pantalla As Moneda, ByVal numero As String, ByVal descripcion As String)
        pantalla.cmdNuevo.PerformClick()
        pantalla.TextBox1.Text = numero
        pantalla.TextBox2.Text = descripcion
        pantalla.cmdNuevo.PerformClick()
    End Sub

    <Fact>
    Public Sub MonedasYCotizacionesSeAgreganCambianRecorrenYEliminan()
        ' Sin las monedas que dejó una corrida anterior.
        Ejecutar("DELETE FROM COTIZACION WHERE CODEMPRESA = @0; DELETE FROM MONEDA WHERE CODEMPRESA = @0", EMPRESA)
        ' Set after the DELETE and before the screen is created, so the screen works in the
        ' company that was just emptied.
        EmpCodigo = EMPRESA
        Using pantalla As New Moneda
            pantalla.Show()
            Agregar(pantalla, "USD", "Dólar")
            Agregar(pantalla, "EUR", "Euro")
            ' USD was added first, so cmdPrimero lands on it; renaming it and saving lets the
            ' query find its generated code by the new description.
            pantalla.cmdPrimero.PerformClick()
            Assert.Equal("USD", pantalla.TextBox1.Text)
            pantalla.TextBox2.Text = "Dólar Americano"
            pantalla.cmdModificar.PerformClick()
            Dim dolar As Object = Valor("SELECT CODMONEDA FROM MONEDA WHERE CODEMPRESA = @0 AND DESMONEDA = @1", EMPRESA, "Dólar Americano")
            Assert.NotNull(dolar)

            ' Each quotation is a date, a sale factor and a collection factor, matching
            ' FACTORVENTA and FACTORCOBRO in the later queries.
            For Each cotizacion As String() In {New String() {"01/02/2025", "7000", "6900"}, New String() {"02/02/2025", "7100", "7000"}}
                pantalla.Fecha1.Text = cotizacion(0)
                pantalla.TxtMoneda1.Text = cotizacion(1)
                pantalla.TxtMoneda2.Text = cotizacion(2)
                pantalla.cmdGrabarCotizacion.PerformClick()
            Next
            ' The grid lists the newest date first, so row 0 holds 02/02/2025 and row 1 holds
            ' 01/02/2025.
            Dim cotizaciones As DataTable = pantalla.dgCotizacion.DataSource
            Assert.Equal("02/02/2025", cotizaciones.Rows(0)("FECHAMOVIMIENTO"))
            ' Selecting row 1 loads that quotation into the fields; saving it again with 7050
            ' changes it in place, so the count stays 2 and the collection factor stays 6900.
            pantalla.dgCotizacion.CurrentCell = New DataGridCell(1, 0)
            Assert.Equal("01/02/2025", pantalla.Fecha1.Text)
            pantalla.TxtMoneda1.Text = "7050"
            pantalla.cmdGrabarCotizacion.PerformClick()
            Const PRIMERA As String = "SELECT FACTORVENTA FROM COTIZACION WHERE CODEMPRESA = @0 AND FECHAMOVIMIENTO = '01/02/2025' AND CODMONEDA = @1"
            Assert.Equal(7050D, CDec(Valor(PRIMERA, EMPRESA, dolar)))
            Assert.Equal(6900D, CDec(Valor(PRIMERA.Replace("FACTORVENTA", "FACTORCOBRO"), EMPRESA, dolar)))
            Assert.Equal(2, CInt(Valor("SELECT COUNT(*) FROM COTIZACION WHERE CODMONEDA = @0", dolar)))

            ' Row 0 is the 02/02 quotation; after the Yes answer, deleting it leaves only 01/02.
            pantalla.dgCotizacion.CurrentCell = New DataGridCell(0, 0)
            Responder(DialogResult.Yes)
            pantalla.cmdEliminarCotizacion.PerformClick()
            Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM COTIZACION WHERE CODMONEDA = @0", dolar)))
            Assert.Equal("01/02/2025", CType(pantalla.dgCotizacion.DataSource, DataTable).Rows(0)("FECHAMOVIMIENTO"))

            ' From USD the next record is EUR; deleting it returns the screen to USD and leaves
            ' one currency in company 910.
            pantalla.cmdSiguiente.PerformClick()
            Assert.Equal("EUR", pantalla.TextBox1.Text)
            Responder(DialogResult.Yes)
            pantalla.cmdEliminar.PerformClick()
            Assert.Equal("USD", pantalla.TextBox1.Text)
            Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM MONEDA WHERE CODEMPRESA = @0", EMPRESA)))
        End Using
    End Sub

    <Fact>
    Public Sub UnaMonedaSinDescripcionNoSeGraba()
        ' This test deletes nothing first, so the count of zero holds only while no run has ever
        ' saved a currency for company 911.
        EmpCodigo = EMPRESA + 1
        Using pantalla As New Moneda
            pantalla.Show()
            ' A description made only of spaces counts as empty.
            Agregar(pantalla, "PYG", "  ")
            Assert.Equal("Ingrese el número y la descripción de la moneda", pantalla.WinPopup1.WinPopupMensaje)
            Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM MONEDA WHERE CODEMPRESA = @0", EMPRESA + 1)))
        End Using
    End Sub

    <Fact>
    Public Sub UsuariosYSusModulosSeAgreganCambianRecorrenYEliminan()
        Using pantalla As New Usuario
            pantalla.Show()
            pantalla.cmdNuevo.PerformClick()
            pantalla.TextBox1.Text = "PRUEBA10"
            pantalla.TextBox2.Text = "clave"
            pantalla.TextBox3.Text = "2"
            ' The modules grid is bound to a DataTable; ticking SELECTS in row 0 before saving
            ' must give exactly one MODULOUSUARIO row with [SELECT] = 1 and [INSERT] = 0.
            Dim modulos As DataTable = pantalla.dgModulos.DataSource
            modulos.Rows(0)("SELECTS") = True
            pantalla.cmdNuevo.PerformClick()
            Dim codigo As Object = Valor("SELECT CODUSUARIO FROM USUARIO WHERE DESUSUARIO = 'PRUEBA10'")
            Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM MODULOUSUARIO WHERE [SELECT] = 1 AND [INSERT] = 0 AND CODUSUARIO = @0", codigo)))

            ' cmdPrimero must show the lowest user code of company 1 and cmdUltimo the new user,
            ' so PRUEBA10 is expected to get the highest code.
            pantalla.cmdPrimero.PerformClick()
            Assert.Equal(CStr(Valor("SELECT DESUSUARIO FROM USUARIO WHERE CODUSUARIO = (SELECT MIN(CODUSUARIO) FROM USUARIO WHERE CODEMPRESA = 1)")).Trim, pantalla.TextBox1.Text)
            pantalla.cmdUltimo.PerformClick()
            Assert.Equal("PRUEBA10", pantalla.TextBox1.Text)
            Assert.True(CType(pantalla.dgModulos.DataSource, DataTable).Rows(0)("SELECTS"))

            pantalla.TextBox2.Text = "otra"
            pantalla.cmdModificar.PerformClick()
            ' The Trim allows for padding in the stored password.
            Assert.Equal("otra", CStr(Valor("SELECT PASSUSUARIO FROM USUARIO WHERE CODUSUARIO = @0", codigo)).Trim)

            ' Deleting removes both the user and its module rows, and the screen moves to another
            ' record.
            Responder(DialogResult.Yes)
            pantalla.cmdEliminar.PerformClick()
            Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM USUARIO WHERE CODUSUARIO = @0", codigo)))
            Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM MODULOUSUARIO WHERE CODUSUARIO = @0", codigo)))
            Assert.NotEqual("PRUEBA10", pantalla.TextBox1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub LaConfiguracionGrabadaSeLeeConBuscarConfiguracion()
        ' Two saves for the same company, the second changing only COLOR2, must leave all three
        ' values in a single configuration row.
        EmpCodigo = EMPRESA
        Using pantalla As New Configuracion
            pantalla.Show()
            pantalla.Controls("FORMATOFECHA").Text = "dd/MM/yyyy"
            pantalla.Controls("COLOR1").Text = "10,20,30"
            pantalla.cmdGrabar.PerformClick()
            pantalla.Controls("COLOR2").Text = "Red"
            pantalla.cmdGrabar.PerformClick()
        End Using

        ' The reader is read twice: the first Read returns the row and the second must fail,
        ' proving there is only one row.
        Dim dr As SqlClient.SqlDataReader = New SentConfiguracion.Configuracion().BuscarConfiguracion(EMPRESA)
        Assert.True(dr.Read())
        Assert.Equal("10,20,30", dr("COLOR1"))
        Assert.Equal("Red", dr("COLOR2"))
        Assert.Equal("dd/MM/yyyy", dr("FORMATOFECHA"))
        Assert.False(dr.Read())
        dr.Close()
    End Sub

    <Fact>
    Public Sub UnColorElegidoEnMadreSeGuardaEnElriVoYVuelveAlAbrirla()
        ' ElriVo.xml sits next to the built assembly; its text is kept here and written back in
        ' Finally, so the file is restored even when an assertion fails.
        Dim archivo As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Madre).Assembly.Location), "ElriVo.xml")
        Dim original As String = IO.File.ReadAllText(archivo)
        Try
            Using pantalla As New Madre
                pantalla.Show()
                Assert.Equal(Drawing.Color.White, pantalla.TopLeftColor.Color)
                ' The colour dialog, answered at once, hands back its colour without a name.
                pantalla.BottomRightColor.Color = Drawing.Color.FromArgb(250, 5, 5)
                ' The answer is registered before the click so it is waiting when the colour
                ' dialog opens modally; it accepts the first open modal form with OK.
                Contestar(Function()
                              Dim dialogo As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal)
                              If dialogo IsNot Nothing Then dialogo.DialogResult = DialogResult.OK
                              Return dialogo IsNot Nothing
                          End Function)
                ' OnClick is protected, so reflection raises BottomRightColor's Click as a user
                ' click would, which opens the colour dialog.
                GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(pantalla.BottomRightColor, {EventArgs.Empty})
                pantalla.Close()
            End Using
            ' The file is read only after Close.
            Dim xml As New Xml.XmlDocument
            xml.Load(archivo)
            ' Colour 250,5,5 is stored as "Red" under MadreColor2, and a new Madre reads it back
            ' as Color.Red.
            Assert.Equal("Red", xml.SelectSingleNode("configuration/Usuario/add[@key='MadreColor2']/@value").Value)
            Using pantalla As New Madre
                pantalla.Show()
                Assert.Equal(Drawing.Color.Red, pantalla.BottomRightColor.Color)
            End Using
        Finally
            IO.File.WriteAllText(archivo, original)
        End Try
    End Sub

End Class
