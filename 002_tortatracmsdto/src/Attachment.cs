/*
 * Pairs a file name with its raw bytes for message attachment lists.
 */
using System.Runtime.Serialization;

namespace tortatra.cms.dto;

[DataContract]
public class Attachment
{
    [DataMember(Order = 0)]
    public string FileName { get; set; }
    
    [DataMember(Order = 1)]
    public byte[] Image { get; set; }
}
