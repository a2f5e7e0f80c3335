using System;

using CrystalDecisions.CrystalReports.Engine;
using CrystalDecisions.Shared;
using CrystalDecisions.ReportSource;


namespace Reportes
{
 /// <summary>
 /// Summary description for 
 ///    Report Source Adapter class for the infSeguimientoChequesNetel.rpt reports.
 ///</summary>
[global::System.Drawing.ToolboxBitmap(typeof(CrystalDecisions.Shared.ExportOptions), "report.bmp")]
public class CachedinfSeguimientoChequesNetel : System.ComponentModel.Component, ICachedReport
{
	public CachedinfSeguimientoChequesNetel()
	{
	}
	public virtual bool IsCacheable
	{
		// reports are always cacheable
        get { return true; }
        // The setter ignores its value, so caching cannot be turned off from outside.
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
		// Copies this component's Site onto each new report so it shares the same container; each
		// call returns a fresh instance.
		infSeguimientoChequesNetel rpt = new infSeguimientoChequesNetel();
		rpt.Site = this.Site;

		return rpt;
	}
	public virtual string GetCustomizedCacheKey(RequestContext request)
	{
		// Always null, so no customized cache key is supplied for any request.
		return null;
	}
}
}
