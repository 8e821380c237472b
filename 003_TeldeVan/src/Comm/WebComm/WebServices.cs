using System;
using System.Linq;

using TeldeVan.Comm.WebComm.client.com;
using TeldeVan.WebServices.Common;
using TeldeVan.Comm.WebComm.Properties;

namespace TeldeVan.Comm.WebComm
{ 
    /// <summary>
    /// This object wraps the WebComm object. It is responsible for managing the web access of one quote data dll such as 
    /// the VMVend.dll.  Version 3.0 data is encrypted and validated.
    /// </summary>
    public class WebServices
    {
        // Encryption components of the vendor authentication system.  They
        // must match the keys used on the server.

        static byte[] symKey    = new byte[32];
  
        static byte[] symIV     = new byte[16];
            
        static byte[] hashKey   = new byte[64];

        private EncryptionRoutines encMethods = new EncryptionRoutines(symKey, symIV, hashKey, encrypt);

        static bool encrypt = true;

        public string OrderWebSiteURL
        {
            get
            {
                return Settings.Default.OrderWebSiteURL;
            }
        }

        public string OrderFTPSiteURL
        {
            get
            {
                return Settings.Default.OrderFTPSiteURL;
            }
        }

        public struct WebJobData
        {
            private int jobNumber;
            private byte[] symmetricKey;
            private byte[] symmetricIV;
            /// <summary>
            /// JobNumber returned from a job number request
            /// </summary>
            public int JobNumber { get { return jobNumber; } set { jobNumber = value; } }

            /// <summary>
            /// The symmetric key sent in a request job number web response. 
            /// </summary>
            public byte[] SymmetricKey { get { return symmetricKey; } set { symmetricKey = value; } }
            /// <summary>
            /// The symmetric iv sent in a request job number web response.
            /// </summary>
            public byte[] SymmetricIV { get { return symmetricIV; } set { symmetricIV = value; } }
        };

        public class WebUserData
        {
            public WebUserData()
            {
                userID = "";
                jobName = "";
                vendorRuleSetID = 0;
                dllVersion = "";                         
                jobFileHashCode = null;
                JobParameters = "";
                jobRev = "";
                jobFileName = "";
                quoteParameters = "";
                userCatagory = WebServices.UserType.USER;
            }
            private string userID;
            private string jobName;
            private int vendorRuleSetID;
            private string dllVersion;
            private byte[] jobFileHashCode;
            private string jobParameters;
            private string jobRev;
            private string jobFileName;
            private string quoteParameters;
            private WebServices.UserType userCatagory;

            public string UserID
            {
                get { return userID; }
                set { userID = value; }
            }

            public string JobName
            {
                get { return jobName; }
                set { jobName = value; }
            }

            public int VendorRuleSetID
            {
                get { return vendorRuleSetID; }
                set { vendorRuleSetID = value; }
            }

            public string DLLVersion
            {
                get { return dllVersion; }
                set { dllVersion = value; }
            }

            public byte[] JobFileHashCode
            {
                get { return jobFileHashCode; }
                set { jobFileHashCode = value; }
            }

            public string JobParameters
            {
                get { return jobParameters; }
                set { jobParameters = value; }
            }

            public string JobRev
            {
                get { return jobRev; }
                set { jobRev = value; }
            }

            public string JobFileName
            {
                get { return jobFileName; }
                set { jobFileName = value; }
            }

            public string QuoteParameters
            {
                get { return quoteParameters; }
                set { quoteParameters = value; }
            }

            public WebServices.UserType UserCatagory
            {
                get { return userCatagory; }
                set { userCatagory = value; }
            }
        }



        public struct WebVendorData
        {
            private string vendOrderSite;
            private string vendDataSite;
            private string vendQuoteSite;
            private string vendName;
            private byte[] vendSymKey;
            private byte[] vendSymIV;
            private byte[] vendHashKey;
            /// <summary>
            /// The URL of the server used to conduct an order
            /// </summary>
            public string VendOrderSite { get { return vendOrderSite; } set { vendOrderSite = value; } }
            /// <summary>
            /// The URL of the server used to conduct other services
            /// </summary>
            public string VendDataSite { get { return vendDataSite; } set { vendDataSite = value; } }
            /// <summary>
            /// The URL of the server used to conduct vendor quote request.
            /// </summary>
            public string VendQuoteSite { get { return vendQuoteSite; } set { vendQuoteSite = value; } }
            /// <summary>
            /// The name of the vendor.
            /// </summary>
            public string VendName { get { return vendName; } set { vendName = value; } }
            /// <summary>
            /// The vendor specified symmetric encryption key
            /// </summary>
            public byte[] VendSymKey { get { return vendSymKey; } set { vendSymKey = value; } }
            /// <summary>
            /// The vendor specified symmetric encryption IV
            /// </summary>
            public byte[] VendSymIV { get { return vendSymIV; } set { vendSymIV = value; } }
            /// <summary>
            /// The vendor specified hash encoding key
            /// </summary>
            public byte[] VendHashKey { get { return vendHashKey; } set { vendHashKey = value; } }
        };

