/*
 * Request and response contracts for account management, exposed through ServiceStack routes and
 * serialized through DataContract. The add, password-change, remove and password-get requests
 * inherit WebServiceRequestSecure, so each one carries an access code at member order 0, ahead of
 * its own fields. The exists and group-address queries inherit the plain WebServiceRequest and
 * take the callsign from the query string. Every response class here derives from
 * WebServiceResponse, which adds error code, message and server name at orders 101 to 103, after
 * any result fields.
 */
using System.Runtime.Serialization;

using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
	/// <summary>
	/// Accepts POST only. The password rules in the Api text appear in the API docs, but this class
	/// holds the values unchecked, so enforcing them falls to whatever handles the request.
	/// </summary>
	[DataContract]
	[Api("Adds a new callsign or tactical account. Password must be alphanumeric, uppercase, and no less than 6 and no more than 12 characters long. Password can be blank for tactical accounts only.")]
	[Route("/account/add", "POST")]
	public class AccountAdd : WebServiceRequestSecure
	{
		[DataMember(Order = 1)]
		[ApiMember(Name = "Callsign", DataType = "string", IsRequired = true, Description = "Account callsign or tactical address", ParameterType = "body")]
		public string Callsign { get; set; }

		[DataMember(Order = 2)]
		[ApiMember(Name = "Password", DataType = "string", IsRequired = true, Description = "Account password", ParameterType = "body")]
		public string Password { get; set; }
	}

	/// <summary>
	/// Has no result fields, so success or failure is reported only through the inherited ErrorCode
	/// and ErrorMessage.
	/// </summary>
	[DataContract]
	public class AccountAddResponse : WebServiceResponse
	{
	}


	[DataContract]
	[Api("Changes the password for an existing callsign or tactical account. Password must be alphanumeric, uppercase, and no less than 6 and no more than 12 characters long. Password can be blank for tactical accounts only.")]
	[Route("/account/password/change", "POST")]
	public class AccountPasswordChange : WebServiceRequestSecure
	{
		[DataMember(Order = 1)]
		[ApiMember(Name = "Callsign", DataType = "string", IsRequired = true, Description = "Account callsign or tactical address", ParameterType = "body")]
		public string Callsign { get; set; }

		/// <summary>
		/// Travels in the POST body together with the new password and the inherited access code,
		/// so the caller must know the current password to change it.
		/// </summary>
		[DataMember(Order = 2)]
		[ApiMember(Name = "OldPassword", DataType = "string", IsRequired = true, Description = "Current account password", ParameterType = "body")]
		public string OldPassword { get; set; }

		[DataMember(Order = 2)]
		[ApiMember(Name = "NewPassword", DataType = "string", IsRequired = true, Description = "New account password", ParameterType = "body")]
		public string NewPassword { get; set; }
	}

	[DataContract]
	public class AccountPasswordChangeResponse : WebServiceResponse
	{
	}


	/// <summary>
	/// Accepts POST only and requires the access code, because removal also affects every record
	/// that refers to the callsign.
	/// </summary>
	[DataContract]
	[Api("Removes a callsign or tactical account and all references to it.")]
	[Route("/account/remove", "POST")]
	public class AccountRemove : WebServiceRequestSecure
	{
		[DataMember(Order = 1)]
		[ApiMember(Name="Callsign", DataType="string", IsRequired = true, Description="Account callsign", ParameterType="body")]
		public string Callsign { get; set; }
	}
	
	[DataContract]
	public class AccountRemoveResponse : WebServiceResponse
	{
	}


	/// <summary>
	/// The route names no HTTP verb, so it is not limited to one method. The request derives from
	/// the unsecured base, so no access code is sent.
	/// </summary>
	[DataContract]
	[Api("Determines if the specified callsign or tactical account exists in the Tortatra system.")]
	[Route("/account/exists")]
	public class AccountExists : WebServiceRequest
	{
		[DataMember(Order = 1)]
		[ApiMember(Name = "Callsign", DataType = "string", IsRequired = true, Description = "Account callsign or tactical", ParameterType = "query")]
		public string Callsign { get; set; }
	}

	[DataContract]
	public class AccountExistsResponse : WebServiceResponse
	{
		/// <summary>
		/// Holds false both when the account is absent and when the field was never set, since bool
		/// defaults to false, so a caller should read ErrorCode before trusting it.
		/// </summary>
		[DataMember(Order = 1)]
		public bool CallsignExists { get; set; }
	}


	[DataContract]
	[Api("Determines if the specified callsign or tactical account is a group address account.")]
	[Route("/account/isGroupAddress")]
	public class AccountIsGroupAddress : WebServiceRequest
	{
		[DataMember(Order = 1)]
		[ApiMember(Name = "Callsign", DataType = "string", IsRequired = true, Description = "Account callsign or tactical", ParameterType = "query")]
		public string Callsign { get; set; }
	}

	[DataContract]
	public class AccountIsGroupAddressResponse : WebServiceResponse
	{
		/// <summary>
		/// Like CallsignExists, this defaults to false, so an unset value reads the same as a
		/// non-group account.
		/// </summary>
		[DataMember(Order = 1)]
		public bool IsGroupAddress { get; set; }
	}


	/// <summary>
	/// Accepts POST only and requires the access code, and the callsign travels in the body rather
	/// than the query string.
	/// </summary>
	[DataContract]
	[Api("Returns the password associated with Callsign (if any).")]
	[Route("/account/password/get", "POST")]
	public class AccountPasswordGet : WebServiceRequestSecure
	{
		[DataMember(Order = 1)]
		[ApiMember(Name = "Callsign", DataType = "string", IsRequired = true, Description = "Account callsign", ParameterType = "body")]
		public string Callsign { get; set; }
	}
}
