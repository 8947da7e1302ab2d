/*
 * Request at /channel/list that filters channel records by mode, age and service code, answered
 * with ChannelRecord items in ChannelListResponse. It has no constructor, so a new instance holds
 * null for Modes and ServiceCodes and 0 for HistoryHours.
 */
using ServiceStack.ServiceHost;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceRequest object for the <see cref="ChannelList"/> object.
   /// </summary>
   [Route("/channel/list")]
   [Api("Returns a list of channel records matching to the request crtiera.")]
   [DataContract]
   public class ChannelList : WebServiceRequest
   {
      /// <summary>
      /// This is a list, so one request can ask for several modes at once.
      /// </summary>
      [DataMember (Order =1)]
      [ApiMember(Name = "Modes", Description = "One or more operating modes (default: all)", ParameterType = "query", DataType = "integer", IsRequired = false)]
      public List<int> Modes { get; set; }

      [DataMember(Order = 2)]
      [ApiMember(Name = "HistoryHours", Description = "Number of hours of history to include (default: 6)", ParameterType = "query", DataType = "integer", IsRequired = false)]
      public int HistoryHours { get; set; }

      /// <summary>
      /// This is a single string even though it may name more than one code.
      /// </summary>
      [DataMember(Order = 3)]
      [ApiMember(Name = "ServiceCodes", Description = "One or more service codes (default: PUBLIC)", ParameterType = "query", DataType = "string", IsRequired = false)]
      public string ServiceCodes { get; set; }
   }
}
