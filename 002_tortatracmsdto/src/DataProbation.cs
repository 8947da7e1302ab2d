/*
 * Contracts for recording, querying and clearing probation flags on messages. ProbationAdd sends
 * the details of one flagged message. Stored data come back as ProbationRecord rows, which put a
 * Timestamp ahead of the same nine fields in the same order. ProbationGet selects rows by gateway,
 * while ProbationList returns them all. ProbationProcessed marks a single record by MessageId.
 * Every field travels in the query string, and no request here needs an access code.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
	[DataContract]
	[Api("Adds a probation record to the database. This flag is used by Sysop Message Manager to alert the sysop of a potentially inappropriate message.")]
	[Route("/probation/add")]
	public class ProbationAdd : WebServiceRequest
	{
		/// <summary>
		/// Required, because ProbationProcessed later names the record by this same value.
		/// </summary>
		[DataMember(Order = 1)]
		[ApiMember(Name = "MessageId", DataType = "string", IsRequired = true, Description = "The ID of the message.", ParameterType = "query")]
		public string MessageId { get; set; }

		/// <summary>
		/// The sysop callsign without SSID, whereas Gateway may include one, so the two need not
		/// match as strings.
		/// </summary>
		[DataMember(Order = 2)]
		[ApiMember(Name = "Callsign", DataType = "string", IsRequired = false, Description = "Callsign of the gateway sysop (no SSID)", ParameterType = "query")]
		public string Callsign { get; set; }

		[DataMember(Order = 3)]
		[ApiMember(Name = "Gateway", DataType = "string", IsRequired = false, Description = "Callsign of the gateway the message passed through (may include SSID)", ParameterType = "query")]
		public string Gateway { get; set; }

		[DataMember(Order = 4)]
		[ApiMember(Name = "Source", DataType = "string", IsRequired = false, Description = "The source of the message (sender callsign, SMTP, etc.)", ParameterType = "query")]
		public string Source { get; set; }

		[DataMember(Order = 5)]
		[ApiMember(Name = "Sender", DataType = "string", IsRequired = false, Description = "The sender of the message (callsign, email address, etc.)", ParameterType = "query")]
		public string Sender { get; set; }

		[DataMember(Order = 6)]
		[ApiMember(Name = "Site", DataType = "string", IsRequired = true, Description = "The CMS that handled the message", ParameterType = "query")]
		public string Site { get; set; }

		[DataMember(Order = 7)]
		[ApiMember(Name = "Subject", DataType = "string", IsRequired = true, Description = "Message subject", ParameterType = "query")]
		public string Subject { get; set; }

		/// <summary>
		/// A short code. The description names PC and BC as the values in use, but nothing here
		/// limits the field to those.
		/// </summary>
		[DataMember(Order = 8)]
		[ApiMember(Name = "ReasonCode", DataType = "string", IsRequired = true, Description = "The reason why this message was flagged as inappropriate (PC or BC currently)", ParameterType = "query")]
		public string ReasonCode { get; set; }

		/// <summary>
		/// Optional text that caused the flag. Like every field here it is sent in the query
		/// string, so a long value lengthens the URL.
		/// </summary>
		[DataMember(Order = 9)]
		[ApiMember(Name = "Triggers", DataType = "string", IsRequired = false, Description = "Text that triggered the probation.", ParameterType = "query")]
		public string Triggers { get; set; }
	}

	[DataContract]
	public class ProbationAddResponse : WebServiceResponse
	{
	}




	/// <summary>
	/// Takes only Gateway, which may include an SSID, to select the records for one gateway.
	/// </summary>
	[DataContract]
	[Api("Returns a list of probation records for messages that have passed through the specified users gateway.")]
	[Route("/probation/get")]
	public class ProbationGet : WebServiceRequest
	{
		[DataMember(Order = 1)]
		[ApiMember(Name = "Gateway", DataType = "string", IsRequired = true, Description = "Callsign of the gateway the message passed through (may include SSID)", ParameterType = "query")]
		public string Gateway { get; set; }
	}

	[DataContract]
	public class ProbationGetResponse : WebServiceResponse
	{
		[DataMember(Order = 1)]
		public List<ProbationRecord> ProbationRecords { get; set; }


		public ProbationGetResponse()
		{
			// Starts empty, so a gateway with no flagged messages returns an empty list rather
			// than null.
			ProbationRecords = new List<ProbationRecord>();
		}
	}


	/// <summary>
	/// Has no fields, so every probation record is returned in one response.
	/// </summary>
	[DataContract]
	[Api("Returns a list of all messages that are on probation.")]
	[Route("/probation/list")]
	public class ProbationList : WebServiceRequest
	{
	}

	[DataContract]
	public class ProbationListResponse : WebServiceResponse
	{
		[DataMember(Order = 1)]
		public List<ProbationRecord> ProbationRecords { get; set; }


		public ProbationListResponse()
		{
			ProbationRecords = new List<ProbationRecord>();
		}
	}


	/// <summary>
	/// Identified only by MessageId, so no gateway or callsign is needed to mark the record.
	/// </summary>
	[DataContract]
	[Api("Marks a probation record as processed.")]
	[Route("/probation/processed")]
	public class ProbationProcessed : WebServiceRequest
	{
		[DataMember(Order = 1)]
		[ApiMember(Name = "MessageId", DataType = "string", IsRequired = true, Description = "The ID of the message.", ParameterType = "query")]
		public string MessageId { get; set; }
	}

	[DataContract]
	public class ProbationProcessedResponse : WebServiceResponse
	{
	}


	/// <summary>
	/// Holds a row of probation data.
	/// </summary>
	[DataContract]
	public class ProbationRecord
	{
		/// <summary>
		/// ProbationAdd sends no timestamp, so this value is not supplied by the caller of that
		/// request.
		/// </summary>
		[DataMember(Order = 1)]
		public DateTime Timestamp { get; set; }

		[DataMember(Order = 2)]
		public string MessageId { get; set; }

		[DataMember(Order = 3)]
		public string Callsign { get; set; }

		[DataMember(Order = 4)]
		public string Gateway { get; set; }

		[DataMember(Order = 5)]
		public string Source { get; set; }

		[DataMember(Order = 6)]
		public string Sender { get; set; }

		[DataMember(Order = 7)]
		public string Site { get; set; }

		[DataMember(Order = 8)]
		public string Subject { get; set; }

		[DataMember(Order = 9)]
		public string ReasonCode { get; set; }

		[DataMember(Order = 10)]
		public string Triggers { get; set; }
	}
}
