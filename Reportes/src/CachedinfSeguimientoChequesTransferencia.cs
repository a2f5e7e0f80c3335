using System;

using CrystalDecisions.CrystalReports.Engine;
using CrystalDecisions.Shared;
using CrystalDecisions.ReportSource;


namespace Reportes
{
 /// <summary>
 /// Summary description for 
 ///    Report Source Adapter class for the infSeguimientoChequesTransferencia.rpt reports.
 ///</summary>
[global::System.Drawing.ToolboxBitmap(typeof(CrystalDecisions.Shared.ExportOptions), "report.bmp")]
public class CachedinfSeguimientoChequesTransferencia : System.ComponentModel.Component, ICachedReport
{
	public CachedinfSeguimientoChequesTransferencia()
	{
	}
	public virtual bool IsCacheable
	{
		// reports are always cacheable
        get { return true; }
        // The setter is empty, so the report stays cacheable whatever is assigned.
        set { }
	}
	public virtual bool ShareDBLogonInfo
	{
		// don't share db logon info for Report Source reports
		// Users must logon before calling SetDataSource.
        get { return false; }
		set {}
	}
	public virtual TimeSpan CacheTimeOut
	{
        get { return CachedReportConstants.DEFAULT_TIMEOUT; }
        set { }
	}
	public virtual ReportDocument CreateReport()
	{
		// A new report object is built on every call; CreateReport never reuses an earlier one.
		infSeguimientoChequesTransferencia rpt = new infSeguimientoChequesTransferencia();
		// The report takes this component's Site, so it is placed in the same container as the
		// adapter.
		rpt.Site = this.Site;

		return rpt;
	}
	public virtual string GetCustomizedCacheKey(RequestContext request)
	{
		// A null key means no custom cache key is supplied for this request.
		return null;
	}
}
}
