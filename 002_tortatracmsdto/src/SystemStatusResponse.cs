/*
 * Response to SystemStatus carrying a snapshot of the serving host: when it was taken, free
 * memory, queue sizes and version strings. The constructor fills in the timestamp, an empty
 * QueueCounts and the runtime version. AvailableRam and WebServiceVersion stay null until they are
 * set. QueueCounts groups ten integer counters, which are serialized inside the response at order
 * 3.
 */
using System;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
   /// <summary>
   /// WebServiceResponse object for the <see cref="SystemStatusResponse"/> object.
   /// </summary>
   [DataContract]
   public class SystemStatusResponse : WebServiceResponse
   {
      [DataMember(Order =1)]
      public DateTime Timestamp { get; set; }
      [DataMember(Order = 2)]
      public string AvailableRam { get; set; }
      [DataMember(Order = 3)]
      public QueueCounts  QueueCounts { get; set; }
      [DataMember(Order = 4)]
      public string WebServiceVersion { get; set; }
      [DataMember(Order = 5)]
      public string DotNetVersion { get; set; }

      /// <summary>
      /// Constructor
      /// </summary>
      public SystemStatusResponse ()
      {
         // This is taken in UTC when the object is built, so it marks the creation time rather
         // than the time the queries finished.
         Timestamp = DateTime.UtcNow;
         // Creating QueueCounts here means a new response never holds a null QueueCounts, and
         // every counter in it starts at 0.
         QueueCounts = new QueueCounts();
         // System.Environment.Version gives the version of the running common language runtime,
         // stored here as a dotted string.
         DotNetVersion = System.Environment.Version.ToString();

      }
   }

   /// <summary>
   /// Object containing queue counts.
   /// </summary>
   [DataContract]
   public class QueueCounts
   {
      [DataMember(Order = 1)]
      public int CmsQueueCount { get; set; }
      [DataMember(Order = 2)]
      public int SolritraInboundCount { get; set; }
      [DataMember(Order = 3)]
      public int SmtpInboundCount { get; set; }
      [DataMember(Order = 4)]
      public int ActivityCount { get; set; }
      [DataMember(Order = 5)]
      public int SmtpQueueCount { get; set; }
      [DataMember(Order = 6)]
      public int RpQueueCount { get; set; }
      [DataMember(Order = 7)]
      public int PrQueueCount { get; set; }
      [DataMember(Order = 8)]
      public int CmsInboundCount { get; set; }
      [DataMember(Order = 9)]
      public int DatasyncCount { get; set; }
      [DataMember(Order = 10)]
      public int MessagesPendingDelivery { get; set; }
   }
}
