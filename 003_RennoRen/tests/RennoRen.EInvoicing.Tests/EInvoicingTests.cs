/*
 * Tests exercise SVC's Ibanity and Peppol calls against an einvoicing.py process. The fixture
 * starts that process with an accounts file, a server certificate and key, and a CA, then points
 * http_proxy at it. Each test instance sets the working folder to the fixture's folder, because
 * SVC reads its client certificate file and invoice.xml from relative names there. Replies are
 * checked by substring, and Id pulls the first JSON "id" out of an upload reply so it can be
 * passed to the status calls.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using TestKit;
using Xunit;

namespace RennoRen.EInvoicing.Tests
{
    /// <summary>
    /// The e-invoicing stand-in for Ibanity and CodaBox, reached through Mono's proxy variable with a
    /// test authority in Mono's trust store, and the client certificate file IbanityP.jam made with
    /// SVC's password in the working folder.
    /// </summary>
    public sealed class EInvoicingFixture : IDisposable
    {
        /// <summary>
        /// These values appear both in accounts.json and in the assertions, so they must stay in
        /// step.
        /// </summary>
        public const string Supplier = "6f0e1c2a-supplier", Licence = "L-77", User = "codauser", Password = "coda-pw";
        public readonly string Work = StandIn.NewFolder("einvoicing");
        public readonly StandIn Services;

        public EInvoicingFixture()
        {
            // The certificate files are written into Work under the password SVC uses, so
            // IbanityGetToken finds a readable client certificate there.
            StandIn.MakeCertificates(Work, "YOUR_CERTIFICATE_PASSWORD");
            string accounts = Path.Combine(Work, "accounts.json");
            // One approved supplier and three customer references are registered; a number missing
            // from "customers" produces the resourceNotFound reply.
            File.WriteAllText(accounts, @"{
  ""ibanity"": {""client_id"": ""YOUR_IBANITY_CLIENT_ID"", ""client_secret"": ""YOUR_IBANITY_CLIENT_SECRET"",
    ""suppliers"": {""" + Supplier + @""": {""enterpriseIdentification"": {""vatNumber"": ""BE0999888777""}, ""onboardingStatus"": ""APPROVED""}},
    ""customers"": [""9925:BE0123456789"", ""0208:0123456789"", ""0088:5412345000013""]},
  ""codabox"": {""user"": """ + User + @""", ""password"": """ + Password + @""",
    ""company_token"": ""YOUR_CODABOX_COMPANY_TOKEN"", ""test_company_token"": ""YOUR_CODABOX_TEST_COMPANY_TOKEN"",
    ""licences"": [""" + Licence + @"""], ""receivers"": [""9925:BE0123456789""]}
}");
            Services = new StandIn("einvoicing.py", accounts, Path.Combine(Work, "server.pem"), Path.Combine(Work, "server.key"), Path.Combine(Work, "ca.pem"));
            Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" + Services.Port + "/");
            // A minimal UBL invoice is used for every upload test.
            File.WriteAllText(Path.Combine(Work, "invoice.xml"), "<Invoice xmlns=\"urn:oasis:names:specification:ubl:schema:xsd:Invoice-2\"><ID>1</ID></Invoice>");
        }

        public void Dispose()
        {
            Services.Dispose();
        }
    }

    public class EInvoicingTests : IClassFixture<EInvoicingFixture>
    {
        private readonly EInvoicingFixture services;
        private readonly SVC svc = new SVC();

        public EInvoicingTests(EInvoicingFixture fixture)
        {
            services = fixture;
            // The working folder is process-wide, and one test moves it to an empty folder. xUnit
            // builds a new instance for each test, so this line restores the folder before each
            // one.
            Directory.SetCurrentDirectory(services.Work);
        }

        private static string Id(string reply)
        {
            // The group is empty when the reply holds no "id", which makes the following status
            // call fail.
            return Regex.Match(reply, "\"id\": \"([^\"]+)\"").Groups[1].Value;
        }

        [Fact]
        public void TokenNeedsTheCertificateFile()
        {
            string reply;
            Assert.True(svc.IbanityGetToken(out reply));
            Assert.Contains("\"access_token\"", reply);

            // The new SVC looks for the certificate file in an empty folder and returns false with
            // a fixed Dutch message instead of calling the service.
            Directory.SetCurrentDirectory(StandIn.NewFolder("no-certificate"));
            Assert.False(new SVC().IbanityGetToken(out reply));
            Assert.Equal("Certificaat-bestand ontbreekt!", reply);
        }

        [Fact]
        public void VatAndGlnChecks()
        {
            string reply;
            // A "be" prefix, dots and lower case are normalised to 9925:BE0123456789. Ten bare
            // digits map to 0208:0123456789. An unregistered number returns false, and a non-BE
            // number is refused with "Only BE-CBE".
            Assert.True(svc.IbanityCheckVAT("be0123.456.789", out reply));
            Assert.Contains("\"customerReference\": \"9925:BE0123456789\"", reply);
            Assert.True(svc.IbanityCheckVAT("0123456789", out reply));
            Assert.Contains("\"customerReference\": \"0208:0123456789\"", reply);
            Assert.False(svc.IbanityCheckVAT("BE0111222333", out reply));
            Assert.Contains("resourceNotFound", reply);
            Assert.False(svc.IbanityCheckVAT("NL123456789B01", out reply));
            Assert.Equal("Only BE-CBE", reply);
            Assert.True(svc.IbanityCheckGLN("5412345000013", out reply));
        }

        [Fact]
        public void ShowLicence()
        {
            string reply;
            Assert.True(svc.IbanityShowLicence(EInvoicingFixture.Supplier, out reply));
            Assert.Contains("BE0999888777", reply);
            Assert.False(svc.IbanityShowLicence("unknown", out reply));
        }

        [Fact]
        public void InvoiceAndCreditNoteUploadWithTheirStatus()
        {
            string reply;
            // "no" sends an invoice, while "YES" at the second upload sends a credit note; a
            // receiver starting with "GLN" is looked up by GLN.
            Assert.True(svc.IbanityUBLUpload(EInvoicingFixture.Supplier, "BE0123456789", "no", "invoice.xml", out reply));
            Assert.Contains("\"type\": \"peppolInvoice\"", reply);
            Assert.Contains("\"status\": \"created\"", reply);
            Assert.True(svc.IbanityUBLStatus(EInvoicingFixture.Supplier, Id(reply), "no", out reply));

            Assert.True(svc.IbanityUBLUpload(EInvoicingFixture.Supplier, "GLN5412345000013", "YES", "invoice.xml", out reply));
            Assert.Contains("\"type\": \"peppolCreditNote\"", reply);
            // A credit note is not found among the invoices.
            Assert.False(svc.IbanityUBLStatus(EInvoicingFixture.Supplier, Id(reply), "no", out reply));
        }

        [Fact]
        public void FailedCheckWritesTheErrFileUnderPathToGeel()
        {
            string geel = StandIn.NewFolder("geel"), reply;
            // SVC's constructor argument is the folder for error files. The failed check writes
            // its reply to the upload's base name with .err, so invoice.xml gives invoice.err.
            Assert.False(new SVC(geel).IbanityUBLUpload(EInvoicingFixture.Supplier, "NL123456789B01", "no", "invoice.xml", out reply));
            Assert.Equal("Only BE-CBE", File.ReadAllText(Path.Combine(geel, "invoice.err")));
        }

        [Fact]
        public void PeppolPresenceUploadAndStatus()
        {
            string reply;
            // The dotted VAT number is accepted here too, and a wrong password fails with the
            // server's message in the reply.
            Assert.True(svc.PepPolCheckVAT(EInvoicingFixture.User, EInvoicingFixture.Password, "BE0123.456.789", out reply));
            Assert.Contains("\"present\": true", reply);
            Assert.False(svc.PepPolCheckVAT(EInvoicingFixture.User, "wrong", "BE0123456789", out reply));
            Assert.Contains("Invalid username/password.", reply);

            Assert.True(svc.PepPolUBLUpload(EInvoicingFixture.User, EInvoicingFixture.Password, EInvoicingFixture.Licence, "invoice.xml", out reply));
            string id = Id(reply);
            Assert.True(svc.PepPolUBLStatus(EInvoicingFixture.User, EInvoicingFixture.Password, id, out reply));
            Assert.Contains("\"filename\": \"invoice.xml\"", reply);

            // "!" in the user name chooses the sandbox, which does not hold the document.
            Assert.False(svc.PepPolUBLStatus("!" + EInvoicingFixture.User, EInvoicingFixture.Password, id, out reply));
            // The mark works at the end of the user name as well. The upload lands in the sandbox,
            // where the status call with a leading "!" finds it.
            Assert.True(svc.PepPolUBLUpload(EInvoicingFixture.User + "!", EInvoicingFixture.Password, EInvoicingFixture.Licence, "invoice.xml", out reply));
            Assert.True(svc.PepPolUBLStatus("!" + EInvoicingFixture.User, EInvoicingFixture.Password, Id(reply), out reply));

            // No answer at all: the call fails with the reason.
            System.Net.IWebProxy proxy = System.Net.WebRequest.DefaultWebProxy;
            // Nothing is expected to answer on loopback port 1, so the request gets no HTTP reply
            // at all; the proxy is restored in finally.
            System.Net.WebRequest.DefaultWebProxy = new System.Net.WebProxy("http://127.0.0.1:1/");
            try
            {
                Assert.False(svc.PepPolUBLStatus(EInvoicingFixture.User, EInvoicingFixture.Password, id, out reply));
                Assert.NotEqual("", reply);
            }
            finally
            {
                System.Net.WebRequest.DefaultWebProxy = proxy;
            }
        }
    }
}
