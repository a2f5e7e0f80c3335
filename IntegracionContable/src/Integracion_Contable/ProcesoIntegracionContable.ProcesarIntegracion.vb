' Runs the accounting integration for the areas the user has ticked on this form and keeps a
' running text log of the results in label4. ProcesarIntegracion reads the checkbox and
' radio-button choices and resolves a module code for most areas through
' sentFuncion.Validar_Tabla. It passes that code, the Principal company, user, branch and decimal
' settings, the shared filter strings and the form's dates to the matching welriTix method. Each
' method returns a string that is appended to the log. The class fields CodModulo and tipo are
' shared by all the area blocks, and the field dt is rebuilt by MakeTable or MakeTableCaja.
Option Strict Off
Imports System.Data.SqlClient

Namespace Integracion_Contable
Partial Public Class ProcesoIntegracionContable
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each append to label4 in ProcesarIntegracion raises TextChanged, and the empty body means
    ''' those appends trigger no other work.
    ''' </summary>
    Private Sub label4_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles label4.TextChanged

    End Sub

    ''' <summary>
    ''' Replaces the shared dt field with a new table named "dt", so rows held by the previous table
    ''' are no longer reachable through the field.
    ''' </summary>
    Private Sub MakeTable()

        dt = New DataTable("dt")
        dt.Clear()
        Dim myStringColumn As New DataColumn("NUMERO", GetType(System.String))
        Dim myStringColumn1 As New DataColumn("DESCRIPCION", GetType(System.String))

        ' The Add order fixes the column positions: NUMERO is index 0 and DESCRIPCION is index 1,
        ' for any code that reads the columns by position.
        dt.Columns.Add(myStringColumn)
        dt.Columns.Add(myStringColumn1)

    End Sub

    ''' <summary>
    ''' Builds the same two columns as MakeTable and adds OBSERVACION as a third string column at
    ''' index 2.
    ''' </summary>
    Private Sub MakeTableCaja()

        dt = New DataTable("dt")
        dt.Clear()
        Dim myStringColumn As New DataColumn("NUMERO", GetType(System.String))
        Dim myStringColumn1 As New DataColumn("DESCRIPCION", GetType(System.String))
        Dim myStringColumn2 As New DataColumn("OBSERVACION", GetType(System.String))

        ' NUMERO at 0, DESCRIPCION at 1 and OBSERVACION at 2 match the two-column layout of
        ' MakeTable for the first two positions.
        dt.Columns.Add(myStringColumn)
        dt.Columns.Add(myStringColumn1)
        dt.Columns.Add(myStringColumn2)

    End Sub

    ''' <summary>
    ''' Runs every checked area in this fixed order on the UI thread and appends each result to
    ''' label4. An exception ends the run at the failing area and skips every later area. The Catch
    ''' restores the form and shows the error message, and the log stops where the failure happened.
    ''' </summary>
    Public Sub ProcesarIntegracion()

        ' Every area call sits inside one Try, so the form can always be re-enabled, whether the
        ' run finishes or one call throws.
        Try

            ' The old log is cleared and Refresh repaints before the long, blocking calls start,
            ' so the empty label appears before the UI thread stops painting.
            label4.Text = ""
            Me.Refresh()
            ' Disabling the form blocks clicks and changes to the options while the calls run.
            ' Both the success path and the Catch turn it back on.
            Me.Enabled = False
            Me.Cursor = Cursors.WaitCursor

            ' Now is joined to the text through implicit string conversion, so the start time
            ' appears in the current culture's date and time format.
            label4.Text = label4.Text & "Inicio " & Now & vbCrLf
            ' Each area block follows the same pattern. It writes a header line, appends the
            ' string the area method returns, then writes a "****" separator line.
            If CheckBox1.Checked Then
                'Compras - Stock
                label4.Text = label4.Text & "Compras - Stock" & vbCrLf
                ' No vbCrLf follows this result, unlike the proveedores block. Unless the returned
                ' text ends in a line break, the "****" separator shares its last line.
                label4.Text = label4.Text & welriTix.ComprasStockUltimo(Principal.EmpCodigo, Principal.UsuCodigo, Principal.CANDECIMALESIMPORTE, condiciones, Principal.SucCodigo)
                label4.Text = label4.Text & "****" & vbCrLf
            End If
            If CheckBox2.Checked Then
                'Compras - Proveedores
                label4.Text = label4.Text & "Compras - Proveedores" & vbCrLf
                ' The result gets its own trailing line break before the separator.
                label4.Text = label4.Text & welriTix.ComprasProveedores(Principal.EmpCodigo, Principal.UsuCodigo, Principal.CANDECIMALESIMPORTE, condiciones, Principal.SucCodigo) & vbCrLf
                label4.Text = label4.Text & "****" & vbCrLf
            End If
            If CheckBox3.Checked Then
                'Ventas - Stock - Forma de Cobro
                label4.Text = label4.Text & "Ventas - Stock - Forma de Cobro" & vbCrLf
                ' This call takes the Fecha1/Fecha2 text range twice, plus fixed empty strings and
                ' 99, and gets neither condiciones nor SucCodigo. Val(TextBox5.Tag) reads the
                ' tag's leading number: a tag of "12abc" gives 12, and a tag with no leading
                ' digits gives 0.
                label4.Text = label4.Text & welriTix.VentasStockFormaCobro(Principal.EmpCodigo, Principal.UsuCodigo, Principal.CANDECIMALESIMPORTE, Val(TextBox5.Tag), Fecha1.Text, Fecha2.Text, "", "", 99, "", "", Fecha1.Text, Fecha2.Text) & vbCrLf
                label4.Text = label4.Text & "****" & vbCrLf

            End If
            If CheckBox4.Checked Then
                'Ventas - Clientes
                label4.Text = label4.Text & "Ventas - Clientes" & vbCrLf
                ' The argument list differs from the blocks above: the TextBox5 tag value is the
                ' third argument and no decimals setting is passed.
                label4.Text = label4.Text & (welriTix.VentasClientes(Principal.EmpCodigo, Principal.UsuCodigo, Val(TextBox5.Tag), condiciones, Principal.SucCodigo) & vbCrLf)
                label4.Text = label4.Text & "****" & vbCrLf
            End If

            If CheckBox5.Checked Then
                'Costos de Ventas

                label4.Text = label4.Text & "Costos de Ventas" & vbCrLf
                ' Validar_Tabla gets a column, a table, a search column and the literal
                ' description plus the company. Its result is held in the CodModulo field for the
                ' welriTix call in this block only.
                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Costos de Ventas", Principal.EmpCodigo)

                ' If neither RadioButton1 nor RadioButton2 is checked, no cost method runs, but
                ' the header and the separator are still logged.
                If RadioButton1.Checked = True Then
                    label4.Text = label4.Text & (welriTix.CostosDeVentasDiario(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones) & vbCrLf)
                ElseIf RadioButton2.Checked = True Then
                    label4.Text = label4.Text & (welriTix.CostosDeVentas(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones) & vbCrLf)
                End If

                label4.Text = label4.Text & "****" & vbCrLf
                ' Resetting CodModulo to 0 after each block leaves the field at 0 between blocks
                ' and after the run.
                CodModulo = 0

            End If
            If CheckBox6.Checked Then
                'Cobros a CLientes
                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Cobros a Clientes", Principal.EmpCodigo)

                ' tipo is not a local variable. If neither radio button here is checked, the call
                ' gets whatever value tipo last held, from an earlier block or an earlier run.
                If RadioButton5.Checked = True Then
                    tipo = 1
                Else
                    If RadioButton6.Checked = True Then
                        tipo = 2
                    End If
                End If

                label4.Text = label4.Text & "Cobros a Clientes" & vbCrLf

                ' No vbCrLf is appended after this result, so the separator that follows starts
                ' right after the returned text.
                label4.Text = label4.Text & (welriTix.CobrosAClientesCaja(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, tipo))

                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            If CheckBox7.Checked Then
                'Devoluciones de Ventas

                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Devoluciones de Ventas", Principal.EmpCodigo)

                If RadioButton9.Checked = True Then
                    tipo = 1
                Else
                    If RadioButton10.Checked = True Then
                        tipo = 2
                    End If
                End If

                label4.Text = label4.Text & "Devoluciones de Ventas" & vbCrLf

                label4.Text = label4.Text & (welriTix.DevolucionesDeVentas(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, tipo) & vbCrLf)

                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            ' Blocks run in the order they appear in the code, not by checkbox number, so deposits
            ' (CheckBox9) run before cheques (CheckBox8).
            If CheckBox9.Checked Then
                '/////////BANCOS 

                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Depósitos", Principal.EmpCodigo)

                If RadioButton13.Checked = True Then
                    tipo = 1
                Else
                    If RadioButton14.Checked = True Then
                        tipo = 2
                    End If
                End If

                ' The header text and the "Depósitos" lookup description are separate literals.
                ' Changing one does not change the other.
                label4.Text = label4.Text & "Bancos - Dépositos" & vbCrLf

                label4.Text = label4.Text & (welriTix.Depositos(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, tipo))

                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            If CheckBox8.Checked Then
                '/////////BANCOS 

                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Cheques", Principal.EmpCodigo)
                ' Same two-way mapping as the other Caja and bank blocks: RadioButton7 gives tipo
                ' 1 and RadioButton8 gives tipo 2.
                If RadioButton7.Checked = True Then
                    tipo = 1
                Else
                    If RadioButton8.Checked = True Then
                        tipo = 2
                    End If
                End If

                label4.Text = label4.Text & "Bancos - Cheques" & vbCrLf

                label4.Text = label4.Text & (welriTix.Cheques(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, tipo) & vbCrLf)

                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If

            ' This block writes no header line and never assigns tipo. The call gets the tipo
            ' value last set by an earlier block or run, and also receives condicionesNotaCredito
            ' as an extra filter.
            If CheckBox10.Checked Then
                'pagos a proveedor

                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Pagos a Proveedores", Principal.EmpCodigo)

                label4.Text = label4.Text & (welriTix.PagosAProveedoresCaja(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, condicionesNotaCredito, tipo) & vbCrLf)

                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            ' Devoluciones de compras passes no tipo at all, so its radio state does not matter
            ' here.
            If CheckBox11.Checked Then
                ' devolucion de compras

                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Devoluciones de Compras", Principal.EmpCodigo)

                label4.Text = label4.Text & "Devoluciones de Compras" & vbCrLf

                label4.Text = label4.Text & (welriTix.DevolucionesDeCompras(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones) & vbCrLf)

                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            ' The exchange-difference variant is chosen by RadioButton3. Any other state falls
            ' into the monthly branch.
            If CheckBox12.Checked Then
                'Diferencia de cambio
                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Diferencia de Cambio", Principal.EmpCodigo)
                label4.Text = label4.Text & "Diferencia de Cambio" & vbCrLf
                If RadioButton3.Checked = True Then
                    label4.Text = label4.Text & (welriTix.DiferenciaCambioCompraProv(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, condiciones, Principal.SucCodigo))
                Else
                    ' Setting RadioButton4 makes the screen show the monthly option that the Else
                    ' branch actually runs, even when neither option was selected before.
                    RadioButton4.Checked = True
                    label4.Text = label4.Text & (welriTix.DiferenciaCambioMES(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, condiciones, Principal.SucCodigo))
                End If
                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            If CheckBox13.Checked Then
                ' Retenciones
                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Retenciones", Principal.EmpCodigo)

                ' Three-way choice: the first checked button of 15, 16 and 17 sets tipo to 1, 2 or
                ' 3. If none is checked, tipo keeps its previous value.
                If RadioButton15.Checked = True Then
                    tipo = 1
                ElseIf RadioButton16.Checked = True Then
                    tipo = 2
                ElseIf RadioButton17.Checked = True Then
                    tipo = 3
                End If
                label4.Text = label4.Text & "Retenciones" & vbCrLf
                ' Retenciones takes Fecha2.FechaCadena as a cutoff date and, unlike most blocks,
                ' gets no TextBox5 tag value.
                label4.Text = label4.Text & (welriTix.Retenciones(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, condiciones, tipo, Fecha2.FechaCadena) & vbCrLf)
                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            If CheckBox18.Checked Then
                ' Ajustes
                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Ajustes", Principal.EmpCodigo)

                If RadioButton18.Checked = True Then
                    tipo = 1
                ElseIf RadioButton19.Checked = True Then
                    tipo = 2
                ElseIf RadioButton20.Checked = True Then
                    tipo = 3
                End If
                label4.Text = label4.Text & "Ajustes" & vbCrLf
                ' Ajustes gets both the TextBox5 tag value and Fecha2.FechaCadena after tipo.
                label4.Text = label4.Text & (welriTix.Ajustes(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, tipo, Fecha2.FechaCadena) & vbCrLf)
                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            If CheckBox14.Checked Then
                ' Orden de Produccion de Balanceados
                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Orden de Producción de Balanceados", Principal.EmpCodigo)

                ' The production-order blocks share the same three-way radio pattern, each with
                ' its own group of buttons and its own Validar_Tabla description.
                If RadioButton21.Checked = True Then
                    tipo = 1
                ElseIf RadioButton22.Checked = True Then
                    tipo = 2
                ElseIf RadioButton23.Checked = True Then
                    tipo = 3
                End If

                label4.Text = label4.Text & "Orden de Producción de Balanceados" & vbCrLf
                label4.Text = label4.Text & (welriTix.OrdenProduccionBalanceados(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, tipo, Fecha2.FechaCadena) & vbCrLf)
                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            If CheckBox15.Checked Then
                ' Orden de Produccion de Derivados
                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Orden de Producción de Derivados", Principal.EmpCodigo)

                If RadioButton24.Checked = True Then
                    tipo = 1
                ElseIf RadioButton25.Checked = True Then
                    tipo = 2
                ElseIf RadioButton26.Checked = True Then
                    tipo = 3
                End If

                label4.Text = label4.Text & "Orden de Producción de Derivados" & vbCrLf
                label4.Text = label4.Text & (welriTix.OrdenProduccionDerivados(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, tipo, Fecha2.FechaCadena) & vbCrLf)
                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            If CheckBox16.Checked Then
                ' Orden de Produccion de Fabrica
                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Orden de Producción Fabrica", Principal.EmpCodigo)

                If RadioButton27.Checked = True Then
                    tipo = 1
                ElseIf RadioButton28.Checked = True Then
                    tipo = 2
                ElseIf RadioButton29.Checked = True Then
                    tipo = 3
                End If

                label4.Text = label4.Text & "Orden de Producción de Fábrica" & vbCrLf
                label4.Text = label4.Text & (welriTix.OrdenProduccionFabrica(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, tipo, Fecha2.FechaCadena) & vbCrLf)
                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            If CheckBox17.Checked Then
                ' Orden de Elaboracion de Cocinados
                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Orden de Elaboracion de Cocinados", Principal.EmpCodigo)

                If RadioButton30.Checked = True Then
                    tipo = 1
                ElseIf RadioButton31.Checked = True Then
                    tipo = 2
                ElseIf RadioButton32.Checked = True Then
                    tipo = 3
                End If

                label4.Text = label4.Text & "Orden de Producción de Cocinados" & vbCrLf
                label4.Text = label4.Text & (welriTix.OrdenProduccionCocinados(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, tipo, Fecha2.FechaCadena) & vbCrLf)
                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            If CheckBox19.Checked Then
                'PRODUCCION DE MATADERO
                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Producción de Matadero", Principal.EmpCodigo)

                If RadioButton33.Checked = True Then
                    tipo = 1
                ElseIf RadioButton34.Checked = True Then
                    tipo = 2
                ElseIf RadioButton35.Checked = True Then
                    tipo = 3
                End If

                label4.Text = label4.Text & "Producción de Matadero" & vbCrLf
                label4.Text = label4.Text & (welriTix.ProduccionMatadero(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, tipo, Fecha2.FechaCadena) & vbCrLf)

                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            If CheckBox20.Checked Then
                'GRASERIA
                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Producción de Graseria", Principal.EmpCodigo)

                If RadioButton36.Checked = True Then
                    tipo = 1
                ElseIf RadioButton37.Checked = True Then
                    tipo = 2
                ElseIf RadioButton38.Checked = True Then
                    tipo = 3
                End If

                label4.Text = label4.Text & "Producción de Graseria" & vbCrLf
                label4.Text = label4.Text & (welriTix.ProduccionGraseria(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, tipo, Fecha2.FechaCadena) & vbCrLf)

                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            If CheckBox21.Checked Then
                'Transferencias
                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Transferencias de Productos", Principal.EmpCodigo)

                ' The mapping is not in button order. RadioButton40 gives 4 and RadioButton39
                ' gives 3, and the ElseIf chain stops at the first checked button.
                If RadioButton11.Checked = True Then
                    tipo = 1
                ElseIf RadioButton12.Checked = True Then
                    tipo = 2
                ElseIf RadioButton40.Checked = True Then
                    tipo = 4
                ElseIf RadioButton39.Checked = True Then
                    tipo = 3
                ElseIf RadioButton41.Checked = True Then
                    tipo = 5
                End If

                label4.Text = label4.Text & "Transferencia de Productos" & vbCrLf
                ' This block passes condicionesTransferenciasProduccion as an extra filter, and
                ' its result gets no trailing line break before the separator.
                label4.Text = label4.Text & (welriTix.TrProduccionPollito(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, tipo, Fecha2.FechaCadena, condicionesTransferenciasProduccion))

                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            If CheckBox22.Checked Then

                ' No header comment marks this block, but it follows the same lookup, tipo, log
                ' and reset steps as the production blocks.
                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Producción Pollitos", Principal.EmpCodigo)

                If RadioButton42.Checked = True Then
                    tipo = 1
                ElseIf RadioButton43.Checked = True Then
                    tipo = 2
                ElseIf RadioButton44.Checked = True Then
                    tipo = 3
                End If

                label4.Text = label4.Text & "Producción Pollitos" & vbCrLf

                ' Here the method result and vbCrLf are concatenated without parentheses, which
                ' gives the same string as the parenthesized form in the other blocks.
                label4.Text = label4.Text & welriTix.ProduccionPollitos(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, tipo, Fecha2.FechaCadena) & vbCrLf

                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            If CheckBox23.Checked Then

                ' The lookup uses "Aplicaciones de Pagos", while the logged header reads
                ' "Aplicación de Pagos a Proveedores".
                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Aplicaciones de Pagos", Principal.EmpCodigo)

                label4.Text = label4.Text & "Aplicación de Pagos a Proveedores" & vbCrLf

                ' Like the Caja payments block, this passes condicionesNotaCredito, but it takes
                ' no tipo.
                label4.Text = label4.Text & (welriTix.PagosAProveedoresAplicacion(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, condicionesNotaCredito) & vbCrLf)

                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            If CheckBox24.Checked Then

                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Aplicaciones de Cobros", Principal.EmpCodigo)

                ' RadioButton46 maps to tipo 1 and RadioButton45 to tipo 2, the reverse of their
                ' numbering.
                If RadioButton46.Checked = True Then
                    tipo = 1
                Else
                    If RadioButton45.Checked = True Then
                        tipo = 2
                    End If
                End If

                ' This header is the same text CheckBox6 writes, so with both areas ticked the log
                ' shows "Cobros a Clientes" twice.
                label4.Text = label4.Text & "Cobros a Clientes" & vbCrLf
                label4.Text = label4.Text & (welriTix.CobrosAClientesAplicacion(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, tipo))

                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            If CheckBox25.Checked Then
                'Transferencias De Cajas
                CodModulo = sentFuncion.Validar_Tabla("CODMODULO", "MODULOS", "DESMODULO", "Transferencias De Cajas", Principal.EmpCodigo)

                ' This block reads the same RadioButton46/45 pair as the CheckBox24 block, so both
                ' blocks get the same tipo for one run.
                If RadioButton46.Checked = True Then
                    tipo = 1
                Else
                    If RadioButton45.Checked = True Then
                        tipo = 2
                    End If
                End If

                label4.Text = label4.Text & "Transferencias De Cajas" & vbCrLf

                label4.Text = label4.Text & (welriTix.TransferenciaCaja(Principal.EmpCodigo, Principal.UsuCodigo, CodModulo, Principal.CANDECIMALESIMPORTE, codMonedaPrincipal, Principal.SucCodigo, Val(TextBox5.Tag), condiciones, tipo))

                label4.Text = label4.Text & "****" & vbCrLf
                CodModulo = 0

            End If
            '/////////////////////////////////////

            label4.Text = vbCrLf & label4.Text & "Fin " & Now & vbCrLf

            ' Reached only when every ticked area returned without throwing. This undoes the
            ' disabled state and wait cursor set at the start.
            Me.Enabled = True
            Me.Cursor = Cursors.Default

        Catch ex As Exception

            ' On any exception from a lookup or an area method, the form is restored the same way
            ' as on success before the message is shown.
            Me.Enabled = True
            Me.Cursor = Cursors.Default
            ' Only ex.Message is shown. label4 keeps the log written so far, with no "Fin" line,
            ' which shows the area where the run stopped.
            MsgBox(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' The button only delegates to Limpiar2 and takes no part in the integration run.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Limpiar2()

    End Sub

End Class
End Namespace
