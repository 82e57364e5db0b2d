/*
 * Calls the WCF Service1.svc endpoint over BasicHttpBinding through an IService1 channel, checking
 * both operations' results and that a null composite argument comes back as a fault.
 */
using System.ServiceModel;
using Xunit;

namespace PaySlipServices.Tests
{
    [Collection("web host")]
    public class Service1Tests
    {
        static ChannelFactory<IService1> Factory()
        {
            return new ChannelFactory<IService1>(new BasicHttpBinding(), new EndpointAddress(WebHost.BaseUrl + "Service1.svc"));
        }

        [Fact]
        public void GetDataAndTheDataContractAnswerOverHttp()
        {
            using (var f = Factory())
            {
                IService1 client = f.CreateChannel();

                Assert.Equal("You entered: 5", client.GetData(5));
                // The expected "Hello Suffix" shows the service appends "Suffix" to StringValue
                // when BoolValue is true.
                Assert.Equal("Hello Suffix", client.GetDataUsingDataContract(new CompositeType { BoolValue = true, StringValue = "Hello " }).StringValue);
            }
        }

        [Fact]
        public void NullCompositeIsAFault()
        {
            using (var f = Factory())
            {
                IService1 client = f.CreateChannel();

                // ThrowsAny accepts FaultException or any subclass of it, such as a typed
                // FaultException<T>.
                Assert.ThrowsAny<FaultException>(() => client.GetDataUsingDataContract(null));
            }
        }
    }
}
