/*
 * Runs the getReceipts SOAP operation end to end against the live web host. PaySlipClient sends a
 * document-style call and casts the first returned value to a DataTable, and each test checks that
 * table. A success returns receipt rows. A refusal returns a table named ErrorDetails with one
 * row, whose Error or Information column holds the message. Because the class belongs to the "web
 * host" collection, the shared WebHost fixture starts the server and loads the test data before
 * any test here runs.
 */
using System.Data;
using System.Linq;
using System.Web.Services;
using System.Web.Services.Protocols;
using Xunit;

namespace PaySlipServices.Tests
{
    // A SOAP 1.1 client of PaySlipService.asmx, as wsdl.exe would generate it.
    [WebServiceBinding(Name = "PaySlipServiceSoap", Namespace = "http://tempuri.org/")]
    public class PaySlipClient : SoapHttpClientProtocol
    {
        /// <summary>
        /// The address is set in the constructor from WebHost.BaseUrl, so every client targets the
        /// host that the fixture started.
        /// </summary>
        public PaySlipClient() { Url = WebHost.BaseUrl + "PaySlipService.asmx"; }

        [SoapDocumentMethod("http://tempuri.org/getReceipts")]
        public DataTable getReceipts(string GCUserID, string GCPassword, string UniqueRefID, string FromDate, string ToDate)
        {
            // Invoke returns the response values in order, and index 0 is the method's return
            // value, which the serializer rebuilds as a DataTable.
            return (DataTable)Invoke("getReceipts", new object[] { GCUserID, GCPassword, UniqueRefID, FromDate, ToDate })[0];
        }
    }

    [Collection("web host")]
    public class PaySlipServiceTests
    {
        /// <summary>
        /// Each call builds a new client, so no client state carries from one request to the next.
        /// </summary>
        static DataTable Receipts(string user, string password, string refId, string from, string to)
        {
            return new PaySlipClient().getReceipts(user, password, refId, from, to);
        }

        [Fact]
        public void KnownUserAndReferenceGetBothReceipts()
        {
            DataTable t = Receipts("PSTEST", "ps-secret", "PSTEST-REF", "", "");

            Assert.Equal(2, t.Rows.Count);
            // The rows are sorted by receipt number because the service's row order is not
            // asserted, and the expected arrays below then match by position.
            var receipts = t.Rows.Cast<DataRow>().OrderBy(r => r["MAIN_RECEIPT_NUMBER"].ToString()).ToList();
            Assert.Equal(new[] { "990001", "990002" }, receipts.Select(r => r["MAIN_RECEIPT_NUMBER"].ToString()));
            Assert.Equal(new[] { "SUCCESS", "NOT DEPOSITED" }, receipts.Select(r => r["STATUS_MSG"].ToString()));
            Assert.Equal(new[] { "0", "1" }, receipts.Select(r => r["STATUS_CODE"].ToString()));
        }

        [Fact]
        public void DateRangeKeepsOnlyTheReceiptsDatedInIt()
        {
            DataTable t = Receipts("PSTEST", "ps-secret", "PSTEST-REF", "2024-03-01", "2024-03-31");

            // Assert.Single also fails if both receipts come back, so this proves the range
            // excludes the second receipt.
            Assert.Equal("990001", Assert.Single(t.Rows.Cast<DataRow>())["MAIN_RECEIPT_NUMBER"].ToString());
        }

        [Fact]
        public void RefusalsBeyondThePoolSizeLeaveTheServiceAnswering()
        {
            // getconstring's pool holds 30 connections; each refusal below returns before the receipts query.
            for (int i = 0; i < 33; i++)
                Assert.Equal("ErrorDetails", (i % 3 == 0 ? Receipts("PSTEST", "wrong", "PSTEST-REF", "", "")
                    : i % 3 == 1 ? Receipts("PSTEST", "ps-secret", "", "", "") : Receipts("PSTEST", "ps-secret", "PSTEST-REF", "2024-03-01", "")).TableName);

            // This final successful query fails if the 33 refusals above, 11 of each kind, left
            // connections held from the pool.
            Assert.Equal(2, Receipts("PSTEST", "ps-secret", "PSTEST-REF", "", "").Rows.Count);
        }

        [Theory]
        [InlineData("", "ps-secret", "PSTEST-REF", "", "", "Error", "Please enter Valid User ID or Password")]
        [InlineData("PSTEST", "wrong", "PSTEST-REF", "", "", "Error", "Invalid User ID or Password")]
        [InlineData("PSTEST", "ps-secret", "", "", "", "Information", "Please Enter Unique Reference ID")]
        [InlineData("PSTEST", "ps-secret", "PSTEST-REF", "2024-03-01", "", "Information", "Please Enter Correct Date Range")]
        [InlineData("PSTEST", "ps-secret", "PSTEST-REF", "2024-03-01", "end of March", "Information", "Please Enter Correct Date Range")]
        [InlineData("PSTEST", "ps-secret", "NO-SUCH-REF", "", "", "Information", "NO DATA FOUND")]
        public void RefusalsComeBackAsAOneRowErrorTable(string user, string password, string refId, string from, string to, string column, string message)
        {
            DataTable t = Receipts(user, password, refId, from, to);

            Assert.Equal("ErrorDetails", t.TableName);
            // The InlineData rows pair login refusals with the Error column and input or no-data
            // refusals with the Information column.
            Assert.Equal(message, Assert.Single(t.Rows.Cast<DataRow>())[column]);
        }
    }
}
