/*
 * Request and response contracts for the gateway listing call, which is reachable at two routes
 * that bind to the same class. The constructor sets the defaults: the PUBLIC service code, six
 * hours of history and the Pactor listing type. The formatted listing comes back as a single
 * string, meant to be saved as a text file.
 */
using System.Runtime.Serialization;

using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
	[DataContract]
	[Api("Returns a formatted gateway listing (to be saved as a text file). Maximum request frequency - 5 minutes.")]
	[Route("/gateway/listing")]
	[Route("/gatewayListing")]
	public class GatewayListing : WebServiceRequest
	{
		[DataMember(Order = 1)]
		[ApiMember(Name = "ServiceCodes", DataType="string", IsRequired = false, Description = "One or more service codes (default: PUBLIC)", ParameterType="query" )]
		public string ServiceCodes { get; set; }

		[DataMember(Order = 2)]
		[ApiMember(Name = "HistoryHours", DataType = "integer", IsRequired = false, Description = "Number of hours of history to include (default: 6)", ParameterType = "query")]
		public int HistoryHours { get; set; }

		[DataMember(Order = 3)]
		[ApiMember(Name = "ListingType", DataType = "GatewayListingType", IsRequired = false, Description = "The type of listing - Packet, Pactor, Winmor, RobustPacket, or Airmail (default: Pactor)", ParameterType = "query")]
		public GatewayListingType ListingType { get; set; }

		// Constructor
		public GatewayListing()
		{
			ServiceCodes = "PUBLIC";
			// When HistoryHours is omitted, the listing covers the past 6 hours.
			HistoryHours = 6;
			ListingType = GatewayListingType.Pactor;
		}
	}

	[DataContract]
	public class GatewayListingResponse : WebServiceResponse
	{
		[DataMember(Order = 1)]
		public string Listing { get; set; }
	}
}
