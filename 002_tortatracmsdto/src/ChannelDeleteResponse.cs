using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="ChannelDeleteResponse"/> object.
   /// </summary>
   [DataContract]
   public class ChannelDeleteResponse : WebServiceResponse
   {
      /// <summary>
      /// Constructor
      /// </summary>
      public ChannelDeleteResponse ()
      {
      }
   }
}
