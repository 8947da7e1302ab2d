/*
 * Contracts for querying program version reports in three ways: per reporting station, latest
 * version per program, and counts per program and version. The two version requests filter by
 * UserType, which both constructors default to AnyAll. Each response starts with an empty list, so
 * handlers only need to append rows. ProgramVersionRecord pairs a station's reported Version with
 * CurrentVersion and an UpdateNeeded flag. LatestProgramVersionRecord is built through its
 * three-argument constructor.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
	[DataContract]
	[Api("Returns a data structure containing version information for all version reporting programs. Maximum request frequency - 30 minutes.")]
	[Route("/program/versions")]
	public class ProgramVersions : WebServiceRequest
	{
		/// <summary>
		/// Typed as the UserType enum, although the docs list it as a string. When it is omitted,
		/// the AnyAll default from the constructor stays.
		/// </summary>
		[DataMember(Order = 1)]
		[ApiMember(Name = "UserType", DataType = "string", IsRequired = false, Description = "One of Client, Sysop, or AnyAll (default: AnyAll)", ParameterType = "query")]
		public UserType UserType { get; set; }

		// Constrcutor
		public ProgramVersions()
		{
			UserType = UserType.AnyAll;
		}
	}

	[DataContract]
	public class ProgramVersionsResponse : WebServiceResponse
	{
		[DataMember(Order = 1)]
		public List<ProgramVersionRecord> ProgramVersionList { get; set; }


		// Constructor
		public ProgramVersionsResponse()
		{
			ProgramVersionList = new List<ProgramVersionRecord>();
		}
	}


	[DataContract]
	[Api("Returns a data structure containing the most recent version for each program. Maximum request frequency - 30 minutes.")]
	[Route("/program/versions/latest")]
	public class ProgramVersionsLatest : WebServiceRequest
	{
		[DataMember(Order = 1)]
		[ApiMember(Name = "UserType", DataType = "string", IsRequired = false, Description = "One of Client, Sysop, or AnyAll (default: AnyAll)", ParameterType = "query")]
		public UserType UserType { get; set; }

		// Constrcutor
		public ProgramVersionsLatest()
		{
			// Same default as ProgramVersions, so both version requests cover every user type
			// unless one is named.
			UserType = UserType.AnyAll;
		}
	}

	public class ProgramVersionsLatestResponse : WebServiceResponse
	{
		[DataMember(Order = 1)]
		public List<LatestProgramVersionRecord> ProgramVersionList { get; set; }


		// Constructor
		public ProgramVersionsLatestResponse()
		{
			ProgramVersionList = new List<LatestProgramVersionRecord>();
		}
	}



	[DataContract]
	public class ProgramVersionRecord
	{
		[DataMember(Order = 1)]
		public string Callsign { get; set; }

		[DataMember(Order = 2)]
		public string Program { get; set; }

		[DataMember(Order = 3)]
		public string Version { get; set; }

		/// <summary>
		/// UpdateNeeded is a separate field, so clients read the outcome instead of comparing
		/// Version with CurrentVersion themselves.
		/// </summary>
		[DataMember(Order = 4)]
		public string CurrentVersion { get; set; }

		[DataMember(Order = 5)]
		public UserType UserType { get; set; }

		[DataMember(Order = 6)]
		public bool UpdateNeeded { get; set; }
	}

	[DataContract]
	public class LatestProgramVersionRecord
	{
		[DataMember(Order = 1)]
		public string Program { get; set; }

		[DataMember(Order = 2)]
		public string Version { get; set; }

		[DataMember(Order = 3)]
		public UserType UserType { get; set; }


		// Constructor
		public LatestProgramVersionRecord(string program, string version, UserType userType)
		{
			Program = program;
			Version = version;
			UserType = userType;
		}
	}




	/// <summary>
	/// Has no fields, so the 30-day window in the text is not a parameter and callers cannot widen
	/// or narrow it.
	/// </summary>
	[DataContract]
	[Api("Returns a data structure containing the name and counts of all programs reporting version within the past 30 days.Maximum request frequency - 30 minutes.")]
	[Route("/program/version/counts")]
	public class ProgramVersionCounts : WebServiceRequest
	{
	}

	[DataContract]
	public class ProgramVersionCountsResponse : WebServiceResponse
	{
		[DataMember(Order = 1)]
		public List<ProgramVersionCountRecord> ProgramVersionCounts { get; set; }


		// Constructor
		public ProgramVersionCountsResponse()
		{
			ProgramVersionCounts = new List<ProgramVersionCountRecord>();
		}
	}



	[DataContract]
	public class ProgramVersionCountRecord
	{
		[DataMember(Order = 1)]
		public string Program { get; set; }

		[DataMember(Order = 2)]
		public string Version { get; set; }

		/// <summary>
		/// Number of reports for one Program and Version pair.
		/// </summary>
		[DataMember(Order = 3)]
		public int Count { get; set; }
	}
}
