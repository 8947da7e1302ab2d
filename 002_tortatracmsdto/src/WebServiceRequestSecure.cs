/*
 * Base class for requests that need an access code. Order 0 places the code ahead of every
 * subclass field, since those orders start at 1.
 */
using System.Runtime.Serialization;

using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
	[DataContract]
	public class WebServiceRequestSecure
	{
		[DataMember(Order = 0)]
		[ApiMember(Name = "WebServiceAccessCode", DataType = "string", IsRequired = true, Description = "Access code that allows use of this web service", ParameterType="body")]
		public string WebServiceAccessCode { get; set; }
	}
}
