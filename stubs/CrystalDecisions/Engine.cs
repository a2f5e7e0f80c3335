// Stand-in for the report engine's documents (CrystalDecisions.CrystalReports.Engine): a report
// keeps the DataSet given to SetDataSource for the viewer; it reads no report design file.
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class ReportDocument : Component
    {
        private readonly ReportDefinition definicion = new ReportDefinition();

        internal DataSet Datos { get; private set; }

        public ReportDefinition ReportDefinition
        {
            get { return definicion; }
        }

        public void SetDataSource(DataSet dataSet)
        {
            Datos = dataSet;
        }
    }

    public class ReportClass : ReportDocument
    {
        public virtual string ResourceName { get; set; }
        public virtual bool NewGenerator { get; set; }
        public virtual string FullResourceName { get; set; }
    }

    public class ReportDefinition
    {
        private readonly SectionCollection secciones = new SectionCollection();

        public SectionCollection Sections
        {
            get { return secciones; }
        }
    }

    // With no design file there is no fixed list: a section is made the first time its index is asked for.
    public class SectionCollection
    {
        private readonly List<Section> lista = new List<Section>();

        public Section this[int index]
        {
            get
            {
                while (lista.Count <= index) lista.Add(new Section());
                return lista[index];
            }
        }
    }

    public class Section
    {
    }
}
