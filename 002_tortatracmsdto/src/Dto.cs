/*
 * Defines the request and response contracts of a ServiceStack web service. Each request type maps
 * one or more URL paths to itself through Route attributes and describes itself for API docs
 * through Api and ApiMember attributes. Each request pairs with a response type of the same name
 * plus "Response". Parameter requests key records by callsign and an optional parameter name, and
 * the get and list responses both return ParamRecord rows. Responses that return rows create their
 * list in the constructor, so a response with no rows still carries an empty list instead of null.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using ServiceStack.ServiceHost;

namespace tortatra.cms.dto
{
  /// <summary>
  /// DataMember Order fixes the sequence of members in the serialized form. Inserting a member
  /// mid-sequence therefore renumbers the later ones for any client that depends on order. The
  /// counters are int, so they cannot hold values above 2,147,483,647.
  /// </summary>
  [DataContract]
  public class SessionRecord
  {
    [DataMember( Order = 1 )]
    public DateTime Timestamp { get; set; }

    [DataMember( Order = 2 )]
    public string Application { get; set; }

    [DataMember( Order = 3 )]
    public string Version { get; set; }

    [DataMember( Order = 4 )]
    public string Cms { get; set; }

    [DataMember( Order = 5 )]
    public string Server { get; set; }

    [DataMember( Order = 6 )]
    public string Client { get; set; }

    [DataMember( Order = 7 )]
    public string Sid { get; set; }

    [DataMember( Order = 8 )]
    public string Mode { get; set; }

    [DataMember( Order = 9 )]
    public int Frequency { get; set; }

    [DataMember( Order = 10 )]
    public int Kilometers { get; set; }

    [DataMember( Order = 11 )]
    public int Degrees { get; set; }

    [DataMember( Order = 12 )]
    public string LastCommand { get; set; }

    [DataMember( Order = 13 )]
    public int MessagesSent { get; set; }

    [DataMember( Order = 14 )]
    public int MessagesReceived { get; set; }

    [DataMember( Order = 15 )]
    public int BytesSent { get; set; }

    [DataMember( Order = 16 )]
    public int BytesReceived { get; set; }

    [DataMember( Order = 17 )]
    public int HoldingSeconds { get; set; }

    [DataMember( Order = 18 )]
    public string IdTag { get; set; }
  }

  /// <summary>
  /// All three routes bind to this one request type, so add, replace and update requests arrive as
  /// identical objects. Nothing in the type records which path was called.
  /// </summary>
  [DataContract]
  [Route("/radioNetwork/params/add")]
  [Route("/radioNetwork/params/replace")]
  [Route("/radioNetwork/params/update")]
  [Api("Adds or replaces a parameter and value for the specified callsign.")]
  public class RadioNetworkParamsAdd : WebServiceRequest
  {
    [DataMember( Order = 1 )]
    [ApiMember( Name="Callsign", Description="Station callsign", ParameterType="query", DataType="string", IsRequired=true ) ]
    public string Callsign { get; set; }

    [DataMember( Order = 2 )]
    [ApiMember( Name="Param", Description="Parameter name", ParameterType="query", DataType="string", IsRequired=true ) ]
    public string Param { get; set; }

    [DataMember( Order = 3 )]
    [ApiMember( Name="Param", Description="Parameter value", ParameterType="query", DataType="string", IsRequired=false ) ]
    public string Value { get; set; }
  }

  [DataContract]
  public class RadioNetworkParamsAddResponse : WebServiceResponse
  {
  }

  [DataContract]
  [Route("/radioNetwork/params/get")]
  [Api("Returns the requested parameter record or all records for the specified callsign if no parameter name specified.")]
  public class RadioNetworkParamsGet : WebServiceRequest
  {
    [DataMember( Order = 1 )]
    [ApiMember( Name="Callsign", Description="Station callsign", ParameterType="query", DataType="string", IsRequired=true ) ]
    public string Callsign { get; set; }

    /// <summary>
    /// Param is optional here. Per the Api text, a null or absent Param widens the request from one
    /// record to every record of the callsign.
    /// </summary>
    [DataMember( Order = 2 )]
    [ApiMember( Name="Param", Description="Parameter name", ParameterType="query", DataType="string", IsRequired=false ) ]
    public string Param { get; set; }
  }

  [DataContract]
  public class RadioNetworkParamsGetResponse : WebServiceResponse
  {
    [DataMember( Order = 1 )]
    public List<ParamRecord> ParamList { get; set; }

    /// <summary>
    /// Creating the list here lets a handler call Add without a null check, and lets an empty
    /// result serialize as an empty list.
    /// </summary>
    public RadioNetworkParamsGetResponse()
    {
      ParamList = new List<ParamRecord>();
    }
  }

  [DataContract]
  [Route("/radioNetwork/params/delete")]
  [Api("Deletes the specified parameter record or all records for the specified callsign if no parameter name specified.")]
  public class RadioNetworkParamsDelete : WebServiceRequest
  {
    [DataMember( Order = 1 )]
    [ApiMember( Name="Callsign", Description="Station callsign", ParameterType="query", DataType="string", IsRequired=true ) ]
    public string Callsign { get; set; }

    /// <summary>
    /// As with get, leaving Param out widens the deletion to every record of the callsign, so
    /// callers deleting a single parameter must always supply it.
    /// </summary>
    [DataMember( Order = 2 )]
    [ApiMember( Name="Param", Description="Parameter name", ParameterType="query", DataType="string", IsRequired=false ) ]
    public string Param { get; set; }
  }

  [DataContract]
  public class RadioNetworkParamsDeleteResponse : WebServiceResponse
  {
  }

  /// <summary>
  /// Both routes reach this request, which has no members, so every call asks for the same full
  /// list. The 30-minute limit exists only as text in the Api description, and this type keeps no
  /// state that could track it.
  /// </summary>
  [DataContract]
  [Route("/radioNetwork/params")]
  [Route("/radioNetwork/params/list")]
  [Api("Returns a list of all parameter records for all callsigns. Maximum request frequency - 30 minutes.")]
  public class RadioNetworkParamsList : WebServiceRequest
  {
  }

  [DataContract]
  public class RadioNetworkParamsListResponse : WebServiceResponse
  {
    [DataMember( Order = 1 )]
    public List<ParamRecord> ParamList { get; set; }

    public RadioNetworkParamsListResponse()
    {
      ParamList = new List<ParamRecord>();
    }
  }

  /// <summary>
  /// Holds one row shared by the get and list responses. One row stores one callsign, parameter and
  /// value, along with a timestamp.
  /// </summary>
  [DataContract]
  public class ParamRecord
  {
    [DataMember( Order = 1 )]
    public DateTime Timestamp { get; set; }

    [DataMember( Order = 2 )]
    public string Callsign { get; set; }

    [DataMember( Order = 3 )]
    public string Param { get; set; }

    [DataMember( Order = 4 )]
    public string Value { get; set; }
  }

  /// <summary>
  /// Like the params list, this request has no members and no filters.
  /// </summary>
  [DataContract]
  [Route("/hybirdStation/list")]
  [Api("Returns a list of radio network hybird stations.")]
  public class HybridStationList : WebServiceRequest
  {
  }

  public class HybridStationListResponse : WebServiceResponse
  {
    [DataMember( Order = 1 )]
    public List<HybirdRecord> HybirdList { get; set; }

    /// <summary>
    /// The list is created here, so a response with no stations still serializes an empty list.
    /// </summary>
    public HybridStationListResponse()
    {
      HybirdList = new List<HybirdRecord>();
    }
  }

  /// <summary>
  /// Holds two independent flags for each callsign, so a station may have automatic forwarding,
  /// manual forwarding, both or neither.
  /// </summary>
  [DataContract]
  public class HybirdRecord
  {
    [DataMember( Order = 1 )]
    public string Callsign { get; set; }

    [DataMember( Order = 2 )]
    public bool AutomaticForwarding { get; set; }

    [DataMember( Order = 3 )]
    public bool ManualForwarding { get; set; }
  }

  [DataContract]
  [Route("/inquiries/catalog")]  
  [Api("Returns a list of inquiry records for use in updating the Tortatra catalog. Maximum request frequency - 30 minutes.")]
  public class InquiriesCatalog : WebServiceRequest
  {
  }

  /// <summary>
  /// This response is filled by the catalog request, which has no members, so each call returns the
  /// same kind of full inquiry list.
  /// </summary>
  [DataContract]
  public class InquiriesCatalogResponse : WebServiceResponse
  {
    [DataMember( Order = 1 )]
    public List<InquiryRecord> Inquiries { get; set; }

    public InquiriesCatalogResponse()
    {
      Inquiries = new List<InquiryRecord>();
    }
  }

  [DataContract]
  public class InquiryRecord
  {
    [DataMember( Order = 1 )]
    public DateTime Timestamp { get; set; }

    [DataMember( Order = 2 )]
    public string InquiryId { get; set; }

    [DataMember( Order = 3 )]
    public string Category { get; set; }

    [DataMember( Order = 4 )]
    public string Subject { get; set; }

    /// <summary>
    /// SizeEstimate is an int, so it is limited to 32-bit signed values.
    /// </summary>
    [DataMember( Order = 5 )]
    public int SizeEstimate { get; set; }
  }
}
