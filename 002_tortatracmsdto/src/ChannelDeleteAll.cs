/*
 * Request at /channel/delete/all that removes every channel record for one callsign, unlike
 * ChannelDelete, which also needs a frequency and a mode.
 */
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceRequest object for the <see cref="ChannelDeleteAll"/> object.
   /// </summary>
   [Api("Deletes all channel records for the specified callsign.")]
   [DataContract]
   [Route("/channel/delete/all")]
   public class ChannelDeleteAll : WebServiceRequest
   {
      /// <summary>
      /// This is required and is the only value the request carries.
      /// </summary>
      [DataMember(Order = 1)]
      [ApiMember(Name = "Callsign", Description = "Channel callsign (may include SSID)", ParameterType = "query", DataType = "string", IsRequired = true)]
      public string Callsign { get; set; }      
   }
}
