/*
 * Request at /traffic/logs/gateway/get for traffic records that passed through one gateway. The
 * matching TrafficRecord items come back in TrafficLogsGatewayGetResponse.TrafficList.
 */
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceRequest object for the <see cref="TrafficLogsGatewayGet"/> object.
   /// </summary>
   [Route("/traffic/logs/gateway/get")]
   [Api("Returns a list of records showing details of traffic that passed through the specified gateway.")]
   [DataContract]
   public class TrafficLogsGatewayGet : WebServiceRequest
   {
      /// <summary>
      /// This is required and has no constructor default, so it is null until set. A callsign is
      /// given without an SSID, and gateways that are not radio use names such as TELNET.
      /// </summary>
      [ApiMember(Name = "Gateway", Description = "Gateway Callsign (no SSID) or other gateway identifier such as TELNET, WEBMAIL, SERVICE, etc.", ParameterType = "query", DataType = "string", IsRequired = true)]
      [DataMember(Order = 1)]
      public string Gateway { get; set; }

      /// <summary>
      /// Constructor
      /// </summary>
      public TrafficLogsGatewayGet ()
      {
      }
   }
}
