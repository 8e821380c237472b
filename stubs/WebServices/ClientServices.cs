// Stand-in for the maker's ClientServices web service (the server of 003's WebServices). It decrypts
// and checks every request with 003's EncryptionRoutines (the same keys as the client), signs every
// reply the same way, and answers from the tables of ClientServices.xml beside it and from its state
// in the host's data folder (the jobs it has numbered, the events posted to it).
// IsVendorLockCode is a licence check: this stand-in always refuses it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Linq;
using TeldeVan.Comm.WebComm.client.com;
using TeldeVan.WebServices.Common;

namespace WebServicesHost
{
    /// <summary>
    /// Answers SOAP web methods. Most methods first run Check, which compares the decrypted user
    /// name and password in Header with fixed values and, when a hash input is given, validates the
    /// header token over it. The values in each reply are encrypted with the one shared
    /// EncryptionRoutines instance, and Reply then replaces Header with a server name, a reply
    /// password and a token over the concatenated reply fields. Rule sets, vendors and settings are
    /// reloaded from ClientServices.xml on every read of Tables. Job numbers start at 100001 and
    /// come from the line count of a jobs file in Host.DataFolder, which is read and appended under
    /// jobsLock. RequestQuote finds the job by that number and prices the board from the Price
    /// element of the job's rule set.
    /// </summary>
    [WebService(Namespace = "http://www.TeldeVan.com/WebServices/ClientServices")]
    [WebServiceBinding(Name = "ClientServicesSoap")]
    public class ClientServices : WebService
    {
        static readonly EncryptionRoutines enc = new EncryptionRoutines(new byte[32], new byte[16], new byte[64], true);
        static readonly object jobsLock = new object();

        public RequestHeader Header;

        static XElement Tables => XElement.Load(Path.Combine(HttpRuntime.AppDomainAppPath, "ClientServices.xml"));
        static string JobsFile => Path.Combine(Host.DataFolder, "ClientServicesJobs.txt");

        [WebMethod]
        [SoapHeader("Header", Direction = SoapHeaderDirection.InOut)]
        public JobData RequestJobV2(UserData user)
        {
            Check("Client", "RequestJob", user.UserID + user.JobName + user.VendorRuleSetID + user.DllVersion + user.JobFileHashCode +
                user.JobFileHashCodeLen + user.JobParameters + user.JobFileName + user.JobRev + user.QuoteParameters + user.UserCatagory);
            XElement ruleSet = RuleSet(user.VendorRuleSetID);

            int number;
            lock (jobsLock)
            {
                number = 100001 + (File.Exists(JobsFile) ? File.ReadAllLines(JobsFile).Length : 0);
                File.AppendAllText(JobsFile, string.Join("\t", number, (string)ruleSet.Attribute("ID"),
                    enc.DecryptSymToString(user.UserID), enc.DecryptSymToString(user.JobName), enc.DecryptSymToString(user.JobRev),
                    enc.DecryptSymToString(user.JobFileName), enc.DecryptSymToString(user.UserCatagory)) + Environment.NewLine);
            }

            byte[] key = new byte[32], iv = new byte[16];
            using (var rng = RandomNumberGenerator.Create()) { rng.GetBytes(key); rng.GetBytes(iv); }
            var job = new JobData
            {
                JobNumber = enc.EncryptSymString(number.ToString()),
                SymmetricKey = enc.EncryptSymArray(key), SymmetricKeyLen = enc.EncryptSymString(key.Length.ToString()),
                SymmetricIV = enc.EncryptSymArray(iv), SymmetricIVLen = enc.EncryptSymString(iv.Length.ToString()),
            };
            Reply("ReplyData", job.JobNumber + job.SymmetricIV + job.SymmetricIVLen + job.SymmetricKey + job.SymmetricKeyLen);
            return job;
        }

        [WebMethod]
        [SoapHeader("Header", Direction = SoapHeaderDirection.InOut)]
        public VendorData RequestVendor(string vendorID)
        {
            Check("User", "RequestVendor", vendorID);
            XElement v = Find("Vendor", enc.DecryptSymToString(vendorID));
            byte[] symKey = Hex(v, "SymKey"), symIV = Hex(v, "SymIV"), hashKey = Hex(v, "HashKey");
            var data = new VendorData
            {
                VendName = Enc(v, "Name"), VendOrderSite = Enc(v, "OrderSite"), VendDataSite = Enc(v, "DataSite"), VendQuoteSite = Enc(v, "QuoteSite"),
                VendSymKey = enc.EncryptSymArray(symKey), VendSymKeyLen = enc.EncryptSymString(symKey.Length.ToString()),
                VendSymIV = enc.EncryptSymArray(symIV), VendSymIVLen = enc.EncryptSymString(symIV.Length.ToString()),
                VendHashKey = enc.EncryptSymArray(hashKey), VendHashKeyLen = enc.EncryptSymString(hashKey.Length.ToString()),
            };
            Reply("ReplyVendor", data.VendQuoteSite + data.VendDataSite + data.VendHashKey + data.VendHashKeyLen + data.VendName +
                data.VendSymIV + data.VendSymIVLen + data.VendSymKey + data.VendSymKeyLen + data.VendOrderSite);
            return data;
        }

