/*
 * Request and response types for two ServiceStack endpoints, bound to URLs by their Route
 * attributes: one lists team member names, the other reports whether a given callsign belongs to
 * the team.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;
using System.Collections.Generic;

namespace tortatra.cms.dto
{
    [Api("Returns a list of Tortatra team members.")]
    [DataContract]
    [Route("/tortatra/development/team/list")]
    public class TortatraDevelopmentTeamList : WebServiceRequest
    {  
    }

    [DataContract]
    public class TortatraDevelopmentTeamListResponse : WebServiceResponse
    {
        [DataMember(Order = 1)]
        public List<String> TeamMembers { get; set; }

        public TortatraDevelopmentTeamListResponse ()
        {
            // Starts empty, so a newly built response holds an empty list rather than null.
            TeamMembers = new List<String> ();
        }
    }

    [Api("Returns true if callsign is a memeber of the Tortatra Development Team.")]
    [DataContract]
    [Route("/tortatra/development/team/member")]
    public class TortatraDevelopmentTeamMember : WebServiceRequest
    {
        /// <summary>
        /// Sent as a required query-string parameter.
        /// </summary>
        [DataMember(Order = 1)]
        [ApiMember(Name="Callsign", Description = "WDT Callsign", ParameterType = "query", DataType = "string", IsRequired = true)]
        public string Callsign { get; set; }
    }

    [DataContract]
    public class TortatraDevelopmentTeamMemberResponse : WebServiceResponse
    {
        /// <summary>
        /// Defaults to false until set.
        /// </summary>
        [DataMember(Order = 1)]
        public bool TeamMember { get; set; }
    }
}
