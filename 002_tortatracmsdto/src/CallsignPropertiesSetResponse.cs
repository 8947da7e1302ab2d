namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="CallsignPropertiesSetResponse"/> object.
   /// </summary>
   public class CallsignPropertiesSetResponse : WebServiceResponse
   {
      /// <summary>
      /// Constructor
      /// </summary>
      public CallsignPropertiesSetResponse ()
      {
      }
   }
}
