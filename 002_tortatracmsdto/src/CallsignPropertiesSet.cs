/*
 * Request body for a POST to /callsign/properties/set that changes several settings of one account
 * callsign in a single call. ServiceStack binds the body to these properties in the DataMember
 * order shown. The ApiMember attributes feed its API documentation. The constructor presets the
 * string and size defaults, and the three flags start false as any C# bool does, so a new instance
 * matches every default the descriptions list.
 */
using ServiceStack.ServiceHost;
using System;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceRequest object for the <see cref="CallsignPropertiesSet"/> object.
   /// </summary>
   [Api("Sets multiple properties for this callsign.")]
   [DataContract]
   [Route("/callsign/properties/set", "POST")]
   public class CallsignPropertiesSet : WebServiceRequestSecure
   {
      // Operator's Callsign
      [ApiMember(Name = "Callsign", Description = "Account callsign", ParameterType = "body", DataType = "string", IsRequired = true)]
      [DataMember(Order = 1)]
      public string Callsign { get; set; }

      /// <summary>
      /// The constructor presets this to String.Empty, so a new instance holds blank rather than
      /// null.
      /// </summary>
      [ApiMember(Name = "CallsignPrefix", Description = "Callsign prefix (default: blank)", ParameterType = "body", DataType = "string", IsRequired = false)]
      [DataMember(Order = 2)]
      public string CallsignPrefix { get; set; }

      [ApiMember(Name = "CallsignSuffix", Description = "Callsign suffix (default: blank)", ParameterType = "body", DataType = "string", IsRequired = false)]
      [DataMember(Order = 3)]
      public string CallsignSuffix { get; set; }

      // Maximum size of message
      [ApiMember(Name = "MaxMessageSize", Description = "Maximum messages size (default: 120000)", ParameterType = "body", DataType = "integer", IsRequired = false)]
      [DataMember(Order = 4)]
      public int MaxMessageSize { get; set; }

      /// <summary>
      /// The constructor does not set this, so the documented false comes from the bool default.
      /// </summary>
      [ApiMember(Name = "GatewayAccess", Description = "Controls who can act as a Tortatra gateway (default: false)", ParameterType = "body", DataType = "boolean", IsRequired = false)]
      [DataMember(Order = 5)]
      public bool GatewayAccess { get; set; }

      /// <summary>
      /// This also starts false through the bool default, not through the constructor.
      /// </summary>
      [ApiMember(Name = "SecureLogon", Description = "Controls if password is required for logon (default: false)", ParameterType = "body", DataType = "string", IsRequired = false)]
      [DataMember(Order = 6)]
      public bool SecureLogon { get; set; }

      [ApiMember(Name = "NoPurge", Description = "No purge flag (default: false)", ParameterType = "body", DataType = "string", IsRequired = false)]
      [DataMember(Order = 7)]
      public bool NoPurge { get; set; }

      // Constructor
      public CallsignPropertiesSet ()
      {
         // preset any values
         CallsignPrefix = String.Empty;
         CallsignSuffix = String.Empty;
         // 120000 is the default that the MaxMessageSize description names, so change both
         // together.
         MaxMessageSize = 120000;
      }
   }
}
