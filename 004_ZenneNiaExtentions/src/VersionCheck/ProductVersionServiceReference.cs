using System.ServiceModel;
using System.ServiceModel.Channels;

namespace ZenneNia.Extentions.ProductVersionServiceReference
{
    /// <summary>
    /// The package update web service (SOAP 1.1): the latest build of a package as "MMmm_bbbbbbbb".
    /// </summary>
    [ServiceContract(Namespace = "http://tempuri.org/", ConfigurationName = "ProductVersionServiceReference.SoftwareInformationSoap")]
    public interface SoftwareInformationSoap
    {
        [OperationContract(Action = "http://tempuri.org/GetLatestBuildVersion", ReplyAction = "*")]
        string GetLatestBuildVersion(string packageName);
    }

    /// <summary>
    /// The client of the update web service at the address it is given.
    /// </summary>
    public class SoftwareInformationSoapClient : ClientBase<SoftwareInformationSoap>, SoftwareInformationSoap
    {
        public SoftwareInformationSoapClient(Binding binding, EndpointAddress remoteAddress)
            : base(binding, remoteAddress)
        {
        }

        public string GetLatestBuildVersion(string packageName)
        {
            return Channel.GetLatestBuildVersion(packageName);
        }
    }
}
