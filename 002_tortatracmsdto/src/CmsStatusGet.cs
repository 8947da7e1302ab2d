using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceRequest object for the <see cref="CmsStatusGet"/> object.
   /// </summary>
   [Route("/cms/status")]
   [Route("/cms/status/get")]
   [Api("Returns the on-line status for all CMS's.")]
   [DataContract]
   public class CmsStatusGet : WebServiceRequest
   {
      /// <summary>
      /// Constructor
      /// </summary>
      public CmsStatusGet ()
      {
      }
   }
}
