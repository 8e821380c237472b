/*
 * Tests the WebServices client against a local stub service: job numbers, vendor and rule-set
 * data, quotes, version checks, lock codes and the EncryptionRoutines helper. User builds the
 * request data for a given rule set; only that ID varies between calls. AssertRefused checks that
 * a refusal surfaces as an exception whose Data entry "WebService" holds the reason text. The
 * refusal tests cover both arguments the client turns down before calling and IDs that pass its
 * checks but that the server does not know.
 */
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;
using TeldeVan.WebServices.Common;
using Xunit;

namespace TeldeVan.Tests
{
    using WebServices = TeldeVan.Comm.WebComm.WebServices;

    /// <summary>Jobs J30-J36 through WebServices, against the ClientServices stand-in that ./test.sh starts
    /// on localhost:8731 (the URL of the library's settings); its tables are stubs/WebServices/ClientServices.xml.</summary>
    public class WebServicesTests
    {
        /// <summary>
        /// xUnit makes a new instance for each test, so each test uses its own client.
        /// </summary>
        readonly WebServices web = new WebServices();

        /// <summary>
        /// Rule sets 10 and 11 exist in the stub tables; 9 is refused by the client's own check.
        /// </summary>
        static WebServices.WebUserData User(int ruleSetID) => new WebServices.WebUserData
        {
            UserID = "tester", JobName = "Controller board", JobRev = "B", VendorRuleSetID = ruleSetID, DLLVersion = "3.1",
            JobFileName = "controller.job", JobFileHashCode = new byte[] { 7, 0, 255, 42 }, JobParameters = "<Job />", QuoteParameters = "<Quote />",
        };

        [Fact]
        public void J30_JobNumberComesWithItsKeys()
        {
            WebServices.WebJobData job = web.RequestJobNumberV2(User(10));

            Assert.True(job.JobNumber >= 100000);
            // The key and IV are checked by byte length only: 32 and 16.
            Assert.Equal(32, job.SymmetricKey.Length);
            Assert.Equal(16, job.SymmetricIV.Length);
        }

        [Fact]
        public void J31_VendorDataAndOrderSites()
        {
            WebServices.WebVendorData vendor = web.RequestVendorData(102);

            Assert.Equal("Harbour PCB Works", vendor.VendName);
            Assert.Equal("http://localhost:8731/Orders/102/", vendor.VendOrderSite);
            Assert.Equal("http://localhost:8731/Quotes/102/", vendor.VendQuoteSite);
            Assert.Equal(new[] { 32, 16, 64 }, new[] { vendor.VendSymKey.Length, vendor.VendSymIV.Length, vendor.VendHashKey.Length });
            // A known first byte ties the key to the stub vendor record.
            Assert.Equal(0x7a, vendor.VendSymKey[0]);
            Assert.StartsWith("http://localhost", web.OrderWebSiteURL);
            Assert.StartsWith("ftp://localhost", web.OrderFTPSiteURL);
        }

        [Fact]
        public void J32_RuleSetsTheirXmlAndHash()
        {
            WebServices.WebRuleSetData flex = web.RequestCurrentRuleSetsV2().Single(r => r.RuleSetID == 11);
            Assert.Equal(102, flex.VendorID);
            Assert.Equal("Harbour PCB Works", flex.VendorName);
            Assert.Equal("Polyimide flex", flex.RuleSetName);
            Assert.Equal("Europe", flex.GeographicRegion);

            string xml = web.RequestRuleSetXML(11);
            Assert.Equal("0.10", XElement.Parse(xml).Elements("Rule").Single(r => (string)r.Attribute("Name") == "MinTrace").Attribute("Value").Value);
            // The hash must equal SHA-1 over the UTF-8 bytes of the XML text exactly as returned,
            // so any change in that text changes it.
            using (var sha = SHA1.Create())
                Assert.Equal(sha.ComputeHash(Encoding.UTF8.GetBytes(xml)), web.RequestRuleSetXMLHashCode(11));

            Assert.True(web.IsEZQMFG(10));
            Assert.False(web.IsEZQMFG(11));
        }

