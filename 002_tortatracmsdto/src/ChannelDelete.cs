/*
 * Request that deletes one existing channel record, routed from /status/channel/delete and
 * /channel/delete. Its three fields are all required, and they are the only values it carries to
 * pick the record.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceRequest object for the <see cref="ChannelDelete"/> object.
   /// </summary>
   [Api("Deletes an existing channel record.")]
   [DataContract]
   [Route("/status/channel/delete")]
   [Route("/channel/delete")]
   public class ChannelDelete : WebServiceRequest
   {
      [DataMember(Order = 1)]
      [ApiMember(Name = "Callsign", Description = "Channel callsign (may include SSID)", ParameterType = "query", DataType = "string", IsRequired = true)]
      public string Callsign { get; set; }      

      /// <summary>
      /// This is in hertz as a double, the same unit and type as ChannelAdd.Frequency.
      /// </summary>
      [DataMember(Order = 2)]
      [ApiMember(Name = "Frequency", Description = "channel frequency in hertz", ParameterType = "query", DataType = "double", IsRequired = true)]
      public double Frequency { get; set; }

      [DataMember(Order = 3)]
      [ApiMember(Name = "Mode", Description = "Number indicating mode the channel supports", ParameterType = "query", DataType = "integer", IsRequired = true)]
      public int Mode { get; set; }
   }
}
