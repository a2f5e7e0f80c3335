Namespace IntegracionContable
''' <summary>Lo que comparten las pantallas.</summary>
Module Compartido
    ''' <summary>
    ''' Las pantallas de este espacio de nombres llaman "funcion" al Funcion.Funcion de Principal;
    ''' desde aquí el nombre suelto lo tomaría el espacio de nombres Funcion, que se busca antes que
    ''' los miembros de los espacios importados.
    ''' </summary>
    Public ReadOnly Property funcion As Global.Funcion.Funcion
        Get
            Return Principal.funcion
        End Get
    End Property

    ''' <summary>Muestra el informe con los datos dados en una ventana nueva del visor, maximizada.</summary>
    Public Sub MostrarInforme(ByVal informe As Object, ByVal datos As DataSet)
        reporte = informe
        reporte.SetDataSource(datos)
        Ver = New VerInformes
        Ver.MyCrystalReportViewer1.ReportSource = reporte
        Ver.WindowState = FormWindowState.Maximized
        Ver.Show()
    End Sub
End Module
End Namespace
