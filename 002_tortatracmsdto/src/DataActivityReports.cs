/*
 * Request and response contracts for the activity report call, which picks one of several report
 * kinds by ReportType and bounds it by a look-back window. The constructor gives every field a
 * default, so any field the caller leaves out keeps that value. The finished report comes back as
 * a single string on the response.
 */
using System.Runtime.Serialization;

using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
	[DataContract]
	[Api("Returns one of several activity reports for the specificed period and callsign.")]
	[Route("/activity/report")]
	public class ActivityReport : WebServiceRequest
	{
		/// <summary>
		/// Which other fields matter depends on this value. The per-type limits of 365 or 21 days
		/// and the Callsign requirement in the description are not checked in this class.
		/// </summary>
		[DataMember(Order = 1)]
		[ApiMember(Name = "ReportType", DataType = "ActivityReportType", IsRequired = true, Description = "Report Type:\r\n  SystemSummary - requires HistoryDays > 0 and no more than 365.\r\n  GatewaySummary - requires Callsign, HistoryDays > 0 and no more than 365.\r\n  SystemActivity - requires HistoryDays > 0 and no more than 21.\r\n  GatewayActivity - requires Callsign, HistoryDays > 0 and no more than 21.\r\n  GatewayFrequency - requires ServiceCodes.\r\n  UserActivity - requires Callsign, HistoryDays > 0 and no more than 21.", ParameterType = "query")]
		public ActivityReportType ReportType { get; set; }

		[DataMember(Order = 2)]
		[ApiMember(Name = "HistoryDays", DataType = "integer", IsRequired = false, Description = "Number of days of history to include (default: 1)", ParameterType = "query")]
		public int HistoryDays { get; set; }

		/// <summary>
		/// Defaults to 0, so a request that omits both history fields asks for 1 day and 0 hours.
		/// </summary>
		[DataMember(Order = 3)]
		[ApiMember(Name = "HistoryHours", DataType = "integer", IsRequired = false, Description = "Number of hours of history to include (default: 0)", ParameterType = "query")]
		public int HistoryHours { get; set; }

		/// <summary>
		/// Marked as required but defaults to an empty string, because only the gateway and user
		/// report types use it.
		/// </summary>
		[DataMember(Order = 4)]
		[ApiMember(Name = "Callsign", DataType = "string", IsRequired = true, Description = "Station Callsign (required sometimes)", ParameterType = "query")]
		public string Callsign { get; set; }

		/// <summary>
		/// A single string even when several codes are meant, so how multiple codes are separated
		/// is left to the handler.
		/// </summary>
		[DataMember(Order = 5)]
		[ApiMember(Name = "ServiceCodes", DataType = "string", IsRequired = false, Description = "One or more service codes (default: PUBLIC)", ParameterType = "query")]
		public string ServiceCodes { get; set; }

		[DataMember(Order = 6)]
		[ApiMember(Name = "MarsReport", DataType = "boolean", IsRequired = false, Description = "True to produce MARS version of reports (default: False)", ParameterType = "query")]
		public bool MarsReport { get; set; }


		// Constructor
		public ActivityReport()
		{
			// SystemSummary needs no Callsign, so a request with no parameters asks for a one-day
			// system summary.
			ReportType = ActivityReportType.SystemSummary;
			HistoryDays = 1;
			HistoryHours = 0;
			Callsign = string.Empty;
			ServiceCodes = "PUBLIC";
			MarsReport = false;
		}
	}


	[DataContract]
	public class ActivityReportResponse : WebServiceResponse
	{
		/// <summary>
		/// The whole report as one preformatted string.
		/// </summary>
		[DataMember(Order = 1)]
		public string Report { get; set; }
	}
}