        [WebMethod]
        [SoapHeader("Header", Direction = SoapHeaderDirection.InOut)]
        public RuleSetData[] RequestCurrentRuleSetsV2()
        {
            Check("User", "RequestRuleSets", "");
            XElement tables = Tables;
            var sets = new List<RuleSetData>();
            string signed = "";
            foreach (XElement r in tables.Elements("RuleSet"))
            {
                XElement vendor = tables.Elements("Vendor").First(v => (string)v.Attribute("ID") == (string)r.Attribute("Vendor"));
                var d = new RuleSetData
                {
                    RuleSetID = Enc(r, "ID"), VendorID = Enc(r, "Vendor"), RuleSetType = Enc(r, "Type"), RuleSetName = Enc(r, "Name"),
                    MinDLLReq = Enc(r, "MinDLLReq"), GeographicRegion = Enc(r, "GeographicRegion"), VendorName = Enc(vendor, "Name"),
                };
                signed += d.RuleSetID + d.VendorID + d.RuleSetType + d.RuleSetName + d.MinDLLReq + d.GeographicRegion + d.VendorName;
                sets.Add(d);
            }
            Reply("ReplyRules", signed);
            return sets.ToArray();
        }

        [WebMethod]
        [SoapHeader("Header", Direction = SoapHeaderDirection.InOut)]
        public string RequestRuleSetXML(string ruleSetID)
        {
            Check("User", "RequestRuleSetXML", ruleSetID);
            string xml = enc.EncryptSymString(RuleSet(ruleSetID).ToString());
            Reply("ReplyRuleSetXML", xml);
            return xml;
        }

        [WebMethod]
        [SoapHeader("Header", Direction = SoapHeaderDirection.InOut)]
        public XMLHashData RequestXMLHashCode(string ruleSetID)
        {
            Check("Client", "RequestXMLHashCode", ruleSetID);
            byte[] hash;
            using (var sha = SHA1.Create())
                hash = sha.ComputeHash(Encoding.UTF8.GetBytes(RuleSet(ruleSetID).ToString()));
            var data = new XMLHashData { XMLHashCode = enc.EncryptSymArray(hash), XMLHashCodeLen = enc.EncryptSymString(hash.Length.ToString()) };
            Reply("ReplyXMLHash", data.XMLHashCode + data.XMLHashCodeLen);
            return data;
        }

        /// <summary>Prices the board described by the quote parameters (Quantity, Layers, Width and Height in mm)
        /// with the Price of the job's rule set.</summary>
        [WebMethod]
        [SoapHeader("Header", Direction = SoapHeaderDirection.InOut)]
        public string RequestQuote(string jobNumber, string xmlQuoteParams)
        {
            Check("User", "RequestQuote", jobNumber + xmlQuoteParams);
            string number = enc.DecryptSymToString(jobNumber);
            string[] job;
            lock (jobsLock)
                job = (File.Exists(JobsFile) ? File.ReadAllLines(JobsFile) : new string[0])
                    .Select(l => l.Split('\t')).FirstOrDefault(f => f[0] == number);
            if (job == null)
                throw new SoapException("Unknown job number " + number, SoapException.ClientFaultCode);

            XElement board = XElement.Parse(enc.DecryptSymToString(xmlQuoteParams));
            Func<string, decimal> value = name => decimal.Parse(board.DescendantsAndSelf(name).Select(e => e.Value).FirstOrDefault() ??
                throw new SoapException("Quote parameter " + name + " missing", SoapException.ClientFaultCode), CultureInfo.InvariantCulture);
            decimal quantity = value("Quantity"), layers = value("Layers"), area = value("Width") * value("Height") / 100m;
            XElement price = Find("RuleSet", job[1]).Element("Price");
            decimal total = (decimal)price.Attribute("Setup") + quantity * layers * area * (decimal)price.Attribute("PerCm2PerLayer");

            string quote = enc.EncryptSymString(new XElement("Quote", new XAttribute("JobNumber", number), new XAttribute("RuleSetID", job[1]),
                new XAttribute("Quantity", quantity), new XAttribute("Layers", layers), new XAttribute("AreaCm2", area),
                new XAttribute("Price", decimal.Round(total, 2).ToString("0.00", CultureInfo.InvariantCulture))).ToString());
            Reply("ReplyQuoteRequest", quote);
            return quote;
        }

