using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="CmsStatusGetResponse"/> object.
   /// </summary>
   [DataContract]
   public class CmsStatusGetResponse : WebServiceResponse
   {
      /// <summary>
      /// One entry per CMS, each with its name and on-line flag.
      /// </summary>
      [DataMember(Order = 1)]
      public List<CmsStatusRecord> CmsList { get; set; }

      /// <summary>
      /// Constructor
      /// </summary>
      public CmsStatusGetResponse ()
      {
         // Starts as an empty list, so the response never carries a null CmsList.
         CmsList = new List<CmsStatusRecord>();
      }
   }
}