        public struct WebRuleSetData
        {
            private int ruleSetID;
            private int vendorID;
            private string vendorName;
            
            private string ruleSetType;
            /// <summary>
            /// The ruleset name returned for a web service call requesting ruleset data
            /// </summary>
            private string ruleSetName;
            private string minDLLReq;
            private string geographicRegion;
            
            /// <summary>
            /// The RuelsetID of this ruleset
            /// </summary>
            public int RuleSetID { get { return ruleSetID; } set { ruleSetID = value; } }
            /// <summary>
            /// The VendorID of the ruleset
            /// </summary>
            public int VendorID { get { return vendorID; } set { vendorID = value; } }
            public string VendorName { get { return vendorName; } set { vendorName = value; } }
            public string RuleSetType { get { return ruleSetType; } set { ruleSetType = value; } }
            public string RuleSetName { get { return ruleSetName; } set { ruleSetName = value; } }
            public string MinDLLReq { get { return minDLLReq; } set { minDLLReq = value; } }
            public string GeographicRegion { get { return geographicRegion; } set { geographicRegion = value; } }
        };

        public struct WebEZPCBVerData
        {
            private string ezPCBVer;
            private string ezPCBFilename;

            public string EZPCBVersion { get { return ezPCBVer; } set { ezPCBVer = value; } }
            public string EZPCBFilename { get { return ezPCBFilename; } set { ezPCBFilename = value; } }
        };

        /// <summary>
        /// Available user types
        /// </summary>
        public enum UserType
        { USER, VENDOR }

        public enum KeyStatus
        { NOTFOUND, ACTIVE, NOTACTIVE, VENDORNOTACTIVE, VENDORNOTFOUND, NOTDONGLE }
        /// <summary>
        /// Version 3.0 of PCBWebServices data format. Getthe server to reply with a job number and 
        /// a symmetric key available for encryption of data returned in the order data flow and score response data flow
        /// </summary>
        /// <param name="user">The user, job and ruleset data sent with the request</param>
        /// <returns>The job number and symmetric keys sent to the requesting entity</returns>
        public WebJobData RequestJobNumberV2(WebUserData user)
        {
            string ex = string.Empty;
            if (user.VendorRuleSetID < 10)
                ex = "Invalid RuleSetID";
            if (user.JobName == null || user.JobName.Length == 0)
            {
                if (ex.Length > 0) ex += ", ";
                ex += "Jobname required";
            }
            if (user.JobRev.Length <= 0)
            {
                if (ex.Length > 0) ex += ", ";
                ex += "JobRev required";
            }
            if (user.UserID == null || user.UserID.Length == 0)
            {
                if (ex.Length > 0) ex += ", ";
                ex += "UserID required";
            }
            if (user.JobParameters == null || user.JobParameters.Length == 0)
            {
                if (ex.Length > 0) ex += ", ";
                ex += "JobParameters required";
            }
            if (user.DLLVersion == null || user.DLLVersion.Length == 0)
            {
                if (ex.Length > 0) ex += ", ";
                ex += "DLLVersion required";
            }
            if (user.VendorRuleSetID <= 0)
            {
                if (ex.Length > 0) ex += ", ";
                ex += "VendorRuleSetID required";
            }
            if (user.JobFileName.Length <= 0)
            {
                if (ex.Length > 0) ex += ", ";
                ex += "JobFileName required";
            }
            if (user.JobFileHashCode == null || user.JobFileHashCode.Length == 0)
            {
                if (ex.Length > 0) ex += ", ";
                ex += "Job file hashcode required";
            }
            if (user.QuoteParameters.Length <= 0)
            {
                if (ex.Length > 0) ex += ", ";
                ex += "QuoteParameters required";
            }
            if(ex.Length > 0)
            {
                Exception exm = new Exception("RequestJobNumber error");
                exm.Data.Add("WebService", ex);
                throw exm;
            }

            UserData ud = new UserData();
            WebJobData wjd = new WebJobData();
            ClientServices ss = new ClientServices();
            RequestHeader hv = new RequestHeader();

            // Encrypt the request  values

            hv.userName = encMethods.EncryptSymString("Client");
            hv.password = encMethods.EncryptSymString("RequestJob");

            ud.UserID = encMethods.EncryptSymString(user.UserID);
            ud.JobName = encMethods.EncryptSymString(user.JobName);
            ud.VendorRuleSetID = encMethods.EncryptSymString(user.VendorRuleSetID.ToString());
            ud.DllVersion = encMethods.EncryptSymString(user.DLLVersion);
            ud.JobFileHashCode = encMethods.EncryptSymArray(user.JobFileHashCode);
            ud.JobFileHashCodeLen = encMethods.EncryptSymString(Convert.ToString(user.JobFileHashCode.Length));
            ud.JobParameters = encMethods.EncryptSymString(user.JobParameters);
            ud.JobRev = encMethods.EncryptSymString(user.JobRev);
            ud.JobFileName = encMethods.EncryptSymString(user.JobFileName);
            ud.QuoteParameters = encMethods.EncryptSymString(user.QuoteParameters);

            string ucstr = System.Enum.GetName(typeof(WebServices.UserType), user.UserCatagory);
            ud.UserCatagory = encMethods.EncryptSymString(ucstr);

            // Make the Hascode to be consistent with the server.
            string st = ud.UserID + ud.JobName + ud.VendorRuleSetID + ud.DllVersion + ud.JobFileHashCode + ud.JobFileHashCodeLen +
                ud.JobParameters + ud.JobFileName + ud.JobRev + ud.QuoteParameters + ud.UserCatagory;

            int lenout;
            hv.token = encMethods.CreateHashCodeString(st, out lenout);
            hv.tokenLen = encMethods.EncryptSymString(lenout.ToString());
            ss.RequestHeaderValue = hv;

            // Send to server
            JobData job = ss.RequestJobV2(ud);

            // Verify the hash code and get out the data
            hv = ss.RequestHeaderValue;

            // Check to see that the web serviced actually made the return
            if (hv == null || (encMethods.DecryptSymToString(hv.password) != "ReplyData" || encMethods.DecryptSymToString(hv.userName) != "Server"))
            {
                Exception exm = new Exception("RequestJobNumber error");
                exm.Data.Add("WebService", "The user/ password returned by the web service does not validate");
                throw exm;
            }

            string stringToChk = job.JobNumber + job.SymmetricIV + job.SymmetricIVLen + job.SymmetricKey + job.SymmetricKeyLen;
            int ln = Convert.ToInt32(encMethods.DecryptSymToString(hv.tokenLen));

            if (!encMethods.ValidateHashCodeString(hv.token, ln, stringToChk))
            {
                Exception exm = new Exception("RequestJobNumber error");
                exm.Data.Add("WebService", "The hash code returned by the web service does not validate");
                throw exm;
            }

            // Validation is complete.
            wjd.JobNumber = Convert.ToInt32(encMethods.DecryptSymToString(job.JobNumber));
            int keyLn = Convert.ToInt32(encMethods.DecryptSymToString(job.SymmetricKeyLen));
            int ivLen = Convert.ToInt32(encMethods.DecryptSymToString(job.SymmetricIVLen));
            wjd.SymmetricKey = encMethods.DecryptSymToArray(job.SymmetricKey, keyLn);
            wjd.SymmetricIV = encMethods.DecryptSymToArray(job.SymmetricIV, ivLen);

            return wjd;
        }


