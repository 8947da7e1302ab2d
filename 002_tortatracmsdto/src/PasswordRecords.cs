/*
 * Defines a response that returns many callsign and password pairs, each held as a PasswordRecord.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
    [DataContract]
    public class AccountPasswordListResponse : WebServiceResponse
    {
        [DataMember(Order = 1)]
        public List<PasswordRecord> Passwords { get; set; }

        /// <summary>
        /// The list starts empty, so a response built in code never holds a null Passwords list.
        /// </summary>
        public AccountPasswordListResponse()
        {
            this.Passwords = new List<PasswordRecord>();
        }
    }
    /// <summary>
    /// Each record pairs one callsign with its password, in serialized order 1 then 2.
    /// </summary>
    [DataContract]
    public class PasswordRecord
    {
        [DataMember(Order = 1)]
        public String Callsign { get; set; }

        [DataMember(Order = 2)]
        public String Password { get; set; }

    }
}
