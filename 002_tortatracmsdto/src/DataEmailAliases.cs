/*
 * Contracts for adding, deleting, fetching and listing email aliases, each keyed by the pair of
 * account callsign and alias name. The add, delete and get requests send both key fields, add also
 * sends the target address, and get returns only that address. The list request takes no fields
 * and returns EmailAliasRecord rows holding all three values. All four requests derive from the
 * unsecured WebServiceRequest, so none carries an access code.
 */
using System.Runtime.Serialization;
using System.Collections.Generic;

using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
	[DataContract]
	[Api("Adds an email alias record.")]
	[Route("/emailAlias/add")]
	public class EmailAliasAdd : WebServiceRequest
	{
		[DataMember(Order = 1)]
		[ApiMember(Name = "Callsign", DataType = "string", IsRequired = true, Description = "Account callsign", ParameterType = "body")]
		public string Callsign { get; set; }

		[DataMember(Order = 2)]
		[ApiMember(Name = "Alias", DataType = "string", IsRequired = true, Description = "Alias name", ParameterType = "body")]
		public string Alias { get; set; }

		[DataMember(Order = 3)]
		[ApiMember(Name = "Address", DataType = "string", IsRequired = true, Description = "Email address for alias", ParameterType = "body")]
		public string Address { get; set; }
	}

	[DataContract]
	public class EmailAliasAddResponse : WebServiceResponse
	{
	}


	[DataContract]
	[Api("Deletes the specificed an email alias record.")]
	[Route("/emailAlias/delete")]
	public class EmailAliasDelete : WebServiceRequest
	{
		[DataMember(Order = 1)]
		[ApiMember(Name = "Callsign", DataType = "string", IsRequired = true, Description = "Account callsign", ParameterType = "body")]
		public string Callsign { get; set; }

		[DataMember(Order = 2)]
		[ApiMember(Name = "Alias", DataType = "string", IsRequired = true, Description = "Alias name", ParameterType = "body")]
		public string Alias { get; set; }
	}

	[DataContract]
	public class EmailAliasDeleteResponse : WebServiceResponse
	{
	}


	[DataContract]
	[Api("Returns the email address for the specified alias.")]
	[Route("/emailAlias/get")]
	public class EmailAliasGet : WebServiceRequest
	{
		[DataMember(Order = 1)]
		[ApiMember(Name = "Callsign", DataType = "string", IsRequired = true, Description = "Account callsign", ParameterType = "body")]
		public string Callsign { get; set; }

		[DataMember(Order = 2)]
		[ApiMember(Name = "Alias", DataType = "string", IsRequired = true, Description = "Alias name", ParameterType = "body")]
		public string Alias { get; set; }
	}

	[DataContract]
	public class EmailAliasGetResponse : WebServiceResponse
	{
		[DataMember(Order = 1)]
		public string Address { get; set; }
	}


	/// <summary>
	/// Has no filter fields, so every call returns the full list. The five-minute limit in the text
	/// is not enforced by this class.
	/// </summary>
	[DataContract]
	[Api("Returns a list of all elail aliases. Maximum request frequency - 5 minutes.")]
	[Route("/emailAlias/list")]
	public class EmailAliasList : WebServiceRequest
	{
	}

	[DataContract]
	public class EmailAliasListResponse : WebServiceResponse
	{
		[DataMember(Order = 1)]
		public List<EmailAliasRecord> AliasList { get; set; }


		public EmailAliasListResponse() : base()
		{
			// Starts with an empty list, so an empty result serializes as an empty list rather
			// than null, and handlers can add rows without creating the list first.
			AliasList = new List<EmailAliasRecord>();
		}
	}


	/// <summary>
	/// One alias row: Callsign and Alias together identify it, and Address is the email address it
	/// points to.
	/// </summary>
	[DataContract]
	public class EmailAliasRecord
	{
		[DataMember(Order = 1)]
		public string Callsign { get; set; }

		[DataMember(Order = 2)]
		public string Alias { get; set; }

		[DataMember(Order = 3)]
		public string Address { get; set; }
	}
}