        /// <summary>
        /// Allows the requesting component to get vendor data embedded in the webservice.
        /// </summary>
        /// <param name="vendorID">Vendor ID is an integer uniquely assigned to each vendor</param>
        /// <returns>
        /// <P>VendorData structure.</P>
        /// <P>vendOrderSite is the server URL used to order a quote</P>
        /// <P>vendDataSite is the server URL used to obtain other persisent data</P>
        /// <P>vendQuoteSite is the server URL used by some vendors to compute quotes on the server</P>
        /// <P>vendSymKey is the vendor specific simmtric encryption key</P>
        /// <P>vendSymIV is the vendor specific simmtric encryption IV</P>
        /// <P>vendHashKey is the vendor specific encryption key</P> 
        /// </returns>
        public WebVendorData RequestVendorData(int vendorID)
        {
            if(vendorID < 100)
            {
                Exception exm = new Exception("RequestVendorData error");
                exm.Data.Add("WebService", "Invalid VendorID");
                throw exm;
            }

            return PrivateRequestVendorData(vendorID);
        }



        private WebVendorData PrivateRequestVendorData(int VendorID)
        {
            VendorData vendData = new VendorData();
            WebVendorData wvd = new WebVendorData();

            ClientServices ss = new ClientServices();
            RequestHeader hv = new RequestHeader();

            // Encrypt the request values

            hv.userName = encMethods.EncryptSymString("User");
            hv.password = encMethods.EncryptSymString("RequestVendor");

            string vendIDStr = encMethods.EncryptSymString(VendorID.ToString());
            string stringToHash = vendIDStr;

            int lenout;
            hv.token = encMethods.CreateHashCodeString(stringToHash, out lenout);
            hv.tokenLen = encMethods.EncryptSymString(lenout.ToString());
            ss.RequestHeaderValue = hv;

            // Send to server to get the VendorData
            try
            {
                vendData = ss.RequestVendor(vendIDStr);
                hv = ss.RequestHeaderValue;

            }
            catch(System.Net.WebException e)
            {
                System.Net.WebException we = new System.Net.WebException("Error Accessing Web. Your internet connection may be unavailable");
                we.Data.Add("WebService", e.Message);
                throw we;

            }
            catch(Exception e)
            {
                Exception ex = new Exception("RequestVendorData error");
                ex.Data.Add("WebService", e.Message);
                throw ex;
            }

            if (hv == null || (encMethods.DecryptSymToString(hv.password) != "ReplyVendor" || encMethods.DecryptSymToString(hv.userName) != "Server"))
            {
                Exception ex = new Exception("RequestVendorData error");
                ex.Data.Add("WebService", "The user/ password returned by the web service does not validate");
                throw ex; 
            }

            // Verify the hash code and get out the data.
            string stringToChk = vendData.VendQuoteSite + vendData.VendDataSite + vendData.VendHashKey + vendData.VendHashKeyLen + vendData.VendName +
                vendData.VendSymIV + vendData.VendSymIVLen + vendData.VendSymKey + vendData.VendSymKeyLen + vendData.VendOrderSite;

            int ln = Convert.ToInt32(encMethods.DecryptSymToString(hv.tokenLen));

            if (!encMethods.ValidateHashCodeString(hv.token, ln, stringToChk))
            {
                Exception ex = new Exception("RequestVendorData error");
                ex.Data.Add("WebService", "The hash code returned by the web service does not validate");
                throw ex; 
            }

            // Validation is complete. Get out the decrypted info.

            wvd.VendName = encMethods.DecryptSymToString(vendData.VendName);
            wvd.VendOrderSite = encMethods.DecryptSymToString(vendData.VendOrderSite);
            wvd.VendDataSite = encMethods.DecryptSymToString(vendData.VendDataSite);
            wvd.VendQuoteSite = encMethods.DecryptSymToString(vendData.VendQuoteSite);

            int keyLn = Convert.ToInt32(encMethods.DecryptSymToString(vendData.VendSymKeyLen));
            int ivLen = Convert.ToInt32(encMethods.DecryptSymToString(vendData.VendSymIVLen));
            int hlen = Convert.ToInt32(encMethods.DecryptSymToString(vendData.VendHashKeyLen));

            wvd.VendSymKey = encMethods.DecryptSymToArray(vendData.VendSymKey, keyLn);
            wvd.VendSymIV = encMethods.DecryptSymToArray(vendData.VendSymIV, ivLen);
            wvd.VendHashKey = encMethods.DecryptSymToArray(vendData.VendHashKey, hlen);

            return wvd;
        }


