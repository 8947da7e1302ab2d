using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="CmsSitesGetResponse"/> object.
   /// </summary>
   [DataContract]
   public class CmsSitesGetResponse : WebServiceResponse
   {
      /// <summary>
      /// One entry per CMS, each with its name, IP address and on-line flag.
      /// </summary>
      [DataMember(Order = 1)]
      public List<CmsSiteRecord> CmsList { get; set; }

      /// <summary>
      /// Constructor
      /// </summary>
      public CmsSitesGetResponse ()
      {
         // Starts as an empty list, so the response never carries a null CmsList.
         CmsList = new List<CmsSiteRecord>();
      }
   }
}
