using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="CmsSiteRecord"/> object.
   /// </summary>
   [DataContract]
   public class CmsSiteRecord
   {
      /// <summary>
      /// CMS name or alias
      /// </summary>
      [DataMember (Order = 1)]
      public string CmsName { get; set; }
      /// <summary>
      /// CMS IP address
      /// </summary>
      [DataMember (Order = 2)]
      public string IpAddress { get; set; }
      /// <summary>
      /// true if the CMS is on-line
      /// </summary>
      [DataMember (Order = 3)]
      public bool Online { get; set; }

      /// <summary>
      /// Constructor
      /// </summary>
      public CmsSiteRecord ()
      {
      }
   }
}