        /// <summary>
        /// Returns the state of the server status flag.
        /// </summary>
        /// <param name="RuleSetID"></param>
        /// <returns></returns>
        public bool IsEZQMFG(int RuleSetID)
        {
            string rsIDstr = encMethods.EncryptSymString(RuleSetID.ToString());
            ClientServices ss = new ClientServices();
            ss.RequestHeaderValue = new RequestHeader();

            return ss.IsEZQMFG(rsIDstr);
        }

        /// <summary>
        /// This method should be used when requesting ruleset data
        /// </summary>
        /// <returns>
        /// An array of WebRuleSetData containing the current ruleset data.
        /// </returns>
        public WebRuleSetData[] RequestCurrentRuleSetsV2()
        {
            return PrivateRequestCurrentRuleSetsV2();
        }


        private WebRuleSetData[] PrivateRequestCurrentRuleSetsV2()
        {
                RuleSetData[] encRulesData;

                ClientServices ss = new ClientServices();
                RequestHeader hv = new RequestHeader();

                // Encrypt the request values

                hv.userName = encMethods.EncryptSymString("User");
                hv.password = encMethods.EncryptSymString("RequestRuleSets");

                string stringToHash = "";

                int lenout;
                hv.token = encMethods.CreateHashCodeString(stringToHash, out lenout);
                hv.tokenLen = encMethods.EncryptSymString(lenout.ToString());
                ss.RequestHeaderValue = hv;

                // Send to server to get the RuleSetsData
                try
                {
                    encRulesData = ss.RequestCurrentRuleSetsV2();
                    hv = ss.RequestHeaderValue;

                }
                catch (System.Net.WebException e)
                {
                    System.Net.WebException we = new System.Net.WebException("Error Accessing Web. Your internet connection may be unavailable");
                    we.Data.Add("WebService", e.Message);
                    throw we;

                }
                catch (Exception e)
                {
                    Exception ex = new Exception("GetRuleSets error");
                    ex.Data.Add("WebService", e.Message);
                    throw ex;
                }

                if (hv == null || (encMethods.DecryptSymToString(hv.password) != "ReplyRules" || encMethods.DecryptSymToString(hv.userName) != "Server"))
                {
                    Exception ex = new Exception("GetRuleSets error");
                    ex.Data.Add("WebService", "The user/ password returned by the web service does not validate");
                    throw ex;
                }


                string stringToChk;
                // Unencrypt all the values.  Notice that some of the raw informaiton is combined into 
                // a srtring for HashCode testing.
                WebRuleSetData[] rulesData = DecryptReturnedRulesetDataV2(encRulesData, out stringToChk);

                // Verify the hash code.
                int ln = Convert.ToInt32(encMethods.DecryptSymToString(hv.tokenLen));
                if (!encMethods.ValidateHashCodeString(hv.token, ln, stringToChk))
                {
                    Exception ex = new Exception("GetRuleSets error");
                    ex.Data.Add("WebService", "The hash code returned by the web service does not validate");
                    throw ex;
                }

                return rulesData;

        }


