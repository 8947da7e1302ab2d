using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="ChannelDeleteAllResponse"/> object.
   /// </summary>
   [DataContract]
   public class ChannelDeleteAllResponse : WebServiceResponse
   {
      /// <summary>
      /// Constructor
      /// </summary>
      public ChannelDeleteAllResponse ()
      {
      }
   }
}
