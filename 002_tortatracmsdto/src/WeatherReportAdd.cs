/*
 * Defines the POST-only request at /weatherReport/add that submits one WeatherReportRecord in the
 * body.
 */
using ServiceStack.ServiceHost;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// Adds a new weather report.
  /// </summary>
  [Route("/weatherReport/add", "POST")]
  [Api("Submit a new weather report.")]
  [DataContract]
  public class WeatherReportAdd : WebServiceRequest
  {
    [DataMember(Order = 1)]
    [ApiMember(Name = "WeatherReport", Description = "Weather report parameters", ParameterType = "body", DataType = "WeatherReportRecord",
      IsRequired = true)]
    public WeatherReportRecord WeatherReport { get; set; }

    /// <summary>
    /// Creating an empty record up front keeps WeatherReport non-null, so a handler can read its
    /// fields without a null check.
    /// </summary>
    public WeatherReportAdd()
    {
      WeatherReport = new WeatherReportRecord();
    }
  }
}