         /// <summary>
        /// Gets the EZPCB version number and file name available on the server.
       /// </summary>
       /// <returns></returns>
        public WebEZPCBVerData RequestEZPCBQuoteVer(string verVMEZ)
        {
            if (verVMEZ == null || verVMEZ.Length == 0)
            {
                Exception ex = new Exception("RequestEZPCBQuoteVer error");
                ex.Data.Add("WebService", "Invalid VMEZ version number");
                throw ex;
            }

            return PrivateRequestEZPCBQuoteVer(verVMEZ);
        }


        private WebEZPCBVerData PrivateRequestEZPCBQuoteVer(string verVMEZ)
        {
            EZPCBVerData versions = new EZPCBVerData();
            WebEZPCBVerData rsd = new WebEZPCBVerData();

            ClientServices ss = new ClientServices();

            // Send to server to get the version data
            try
            {
                versions = ss.RequestEZPCBQuoteVer(verVMEZ);
            }
            catch (System.Net.WebException e)
            {
                System.Net.WebException we = new System.Net.WebException("Error Accessing Web. Your internet connection may be unavailable");
                we.Data.Add("WebService", e.Message);
                throw we;

            }
            catch (Exception e)
            {
                Exception ex = new Exception("RequestEZPCBQuoteVer error");
                ex.Data.Add("WebService", e.Message);
                throw ex;
            }

            rsd.EZPCBVersion = versions.EZPCBVersion;
            rsd.EZPCBFilename = versions.EZPCBFilename;

            return rsd;
        }

        /// <summary>
        /// Gets the XML text representing the contents of a RuleSet.  If the XML text is deciphered by .NET's
        /// XML serializer it will create the object representing the RuleSet.  But, most users will not need to
        /// call this function unless they backed up the earliest version of their integration code and they
        /// want to test it against old RuleSets to make sure it still works with the old codes.
        /// </summary>
        /// <param name="ruleSetID">The ruleset ID to for requesting the ruleset data.</param>
        /// <returns>The ruleset as XML data.</returns>
        public string RequestRuleSetXML(int ruleSetID)
        {
            if (ruleSetID < 10)
            {
                Exception ex = new Exception("RequestRuleSetXML error");
                ex.Data.Add("WebService", "Invalid ruleset ID");
                throw ex;
            }

            return PrivateRequestRuleSetXML(ruleSetID);

        }


        private string PrivateRequestRuleSetXML(int ruleSetID)
        {
                string encXMLData = "";

                ClientServices ss = new ClientServices();
                RequestHeader hv = new RequestHeader();

                // Encrypt the request values

                hv.userName = encMethods.EncryptSymString("User");
                hv.password = encMethods.EncryptSymString("RequestRuleSetXML");

                string ruleSetIDStr = encMethods.EncryptSymString(ruleSetID.ToString());
                string stringToHash = ruleSetIDStr;

                int lenout;
                hv.token = encMethods.CreateHashCodeString(stringToHash, out lenout);
                hv.tokenLen = encMethods.EncryptSymString(lenout.ToString());
                ss.RequestHeaderValue = hv;

                // Send to server to get the ruleset XML data

                try
                {
                    encXMLData = ss.RequestRuleSetXML(ruleSetIDStr);
                    hv = ss.RequestHeaderValue;
                }
                catch (System.Net.WebException e)
                {
                    System.Net.WebException we = new System.Net.WebException("Error Accessing Web. Your internet connection may be unavailable");
                    we.Data.Add("WebService", e.Message);
                    throw we;

                }
                catch (Exception e)
                {
                    Exception ex = new Exception("RequestRuleSetXML error");
                    ex.Data.Add("WebService", e.Message);
                    throw ex;
                }

                if (hv == null || (encMethods.DecryptSymToString(hv.password) != "ReplyRuleSetXML" || encMethods.DecryptSymToString(hv.userName) != "Server"))
                {
                    Exception ex = new Exception("RequestRuleSetXML error");
                    ex.Data.Add("WebService", "The user/ password returned by the web service does not validate");
                    throw ex;

                }


                // Verify the hash code and get out the data.
                string stringToChk = encXMLData;
                int ln = Convert.ToInt32(encMethods.DecryptSymToString(hv.tokenLen));

                if (!encMethods.ValidateHashCodeString(hv.token, ln, stringToChk))
                {
                    Exception ex = new Exception("RequestRuleSetXML error");
                    ex.Data.Add("WebService", "The hash code returned by the web service does not validate");
                    throw ex;

                }

                return encMethods.DecryptSymToString(encXMLData);

        }

