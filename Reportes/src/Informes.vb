Option Strict Off
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine

Namespace Reportes
''' <summary>
''' Informe con su archivo de diseño fijo (NombreArchivo.rpt, recurso Reportes.NombreArchivo.rpt).
''' </summary>
Public MustInherit Class InformeBase
    Inherits ReportClass

    ''' <summary>
    ''' Holds the design file's name, fixed by the subclass constructor. Every resource property
    ''' below is built from it, so this one field decides which .rpt the engine loads.
    ''' </summary>
    Private ReadOnly archivo As String

    ''' <summary>
    ''' This constructor is Protected on a MustInherit class, so a report exists only through a
    ''' subclass that names its own file.
    ''' </summary>
    Protected Sub New(ByVal nombreArchivo As String)
        archivo = nombreArchivo
    End Sub

    ''' <summary>
    ''' The setter discards the value, so the name read back is always the one given at
    ''' construction.
    ''' </summary>
    Public Overrides Property ResourceName() As String
        Get
            ' Returns the bare file name with no 'Reportes.' prefix; FullResourceName adds the
            ' prefix.
            Return archivo
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' Reads as True no matter what is assigned, because the setter stores nothing.
    ''' </summary>
    Public Overrides Property NewGenerator() As Boolean
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Adds the resource root: for example, a new infPropuestaAsiento gives
    ''' 'Reportes.infPropuestaAsiento.rpt', which must be the embedded resource's full name for the
    ''' design to be found.
    ''' </summary>
    Public Overrides Property FullResourceName() As String
        Get
            Return "Reportes." & archivo
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

End Class

''' <summary>
''' Each class below adds only its file name. The string must match the .rpt resource exactly,
''' because FullResourceName is built from it unchanged.
''' </summary>
Public Class infRangoControlCargaCreditos
    Inherits InformeBase
    ''' <summary>
    ''' MyBase.New must receive the file name, because the base class declares only this
    ''' one-argument constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New("infRangoControlCargaCreditos.rpt")
    End Sub
End Class

''' <summary>
''' The detail layout has its own .rpt, so it needs its own class rather than an option on
''' infRangoControlCargaCreditos.
''' </summary>
Public Class infRangoControlCargaCreditosDetalle
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infRangoControlCargaCreditosDetalle.rpt")
    End Sub
End Class

Public Class infRangoControlCargaDebitos
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infRangoControlCargaDebitos.rpt")
    End Sub
End Class

Public Class infRangoDebitosPorEstado
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infRangoDebitosPorEstado.rpt")
    End Sub
End Class

Public Class infRangoCtaContableAsociacion
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infRangoCtaContableAsociacion.rpt")
    End Sub
End Class

Public Class infRangoCtaContableCliente
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infRangoCtaContableCliente.rpt")
    End Sub
End Class

Public Class infCtaContableConceptoCaja
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infCtaContableConceptoCaja.rpt")
    End Sub
End Class

Public Class infCtaContableTipoCredito
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infCtaContableTipoCredito.rpt")
    End Sub
End Class

Public Class infCtaContableTipoDebito
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infCtaContableTipoDebito.rpt")
    End Sub
End Class

Public Class infRangoEgresosVarios
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infRangoEgresosVarios.rpt")
    End Sub
End Class

Public Class infRangoIngresosVarios
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infRangoIngresosVarios.rpt")
    End Sub
End Class

Public Class infRangoPropuestaAsiento
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infRangoPropuestaAsiento.rpt")
    End Sub
End Class

''' <summary>
''' infRangoPropuestaAsiento and infPropuestaAsiento load different files, so choosing the report
''' means choosing the class.
''' </summary>
Public Class infPropuestaAsiento
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infPropuestaAsiento.rpt")
    End Sub
End Class

Public Class infControlLiquidacion
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infControlLiquidacion.rpt")
    End Sub
End Class

''' <summary>
''' infControlLiquidacion2 is a separate design from infControlLiquidacion; the two share only the
''' base class.
''' </summary>
Public Class infControlLiquidacion2
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infControlLiquidacion2.rpt")
    End Sub
End Class

Public Class infVentasContabilidad
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infVentasContabilidad.rpt")
    End Sub
End Class

Public Class infComprasContabilidad
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infComprasContabilidad.rpt")
    End Sub
End Class

''' <summary>
''' The local and imported purchase layouts are separate files alongside the general
''' infComprasContabilidad.
''' </summary>
Public Class infComprasContabilidadLocales
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infComprasContabilidadLocales.rpt")
    End Sub
End Class

Public Class infComprasContabilidadImportadas
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infComprasContabilidadImportadas.rpt")
    End Sub
End Class

''' <summary>
''' The names from here to InfGastoConCta start with a capital I, and the resource name keeps that
''' case because it is copied as given.
''' </summary>
Public Class InfClientesConCta
    Inherits InformeBase
    Public Sub New()
        MyBase.New("InfClientesConCta.rpt")
    End Sub
End Class

Public Class InfProveedoresConCta
    Inherits InformeBase
    Public Sub New()
        MyBase.New("InfProveedoresConCta.rpt")
    End Sub
End Class

Public Class InfProductosCuentaContable
    Inherits InformeBase
    Public Sub New()
        MyBase.New("InfProductosCuentaContable.rpt")
    End Sub
End Class

Public Class InfComproConCta
    Inherits InformeBase
    Public Sub New()
        MyBase.New("InfComproConCta.rpt")
    End Sub
End Class

Public Class InfGastoConCta
    Inherits InformeBase
    Public Sub New()
        MyBase.New("InfGastoConCta.rpt")
    End Sub
End Class

''' <summary>
''' The control reports below follow the same pattern: adding one means embedding its .rpt under
''' Reportes and passing that exact file name.
''' </summary>
Public Class infControlCostoVentas
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infControlCostoVentas.rpt")
    End Sub
End Class

Public Class infControlCobroClientes
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infControlCobroClientes.rpt")
    End Sub
End Class

Public Class infControlDevolucionVentas
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infControlDevolucionVentas.rpt")
    End Sub
End Class

Public Class infControlBancoDeposito
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infControlBancoDeposito.rpt")
    End Sub
End Class

Public Class infControlBancoCheques
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infControlBancoCheques.rpt")
    End Sub
End Class

Public Class infControlPagosProveedores
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infControlPagosProveedores.rpt")
    End Sub
End Class

Public Class infControlDevolucionCompras
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infControlDevolucionCompras.rpt")
    End Sub
End Class

Public Class infControlOrdenProduccion
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infControlOrdenProduccion.rpt")
    End Sub
End Class

Public Class infControlAjuste
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infControlAjuste.rpt")
    End Sub
End Class

Public Class infControlTransferencia
    Inherits InformeBase
    Public Sub New()
        MyBase.New("infControlTransferencia.rpt")
    End Sub
End Class

Public Class infControlProduccionMatadero
    Inherits InformeBase
    Public Sub New()
        ' This is the last report; its file name is also the tail of the resource name
        ' Reportes.infControlProduccionMatadero.rpt.
        MyBase.New("infControlProduccionMatadero.rpt")
    End Sub
End Class
End Namespace
