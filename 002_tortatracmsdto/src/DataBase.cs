/*
 * Base classes shared by the contracts. WebServiceResponse carries error details and the
 * responding machine's name, and WebServiceRequest is an empty root for unsecured requests.
 */
using System;
using System.Runtime.Serialization;

// See http://docs.servicestack.net/soap/complextypes for a great overview of web service design.

namespace tortatra.cms.dto
{
	[DataContract]
	public class WebServiceResponse
	{
		[DataMember(Order = 101)]
		public int ErrorCode { get; set; }

		[DataMember(Order = 102)]
		public string ErrorMessage { get; set; }

		[DataMember(Order = 103)]
		public string ServerName { get; set; }


		public WebServiceResponse()
		{
			ServerName = Environment.MachineName.ToUpper();
		}
	}


	[DataContract]
	public class WebServiceRequest
	{
	}
}
