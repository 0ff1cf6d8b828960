// Client of the EU VIES checkVatService (checkVat operation), in the form of a generated service
// reference.
namespace Vies
{
    /// <summary>
    /// ConfigurationName is the key for an endpoint entry in configuration; Namespace is the
    /// service namespace used on the wire.
    /// </summary>
    [System.ServiceModel.ServiceContractAttribute(Namespace = "urn:ec.europa.eu:taxud:vies:services:checkVat", ConfigurationName = "Vies.checkVatPortType")]
    public interface checkVatPortType
    {
        /// <summary>
        /// The empty Action sends an empty SOAPAction, and ReplyAction "*" accepts any reply
        /// action. With SupportFaults, SOAP faults from the service arrive as FaultException.
        /// </summary>
        [System.ServiceModel.OperationContractAttribute(Action = "", ReplyAction = "*")]
        [System.ServiceModel.XmlSerializerFormatAttribute(SupportFaults = true)]
        checkVatResponse checkVat(checkVatRequest request);
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName = "checkVat", WrapperNamespace = "urn:ec.europa.eu:taxud:vies:services:checkVat:types", IsWrapped = true)]
    public partial class checkVatRequest
    {
        /// <summary>
        /// Order fixes the element sequence inside the checkVat wrapper: countryCode first, then
        /// vatNumber.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace = "urn:ec.europa.eu:taxud:vies:services:checkVat:types", Order = 0)]
        public string countryCode;

        [System.ServiceModel.MessageBodyMemberAttribute(Namespace = "urn:ec.europa.eu:taxud:vies:services:checkVat:types", Order = 1)]
        public string vatNumber;

        /// <summary>
        /// The serializer needs a parameterless constructor to build the message.
        /// </summary>
        public checkVatRequest()
        {
        }

        public checkVatRequest(string countryCode, string vatNumber)
        {
            this.countryCode = countryCode;
            this.vatNumber = vatNumber;
        }
    }

    [System.ServiceModel.MessageContractAttribute(WrapperName = "checkVatResponse", WrapperNamespace = "urn:ec.europa.eu:taxud:vies:services:checkVat:types", IsWrapped = true)]
    public partial class checkVatResponse
    {
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace = "urn:ec.europa.eu:taxud:vies:services:checkVat:types", Order = 0)]
        public string countryCode;

        [System.ServiceModel.MessageBodyMemberAttribute(Namespace = "urn:ec.europa.eu:taxud:vies:services:checkVat:types", Order = 1)]
        public string vatNumber;

        /// <summary>
        /// DataType "date" carries the date only, with no time part.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace = "urn:ec.europa.eu:taxud:vies:services:checkVat:types", Order = 2)]
        [System.Xml.Serialization.XmlElementAttribute(DataType = "date")]
        public System.DateTime requestDate;

        [System.ServiceModel.MessageBodyMemberAttribute(Namespace = "urn:ec.europa.eu:taxud:vies:services:checkVat:types", Order = 3)]
        public bool valid;

        /// <summary>
        /// IsNullable accepts xsi:nil for name and address, which then come back as null.
        /// </summary>
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace = "urn:ec.europa.eu:taxud:vies:services:checkVat:types", Order = 4)]
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public string name;

        [System.ServiceModel.MessageBodyMemberAttribute(Namespace = "urn:ec.europa.eu:taxud:vies:services:checkVat:types", Order = 5)]
        [System.Xml.Serialization.XmlElementAttribute(IsNullable = true)]
        public string address;
    }

    public partial class checkVatPortTypeClient : System.ServiceModel.ClientBase<checkVatPortType>, checkVatPortType
    {
        public checkVatPortTypeClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) :
                base(binding, remoteAddress)
        {
        }

        checkVatResponse checkVatPortType.checkVat(checkVatRequest request)
        {
            // The explicit interface method sends the request over the ClientBase channel.
            return base.Channel.checkVat(request);
        }

        /// <summary>
        /// The flat call builds a checkVatRequest, copies the response fields back into the ref and
        /// out arguments and returns requestDate. For example, with "BE" and "0123456789" both refs
        /// end up holding the values the service echoes back.
        /// </summary>
        public System.DateTime checkVat(ref string countryCode, ref string vatNumber, out bool valid, out string name, out string address)
        {
            checkVatResponse retVal = ((checkVatPortType)(this)).checkVat(new checkVatRequest(countryCode, vatNumber));
            countryCode = retVal.countryCode;
            vatNumber = retVal.vatNumber;
            valid = retVal.valid;
            name = retVal.name;
            address = retVal.address;
            return retVal.requestDate;
        }
    }
}
