/*
 * One channel row as carried by ChannelGetResponse and ChannelListResponse. It holds the fields
 * ChannelAdd sends plus a UTC timestamp. No constructor presets anything, so every value comes
 * from whoever fills the record.
 */
using System;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="ChannelRecord"/> object.
   /// </summary>
   [DataContract]
   public class ChannelRecord
   {
      /// <summary>
      /// UTC Timestamp
      /// </summary>
      [DataMember(Order =1)]
      public System.DateTime Timestamp { get; set; }

      [DataMember(Order = 2)]
      public string Callsign { get; set; }
      [DataMember(Order = 3)]
      public string BaseCallsign { get; set; }
      [DataMember(Order = 4)]
      public string GridSquare { get; set; }
      [DataMember(Order = 5)]
      public int Frequency { get; set; }
      [DataMember(Order = 6)]
      public int Mode { get; set; }
      [DataMember(Order = 7)]
      public int Baud { get; set; }
      [DataMember(Order = 8)]
      public int Power { get; set; }
      [DataMember(Order = 9)]
      public int Height { get; set; }
      [DataMember(Order = 10)]
      public int Gain { get; set; }
      [DataMember(Order = 11)]
      public int Direction { get; set; }
      /// <summary>
      /// This holds what ChannelAdd sends as Hours, for example 00-23 for round-the-clock
      /// operation.
      /// </summary>
      [DataMember(Order = 12)]
      public string OperatingHours { get; set; }
      /// <summary>
      /// This is a single string, matching ChannelAdd.ServiceCode.
      /// </summary>
      [DataMember(Order = 13)]
      public string ServiceCode { get; set; }
   }
}
