using System;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="TrafficRecord"/> object.
   /// </summary>
   [DataContract]
   public class TrafficRecord
   {
      /// <summary>
      /// UTC Timestamp
      /// </summary>
      [DataMember (Order = 1)]
      public DateTime Timestamp { get; set; }

      /// <summary>
      /// Site
      /// </summary>
      [DataMember(Order = 2)]
      public string Site { get; set; }
      /// <summary>
      /// Event
      /// </summary>
      [DataMember(Order = 3)]
      public string Event { get; set; }      

      /// <summary>
      /// Message-ID
      /// </summary>
      [DataMember(Order = 4)]
      public string MessageId { get; set; }

      /// <summary>
      /// Client type
      /// </summary>
      [DataMember(Order = 5)]
      public int ClientType { get; set; }

      /// <summary>
      /// callsign
      /// </summary>
      [DataMember(Order = 6)]
      public string Callsign { get; set; }

      /// <summary>
      /// TELNET/WEBMAIL/SERVICE or callsign
      /// </summary>
      [DataMember(Order = 7)]
      public string Gateway { get; set; }

      /// <summary>
      /// From/src
      /// </summary>
      [DataMember(Order = 8)]
      public string Source { get; set; }

      /// <summary>
      /// Sender
      /// </summary>
      [DataMember(Order = 9)]
      public string Sender { get; set; }

      /// <summary>
      /// Message subject
      /// </summary>
      [DataMember(Order = 10)]
      public string Subject { get; set; }

      /// <summary>
      /// Message size
      /// </summary>
      [DataMember(Order = 11)]
      public int Size { get; set; }

      /// <summary>
      /// Number of attachments
      /// </summary>
      [DataMember(Order = 12)]
      public int Attachments { get; set; }

      /// <summary>
      /// Probation flag
      /// </summary>
      [DataMember(Order = 13)]
      public bool Probation { get; set; }

      /// <summary>
      /// Constructor
      /// </summary>
      public TrafficRecord ()
      {
         // Default timestamp is current UTC
         Timestamp = DateTime.UtcNow;
         // Records default to not on probation; the timestamp above defaults to the time of
         // construction in UTC, so a record built without setting it carries the time it was made,
         // not the time of the traffic.
         Probation = false;
      }
   }
}
