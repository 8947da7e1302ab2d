/*
 * Empty data-contract response type that serializes only the members it inherits from
 * WebServiceResponse.
 */
namespace tortatra.cms.dto {
    using System.Runtime.Serialization;

    [DataContract]
    public class PositionReportAddResponse : WebServiceResponse {

    }
}
