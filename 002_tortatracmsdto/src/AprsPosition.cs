using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
    /// <summary>
    /// Request to place a position object for Callsign on the APRS network; both routes map to this
    /// same request type.
    /// </summary>
    [Api("Inserts an APRS object into the APRS-IS data stream using Callsign as the object name.")]
    [DataContract]
    [Route("/aprsPosition/send")]
    [Route("/aprs/position/send")]
    public class AprsPosition : WebServiceRequest
    {
        /// <summary>
        /// Callsign to use as object name
        /// </summary>
        [DataMember(Order = 1)]
        [ApiMember(Name = "Callsign", Description = "Station callsign (may include SSID)", ParameterType = "body",
            DataType = "string",
            IsRequired = true)]
        public string Callsign { get; set; }

        /// <summary>
        /// Geographic location where object is supposed to be. Either Lat/Lon or Gridsquare is required.
        /// </summary>
        [DataMember(Order = 2)]
        [ApiMember(Name = "Location", Description = "Current location (Gridsquare and/or lat/lon)", ParameterType = "body",
            DataType = "Coordinates",
            IsRequired = true)]
        public Coordinates Location { get; set; }

        /// <summary>
        /// Character specifying APRS symbol used on the map (either overlay or table character needs to be set)
        /// </summary>
        [ApiMember(Name = "SymbolChar", Description = "Symbol character (default: '>')", ParameterType = "body", DataType = "string",
            IsRequired = false)]
        [DataMember(Order = 3)]
        public string SymbolChar { get; set; }

        /// <summary>
        /// Character specifying APRS symbol overlay or symbol table used on the map
        /// </summary>
        [DataMember(Order = 4)]
        [ApiMember(Name = "OverlayChar", Description = "Symbol table or overlay character (default: '/')", ParameterType = "body", DataType = "string",
            IsRequired = false)]
        public string OverlayChar { get; set; }

        /// <summary>
        /// Short comment to be attached to object report packet
        /// </summary>
        [ApiMember(Name = "Comment", Description = "Short comment relating to position report", ParameterType = "body",
            DataType = "string",
            IsRequired = false)]
        [DataMember(Order = 5)]
        public string Comment { get; set; }

        /// <summary>
        /// Optionally, AlternateFromCall can be specified to replace default, TORTATRA. If it is not specified, AlternateFromCall property can be omitted.
        /// </summary>
        [ApiMember(Name = "AlternateFromCall", Description = "Alternate from call - default: TORTATRA", ParameterType = "body",
            DataType = "string",
            IsRequired = false)]
        [DataMember(Order = 6)]
        public string AlternateFromCall { get; set; }

        /// <summary>
        /// Defaults are set here so that fields a client omits from the body keep these values
        /// after deserialization, unless the serializer skips constructors.
        /// </summary>
        public AprsPosition()
        {
            // The symbol pair together picks the map icon: OverlayChar selects the table or
            // overlay and SymbolChar the icon within it.
            SymbolChar = ">";
            OverlayChar = "/";
            // Sent as the from call unless the client supplies another value; an explicit null or
            // empty value in the body replaces this default.
            AlternateFromCall = "TORTATRA";
            // Never null after construction, so callers can read Location without a null check
            // unless a client sends it as null.
            Location = new Coordinates();
        }
    }
}
