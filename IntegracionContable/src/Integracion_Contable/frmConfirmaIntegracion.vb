Namespace Integracion_Contable
''' <summary>
''' Lista lo que no tiene cuenta contable (columnas NUMERO y DESCRIPCION, tabla "dt" de
''' VerificaCuentasContables) y pregunta si la integración sigue: Si devuelve Yes, No o cerrar
''' devuelve Cancel.
''' </summary>
Public Class frmConfirmaIntegracion

    ''' <summary>La tabla que se va a mostrar, cuando el llamador la entrega antes de MakeStyleSaldo.</summary>
    Public dtSaldo As DataTable

    ''' <summary>Arma el estilo de la grilla para la tabla de NUMERO y DESCRIPCION.</summary>
    Public Sub MakeStyleSaldo()
        Dim TS1 As New DataGridTableStyle
        TS1.MappingName = If(dtSaldo Is Nothing, "dt", dtSaldo.TableName)
        TS1.AlternatingBackColor = System.Drawing.Color.LightGray
        TS1.AllowSorting = False
        TS1.ReadOnly = True
        Dim TextoColumna As New DataGridTextBoxColumn
        TextoColumna.MappingName = "NUMERO"
        TextoColumna.HeaderText = "Número"
        TextoColumna.Width = 100
        TS1.GridColumnStyles.Add(TextoColumna)
        Dim TextoColumna2 As New DataGridTextBoxColumn
        TextoColumna2.MappingName = "DESCRIPCION"
        TextoColumna2.HeaderText = "Descripción"
        TextoColumna2.Width = 290
        TS1.GridColumnStyles.Add(TextoColumna2)
        TS1.SelectionBackColor = System.Drawing.Color.SteelBlue
        dgSaldo.TableStyles.Clear()
        dgSaldo.TableStyles.Add(TS1)
    End Sub

End Class
End Namespace