        /// <summary>Records the event in ClientServicesEvents.txt of the data folder (no mail is sent from here).</summary>
        [WebMethod]
        [SoapHeader("Header", Direction = SoapHeaderDirection.InOut)]
        public void PostEvent(string userID, string[] msgs, string sendEmail)
        {
            Check("User", "PostEvent", userID + string.Concat(msgs) + sendEmail);
            File.AppendAllText(Path.Combine(Host.DataFolder, "ClientServicesEvents.txt"),
                DateTime.UtcNow.ToString("s") + "\t" + enc.DecryptSymToString(userID) + "\temail=" + enc.DecryptSymToString(sendEmail) +
                string.Concat(msgs.Select(m => "\t" + enc.DecryptSymToString(m))) + Environment.NewLine);
        }

        [WebMethod]
        [SoapHeader("Header", Direction = SoapHeaderDirection.InOut)]
        public bool IsBeta()
        {
            Check("User", "IsBeta", null);
            Reply("IsBeta", null);
            return (bool)Tables.Attribute("Beta");
        }

        /// <summary>A licence check: always refused.</summary>
        [WebMethod]
        [SoapHeader("Header", Direction = SoapHeaderDirection.InOut)]
        public bool IsVendorLockCode(string lockingCode, out string status)
        {
            Check("User", "IsVendorLockCode", lockingCode);
            status = enc.EncryptSymString("NOTFOUND");
            Reply("VendorLockCode", status);
            return false;
        }

        [WebMethod]
        [SoapHeader("Header", Direction = SoapHeaderDirection.InOut)]
        public bool IsEZQMFG(string ruleSetID)
        {
            return (bool)RuleSet(ruleSetID).Attribute("EZQMFG");
        }

        /// <summary>The current quote tool's version; its file name only when the caller's version is older.</summary>
        [WebMethod]
        public EZPCBVerData RequestEZPCBQuoteVer(string verVMEZ)
        {
            XElement tables = Tables;
            string current = (string)tables.Attribute("EZPCBVersion");
            Version caller;
            if (!Version.TryParse(verVMEZ, out caller))
                throw new SoapException("Invalid version " + verVMEZ, SoapException.ClientFaultCode);
            return new EZPCBVerData
            {
                EZPCBVersion = current,
                EZPCBFilename = caller < new Version(current) ? (string)tables.Attribute("EZPCBFilename") : "",
            };
        }

        [WebMethod]
        public void Ping()
        {
        }

        /// <summary>Refuses a request whose user, password or hash code does not validate (hashed null: no hash code sent).</summary>
        void Check(string user, string password, string hashed)
        {
            if (Header == null || Header.userName == null || Header.password == null ||
                enc.DecryptSymToString(Header.userName) != user || enc.DecryptSymToString(Header.password) != password)
                throw new SoapException("The user/ password of the request does not validate", SoapException.ClientFaultCode);
            if (hashed != null && (Header.token == null || Header.tokenLen == null ||
                !enc.ValidateHashCodeString(Header.token, Convert.ToInt32(enc.DecryptSymToString(Header.tokenLen)), hashed)))
                throw new SoapException("The hash code of the request does not validate", SoapException.ClientFaultCode);
        }

        void Reply(string password, string hashed)
        {
            Header = new RequestHeader { userName = enc.EncryptSymString("Server"), password = enc.EncryptSymString(password) };
            if (hashed == null) return;
            int len;
            Header.token = enc.CreateHashCodeString(hashed, out len);
            Header.tokenLen = enc.EncryptSymString(len.ToString());
        }

        static XElement RuleSet(string encryptedID) => Find("RuleSet", enc.DecryptSymToString(encryptedID));

        static XElement Find(string table, string id) =>
            Tables.Elements(table).FirstOrDefault(e => (string)e.Attribute("ID") == id) ??
            throw new SoapException("Unknown " + table + " " + id, SoapException.ClientFaultCode);

        static string Enc(XElement e, string attribute) => enc.EncryptSymString((string)e.Attribute(attribute));

        static byte[] Hex(XElement e, string attribute)
        {
            string hex = (string)e.Attribute(attribute);
            return Enumerable.Range(0, hex.Length / 2).Select(i => Convert.ToByte(hex.Substring(2 * i, 2), 16)).ToArray();
        }
    }
}
