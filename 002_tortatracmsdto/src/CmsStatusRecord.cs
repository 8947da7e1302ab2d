using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="CmsStatusRecord"/> object.
   /// </summary>
   [DataContract]
   public class CmsStatusRecord
   {
      /// <summary>
      /// CMS name or alias
      /// </summary>
      [DataMember (Order = 1)]
      public string CmsName { get; set; }
      /// <summary>
      /// true if the CMS is on-line
      /// </summary>
      [DataMember (Order = 2)]
      public bool Online { get; set; }

      /// <summary>
      /// Constructor
      /// </summary>
      public CmsStatusRecord ()
      {
      }
   }
}
