/*
 * Implements the WCF contract IService1 with two operations. GetData turns an integer into text,
 * so 5 gives "You entered: 5". GetDataUsingDataContract changes and returns the same CompositeType
 * it was given.
 */
using System;
using System.Web;
using System.Web.Services;
using System.Data.OracleClient;
using System.Runtime.Serialization;
using System.ServiceModel;

namespace PaySlipServices
{
    public class Service1 : IService1
    {
        public string GetData(int value)
        {
            return string.Format("You entered: {0}", value);
        }

        /// <summary>
        /// Throws on null. When BoolValue is true it appends "Suffix", so the default "Hello "
        /// becomes "Hello Suffix".
        /// </summary>
        public CompositeType GetDataUsingDataContract(CompositeType composite)
        {
            if (composite == null)
            {
                throw new ArgumentNullException("composite");
            }
            if (composite.BoolValue)
            {
                composite.StringValue += "Suffix";
            }
            return composite;
        }
    }
}

namespace PaySlipServices
{
    [ServiceContract]
    public interface IService1
    {
        [OperationContract]
        string GetData(int value);

        [OperationContract]
        CompositeType GetDataUsingDataContract(CompositeType composite);
    }

    [DataContract]
    public class CompositeType
    {
        /// <summary>
        /// These defaults apply to a new instance until the data members are set.
        /// </summary>
        bool boolValue = true;
        string stringValue = "Hello ";

        [DataMember]
        public bool BoolValue
        {
            get { return boolValue; }
            set { boolValue = value; }
        }

        [DataMember]
        public string StringValue
        {
            get { return stringValue; }
            set { stringValue = value; }
        }
    }
}
