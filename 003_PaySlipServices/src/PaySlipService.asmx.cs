/*
 * Exposes a web method that checks a caller's credentials against a user table and then returns
 * payment receipt rows for one reference ID, optionally limited to an instrument date range.
 * getReceipts calls getconstring to build an Oracle connection string from a password that a
 * remote service decrypts. It opens two connections on that string, running the login count on one
 * and the receipt query on the other. Every outcome comes back as a DataTable: either the receipt
 * rows or an ErrorDetails table with one message row.
 */
using System;
using System.Linq;
using System.Web;
using System.Web.Services;
using System.Data.OracleClient;
using System.Data;
using System.Configuration;
using System.Runtime.Remoting.Messaging;
using GeneralServiceBL;

namespace PaySlipServices
{
    [WebService(Namespace = "http://tempuri.org/")]
    [WebServiceBinding(ConformsTo = WsiProfiles.BasicProfile1_1)]
    [System.ComponentModel.ToolboxItem(false)]
    public class PaySlipService : System.Web.Services.WebService
    {
        /// <summary>
        /// Checks run in a fixed order: blank credentials, login count, missing reference ID, date
        /// range, then the query. The first check that fails ends the call with its message table.
        /// </summary>
        [WebMethod]
        public DataTable getReceipts(string GCUserID, string GCPassword, string UniqueRefID, string FromDate, string ToDate)
        {
            // Each error path adds one column and one row to this table and then returns, so the
            // table never gets a second column.
            DataTable dterr = new DataTable("ErrorDetails");
            // Only empty strings are rejected here. Null credentials pass this check and are bound
            // below as empty strings.
            if (GCUserID != "" && GCPassword != "")
            {
                // The login count and the receipt rows are filled into separate tables.
                DataTable VendorIDresult = new DataTable("MainSubReceiptBalanceDetailsResult");
                DataTable LoginResult = new DataTable();
                string constr = getconstring();
                string strsql = "";

                // Both connections use the same connection string. The finally block closes both
                // on every return path, including the early error returns.
                OracleConnection conn_glb_pd_tn_ready = new OracleConnection(constr);
                OracleConnection conn_mktg_tn_ready = new OracleConnection(constr);
                conn_glb_pd_tn_ready.Open();
                try
                {
                conn_mktg_tn_ready.Open();

                // Counts user rows whose id matches and whose stored password, passed through the
                // database function cnfgtr_decoder, equals the supplied password.
                strsql = "select count(*) from cnfgtr_user_mstr b where b.userid=:userid and cnfgtr_decoder(b.upassword) in (:upassword)";

                OracleDataAdapter da1 = new OracleDataAdapter(strsql, conn_glb_pd_tn_ready);
                da1.SelectCommand.Parameters.AddWithValue("userid", GCUserID ?? string.Empty);
                da1.SelectCommand.Parameters.AddWithValue("upassword", GCPassword ?? string.Empty);
                da1.Fill(LoginResult);
                conn_glb_pd_tn_ready.Close();

                // Login succeeds only when exactly one user row matches. A count of 0 or 2 goes to
                // the invalid credentials message.
                if (Convert.ToString(LoginResult.Rows[0][0]) == "1")
                {
                    // Joins each payment entry N to its additional info M by instrument ID. DECODE
                    // maps a DEPOSITED status to SUCCESS with code '0' and any other status to NOT
                    // DEPOSITED with code '1'. It maps payer type 1 to Customer, 2 to Intermediary
                    // and anything else to NA.
                    string GetPayslipquery = "select M.num_instrument_id as MAIN_RECEIPT_NUMBER,N.dat_instrument_rcvd_date as MAIN_RECEIPT_CREATION_DATE,";
                    GetPayslipquery = GetPayslipquery + " N.Txt_Payer_Customer_Id as PAYER_ID,DECODE(M.Num_Payer_Type, 1, 'Customer', 2, 'Intermediary', 'NA') as PAYER_TYPE,";
                    GetPayslipquery = GetPayslipquery + " M.Txt_Payer_Name as PAYER_NAME,N.Txt_Instrument_No as INSTRUMENTNO,N.Dat_Instrument_Date as INSTRUMENTDATE,";
                    GetPayslipquery = GetPayslipquery + " N.NUM_INSTRUMENT_AMT as INSTRUMENTAMOUNT,M.Txt_Information_3 as HouseBankAccountNo,";
                    GetPayslipquery = GetPayslipquery + " N.Num_House_Bank_Branch_Cd as HousbankId,N.TXT_PAYMENT_MODE_CD as PaymentMode,";
                    GetPayslipquery = GetPayslipquery + " M.Txt_Information_9 as IMD_CODE,N.NUM_DEPOSIT_OFFICE_CD as RECEIPT_LOCATION,";
                    GetPayslipquery = GetPayslipquery + " DECODE(N.Txt_Status, 'DEPOSITED', 'SUCCESS', 'NOT DEPOSITED') as STATUS_MSG,";
                    GetPayslipquery = GetPayslipquery + " DECODE(N.Txt_Status, 'DEPOSITED', '0', '1') as STATUS_CODE ";
                    GetPayslipquery = GetPayslipquery + " from acc_payment_addl_info M, acc_payment_entry N";
                    GetPayslipquery = GetPayslipquery + " where N.num_instrument_id = M.num_instrument_id";

                    // A reference ID is required. The clause is appended here, and its :refid
                    // value is bound just before the query runs.
                    if (UniqueRefID != "" && UniqueRefID != null)
                    {
                        GetPayslipquery = GetPayslipquery + " and M.txt_information_20 in (:refid)";
                    }
                    else
                    {
                        dterr.Columns.Add("Information");
                        DataRow dr = dterr.NewRow();
                        dr["Information"] = "Please Enter Unique Reference ID";
                        dterr.Rows.Add(dr);
                        return dterr;
                    }
                    if ((FromDate != null && FromDate != "") || (ToDate != null && ToDate != ""))
                    {
                        // This only passes when both dates are non-empty and the current culture
                        // reads both. For example, a FromDate with an empty ToDate returns "Please
                        // Enter Correct Date Range".
                        DateTime FromDT, ToDT;
                        if ((FromDate != null || FromDate != "") && (ToDate == null || ToDate == "") || ((ToDate != null || ToDate != "") && ((FromDate == null || FromDate == ""))) || !DateTime.TryParse(FromDate, out FromDT) || !DateTime.TryParse(ToDate, out ToDT))
                        {
                            dterr.Columns.Add("Information");
                            DataRow dr = dterr.NewRow();
                            dr["Information"] = "Please Enter Correct Date Range";
                            dterr.Rows.Add(dr);
                            return dterr;
                        }
                        else
                        {
                            // Parsed dates are rewritten in month/day/year form to match the
                            // mm/dd/yyyy mask passed to TO_DATE, so the database reads them the
                            // same way whatever culture parsed the input.
                            string FromDate_Str = FromDT.ToString("MM/dd/yyyy");
                            string ToDate_Str = ToDT.ToString("MM/dd/yyyy");
                            if (!(FromDate_Str == "" && FromDate_Str == null && ToDate_Str == "") || ToDate_Str != null)
                            {
                                GetPayslipquery = GetPayslipquery + " and N.Dat_Instrument_Date between TO_DATE('" + FromDate_Str + "', 'mm/dd/yyyy') and TO_DATE('" + ToDate_Str + "','mm/dd/yyyy')";
                            }
                        }
                    }
                    OracleDataAdapter dacobr = new OracleDataAdapter(GetPayslipquery, conn_mktg_tn_ready);
                    // Binds the single reference value for the IN list, so M.txt_information_20
                    // must equal it exactly.
                    dacobr.SelectCommand.Parameters.AddWithValue("refid", UniqueRefID);
                    dacobr.Fill(VendorIDresult);
                    conn_mktg_tn_ready.Close();
                    // An empty result is reported as an Information message rather than as an
                    // empty table.
                    if (VendorIDresult.Rows.Count > 0)
                    { return VendorIDresult; }
                    else
                    {
                        dterr.Columns.Add("Information");
                        DataRow dr = dterr.NewRow();
                        dr["Information"] = "NO DATA FOUND";
                        dterr.Rows.Add(dr);
                        return dterr;
                    }
                }
                else
                {
                    dterr.Columns.Add("Error");
                    DataRow dr = dterr.NewRow();
                    dr["Error"] = "Invalid User ID or Password";
                    dterr.Rows.Add(dr);
                    return dterr;
                }
                }
                finally { conn_glb_pd_tn_ready.Close(); conn_mktg_tn_ready.Close(); }
            }
            else
            {
                dterr.Columns.Add("Error");
                DataRow dr = dterr.NewRow();
                dr["Error"] = "Please enter Valid User ID or Password";
                dterr.Rows.Add(dr);
                return dterr;
            }
        }

