/*
 * Contracts for the table statistics call. The request has no fields, and the response returns one
 * TableInfo per table, holding its name, row count and data length.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
	[DataContract]
	[Api("Returns statistics about most CMSMaster tables.")]
	[Route("/table/stats")]
	[Route("/table/stats/get")]
	public class TableStatsGet : WebServiceRequest
	{
	}

	[DataContract]
	public class TableStatsGetResponse : WebServiceResponse
	{
		[DataMember(Order = 1)]
		public List<TableInfo> Tables { get; set; }


		// Constructor
		public TableStatsGetResponse()
		{
			// Created empty, so a response with no tables still serializes as an empty list rather
			// than null.
			Tables = new List<TableInfo>();
		}
	}

	/// <summary>
	/// Holds a single table's info.
	/// </summary>
	[DataContract]
	public class TableInfo
	{
		[DataMember(Order = 1)]
		public string TableName { get; set; }

		[DataMember(Order = 2)]
		public int RowCount { get; set; }

		[DataMember(Order = 3)]
		public int DataLength { get; set; }
	}
}
