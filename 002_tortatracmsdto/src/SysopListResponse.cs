/*
 * Reply holding sysop records as a list of SysopRecord.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    [DataContract]
    public class SysopListResponse : WebServiceResponse
        {
        [DataMember(Order = 1)]
        public List<SysopRecord> SysopList { get; set; }

        public SysopListResponse()
            {
            // Starts empty, so a reply with no sysops added still yields an empty list rather than
            // null.
            SysopList = new List<SysopRecord>();
            }
        }
    }
