/*
 * Request at /traffic/logs/sender/get for the traffic records of one sender, returned as
 * TrafficRecord items in TrafficLogsSenderGetResponse.TrafficList.
 */
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceRequest object for the <see cref="TrafficLogsSenderGet"/> object.
   /// </summary>
   [Route("/traffic/logs/sender/get")]
   [Api("Returns a list of records showing details of traffic sent by the specified sender.")]
   [DataContract]
   public class TrafficLogsSenderGet : WebServiceRequest
   {
      /// <summary>
      /// This is required and the constructor leaves it null. It holds either a callsign or an SMTP
      /// address in the same field.
      /// </summary>
      [DataMember(Order = 1)]
      [ApiMember(Name = "Sender", Description = "Callsign or SMTP email address.", ParameterType = "query", DataType = "string", IsRequired = true)]
      public string Sender { get; set; }

      /// <summary>
      /// Constructor
      /// </summary>
      public TrafficLogsSenderGet ()
      {
      }
   }
}
