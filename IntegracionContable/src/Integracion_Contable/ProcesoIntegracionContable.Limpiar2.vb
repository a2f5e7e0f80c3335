' Resets the integration form to its default state. Limpiar2 clears the date, text and label
' fields, unchecks all 25 checkboxes and checks sixteen radio buttons. It then reloads the
' company's priority-1 cost center into TextBox5 and Label1, and looks up the principal currency
' code for EmpCodigo.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports Reportes.ModulosListar
Namespace Integracion_Contable
Partial Public Class ProcesoIntegracionContable
    Inherits System.Windows.Forms.Form

#Region "Variables"

    Public Sub Limpiar2()
        Fecha1.Text = ""
        ' Fecha1 is emptied through both Text and ResetText, so no earlier date is left behind.
        Fecha1.ResetText()
        Fecha2.ResetText()
        ' After the reset, Fecha2 holds today's date in the current culture's short date format.
        Fecha2.Text = Now.ToShortDateString
        ' These are cleared first and then refilled by the cost-center lookup at the end of the
        ' method.
        TextBox5.Text = ""
        Label1.Text = ""

        label4.Text = ""
        CheckBox1.Checked = False
        CheckBox2.Checked = False
        CheckBox3.Checked = False
        CheckBox4.Checked = False
        CheckBox5.Checked = False
        CheckBox6.Checked = False
        CheckBox7.Checked = False
        CheckBox8.Checked = False
        CheckBox9.Checked = False
        CheckBox10.Checked = False
        CheckBox11.Checked = False
        CheckBox12.Checked = False
        CheckBox13.Checked = False
        CheckBox14.Checked = False
        CheckBox15.Checked = False
        CheckBox16.Checked = False
        CheckBox17.Checked = False
        CheckBox18.Checked = False
        CheckBox19.Checked = False
        CheckBox20.Checked = False
        CheckBox21.Checked = False
        CheckBox22.Checked = False
        CheckBox23.Checked = False
        CheckBox24.Checked = False
        CheckBox25.Checked = False
        ' In WinForms, checking a RadioButton unchecks the others in the same container, so each
        ' line selects one default option.
        RadioButton2.Checked = True
        RadioButton4.Checked = True
        RadioButton6.Checked = True
        RadioButton7.Checked = True
        RadioButton10.Checked = True
        RadioButton14.Checked = True
        RadioButton15.Checked = True
        RadioButton20.Checked = True
        RadioButton23.Checked = True
        RadioButton26.Checked = True
        RadioButton29.Checked = True
        RadioButton32.Checked = True
        RadioButton35.Checked = True
        RadioButton38.Checked = True
        RadioButton41.Checked = True
        RadioButton44.Checked = True

        '.............................................
        TextBox5.Tag = Principal.funcion.Maximo("CODCENTRO", "CENTROCOSTO WHERE PRIORIDAD = 1 AND CODEMPRESA = " & EmpCodigo & " ")
        ' Val turns the code stored in the Tag into a number used as the CODCENTRO key.
        TextBox5.Text = Principal.funcion.Descripcion_Tabla("NUMCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), EmpCodigo)
        ' This uses the same key as the line above, so the description stays paired with the
        ' number shown in TextBox5.
        Label1.Text = Principal.funcion.Descripcion_Tabla("DESCENTRO", "CENTROCOSTO", "CODCENTRO", Val(TextBox5.Tag), EmpCodigo)
        '.............................................
        codMonedaPrincipal = sentFuncion.Validar_Tabla("CODMONEDA", "MONEDA", "NUMMONEDA", MONEDA1, EmpCodigo)

    End Sub

#End Region
End Class
End Namespace