        /// <summary>
        /// Method supports testing.  It returns the hash code for the ruleset XML code.  Testers can use this 
        /// to verify the hash code is what is output from the web service XML file.
        /// </summary>
        /// <param name="ruleSetID">ruleset id to retrieve</param>
        /// <returns>The hash code of the ruleset XML file</returns>
        public byte[] RequestRuleSetXMLHashCode(int ruleSetID)
        {
            if (ruleSetID < 10)
            {
                Exception ex = new Exception("RequestRuleSetXML error");
                ex.Data.Add("WebService", "Invalid ruleset ID");
                throw ex;
            }

            return PrivateRequestRuleSetXMLHashCode(ruleSetID);

        }



        private byte[] PrivateRequestRuleSetXMLHashCode(int ruleSetID)
        {

            ClientServices ss = new ClientServices();
            XMLHashData xmlHash = new XMLHashData();

            RequestHeader hv = new RequestHeader();


            // Encrypt the request values

            hv.userName = encMethods.EncryptSymString("Client");
            hv.password = encMethods.EncryptSymString("RequestXMLHashCode");

            string ruleSetIDStr = encMethods.EncryptSymString(ruleSetID.ToString());
            string stringToHash = ruleSetIDStr;

            int lenout;
            hv.token = encMethods.CreateHashCodeString(stringToHash, out lenout);
            hv.tokenLen = encMethods.EncryptSymString(lenout.ToString());
            ss.RequestHeaderValue = hv;

            // Send to server
            try
            {
                xmlHash = ss.RequestXMLHashCode(ruleSetIDStr);
                hv = ss.RequestHeaderValue;
            }
            catch (System.Net.WebException e)
            {
                System.Net.WebException we = new System.Net.WebException("Error Accessing Web. Your internet connection may be unavailable");
                we.Data.Add("WebService", e.Message);
                throw we;

            }
            catch (Exception e)
            {
                Exception ex = new Exception("RequestRuleSetXMLHashCode error");
                ex.Data.Add("WebService", e.Message);
                throw ex;
            }

            if (hv == null || (encMethods.DecryptSymToString(hv.password) != "ReplyXMLHash" || encMethods.DecryptSymToString(hv.userName) != "Server"))
            {
                Exception ex = new Exception("RequestRuleSetXMLHashCode error");
                ex.Data.Add("WebService", "The user/ password returned by the web service does not validate");
                throw ex;
            }

            // Verify the hash code and get out the data.
            string stringToChk = xmlHash.XMLHashCode + xmlHash.XMLHashCodeLen;
            int ln = Convert.ToInt32(encMethods.DecryptSymToString(hv.tokenLen));

            if (!encMethods.ValidateHashCodeString(hv.token, ln, stringToChk))
            {
                Exception ex = new Exception("RequestRuleSetXMLHashCode error");
                ex.Data.Add("WebService", "The hash code returned by the web service does not validate");
                throw ex;
            }

            int lenOut = Convert.ToInt32(encMethods.DecryptSymToString(xmlHash.XMLHashCodeLen));
            return encMethods.DecryptSymToArray(xmlHash.XMLHashCode, lenOut);

        }
        /// <summary>
        /// Requests a quote for a job from the server.
        /// </summary>
        /// <param name="jobNumber">The job number obtained in a call to request a job number</param>
        /// <param name="xmlQuoteParams">The XML file output by the descision engiine written when SaveDataForQuote was called on the descision engine session</param>
        /// <returns></returns>
        public string RequestQuote(int jobNumber, string xmlQuoteParams)
        {
            string strEx = "";
            if (jobNumber < 100000)
                strEx = "Invalid Job Number";
            if (xmlQuoteParams == null || xmlQuoteParams.Length == 0)
            {
                if (strEx.Length > 0) strEx += ", ";
                strEx += "Xml parameters for quote request missing";
            }

            if (strEx.Length > 0)
            {
                Exception ex = new Exception("RequestQuote error");
                ex.Data.Add("WebService", strEx);
                throw ex;
            }

            return PrivateRequestQuote(jobNumber, xmlQuoteParams);

        }



        private string PrivateRequestQuote(int jobNumber, string xmlQuoteParams)
        {

            ClientServices ss = new ClientServices();
            string encryptedMFGText;

            RequestHeader hv = new RequestHeader();
            // Encrypt the request values

            hv.userName = encMethods.EncryptSymString("User");
            hv.password = encMethods.EncryptSymString("RequestQuote");

            string jobNumStr = encMethods.EncryptSymString(jobNumber.ToString());
            string encryptedXMLParams = encMethods.EncryptSymString(xmlQuoteParams);
            string stringToHash = jobNumStr + encryptedXMLParams;

            int lenout;
            hv.token = encMethods.CreateHashCodeString(stringToHash, out lenout);
            hv.tokenLen = encMethods.EncryptSymString(lenout.ToString());
            ss.RequestHeaderValue = hv;

            try
            {
                encryptedMFGText = ss.RequestQuote(jobNumStr, encryptedXMLParams);
                hv = ss.RequestHeaderValue;
            }
            catch (System.Net.WebException e)
            {
                System.Net.WebException we = new System.Net.WebException("Error Accessing Web. Your internet connection may be unavailable");
                we.Data.Add("WebService", e.Message);
                throw we;

            }
            catch (Exception e)
            {
                Exception ex = new Exception("RequestQuote error");
                ex.Data.Add("WebService", e.Message);
                throw ex;
            }

            // Check to see that the web services actually made the return
            if (hv == null || (encMethods.DecryptSymToString(hv.password) != "ReplyQuoteRequest" || encMethods.DecryptSymToString(hv.userName) != "Server"))
            {
                Exception ex = new Exception("RequestRuleSetXMLHashCode error");
                ex.Data.Add("WebService", "The user/ password returned by the web service does not validate");
                throw ex;
            }

            // Verify the hash code and get out the data.
            string stringToChk = encryptedMFGText;
            int ln = Convert.ToInt32(encMethods.DecryptSymToString(hv.tokenLen));

            if (!encMethods.ValidateHashCodeString(hv.token, ln, stringToChk))
            {
                Exception ex = new Exception("RequestQuote error");
                ex.Data.Add("WebService", "The hash code returned by the web service does not validate");
                throw ex;
            }

            return encMethods.DecryptSymToString(encryptedMFGText);
        }