        /// <summary>
        /// Reads two key settings and the decryption service address from app settings, then asks
        /// that service to decrypt the database password. It wraps the password in a connection
        /// string with a fixed user, a fixed data source and a pool limit of 30.
        /// </summary>
        public string getconstring()
        {
            string Password = string.Empty;
            try
            {
                string KeyVal1 = System.Configuration.ConfigurationManager.AppSettings["Secretkey1"].ToString();
                string KeyVal2 = System.Configuration.ConfigurationManager.AppSettings["Secretkey2"].ToString();
                string Outputfile = System.Configuration.ConfigurationManager.AppSettings["Secretfilepath"].ToString();
                string ServiceURL = System.Configuration.ConfigurationManager.AppSettings["ConPwdServiceURL"].ToString();
                string PoolSize = "30";

                GeneralServiceBL.Service1 objRefservice = new GeneralServiceBL.Service1();
                objRefservice.Url = ServiceURL;
                Password = objRefservice.DecryptPasswordOnly(KeyVal1, KeyVal2);
                Password = "User ID=ins;Password=" + Password + ";Data Source=conf;max pool size=" + PoolSize;
                return Password;
            }
            catch (Exception ex)
            {
                // On any failure, such as a missing setting (ToString on null) or an unreachable
                // service, this returns the exception message itself. getReceipts then passes that
                // message to OracleConnection as its connection string.
                return ex.Message;
            }
        }
    }
}
