using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
    /// <summary>
    /// Reply to AprsPosition carrying the packet text that was sent.
    /// </summary>
    [DataContract]
    public class AprsPositionResponse: WebServiceResponse
    {
        /// <summary>
        /// The APRS packet string sent out to the available gateway/iGate
        /// </summary>
        [DataMember(Order = 1)]
        public string Packet { get; set; }
    }
}