        /// <summary>
        /// Event notification presently sent when a matching event is sent to be logged but no matching rule is found.
        /// The API should be robust enough to get through this type of log event.
        /// <P>UserID: The userid the user provided to log into PCBWeb.</P>
        /// <P>MsgLogMessages: Message lines to be logged. There must be a minimum of one message line.</P>
        /// <P>sendEmail: If true create an email notificaiton. Otherwise just post logging information.</P>
        /// </summary>
        public void PostEvent(string userID, string[] msgs, bool sendEmail)
        {
            string strEx = "";
            if(userID.Length == 0)
                strEx = "UserID missing";
            if(msgs.Length == 0)
            {
                if (strEx.Length > 0) strEx += ", ";
                strEx += "Message missing";
            }

            if (strEx.Length > 0)
            {
                Exception ex = new Exception("PosetEvent error");
                ex.Data.Add("WebService", strEx);
                throw ex;
            }

            PrivatePostEvent(userID, msgs, sendEmail);
        }



        private void PrivatePostEvent(string userID, string[] msgs, bool sendEmail)
        {

            ClientServices ss = new ClientServices();
            RequestHeader hv = new RequestHeader();

            // Encrypt the request values

            hv.userName = encMethods.EncryptSymString("User");
            hv.password = encMethods.EncryptSymString("PostEvent");

            string encUserID = encMethods.EncryptSymString(userID);
            string allmsgs = "";
            string [] encmsgs = new string[msgs.Length];
            for (int j = 0; j < msgs.Length; j++)
            {
                encmsgs[j] = encMethods.EncryptSymString(msgs[j]);
                allmsgs = allmsgs + encmsgs[j];
            }

            string encSendEmail = encMethods.EncryptSymString(sendEmail ? "True" : "False");
            string stringToHash = encUserID + allmsgs + encSendEmail;

            int lenout;
            hv.token = encMethods.CreateHashCodeString(stringToHash, out lenout);
            hv.tokenLen = encMethods.EncryptSymString(lenout.ToString());
            ss.RequestHeaderValue = hv;

            ss.PostEvent(encUserID, encmsgs, encSendEmail);

        }

        /// <summary>
        /// This method determines whether the server is in a Beta Test mode. It is exposed for the convenience of the Beta Testers.
        /// </summary>
        public bool IsBeta()
        {
            ClientServices ss = new ClientServices();
            RequestHeader hv = new RequestHeader();

            // Encrypt the request values

            hv.userName = encMethods.EncryptSymString("User");
            hv.password = encMethods.EncryptSymString("IsBeta");

            ss.RequestHeaderValue = hv;

            bool beta = false;
            try
            {
                beta = ss.IsBeta();
                hv = ss.RequestHeaderValue;

            }
            catch (System.Net.WebException e)
            {
                System.Net.WebException we = new System.Net.WebException("Error Accessing Web. Your internet connection may be unavailable");
                we.Data.Add("WebService", e.Message);
                throw we;

            }
            catch (Exception e)
            {
                Exception ex = new Exception("IsBeta error");
                ex.Data.Add("WebService", e.Message);
                throw ex;
            }

            if (hv == null || (encMethods.DecryptSymToString(hv.password) != "IsBeta" || encMethods.DecryptSymToString(hv.userName) != "Server"))
            {
                Exception ex = new Exception("IsBeta error");
                ex.Data.Add("WebService", "The user/ password returned by the web service does not validate");
                throw ex;

            }

            return beta;
        }

        /// <summary>
        /// LockingCode may be acquired by a call to RequestKey() in the vendor dll.
        /// </summary>
        public bool IsVendorLockCode(string lockingCode, out KeyStatus status)
        {
            bool lockCodeStatus = false;
            string statusReportedString = "";
            if (lockingCode.Length == 0)
            {
                statusReportedString = "Invalid LockingCode";
                Exception ex = new Exception("RequestQuote error");
                ex.Data.Add("WebService", statusReportedString);
                throw ex;
            }

            if(!lockingCode.Contains("100-"))
            {
                status = KeyStatus.NOTDONGLE;
                lockCodeStatus = false;
            }
            else
            {
                lockCodeStatus = PrivateIsVendorLockCode(lockingCode, out status);
            }

            return lockCodeStatus;
        }



