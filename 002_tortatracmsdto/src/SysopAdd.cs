/*
 * Request that adds a sysop record or updates an existing one, reachable at /status/sysop/add and
 * /sysop/add. Every field may arrive in the query string or in the body. The fields match
 * SysopRecord's apart from Timestamp, which this request does not carry. SysopGet reads one stored
 * record, SysopList reads them all, and SysopDelete removes one, each using the same Callsign key.
 */
using System;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
    {
    [Api("Add/update a sysop record.")]
    [Route("/status/sysop/add")]
    [Route("/sysop/add")]
    [DataContract]
    public class SysopAdd : WebServiceRequest
        {
        /// <summary>
        /// Callsign is the key shared with SysopGet and SysopDelete, and its description says it
        /// has no SSID suffix. Of the thirteen fields, only Callsign, GridSquare, SysopName and
        /// Email are marked required.
        /// </summary>
        [ApiMember(Name = "Callsign", Description = "Sysop callsign (no SSID)",
            ParameterType = "query,body", DataType = "string", IsRequired = true)]
        [DataMember(Order = 1)]
        public string Callsign { get; set; }

        /// <summary>
        /// The description asks for a 6-character locator, but the property holds any string, so
        /// length is not checked here.
        /// </summary>
        [ApiMember(Name = "GridSquare", Description = "6 digit grid locator",
            ParameterType = "query,body", DataType = "string", IsRequired = true)]
        [DataMember(Order = 2)]
        public string GridSquare { get; set; }

        [ApiMember(Name = "SysopName", Description = "",
            ParameterType = "query,body", DataType = "string", IsRequired = true)]
        [DataMember(Order = 3)]
        public string SysopName { get; set; }

        [ApiMember(Name = "StreetAddress1", Description = "",
            ParameterType = "query,body", DataType = "string", IsRequired = false)]
        [DataMember(Order = 4)]
        public string StreetAddress1 { get; set; }

        [ApiMember(Name = "StreetAddress2", Description = "",
            ParameterType = "query,body", DataType = "string", IsRequired = false)]
        [DataMember(Order = 5)]
        public string StreetAddress2 { get; set; }

        [ApiMember(Name = "City", Description = "",
            ParameterType = "query,body", DataType = "string", IsRequired = false)]
        [DataMember(Order = 6)]
        public string City { get; set; }

        [ApiMember(Name = "State", Description = "",
            ParameterType = "query,body", DataType = "string", IsRequired = false)]
        [DataMember(Order = 7)]
        public string State { get; set; }

        [ApiMember(Name = "Country", Description = "",
            ParameterType = "query,body", DataType = "string", IsRequired = false)]
        [DataMember(Order = 8)]
        public string Country { get; set; }

        [ApiMember(Name = "PostalCode", Description = "",
            ParameterType = "query,body", DataType = "string", IsRequired = false)]
        [DataMember(Order = 9)]
        public string PostalCode { get; set; }

        [ApiMember(Name = "Email", Description = "",
            ParameterType = "query,body", DataType = "string", IsRequired = true)]
        [DataMember(Order = 10)]
        public string Email { get; set; }

        /// <summary>
        /// Phones is a single string, so several numbers have to share it in whatever form the
        /// sender chooses.
        /// </summary>
        [ApiMember(Name = "Phones", Description = "",
            ParameterType = "query,body", DataType = "string", IsRequired = false)]
        [DataMember(Order = 11)]
        public string Phones { get; set; }

        [ApiMember(Name = "Website", Description = "",
            ParameterType = "query,body", DataType = "string", IsRequired = false)]
        [DataMember(Order = 12)]
        public string Website { get; set; }

        [ApiMember(Name = "Comments", Description = "",
            ParameterType = "query,body", DataType = "string", IsRequired = false)]
        [DataMember(Order = 13)]
        public string Comments { get; set; }

        /// <summary>
        /// Every string except Callsign starts empty, so optional fields left unset serialize as
        /// empty text rather than null. Callsign stays null until the caller sets it.
        /// </summary>
        public SysopAdd()
            {
            GridSquare = String.Empty;
            SysopName = String.Empty;
            StreetAddress1 = String.Empty;
            StreetAddress2 = String.Empty;
            City = String.Empty;
            State = String.Empty;
            Country = String.Empty;
            PostalCode = String.Empty;
            Email = String.Empty;
            Phones = String.Empty;
            Website = String.Empty;
            Comments = String.Empty;
            }
        }
    }
