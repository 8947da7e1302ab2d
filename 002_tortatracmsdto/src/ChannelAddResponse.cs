using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="ChannelAddResponse"/> object.
   /// </summary>
   [DataContract]
   public class ChannelAddResponse : WebServiceResponse
   {
      /// <summary>
      /// Constructor
      /// </summary>
      public ChannelAddResponse ()
      {
      }
   }
}