        private bool PrivateIsVendorLockCode(string lockingCode, out KeyStatus status)
        {
            bool lockCodeStatus = false;
            status = KeyStatus.NOTFOUND;
            string statusReportedString = "";

            ClientServices ss = new ClientServices();
            RequestHeader hv = new RequestHeader();


            // Encrypt the request values

            hv.userName = encMethods.EncryptSymString("User");
            hv.password = encMethods.EncryptSymString("IsVendorLockCode");

            string encryptedCode = encMethods.EncryptSymString(lockingCode);
            string stringToHash = encryptedCode;

            int lenout;
            hv.token = encMethods.CreateHashCodeString(stringToHash, out lenout);
            hv.tokenLen = encMethods.EncryptSymString(lenout.ToString());
            ss.RequestHeaderValue = hv;

            // Send to server to get the Key status
            try
            {
                lockCodeStatus = ss.IsVendorLockCode(encryptedCode, out statusReportedString);
                hv = ss.RequestHeaderValue;
            }
            catch (System.Net.WebException e)
            {
                System.Net.WebException we = new System.Net.WebException("Error Accessing Web. Your internet connection may be unavailable");
                we.Data.Add("WebService", e.Message);
                throw we;

            }
            catch (Exception e)
            {
                Exception ex = new Exception("IsVendorLockCode error");
                ex.Data.Add("WebService", e.Message);
                throw ex;
            }

            if (hv == null || (encMethods.DecryptSymToString(hv.password) != "VendorLockCode" || encMethods.DecryptSymToString(hv.userName) != "Server"))
            {
                Exception ex = new Exception("IsVendorLockCode error");
                ex.Data.Add("WebService", "The user/ password returned by the web service does not validate");
                throw ex;
            }

            // Verify the hash code and get out the data.
            string stringToCheck = statusReportedString;
            int ln = Convert.ToInt32(encMethods.DecryptSymToString(hv.tokenLen));

            if (!encMethods.ValidateHashCodeString(hv.token, ln, stringToCheck))
            {
                Exception ex = new Exception("IsVendorLockCode error");
                ex.Data.Add("WebService", "The hash code returned by the web service does not validate");
                throw ex;
            }
            statusReportedString = encMethods.DecryptSymToString(statusReportedString);
            status = (KeyStatus)Enum.Parse(typeof(KeyStatus),statusReportedString, true);


            return lockCodeStatus;
        }

        /// <summary>
        /// Use this method if there is no other way for a pingover.  The method 
        /// will pinhg but no useful data is returned.
        /// </summary>
        public void Ping()
        {
            ClientServices ss = new ClientServices();

            ss.Ping();
        }



        private WebRuleSetData[] DecryptReturnedRulesetDataV2(RuleSetData[] encRulesData, out string stringToValidate)
        {
            WebRuleSetData[] rulesData = new WebRuleSetData[encRulesData.Length];
            stringToValidate = "";
            try
            {
                for (int j = 0; j < encRulesData.Length; j++)
                {
                    stringToValidate = stringToValidate + encRulesData[j].RuleSetID;
                    rulesData[j].RuleSetID = Convert.ToInt32(encMethods.DecryptSymToString(encRulesData[j].RuleSetID));
                    stringToValidate = stringToValidate + encRulesData[j].VendorID;
                    rulesData[j].VendorID = Convert.ToInt32(encMethods.DecryptSymToString(encRulesData[j].VendorID));
                    stringToValidate = stringToValidate + encRulesData[j].RuleSetType;
                    rulesData[j].RuleSetType = encMethods.DecryptSymToString(encRulesData[j].RuleSetType);
                    stringToValidate = stringToValidate + encRulesData[j].RuleSetName;
                    rulesData[j].RuleSetName = encMethods.DecryptSymToString(encRulesData[j].RuleSetName);
                    stringToValidate = stringToValidate + encRulesData[j].MinDLLReq;
                    rulesData[j].MinDLLReq = encMethods.DecryptSymToString(encRulesData[j].MinDLLReq);
                    stringToValidate = stringToValidate + encRulesData[j].GeographicRegion;
                    rulesData[j].GeographicRegion = encMethods.DecryptSymToString(encRulesData[j].GeographicRegion);
                    stringToValidate = stringToValidate + encRulesData[j].VendorName;
                    rulesData[j].VendorName = encMethods.DecryptSymToString(encRulesData[j].VendorName);
                }
            }
            catch (Exception e)
            {
                Exception ex = new Exception("RequestCurrentRuleSets error");
                ex.Data.Add("WebService", e.Message);
                throw ex;
            }

            return rulesData;
        }


    }
}
