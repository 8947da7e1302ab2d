using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceRequest object for the <see cref="SysopChannelsList"/> object.
   /// </summary>
   [Route("/sysopChannels")]
   [Route("/sysop/channels")]
   [DataContract]
   [Api("Returns an array of datastructures containing combined channel and sysop information. Maximum request frequency - 5 minutes.")]
   public class SysopChannelsList : WebServiceRequest
   {
      [DataMember (Order =1)]
      [ApiMember(Name = "HistoryHours", Description = "Number of hours of history to include (default: 6)", ParameterType = "query,body", DataType = "integer", IsRequired = false)]
      public int HistoryHours { get; set; }

      /// <summary>
      /// The default is AnyAll, as the description says; the constructor sets it.
      /// </summary>
      [DataMember(Order = 2)]
      [ApiMember(Name = "Mode", Description = "One of Packet, Pactor, Winmor, RobustPacket, or AnyAll (default: AnyAll)", ParameterType = "query,body", DataType = "GatewayOperatingMode", IsRequired = false)]
      public GatewayOperatingMode OperatingMode { get; set; }

      [DataMember(Order = 3)]
      [ApiMember(Name = "ServiceCodes", Description = "One or more service codes (default: PUBLIC)", ParameterType = "query,body", DataType = "string", IsRequired = false)]
      public string ServiceCodes { get; set; }

      /// <summary>
      /// The metadata says string, but the member is a bool that stays false unless it is set.
      /// </summary>
      [DataMember(Order = 4)]
      [ApiMember(Name = "IncludeUnauthorized", Description = "Include informaiton for unauthorized gateways", ParameterType = "query,body", DataType = "string", IsRequired = false)]
      public bool IncludeUnauthorized { get; set; }
      public SysopChannelsList ()
      {
         HistoryHours = 6;
         // AnyAll is set here, as named in the Mode description, so an unset mode
         // does not filter by mode.
         OperatingMode = GatewayOperatingMode.AnyAll;
         ServiceCodes = "PUBLIC";
      }
   }
}
