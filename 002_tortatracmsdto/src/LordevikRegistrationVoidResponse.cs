namespace tortatra.cms.dto
{
  /// <summary>
  /// Outcomes of updating an LordeVik registration record.
  /// </summary> 
  public class LordevikRegistrationVoidResponse : WebServiceResponse
  {
  }
}
