/*
 * Request at /channel/get for the channel records of one gateway callsign. The answer comes back
 * as ChannelRecord items in ChannelGetResponse.Channels.
 */
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceRequest object for the <see cref="ChannelGet"/> object.
   /// </summary>
   [Route("/channel/get")]
   [Api("Returns a list of all channel records for the specified callsign (most recent first).")]
   [DataContract]
   public class ChannelGet : WebServiceRequest
   {
      /// <summary>
      /// This is the only filter, so nothing else narrows the returned list.
      /// </summary>
      [DataMember(Order = 1)]
      [ApiMember(Name = "Callsign", Description = "Gateway Callsign (may include SSID)", ParameterType = "query", DataType = "string", IsRequired = true)]
      public string Callsign { get; set; }      
   }
}
