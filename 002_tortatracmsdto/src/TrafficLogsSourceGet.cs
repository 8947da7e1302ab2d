/*
 * Request at /traffic/logs/source/get for traffic records from one source, returned as
 * TrafficRecord items in TrafficLogsSourceGetResponse.TrafficList. It differs from the sender
 * query in taking source identifiers.
 */
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceRequest object for the <see cref="TrafficLogsSourceGet"/> object.
   /// </summary>
   [Route("/traffic/logs/source/get")]
   [Api("Returns a list of records showing details of traffic sent by the specified source.")]
   [DataContract]
   public class TrafficLogsSourceGet : WebServiceRequest
   {
      /// <summary>
      /// This is required and stays null until set. Besides a callsign, it takes names such as
      /// WEBMAIL or SMTP.
      /// </summary>
      [DataMember(Order = 1)]
      [ApiMember(Name = "Source", Description = "Callsign or other source identifier such as WEBMAIL, SMTP, SERVICE, etc.", ParameterType = "query", DataType = "string", IsRequired = true)]
      public string Source { get; set; }

      /// <summary>
      /// Constructor
      /// </summary>
      public TrafficLogsSourceGet ()
      {
      }
   }
}
