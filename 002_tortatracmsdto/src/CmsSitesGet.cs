using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceRequest object for the <see cref="CmsSitesGet"/> object.
   /// </summary>
   [Api("Returns the names, IP's and on-line status for all CMS's.")]
   [DataContract]
   [Route("/cms/sites")]
   [Route("/cms/sites/get")]
   public class CmsSitesGet : WebServiceRequest
   {
      /// <summary>
      /// Constructor
      /// </summary>
      public CmsSitesGet ()
      {
      }
   }
}
