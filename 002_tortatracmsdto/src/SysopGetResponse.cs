/*
 * Reply wrapping a single SysopRecord.
 */
using System.Runtime.Serialization;

namespace tortatra.cms.dto
    {
    [DataContract]
    public class SysopGetResponse : WebServiceResponse
        {
        [DataMember(Order = 1)]
        public SysopRecord Sysop { get; set; }

        public SysopGetResponse()
            {
            // A fresh empty record means Sysop is not null on a newly built reply, even if no
            // match fills it.
            Sysop = new SysopRecord();
            }
        }
    }
