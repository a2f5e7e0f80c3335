Namespace Integracion_Contable
''' <summary>Integración de los ajustes de stock en asientos.</summary>
Public Class Ajustes
    Inherits frmIntegracionContable

    ''' <summary>
    ''' Modulo, Tipos, Name and Text are set for the frmIntegracionContable base, which reads them.
    ''' </summary>
    Public Sub New()
        Modulo = "Ajustes"
        Tipos = New String() {"Movimiento", "Diario", "Mensual"}
        Name = "Ajustes"
        Text = "Integración Contable - Ajustes"
    End Sub

    Protected Overrides Function Verificar() As Boolean
        ' AndAlso stops at the first Verifica that returns False, so later checks are skipped.
        ' Every check uses the same AJ.FECHAAJUSTE condition that Integrar passes, so each one
        ' covers the same adjustments.
        Return Verifica(VerificaCuentasContables.VerificaComprobantesAjustes(EmpCodigo, Condicion("AJ.FECHAAJUSTE")), "Tipos de Comprobantes", "Estos Tipos de Comprobantes no poseen una cuenta contable asignada, y sus movimientos no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaCuentaMercaderiaProductosAjustes(EmpCodigo, Condicion("AJ.FECHAAJUSTE")), "Productos", "Estos Productos no poseen una Cuenta de Mercaderia asignada, y sus movimientos no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaCuentaCOSTOProductosAjustes(EmpCodigo, Condicion("AJ.FECHAAJUSTE")), "Productos", "Estos Productos no poseen una Cuenta de Costo asignada, y sus movimientos no se incluiran en este proceso...") _
            AndAlso Verifica(VerificaCuentasContables.VerificaCuentaConceptodeAjustes(EmpCodigo, Condicion("AJ.FECHAAJUSTE")), "Concepto de Ajuste", "Estos Conceptos de Ajustes no poseen una Cuenta Contable asignada, y sus movimientos no se incluiran en este proceso...")
    End Function

    Protected Overrides Function Integrar() As String
        ' Val turns an empty or non-numeric TextBox5.Tag into 0. Tipo is passed through unchanged
        ' to welriTix.Ajustes.
        Return welriTix.Ajustes(EmpCodigo, UsuCodigo, CodModulo, CANDECIMALESIMPORTE, codMonedaPrincipal, SucCodigo, Val(TextBox5.Tag), Condicion("AJ.FECHAAJUSTE"), Tipo)
    End Function

End Class
End Namespace
