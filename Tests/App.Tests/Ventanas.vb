Imports System.Windows.Forms
Imports Integracion_Contable

''' <summary>
''' Lo que hacen las pruebas de pantallas como el usuario: abrir una opción del menú, contestar los
''' diálogos modales desde un reloj (que corre dentro de su ciclo de mensajes) y leer el visor de informes.
''' </summary>
Module Ventanas

    ''' <summary>Llama a paso en cada tic hasta que devuelve True; pasado un minuto, la prueba no puede seguir.</summary>
    Function Contestar(ByVal paso As Func(Of Boolean)) As Timer
        Dim reloj As New Timer With {.Interval = 50}
        Dim inicio As Date = Now
        AddHandler reloj.Tick, Sub()
                                   If paso() Then reloj.Stop()
                                   If Now.Subtract(inicio).TotalSeconds > 60 Then Environment.Exit(2)
                               End Sub
        reloj.Start()
        Return reloj
    End Function

    ''' <summary>La sesión que deja el ingreso (empresa 1, usuario 1, sistema 9) en la sucursal dada, que se carga.</summary>
    Sub Sesion(ByVal codSucursal As Long, ByVal numSucursal As String, ByVal descripcion As String)
        EmpCodigo = 1 : UsuCodigo = 1 : SucCodigo = codSucursal : NumSistemas = "9"
        EmpDescripcion = "Empresa" : SucDescripcion = descripcion : UsuDescripcion = "ADMIN" : IpMaquina = "127.0.0.1"
        CargarConfiguraciones()
        Fila("SUCURSAL", "CODSUCURSAL,NUMSUCURSAL,DESSUCURSAL,CODEMPRESA", codSucursal, numSucursal, descripcion, 1)
    End Sub

    Function Abierta(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
    End Function

    ''' <summary>Aprieta el botón contestando respuesta a cada diálogo; devuelve los títulos de los diálogos, cada uno seguido de ";".</summary>
    Function Apretar(ByVal boton As Button, ByVal respuesta As DialogResult) As String
        Dim dialogos As String = ""
        Dim reloj As Timer = Contestar(Function()
                                           For Each abierta As Form In Application.OpenForms.Cast(Of Form).ToArray
                                               If abierta.Modal Then
                                                   dialogos = dialogos & abierta.Text & ";"
                                                   abierta.DialogResult = respuesta
                                               End If
                                           Next
                                           Return False
                                       End Function)
        Try
            boton.PerformClick()
        Finally
            reloj.Stop()
        End Try
        Return dialogos
    End Function

    ''' <summary>Abre la pantalla con su opción del menú, como el usuario.</summary>
    Function Abrir(Of T As Form)(ByVal opcion As ToolStripMenuItem) As T
        opcion.PerformClick()
        Application.DoEvents()
        Return Integracion.MdiChildren.OfType(Of T).Last
    End Function

    ''' <summary>Aprieta Mostrar y devuelve las filas de detalle que muestra el visor, con las columnas pedidas unidas por "|".</summary>
    Function Informe(ByVal boton As Button, ByVal ParamArray columnas() As String) As String()
        Ver = Nothing
        boton.PerformClick()
        Dim hojas As TabControl = Ver.MyCrystalReportViewer1.Controls.OfType(Of TabControl).Single
        Dim detalle As DataTable = hojas.TabPages("Detalle").Controls.OfType(Of DataGridView).Single.DataSource
        Ver.Close()
        Return detalle.Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", columnas.Select(Function(c) CStr(r(c)).Trim))).OrderBy(Function(s) s).ToArray
    End Function

End Module
