// Stand-in for the report engine's viewer control (CrystalDecisions.Windows.Forms): it shows the
// data the report was given, one tab per table and each table in a read-only grid, with the
// columns that hold no value hidden.
using System;
using System.Data;
using System.Windows.Forms;
using CrystalDecisions.CrystalReports.Engine;

namespace CrystalDecisions.Windows.Forms
{
    public class CrystalReportViewer : UserControl
    {
        private readonly TabControl hojas = new TabControl();
        private object origen;

        public CrystalReportViewer()
        {
            hojas.Dock = DockStyle.Fill;
            Controls.Add(hojas);
        }

        public bool DisplayGroupTree { get; set; }
        public bool DisplayStatusbar { get; set; }
        public bool DisplayToolbar { get; set; }

        public object ReportSource
        {
            get { return origen; }
            set
            {
                origen = value;
                hojas.TabPages.Clear();
                ReportDocument informe = value as ReportDocument;
                if (informe == null || informe.Datos == null) return;
                foreach (DataTable tabla in informe.Datos.Tables)
                {
                    DataGridView grilla = new DataGridView();
                    grilla.Dock = DockStyle.Fill;
                    grilla.ReadOnly = true;
                    grilla.AllowUserToAddRows = false;
                    grilla.DataBindingComplete += OcultarVacias;
                    TabPage hoja = new TabPage(tabla.TableName);
                    hoja.Name = tabla.TableName;
                    hoja.Controls.Add(grilla);
                    hojas.TabPages.Add(hoja);
                    // Its own binding context binds the grid also while its tab is not shown.
                    grilla.BindingContext = new BindingContext();
                    grilla.DataSource = tabla;
                }
            }
        }

        private static void OcultarVacias(object sender, DataGridViewBindingCompleteEventArgs e)
        {
            DataGridView grilla = (DataGridView)sender;
            DataTable tabla = (DataTable)grilla.DataSource;
            foreach (DataGridViewColumn columna in grilla.Columns)
            {
                bool conValor = false;
                foreach (DataRow fila in tabla.Rows)
                    if (!Convert.IsDBNull(fila[columna.DataPropertyName])) { conValor = true; break; }
                columna.Visible = conValor;
            }
        }
    }
}