        [Fact]
        public void J33_QuoteOfAJobAndQuoteToolVersion()
        {
            int job = web.RequestJobNumberV2(User(11)).JobNumber;

            // Rule set 11 prices 120.00 setup + 0.09 per cm2 and layer: 10 boards x 2 layers x 50 cm2.
            XElement quote = XElement.Parse(web.RequestQuote(job,
                "<Board><Quantity>10</Quantity><Layers>2</Layers><Width>100</Width><Height>50</Height></Board>"));
            Assert.Equal(job.ToString(), (string)quote.Attribute("JobNumber"));
            // 0.09 x 10 boards x 2 layers x 50 cm2 (100 x 50 mm) = 90.00, plus 120.00 setup =
            // 210.00.
            Assert.Equal("210.00", (string)quote.Attribute("Price"));

            // A client older than the current tool version is told the newest version and its
            // download file name.
            WebServices.WebEZPCBVerData older = web.RequestEZPCBQuoteVer("3.1.9");
            Assert.Equal("3.2.0", older.EZPCBVersion);
            Assert.Equal("EZPCBQuote-3.2.0.zip", older.EZPCBFilename);
        }

        [Fact]
        public void J34_PostEventIsBetaPing()
        {
            web.PostEvent("tester", new[] { "No matching rule", "rule set 10" }, false);
            Assert.True(web.IsBeta());
            // Ping passes when it throws nothing.
            web.Ping();
        }

        [Fact]
        public void J35_VendorLockCodeIsRefused()
        {
            WebServices.KeyStatus status;
            // Both codes are refused, but for different reasons: the first is not found, the
            // second is not a dongle code.
            Assert.False(web.IsVendorLockCode("100-4711-0815", out status));
            Assert.Equal(WebServices.KeyStatus.NOTFOUND, status);

            Assert.False(web.IsVendorLockCode("LC-4711", out status));
            Assert.Equal(WebServices.KeyStatus.NOTDONGLE, status);
        }

        [Fact]
        public void J36_EncryptionRoundTripsAndSigns()
        {
            // Key bytes 1 to 32, a 16-byte IV and a 64-byte hash key, with encryption switched on.
            var enc = new EncryptionRoutines(Enumerable.Range(1, 32).Select(i => (byte)i).ToArray(), new byte[16], new byte[64], true);
            string secret = enc.EncryptSymString("Rule set 10");
            Assert.Equal("Rule set 10", enc.DecryptSymToString(secret));
            // The encrypted text differs from the plain Base64 of the UTF-16 bytes, so encryption
            // really took place.
            Assert.NotEqual(Convert.ToBase64String(Encoding.Unicode.GetBytes("Rule set 10")), secret);
            // The array round trip needs the original length, here 3 bytes.
            Assert.Equal(new byte[] { 9, 0, 200 }, enc.DecryptSymToArray(enc.EncryptSymArray(new byte[] { 9, 0, 200 }), 3));

            int len;
            // The length comes back through the out parameter and must be given again to validate;
            // a changed letter or a wrong length both fail.
            string token = enc.CreateHashCodeString("signed text", out len);
            Assert.Equal(20, len);
            Assert.True(enc.ValidateHashCodeString(token, len, "signed text"));
            Assert.False(enc.ValidateHashCodeString(token, len, "signed texT"));
            Assert.False(enc.ValidateHashCodeString(token, len + 1, "signed text"));

            var plain = new EncryptionRoutines(new byte[32], new byte[16], new byte[64], false);
            // With encryption switched off, the result is just the Base64 of the UTF-16 bytes.
            Assert.Equal(Convert.ToBase64String(Encoding.Unicode.GetBytes("open")), plain.EncryptSymString("open"));
        }

        [Fact]
        public void InvalidArgumentsAreRefusedBeforeTheCall()
        {
            // Each reason is matched as a substring of the exception's WebService entry.
            AssertRefused("Invalid VendorID", () => web.RequestVendorData(99));
            AssertRefused("Invalid ruleset ID", () => web.RequestRuleSetXML(9));
            AssertRefused("Invalid ruleset ID", () => web.RequestRuleSetXMLHashCode(9));
            AssertRefused("Invalid RuleSetID", () => web.RequestJobNumberV2(User(9)));
            AssertRefused("Invalid Job Number", () => web.RequestQuote(99999, "<Board />"));
            AssertRefused("Invalid LockingCode", () => web.IsVendorLockCode("", out _));
        }

        [Fact]
        public void ServerRefusalsReachTheCaller()
        {
            // These IDs pass the client's own range checks, so the refusal comes from the server.
            AssertRefused("Unknown Vendor 150", () => web.RequestVendorData(150));
            AssertRefused("Unknown RuleSet 12", () => web.RequestRuleSetXML(12));
            AssertRefused("Unknown job number 999999", () => web.RequestQuote(999999, "<Board />"));
        }

        static void AssertRefused(string reason, Action call)
        {
            // ThrowsAny accepts any exception type, derived ones included; the Data entry is cast
            // to string, and the reason must appear in it.
            Exception e = Assert.ThrowsAny<Exception>(call);
            Assert.Contains(reason, (string)e.Data["WebService"]);
        }
    }
}
