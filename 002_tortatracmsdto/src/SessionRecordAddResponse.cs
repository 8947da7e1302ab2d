using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
    {
    /// <summary>
    /// Declares no members beyond WebServiceResponse.
    /// </summary>
    [DataContract]
    public class SessionRecordAddResponse : WebServiceResponse
        {
        }
    }
