using System;
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// A data structure containing information about a single address record.
  /// </summary>
  [Serializable]
  [DataContract]
  public class GroupAddressRecord
  {
    /// <summary>
    /// Same members and Order values as GroupAddressAdd, so an entry read from a list can be sent
    /// back to add or delete it.
    /// </summary>
    [DataMember(Order = 1)]
    public string GroupCallsign { get; set; }
    [DataMember(Order = 2)]
    public string Address { get; set; }
    [DataMember(Order = 3)]
    public string SubjectContains { get; set; }
    [DataMember(Order = 4)]
    public string EnteredBy { get; set; }
  }
}
