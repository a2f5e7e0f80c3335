Imports System.Windows.Forms
Imports Xunit
Imports Integracion_Contable
Imports IntegracionContable

''' <summary>
''' El inicio del programa contra la base de prueba: ingreso con el usuario cargado (ADMIN / admin
''' de la empresa 1), la ventana principal con su sesión y la búsqueda con "*".
''' </summary>
Public Class InicioTests

    ''' <summary>
    ''' The login the test database is expected to hold; Ingresar types these values, and the first
    ''' test compares the user shown in the main window with USUARIO.
    ''' </summary>
    Private Const USUARIO As String = "ADMIN"
    Private Const CLAVE As String = "admin"

    ''' <summary>Ingresa con el usuario de la base en la pantalla de acceso abierta, una vez por pantalla.</summary>
    Private Function Ingresar() As Boolean
        Dim acceso As Acceso = Abierta(Of Acceso)()
        ' Ingresar runs on every pass of a Contestar callback, so it returns False until a login
        ' screen is open, is not the one already submitted, and has items in its branch list; True
        ' means Aceptar was pressed just now.
        If acceso Is Nothing OrElse acceso Is ultimoAcceso OrElse acceso.cboSucursal.Items.Count = 0 Then Return False
        ' Recording the screen before the click stops later passes from submitting it again while
        ' it is still open, and gives the second test one True per login screen to count.
        ultimoAcceso = acceso
        acceso.txtUsuario.Text = USUARIO
        acceso.txtPassword.Text = CLAVE
        acceso.cmdAceptar.PerformClick()
        Return True
    End Function

    ''' <summary>
    ''' Set by Ingresar and read after main returns, where the branch label must begin with the
    ''' branch left selected on this screen; xUnit builds a new instance for each test, so it starts
    ''' as Nothing every time.
    ''' </summary>
    Private ultimoAcceso As Acceso

    <Fact>
    Public Sub ElUsuarioDeLaBaseEntraYLaVentanaPrincipalMuestraSuSesion()
        Dim empresa As String = "", sucursal As String = "", usuarioMostrado As String = ""
        ' The callback logs in, then returns False until the main window is visible; once it is,
        ' it copies the three session labels, closes the window and returns True.
        Contestar(Function()
                      Ingresar()
                      Dim ventana As MDIIntegracion = Integracion
                      If ventana Is Nothing OrElse Not ventana.Visible Then Return False
                      empresa = ventana.lblEmpresa.Text
                      sucursal = ventana.lblDatosSucursal.Text
                      usuarioMostrado = ventana.lblUsuario.Text
                      ventana.Close()
                      Return True
                  End Function)

        ' Integracion queda en Nothing hasta que main crea la ventana principal.
        Integracion = Nothing
        ' Runs the whole start-up on this thread; the labels captured by the callback are checked
        ' only after it returns.
        Principal.main()
        ' main deja la ventana cerrada pero sin liberar, como al salir de ShowDialog.
        Integracion.Dispose()

        ' Entrar must be nonzero after the accepted login, while the wrong-password test expects
        ' it to stay at 0.
        Assert.NotEqual(0L, Entrar)
        Assert.Equal(Valor("SELECT DESEMPRESA FROM EMPRESA WHERE CODEMPRESA = 1"), empresa)
        ' The branch label starts with the branch chosen on the login screen, then three spaces
        ' and "PC."; whatever follows is not checked.
        Assert.StartsWith(ultimoAcceso.cboSucursal.Text & "   PC.", sucursal)
        ' Trim allows padding around the user name in the label.
        Assert.Equal(USUARIO, usuarioMostrado.Trim)
        ' La sesión quedó en ElriVo.xml, de donde la leyó Principal.Configuraciones.
        Assert.Equal(1L, EmpCodigo)
        Assert.Equal(USUARIO, UsuDescripcion)
    End Sub

    <Fact>
    Public Sub CambiarDeEmpresaPideOtraVezElIngresoYAbreOtraVentana()
        ' primera is the first main window and segunda the one built after the company change;
        ' both are read after main returns.
        Dim primera As MDIIntegracion = Nothing, segunda As MDIIntegracion = Nothing
        Dim ingresos As Integer = 0
        Contestar(Function()
                      ' Ingresar is True only for a login screen not seen before, so ingresos
                      ' counts distinct login screens: one at start and one after the company
                      ' change.
                      If Ingresar() Then ingresos += 1
                      If Integracion Is Nothing OrElse Not Integracion.Visible Then Return False
                      If primera Is Nothing Then
                          ' El clic corre fuera del tic: main vuelve a empezar dentro de él.
                          primera = Integracion
                          primera.BeginInvoke(New MethodInvoker(AddressOf primera.CambiarDeEmpresaToolStripMenuItem.PerformClick))
                          Return False
                      End If
                      ' While Integracion still refers to the first window, no new one has been
                      ' built yet, so the callback keeps waiting.
                      If Integracion Is primera Then Return False
                      segunda = Integracion
                      segunda.Close()
                      Return True
                  End Function)

        Integracion = Nothing
        Principal.main()
        ' Only segunda is disposed here; the company change must already have disposed the first
        ' window, as asserted below.
        segunda.Dispose()

        Assert.Equal(2, ingresos)
        Assert.True(primera.IsDisposed)
        Assert.NotNull(segunda)
    End Sub

    <Fact>
    Public Sub UnaContrasenaEquivocadaSeAvisaYNoEntra()
        ' Reset so that a nonzero value left by an earlier test cannot hide whether this attempt
        ' set it.
        Entrar = 0
        Using acceso As New Acceso
            acceso.Show()
            ' Processes the form's pending window messages before the fields are filled, and again
            ' after the click, so its handlers have run when the asserts read the form.
            Application.DoEvents()
            acceso.txtUsuario.Text = USUARIO
            acceso.txtPassword.Text = "otra"
            acceso.cmdAceptar.PerformClick()
            Application.DoEvents()

            Assert.Equal(0L, Entrar)
            Assert.Equal("Usuario o contraseña incorrectos", acceso.lblMensaje.Text)
            ' The rejected attempt leaves the password box empty and the login screen still
            ' showing.
            Assert.Equal("", acceso.txtPassword.Text)
            Assert.True(acceso.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ModulosDaDeAltaLosModulosDelArchivoParaLaEmpresa()
        ' Empresa 2 con su sistema 9 (9202) y sin módulos.
        Ejecutar("DELETE FROM MODULOS WHERE CODSISTEMAS = 9202; DELETE FROM SISTEMAS WHERE CODSISTEMAS = 9202; " & _
              "INSERT INTO SISTEMAS (CODSISTEMAS, CODEMPRESA, NUMSISTEMAS, DESSISTEMAS) VALUES (9202, 2, '9', 'INTEGRACION CONTABLE')")
        ' The session globals are set by hand instead of through the login, pointing at company 2
        ' and the system number inserted above as CODSISTEMAS 9202.
        EmpCodigo = 2 : UsuCodigo = 1 : NumSistemas = "9"
        EmpDescripcion = "EMPRESA 2" : SucDescripcion = "" : UsuDescripcion = USUARIO : IpMaquina = ""
        ' Using on the shared Integracion disposes the window at the end even if an assert fails.
        Integracion = New MDIIntegracion
        Using Integracion
            Integracion.Show()
            Application.DoEvents()
            Integracion.MódulosToolStripMenuItem.PerformClick()

            Dim archivo As New Xml.XmlDocument
            ' ElriVo.xml sits next to the program's assembly, and each configuration/Modulos/add
            ' entry in it must become one MODULOS row for the new system.
            archivo.Load(IO.Path.GetDirectoryName(GetType(MDIIntegracion).Assembly.Location) & "/ElriVo.xml")
            Assert.Equal(archivo.SelectNodes("configuration/Modulos/add").Count, Valor("SELECT COUNT(*) FROM MODULOS WHERE CODEMPRESA = 2 AND CODSISTEMAS = 9202"))
            ' A count of exactly 1 for one known module shows the entries were added once, not
            ' duplicated.
            Assert.Equal(1, Valor("SELECT COUNT(*) FROM MODULOS WHERE CODEMPRESA = 2 AND CODSISTEMAS = 9202 AND DESMODULO = @0", "Generación de Asientos"))
            Assert.Equal("Módulos verificados correctamente", Integracion.WinPopup1.WinPopupMensaje)
            Assert.True(Integracion.WinPopup1.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub VerificarActualizacionesDescargaLaActualizacionDelServidor()
        ' The update server's stand-in serves a folder of its own, as the proxy of the program's HTTP requests.
        Dim carpeta As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "actualizaciones")).FullName
        ' The file the served folder offers; the same text must turn up in the program's folder
        ' afterwards.
        IO.File.WriteAllText(IO.Path.Combine(carpeta, "IntegracionContable.rar"), "versión nueva")
        Dim programa As String = IO.Path.GetDirectoryName(GetType(MDIIntegracion).Assembly.Location)
        ' Starts the update server through dotnet with its assembly path, the folder to serve and
        ' the port, with output redirected so the test can read it.
        Dim servidor As New Process With {.StartInfo = New ProcessStartInfo("dotnet", String.Format("""{0}"" ""{1}"" 8089", _
            IO.Path.Combine(programa, "..", "..", "..", "..", "stubs", "UpdateServer", "bin", "UpdateServer.dll"), carpeta)) With {.UseShellExecute = False, .RedirectStandardOutput = True}}
        servidor.Start()
        ' Blocks until the server writes its first line, so no request is made before it is ready.
        servidor.StandardOutput.ReadLine()
        ' Every WebRequest the program makes now goes through the local server process.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:8089")
        Dim dialogos As String = ""
        ' The timer is kept so Finally can stop it; its callback answers every modal form with
        ' Yes, appends the title and a semicolon, and returns False so it keeps answering.
        Dim reloj As Timer = Contestar(Function()
                                           For Each dialogo As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToArray
                                               dialogos = dialogos & dialogo.Text & ";"
                                               dialogo.DialogResult = DialogResult.Yes
                                           Next
                                           Return False
                                       End Function)
        ' Session globals for company 1 are set by hand, UsuNivel included, before the main window
        ' is created.
        EmpCodigo = 1 : UsuCodigo = 1 : NumSistemas = "9" : UsuNivel = 1
        EmpDescripcion = "EMPRESA" : SucDescripcion = "" : UsuDescripcion = USUARIO : IpMaquina = ""
        Integracion = New MDIIntegracion
        Try
            Integracion.Show()
            Integracion.VerificarActualizacionesToolStripMenuItem.PerformClick()

            ' The download must have replaced IntegracionContable.rar in the program's folder with
            ' the served text.
            Assert.Equal("versión nueva", IO.File.ReadAllText(IO.Path.Combine(programa, "IntegracionContable.rar")))
            ' Download offered, waiting, completed; then the Windows tool that unpacks it is not here.
            Assert.Equal("IntegracionContable;Update;IntegracionContable;Sistema;", dialogos)
        Finally
            ' Cleanup stops the answering timer first, then disposes the window, ends the server
            ' process and deletes the downloaded file so later runs start without it.
            reloj.Stop()
            Integracion.Dispose()
            servidor.Kill()
            IO.File.Delete(IO.Path.Combine(programa, "IntegracionContable.rar"))
        End Try
    End Sub

    <Fact>
    Public Sub LaBusquedaDevuelveLaFilaElegida()
        EmpCodigo = 1
        ' MAX picks one branch description of company 1 to search for; RTRIM drops the column's
        ' trailing spaces so it matches the text typed in the search box.
        Dim descripcion As String = Valor("SELECT MAX(RTRIM(DESSUCURSAL)) FROM SUCURSAL WHERE CODEMPRESA = 1")
        Contestar(Function()
                      Dim buscador As BuscadoresGrilla = Abierta(Of BuscadoresGrilla)()
                      If buscador Is Nothing Then Return False
                      buscador.txtBuscar.Text = descripcion
                      ' The current cell goes to the NUMERO column of the grid's last row before
                      ' Aceptar is pressed.
                      buscador.dgBuscar.CurrentCell = buscador.dgBuscar.Rows(buscador.dgBuscar.RowCount - 1).Cells("NUMERO")
                      buscador.cmdAceptar.PerformClick()
                      Return True
                  End Function)

        ' Buscar_Tabla gets the table, its description, key and number columns and the window
        ' title, with every other argument empty; the choice comes back in the module's Campo_
        ' fields.
        MdBuscador.Buscar_Tabla("SUCURSAL", "DESSUCURSAL", "CODSUCURSAL", "NUMSUCURSAL", "Buscar Sucursal", "", "", "", "", "", "", "", "", "", "", "", "")

        Assert.Equal(descripcion, MdBuscador.Campo_descripcion_tablas)
        ' Several branches can share one description, so MAX over the matching rows gives the
        ' single key and number the chosen row must return.
        Assert.Equal(CStr(Valor("SELECT MAX(CODSUCURSAL) FROM SUCURSAL WHERE CODEMPRESA = 1 AND RTRIM(DESSUCURSAL) = @0", descripcion)), MdBuscador.Campo_clave_tablas)
        Assert.Equal(CStr(Valor("SELECT MAX(NUMSUCURSAL) FROM SUCURSAL WHERE CODEMPRESA = 1 AND RTRIM(DESSUCURSAL) = @0", descripcion)), MdBuscador.Campo_numero_tablas)
    End Sub

End Class
