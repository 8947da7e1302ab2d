using System.Linq;
using System.Runtime.Serialization;

namespace tortatra.cms.dto
{
  /// <summary>
  /// A response from adding a weather report.
  /// </summary>
  [DataContract]
  public class WeatherReportAddResponse : WebServiceResponse
  {

  }
}
