/*
 * Wraps the infSeguimientoChequesTransferencia.rpt layout as a typed Crystal Reports document and
 * gives its sections by position. The name and generator properties return constants and ignore
 * writes. CachedinfSeguimientoChequesTransferencia builds this class in CreateReport and copies
 * its own Site onto the new report. Warning 1591 is turned off for the file and turned back on at
 * its end, because the public members have no XML comments.
 */
#pragma warning disable 1591

namespace Reportes {
    
    
    /// <summary>
    /// Summary description for infSeguimientoChequesTransferencia.
    ///</summary>
    public class infSeguimientoChequesTransferencia : global::CrystalDecisions.CrystalReports.Engine.ReportClass {
        
        /// <summary>
        /// The constructor adds nothing to the base; the report layout comes from the resource
        /// named in the properties below.
        /// </summary>
        public infSeguimientoChequesTransferencia() {
        }
        
        public override string ResourceName {
            get {
                // This is the bare file name; FullResourceName adds the namespace to it, so a
                // rename of the .rpt file or the namespace must change both strings together.
                return "infSeguimientoChequesTransferencia.rpt";
            }
            set {
                // do nothing. We don't allow users to change the resource name.
            }
        }
        
        public override bool NewGenerator {
            get {
                // The getter always returns true, and the setter throws away any value given to
                // it.
                return true;
            }
            set {
                // do nothing. We don't allow users to change the generator setting.
            }
        }
        
        public override string FullResourceName {
            get {
                // The string must equal the embedded resource's full name, that is the namespace
                // Reportes, a dot and the .rpt file name.
                return "Reportes.infSeguimientoChequesTransferencia.rpt";
            }
            set {
                // do nothing. We don't allow users to change the resource name.
            }
        }
        
        [
        global::System.ComponentModel.Browsable(false),
        global::System.ComponentModel.DesignerSerializationVisibility(global::System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        public global::CrystalDecisions.CrystalReports.Engine.Section Section1 {
            // Each accessor reads ReportDefinition.Sections by a fixed index, so adding or
            // reordering sections in the .rpt shifts what every property returns.
            get {
                return this.ReportDefinition.Sections[0];
            }
        }
        
        [
        global::System.ComponentModel.Browsable(false),
        global::System.ComponentModel.DesignerSerializationVisibility(global::System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        public global::CrystalDecisions.CrystalReports.Engine.Section Section2 {
            get {
                return this.ReportDefinition.Sections[1];
            }
        }
        
        [
        global::System.ComponentModel.Browsable(false),
        global::System.ComponentModel.DesignerSerializationVisibility(global::System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        public global::CrystalDecisions.CrystalReports.Engine.Section Section8 {
            get {
                // The names don't follow the index order: Section8 is index 2 and comes before
                // Section3, which is index 3.
                return this.ReportDefinition.Sections[2];
            }
        }
        
        [
        global::System.ComponentModel.Browsable(false),
        global::System.ComponentModel.DesignerSerializationVisibility(global::System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        public global::CrystalDecisions.CrystalReports.Engine.Section Section3 {
            get {
                return this.ReportDefinition.Sections[3];
            }
        }
        
        [
        global::System.ComponentModel.Browsable(false),
        global::System.ComponentModel.DesignerSerializationVisibility(global::System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        public global::CrystalDecisions.CrystalReports.Engine.Section Section9 {
            get {
                return this.ReportDefinition.Sections[4];
            }
        }
        
        [
        global::System.ComponentModel.Browsable(false),
        global::System.ComponentModel.DesignerSerializationVisibility(global::System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        public global::CrystalDecisions.CrystalReports.Engine.Section Section4 {
            get {
                return this.ReportDefinition.Sections[5];
            }
        }
        
        [
        global::System.ComponentModel.Browsable(false),
        global::System.ComponentModel.DesignerSerializationVisibility(global::System.ComponentModel.DesignerSerializationVisibility.Hidden)]
        public global::CrystalDecisions.CrystalReports.Engine.Section Section5 {
            get {
                // This is the highest index used, so the layout needs at least seven sections.
                return this.ReportDefinition.Sections[6];
            }
        }
    }

}
#pragma warning restore 1591
