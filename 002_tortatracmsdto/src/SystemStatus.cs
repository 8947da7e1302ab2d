using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceRequest object for the <see cref="SystemStatus"/> object.
   /// </summary>
   [Api("Returns queue status of the CMS handling the request. This request may take a long time to execute. The server must process several database queries.")]
   [DataContract]
   [Route("/systemStatus")]
   [Route("/queue/status")]
   public class SystemStatus : WebServiceRequest
   {
      /// <summary>
      /// Constructor
      /// </summary>
      public SystemStatus ()
      {
      }
   }
}
