namespace tortatra.cms.dto {
    using System.Runtime.Serialization;
    using ServiceStack.ServiceHost;

    /// <summary>
    /// Returns a list of all Tortatra CMS password records
    /// </summary>
    [DataContract]
    [Route("/account/password/list", "POST")]
    [Api("Returns a list of all password records or just those that have secure logon enabled. Maximum request frequency - 15 minutes.")]
    public class AccountPasswordList : WebServiceRequestSecure {

        /// <summary>
        /// True to return records only for accounts with secure logon enabled
        /// </summary>
        [DataMember(Order = 1)]
        [ApiMember(
            Name = "SecureLogonOnly",
            Description = "True to get passwords only for those with secure logon enabled",
            ParameterType = "body",
            DataType = "boolean",
            IsRequired = false)]
        public bool SecureLogonOnly { get; set; }
    }
}
