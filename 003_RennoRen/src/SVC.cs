/*
 * Bundles the program's outbound integrations: receiver lookups, UBL invoice uploads and status
 * queries against two HTTP e-invoicing APIs, file transfer over FTP and SFTP, a general JSON HTTP
 * call with JSON/XML conversion, and a VAT lookup through the EU VIES service. The Ibanity methods
 * share an instance-level bearer token and client certificate; each calls IbanityGetToken first
 * while the token is empty. IbanityUBLUpload chains token, receiver check, upload and status query
 * in that order. The PepPol methods instead authenticate per call with user credentials and a
 * company token header, and a '!' in the user name switches them to the sandbox. HTTP failures
 * that carry a WebException come back as false or an empty string, with the server's error text
 * placed in Reply where there is one.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Xml;
using Renci.SshNet;
using System.Net.Mail;
using System.Security.Authentication;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.ServiceModel;

namespace RennoRen
{
    /// <summary>
    /// Holds per-instance state: the cached token, the loaded certificate and the error-file
    /// folder. Reusing one instance across calls lets later Ibanity calls skip the token request.
    /// </summary>
    public class SVC
    {
        X509Certificate2 IbanityCert = null;
        /// <summary>
        /// The TEST url and TEST company token form a pair, and so do the two fields below them.
        /// The PepPol methods pick both members of one pair together, using the test pair only when
        /// the user name contains '!'.
        /// </summary>
        String CodaBoxTESTUrl = "https://sandbox-api.codabox.com/v2";
        String CodaBoxTESTCompanyToken = "YOUR_CODABOX_TEST_COMPANY_TOKEN";
        String CodaBoxUrl = "https://api.codabox.com/v2";
        String CodaBoxCompanyToken = "YOUR_CODABOX_COMPANY_TOKEN";
        /// <summary>
        /// Every Ibanity request path is appended to this base, so it must not end with a slash.
        /// </summary>
        String IbanityUrl = "https://api.ibanity.com";
        String IbanityClientID = "YOUR_IBANITY_CLIENT_ID";
        String IbanityClientSecret = "YOUR_IBANITY_CLIENT_SECRET";
        String IbanityCertPassword = "YOUR_CERTIFICATE_PASSWORD";
        /// <summary>
        /// This is a relative name, so File.Exists and the X509Certificate2 constructor resolve it
        /// against the process's current directory.
        /// </summary>
        String IbanityPfxFilename = "IbanityP.jam";
        /// <summary>
        /// Cached bearer token. An empty value means no token yet. It is assigned only after a
        /// successful token response and nothing in this class clears it, so it stays for the life
        /// of the instance.
        /// </summary>
        String IbanityToken = "";
        /// <summary>
        /// Folder for ".err" files written by IbanityUBLUpload. The empty default turns that
        /// error-file writing off.
        /// </summary>
        String PathToGeel = "";

        public SVC()
        {
            this.PathToGeel = "";
        }

        /// <summary>
        /// A trailing backslash is not needed, because IbanityUBLUpload inserts one between this
        /// folder and the file name.
        /// </summary>
        public SVC(String pathToGeel)
        {
            this.PathToGeel = pathToGeel;
        }

        /// <summary>
        /// Requests a client-credentials OAuth token and stores access_token in IbanityToken. It
        /// returns true with the raw JSON in Reply on success. If no token is cached yet and the
        /// certificate file is missing, it returns false at once. Other callers in this class
        /// invoke it only while the token is empty.
        /// </summary>
        public Boolean IbanityGetToken(out String Reply)
        {
            Reply = "";
            Boolean brc = true;
            // The certificate is loaded only when no token is cached. The IbanityCert field then
            // keeps it for every later request made by this instance.
            if (IbanityToken == "")
            {
                if (File.Exists(IbanityPfxFilename))
                { IbanityCert = new X509Certificate2(IbanityPfxFilename, IbanityCertPassword); }
                else
                {
                    Reply = "Certificaat-bestand ontbreekt!";
                    return false;
                }
            }

            // ServicePointManager.SecurityProtocol is process-wide, so this assignment also
            // affects every other HTTP request the program makes afterwards.
            ServicePointManager.SecurityProtocol =
                SecurityProtocolType.Tls
                | SecurityProtocolType.Tls11
                | SecurityProtocolType.Tls12;

            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(IbanityUrl + "/einvoicing/oauth2/token");
            // ReadWriteTimeout only limits reads and writes on the streams. Waiting for the
            // response is governed by the request's separate Timeout, which keeps its default.
            req.ReadWriteTimeout = 10000;
            req.ClientCertificates.Add(IbanityCert);
            req.ContentType = "application/x-www-form-urlencoded";
            req.Accept = "application/vnd.api+json";
            String rawCred = IbanityClientID + ":" + IbanityClientSecret;
            // HTTP Basic authentication takes base64 of "clientid:secret". The bytes come from
            // Encoding.Default, the system ANSI code page on .NET Framework.
            String encCred = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(rawCred));
            req.Headers["Authorization"] = "Basic " + encCred;
            req.Method = "POST";
            String postData = "grant_type=client_credentials";
            ASCIIEncoding encoding = new ASCIIEncoding();
            byte[] data = encoding.GetBytes(postData);
            req.ContentLength = data.Length;
            // The body is written before the try block, so a connection failure while opening the
            // request stream propagates to the caller as an exception instead of returning false.
            req.GetRequestStream().Write(data, 0, data.Length);

            try
            {
                StreamReader stIn = new StreamReader(((HttpWebResponse)req.GetResponse()).GetResponseStream());
                String strResponse = stIn.ReadToEnd();
                stIn.Close();
                Reply = strResponse;

                // The loop walks the JSON tokens. When it meets the value "access_token", which is
                // the property name, the next Read moves onto that property's value, and the loop
                // stops at the first match.
                JsonTextReader reader = new JsonTextReader(new StringReader(strResponse));
                while (reader.Read())
                {
                    if (reader.Value != null)
                    {
                        if (reader.Value.Equals("access_token"))
                        {
                            reader.Read();
                            IbanityToken = reader.Value.ToString();
                            break;
                        }
                    }
                }
                reader.Close();
            }
            catch (WebException ex)
            {
                brc = false;
                // WebException.Response is null when no HTTP response arrived, for example on DNS
                // or connect failures. Reply then carries the exception message.
                HttpWebResponse errorResponse = (HttpWebResponse)ex.Response;
                Reply = errorResponse == null ? ex.Message : errorResponse.StatusDescription;
                if (errorResponse == null)
                    return false;
                StreamReader stInErr = new StreamReader(errorResponse.GetResponseStream());
                String errorText = stInErr.ReadToEnd();
                stInErr.Close();
                // A non-empty error body replaces the status description, because the body usually
                // holds the API's error details.
                if (errorText.Length > 0)
                {
                    Reply = errorText;
                }
            }
            catch
            {
                brc = false;
            }

            return brc;
        }

        /// <summary>
        /// Asks whether a Belgian company number is reachable as a receiver. "BE0123.456.789"
        /// becomes scheme BE and digits 0123456789, so the request sends "9925:BE0123456789".
        /// "0123.456.789" has no prefix and 10 digits, so it sends "0208:0123456789". Any other
        /// two-letter prefix fails with "Only BE-CBE". Reply holds the raw search response, and
        /// true only means HTTP success.
        /// </summary>
        public Boolean IbanityCheckVAT(String VAT, out String Reply)
        {
            Reply = "";
            Boolean brc = true;
            Boolean bBE = true;
            if (IbanityToken == "")
            {
                // Reply is cleared after a successful token fetch so the token JSON does not leak
                // into this method's result.
                if (!IbanityGetToken(out Reply))
                    return false;
                Reply = "";
            }
            String PostData;
            String scheme = "";
            VAT = VAT.ToUpper();
            // A prefix is split off only when the input is longer than three characters and starts
            // with two letters. Shorter input keeps its letters inside the number.
            if (VAT.Length > 3)
                if ((VAT[0] >= 'A' && VAT[0] <= 'Z') && (VAT[1] >= 'A' && VAT[1] <= 'Z'))
                {
                    scheme = VAT.Substring(0, 2);
                    VAT = VAT.Substring(2);
                }
            String myVat = VAT.Replace(".", "").Trim();
            // With a BE prefix but a length other than 10, bBE keeps its initial true and the
            // digits are sent under 9925 without the BE prefix. The same holds for unprefixed
            // input whose length is not 10.
            if (scheme == "BE" && myVat.Length == 10)
            {
                myVat = "BE" + myVat;
                bBE = true;
            }
            if (scheme == "" && myVat.Length == 10)
            {
                bBE = false;
            }
            if (scheme != "BE" && scheme != "")
            {
                Reply = "Only BE-CBE";
                return false;
            }

            // JSON:API body. The customer reference takes the form "scheme:identifier", and the
            // closing braces are appended by the branch below.
            PostData = "{\"data\":{\"type\": \"peppolCustomerSearch\",\"attributes\": {\"customerReference\": ";

            if (bBE)
                PostData += "\"9925:" + myVat + "\"}}}";
            else
                PostData += "\"0208:" + myVat + "\"}}}";

            ServicePointManager.SecurityProtocol =
                SecurityProtocolType.Tls
                | SecurityProtocolType.Tls11
                | SecurityProtocolType.Tls12;

            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(IbanityUrl + "/einvoicing/peppol/customer-searches");
            req.ReadWriteTimeout = 10000;
            req.ClientCertificates.Add(IbanityCert);
            req.ContentType = "application/vnd.api+json";
            req.Accept = "application/vnd.api+json";
            req.Headers["Authorization"] = "Bearer " + IbanityToken;
            req.Method = "POST";
            using (var streamWriter = new StreamWriter(req.GetRequestStream()))
            {
                // Line breaks are stripped before sending. The body built above contains none, so
                // this only matters if the literal changes.
                streamWriter.Write(PostData.Replace("\n", "").Replace("\r", ""));
                streamWriter.Flush();
                streamWriter.Close();
            }
            try
            {
                StreamReader stIn = new StreamReader(((HttpWebResponse)req.GetResponse()).GetResponseStream());
                String strResponse = stIn.ReadToEnd();
                stIn.Close();
                Reply = strResponse;
            }
            catch (WebException ex)
            {
                brc = false;
                HttpWebResponse errorResponse = (HttpWebResponse)ex.Response;
                Reply = errorResponse == null ? ex.Message : errorResponse.StatusDescription;
                if (errorResponse == null)
                    return false;
                StreamReader stInErr = new StreamReader(errorResponse.GetResponseStream());
                String errorText = stInErr.ReadToEnd();
                stInErr.Close();
                if (errorText.Length > 0)
                {
                    Reply = errorText;
                }
            }

            return brc;
        }
        /// <summary>
        /// Same receiver search as IbanityCheckVAT, but the GLN is sent unchanged behind the 0088
        /// scheme prefix. It is not trimmed, validated or stripped of dots.
        /// </summary>
        public Boolean IbanityCheckGLN(String GLN, out String Reply)
        {
            Reply = "";
            Boolean brc = true;

            if (IbanityToken == "")
            {
                if (!IbanityGetToken(out Reply))
                    return false;
                Reply = "";
            }
            String PostData;

            PostData = "{\"data\":{\"type\": \"peppolCustomerSearch\",\"attributes\": {\"customerReference\": ";

            PostData += "\"0088:" + GLN + "\"}}}";

            ServicePointManager.SecurityProtocol =
                SecurityProtocolType.Tls
                | SecurityProtocolType.Tls11
                | SecurityProtocolType.Tls12;

            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(IbanityUrl + "/einvoicing/peppol/customer-searches");
            req.ReadWriteTimeout = 10000;
            req.ClientCertificates.Add(IbanityCert);
            req.ContentType = "application/vnd.api+json";
            req.Accept = "application/vnd.api+json";
            req.Headers["Authorization"] = "Bearer " + IbanityToken;
            req.Method = "POST";
            using (var streamWriter = new StreamWriter(req.GetRequestStream()))
            {
                streamWriter.Write(PostData.Replace("\n", "").Replace("\r", ""));
                streamWriter.Flush();
                streamWriter.Close();
            }
            try
            {
                StreamReader stIn = new StreamReader(((HttpWebResponse)req.GetResponse()).GetResponseStream());
                String strResponse = stIn.ReadToEnd();
                stIn.Close();
                Reply = strResponse;
            }
            catch (WebException ex)
            {
                brc = false;
                HttpWebResponse errorResponse = (HttpWebResponse)ex.Response;
                Reply = errorResponse == null ? ex.Message : errorResponse.StatusDescription;
                if (errorResponse == null)
                    return false;
                StreamReader stInErr = new StreamReader(errorResponse.GetResponseStream());
                String errorText = stInErr.ReadToEnd();
                stInErr.Close();
                if (errorText.Length > 0)
                {
                    Reply = errorText;
                }
            }

            return brc;
        }

        /// <summary>
        /// Fetches the supplier record addressed by Licence, which is appended to the path
        /// unescaped. Reply holds the JSON body or the error text.
        /// </summary>
        public Boolean IbanityShowLicence(String Licence, out String Reply)
        {
            Reply = "";
            Boolean brc = true;
            if (IbanityToken == "")
            {
                if (!IbanityGetToken(out Reply))
                    return false;
                Reply = "";
            }

            ServicePointManager.SecurityProtocol =
                SecurityProtocolType.Tls
                | SecurityProtocolType.Tls11
                | SecurityProtocolType.Tls12;

            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(IbanityUrl + "/einvoicing/suppliers/" + Licence);
            req.ReadWriteTimeout = 10000;
            req.ClientCertificates.Add(IbanityCert);
            req.Accept = "application/vnd.api+json";
            req.Headers["Authorization"] = "Bearer " + IbanityToken;
            req.Method = "GET";
            try
            {
                StreamReader stIn = new StreamReader(((HttpWebResponse)req.GetResponse()).GetResponseStream());
                String strResponse = stIn.ReadToEnd();
                stIn.Close();
                Reply = strResponse;
            }
            catch (WebException ex)
            {
                brc = false;
                HttpWebResponse errorResponse = (HttpWebResponse)ex.Response;
                Reply = errorResponse == null ? ex.Message : errorResponse.StatusDescription;
                if (errorResponse == null)
                    return false;
                StreamReader stInErr = new StreamReader(errorResponse.GetResponseStream());
                String errorText = stInErr.ReadToEnd();
                stInErr.Close();
                if (errorText.Length > 0)
                {
                    Reply = errorText;
                }
            }

            return brc;
        }
        /// <summary>
        /// Sends a UBL file after checking the receiver. The steps run in this order: token,
        /// receiver check by GLN or VAT, a POST of the raw file, then a status query with the
        /// returned id. When PathToGeel is set, each failure along the way writes the reply into
        /// "&lt;PathToGeel&gt;\&lt;name&gt;.err". For example, "out\123.xml" with PathToGeel
        /// "C:\geel" gives "C:\geel\123.err". On success, Reply ends up holding the status
        /// response, not the upload response.
        /// </summary>
        public Boolean IbanityUBLUpload(String License,String VAT, String CNflag, String FileName, out String Reply)
        {

            Reply = "";
            Boolean brc = true;
            String ErFile = "";
            if (PathToGeel != "")
            {
                ErFile = PathToGeel + "\\" + Path.GetFileNameWithoutExtension(FileName) + ".err";
            }

            String IbanityUBLId = "";
            if (IbanityToken == "")
            {
                if (!IbanityGetToken(out Reply))
                {
                    if (ErFile != "")
                    {
                        System.IO.File.WriteAllText(ErFile, Reply);
                    }
                    return false;
                }
                Reply = "";
            }
                
            // A receiver string containing "GLN" loses its first three characters, so
            // "GLN5412345000013" is checked as "5412345000013".
            if (VAT.Contains("GLN"))
            {
                VAT = VAT.Remove(0, 3);
                if (!IbanityCheckGLN(VAT, out Reply))
                {
                    if (ErFile != "")
                    {
                        System.IO.File.WriteAllText(ErFile, Reply);
                    }
                    return false;
                }

            }
            else
            {
                // Only the HTTP outcome of the check gates the upload. The search result in Reply
                // is not inspected for whether the receiver was found.
                if (!IbanityCheckVAT(VAT, out Reply))
                {
                    if (ErFile != "")
                    {
                        System.IO.File.WriteAllText(ErFile, Reply);
                    }
                    return false;
                }
            }
            Reply = "";

            ServicePointManager.SecurityProtocol =
                SecurityProtocolType.Tls
                | SecurityProtocolType.Tls11
                | SecurityProtocolType.Tls12;

            String URL = IbanityUrl + "/einvoicing/peppol/suppliers/" + License + "/invoices";
            // Only the exact values "yes" and "YES" select the credit-note endpoint. Any other
            // casing, such as "Yes", posts to invoices.
            if (CNflag == "yes" || CNflag == "YES")
            {
                URL = IbanityUrl + "/einvoicing/peppol/suppliers/" + License + "/credit-notes";
            }

            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(URL);
            req.ReadWriteTimeout = 10000;
            req.ClientCertificates.Add(IbanityCert);
            req.ContentType = "application/xml";
            req.Headers["Authorization"] = "Bearer " + IbanityToken; 
            // FileName goes into the header exactly as given, including any directory part.
            req.Headers.Add("Content-Disposition", "inline; filename=\"" + FileName + "\"");
            req.Method = "POST";

            // The file is streamed raw as the request body, not as multipart. A missing file
            // throws here, before the try, and propagates to the caller.
            FileStream fs = new FileStream(FileName, FileMode.Open);
            Stream requestStream = req.GetRequestStream();
            fs.CopyTo(requestStream);
            requestStream.Close();
            fs.Close();

            try
            {
                StreamReader stIn = new StreamReader(((HttpWebResponse)req.GetResponse()).GetResponseStream());
                String strResponse = stIn.ReadToEnd();
                stIn.Close();
                Reply = strResponse;

                // Takes the first JSON value following an "id" token as the document id. If none
                // is found, the id stays empty and the status URL ends in a bare slash.
                JsonTextReader reader = new JsonTextReader(new StringReader(strResponse));
                while (reader.Read())
                {
                    if (reader.Value != null)
                    {
                        if (reader.Value.Equals("id"))
                        {
                            reader.Read();
                            IbanityUBLId = reader.Value.ToString();
                            break;
                        }
                    }
                }
                reader.Close();
            }
            catch (WebException ex)
            {
                if (ErFile != "")
                {
                    // Reply is still empty at this point, so this call creates or truncates the
                    // error file. The appends below then add the status description and the body.
                    System.IO.File.WriteAllText(ErFile, Reply);
                }
                brc = false;
                HttpWebResponse errorResponse = (HttpWebResponse)ex.Response;
                Reply = errorResponse == null ? ex.Message : errorResponse.StatusDescription;
                if (ErFile != "")
                {
                    System.IO.File.AppendAllText(ErFile, "\r\n\r\nStatusDescription: " + Reply + "\r\n\r\n");
                }
                if (errorResponse == null)
                    return false;
                StreamReader stInErr = new StreamReader(errorResponse.GetResponseStream());
                String errorText = stInErr.ReadToEnd();
                stInErr.Close();
                if (errorText.Length > 0)
                {
                    Reply = errorText;
                    if (ErFile != "")
                    {
                        System.IO.File.AppendAllText(ErFile, errorText);
                    }
                }
            }
            if (brc)
            {
                // The status call's result is ignored for the return value, which reflects only
                // the upload. It does, however, overwrite Reply.
                IbanityUBLStatus(License, IbanityUBLId, CNflag, out Reply);
            }
            return brc;
        }
        /// <summary>
        /// GETs a previously uploaded invoice or credit note by id, choosing the path with the same
        /// "yes"/"YES" rule as the upload. Reply holds the JSON body or the error text.
        /// </summary>
        public Boolean IbanityUBLStatus(String License, String UBLId, String CNflag, out String Reply)
        {
            Reply = "";
            Boolean brc = true;
            if (IbanityToken == "")
            {
                if (!IbanityGetToken(out Reply))
                    return false;
                Reply = "";
            }

            ServicePointManager.SecurityProtocol =
                SecurityProtocolType.Tls
                | SecurityProtocolType.Tls11
                | SecurityProtocolType.Tls12;
            String URL = IbanityUrl + "/einvoicing/peppol/suppliers/" + License + "/invoices/" + UBLId;
            if (CNflag == "yes" || CNflag == "YES")
            {
                URL = IbanityUrl + "/einvoicing/peppol/suppliers/" + License + "/credit-notes/" + UBLId;
            }

            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(URL);
            req.ReadWriteTimeout = 10000;
            req.ClientCertificates.Add(IbanityCert);
            req.Accept = "application/vnd.api+json";
            req.Headers["Authorization"] = "Bearer " + IbanityToken;
            req.Method = "GET";
            try
            {
                StreamReader stIn = new StreamReader(((HttpWebResponse)req.GetResponse()).GetResponseStream());
                String strResponse = stIn.ReadToEnd();
                stIn.Close();
                Reply = strResponse;
            }
            catch (WebException ex)
            {
                brc = false;
                HttpWebResponse errorResponse = (HttpWebResponse)ex.Response;
                Reply = errorResponse == null ? ex.Message : errorResponse.StatusDescription;
                if (errorResponse == null)
                    return false;
                StreamReader stInErr = new StreamReader(errorResponse.GetResponseStream());
                String errorText = stInErr.ReadToEnd();
                stInErr.Close();
                if (errorText.Length > 0)
                {
                    Reply = errorText;
                }
            }

            return brc;
        }

        /// <summary>
        /// Checks receiver presence through the CodaBox API. It normalises the VAT number exactly
        /// as IbanityCheckVAT does and sends {"scheme_id","value"}. A user name such as "!user1" is
        /// sent as "user1" and targets the test pair.
        /// </summary>
        public Boolean PepPolCheckVAT(String User, String PW, String VAT, out String Reply)
        {
            Reply = "";
            Boolean brc = true;
            Boolean bBE = true;
            String PostData;

            String strURL = CodaBoxUrl;
            String strTokenId =  CodaBoxCompanyToken;
            if (User.Contains("!"))
            {
                User = User.Replace("!", "");
                strURL = CodaBoxTESTUrl;
                strTokenId = CodaBoxTESTCompanyToken;
            }

            String scheme = "";
            VAT = VAT.ToUpper();
            if (VAT.Length > 3)
                if ((VAT[0] >= 'A' && VAT[0] <= 'Z') && (VAT[1] >= 'A' && VAT[1] <= 'Z'))
                {
                    scheme = VAT.Substring(0, 2);
                    VAT = VAT.Substring(2);
                }
            String myVat = VAT.Replace(".", "").Trim();
            if (scheme == "BE" && myVat.Length == 10)
            {
                myVat = "BE" + myVat;
                bBE = true;
            }
            if (scheme == "" && myVat.Length == 10)
            {
                bBE = false;
            }
            if (scheme != "BE" && scheme != "")
            {
                Reply = "Only BE-CBE";
                return false;
            }

            // The scheme choice mirrors IbanityCheckVAT: 9925 with the BE-prefixed value, or 0208
            // with the bare 10 digits.
            if (bBE)
                PostData = "{\"scheme_id\": \"9925\", \"value\": \"" + myVat + "\"}";
            else
                PostData = "{\"scheme_id\": \"0208\", \"value\": \"" + myVat + "\"}";

            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(strURL + "/peppol/receiver/check-presence/");
            req.ReadWriteTimeout = 10000;
            req.ContentType = "application/json";
            req.Accept = "*/*";
            req.Method = "POST";
            req.Headers.Add("X-Software-Company", strTokenId);
            // With Credentials set, HttpWebRequest sends Basic credentials only after the server
            // answers with an authentication challenge. It does not send them up front.
            req.Credentials = new NetworkCredential(User, PW);
            using (var streamWriter = new StreamWriter(req.GetRequestStream()))
            {
                streamWriter.Write(PostData.Replace("\n", "").Replace("\r", ""));
                streamWriter.Flush();
                streamWriter.Close();
            }
            try
            {
                StreamReader stIn = new StreamReader(((HttpWebResponse)req.GetResponse()).GetResponseStream());
                String strResponse = stIn.ReadToEnd();
                stIn.Close();
                Reply = strResponse;
            }
            catch (WebException ex)
            {
                brc = false;
                HttpWebResponse errorResponse = (HttpWebResponse)ex.Response;
                Reply = errorResponse == null ? ex.Message : errorResponse.StatusDescription;
                if (errorResponse == null)
                    return false;
                StreamReader stInErr = new StreamReader(errorResponse.GetResponseStream());
                String errorText = stInErr.ReadToEnd();
                stInErr.Close();
                if (errorText.Length > 0)
                {
                    Reply = errorText;
                }
            }

            return brc;
        }
        /// <summary>
        /// Uploads a UBL file as a multipart/form-data field named "file" to the licence's upload
        /// path. Reply holds the response or error text. The test/production switch on '!' works as
        /// in PepPolCheckVAT.
        /// </summary>
        public Boolean PepPolUBLUpload(String User, String PW, String License, String FileName, out String Reply)
        {
            Reply = "";
            Boolean brc = true;
            // The fixed boundary must not occur inside the uploaded file, since it marks the end
            // of the part.
            String boundary = "------------------------eb7d3e04622c2a8d";

            String strURL = CodaBoxUrl;
            String strTokenId = CodaBoxCompanyToken;
            if (User.Contains("!"))
            {
                User = User.Replace("!", "");
                strURL = CodaBoxTESTUrl;
                strTokenId = CodaBoxTESTCompanyToken;
            }
            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(strURL + "/peppol/licences/" + License + "/upload/");
            // The read/write timeout is 100 s here, ten times the other calls, which gives larger
            // uploads more room.
            req.ReadWriteTimeout = 100000;
            req.Accept = "*/*";
            req.Method = "POST";
            req.UserAgent = "curl/7.54.0";
            req.Headers.Add("X-Software-Company", strTokenId);
            req.Credentials = new NetworkCredential(User, PW);
            req.ContentType = "multipart/form-data; boundary=" + boundary;

            // The body layout is: an opening boundary line, a Content-Disposition line, a
            // Content-Type line followed by a blank line, the file bytes, a line break, and the
            // closing boundary with a trailing "--". Every separator must match the boundary given
            // in ContentType.
            FileStream fs = new FileStream(FileName, FileMode.Open);
            Stream requestStream = req.GetRequestStream();
            byte[] boundarybytes = System.Text.Encoding.ASCII.GetBytes("--" + boundary + System.Environment.NewLine);
            requestStream.Write(boundarybytes, 0, boundarybytes.Length);
            string header = string.Format("Content-Disposition: form-data; name=\"file\"; filename=\"" + Path.GetFileName(FileName) + "\"\r\n");
            var headerBytes = Encoding.UTF8.GetBytes(header);
            requestStream.Write(headerBytes, 0, headerBytes.Length);
            var contentType = "Content-Type: application/xml\r\n\r\n";
            var contentTypeBytes = Encoding.ASCII.GetBytes(contentType);
            requestStream.Write(contentTypeBytes, 0, contentTypeBytes.Length);
            fs.CopyTo(requestStream);
            byte[] lineBreak = System.Text.Encoding.ASCII.GetBytes(System.Environment.NewLine);
            requestStream.Write(lineBreak, 0, lineBreak.Length);
            byte[] endBytes = System.Text.Encoding.ASCII.GetBytes("--" + boundary + "--");
            requestStream.Write(endBytes, 0, endBytes.Length);

            requestStream.Close();
            fs.Close();

            try
            {
                StreamReader stIn = new StreamReader(((HttpWebResponse)req.GetResponse()).GetResponseStream());
                String strResponse = stIn.ReadToEnd();
                stIn.Close();
                Reply = strResponse;
            }
            catch (WebException ex)
            {
                brc = false;
                HttpWebResponse errorResponse = (HttpWebResponse)ex.Response;
                Reply = errorResponse == null ? ex.Message : errorResponse.StatusDescription;
                if (errorResponse == null)
                    return false;
                StreamReader stInErr = new StreamReader(errorResponse.GetResponseStream());
                String errorText = stInErr.ReadToEnd();
                stInErr.Close();
                if (errorText.Length > 0)
                {
                    Reply = errorText;
                }
            }

            return brc;
        }
        /// <summary>
        /// GETs the processing status of an uploaded UBL by id. The id is placed in the path
        /// between slashes, and Reply holds the body or error text.
        /// </summary>
        public Boolean PepPolUBLStatus(String User, String PW, String UBLId, out String Reply)
        {
            Reply = "";
            Boolean brc = true;

            String strURL = CodaBoxUrl;
            String strTokenId = CodaBoxCompanyToken;
            if (User.Contains("!"))
            {
                User = User.Replace("!", "");
                strURL = CodaBoxTESTUrl;
                strTokenId = CodaBoxTESTCompanyToken;
            }
            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(strURL + "/peppol/ubl/" + UBLId + "/");
            req.ReadWriteTimeout = 10000;
            req.ContentType = "application/json";
            req.Accept = "*/*";
            req.Method = "GET";
            req.Headers.Add("X-Software-Company", strTokenId);
            req.Credentials = new NetworkCredential(User, PW);
            try
            {
                StreamReader stIn = new StreamReader(((HttpWebResponse)req.GetResponse()).GetResponseStream());
                String strResponse = stIn.ReadToEnd();
                stIn.Close();
                Reply = strResponse;
            }
            catch (WebException ex)
            {
                brc = false;
                HttpWebResponse errorResponse = (HttpWebResponse)ex.Response;
                Reply = errorResponse == null ? ex.Message : errorResponse.StatusDescription;
                if (errorResponse == null)
                    return false;
                StreamReader stInErr = new StreamReader(errorResponse.GetResponseStream());
                String errorText = stInErr.ReadToEnd();
                stInErr.Close();
                if (errorText.Length > 0)
                {
                    Reply = errorText;
                }
            }

            return brc;
        }

        /// <summary>
        /// Uploads a file over FTP in binary mode and returns true only if the server's final
        /// status text contains "226". Every exception yields false.
        /// </summary>
        public Boolean FtpUpload(String Server, String User, String PW, String FileName)
        {
            if (Server.IndexOf("ftp://") < 0)
            {
                Server = "ftp://" + Server + "/" + Path.GetFileName(FileName);
            }
            try
            {
                FtpWebRequest request = (FtpWebRequest)WebRequest.Create(Server);
                request.Method = WebRequestMethods.Ftp.UploadFile;
                request.UseBinary = true;
                request.Credentials = new NetworkCredential(User, PW);
                // copy the contents of the file to the request stream
                byte[] bfile = System.IO.File.ReadAllBytes(FileName);
                request.ContentLength = bfile.Length;
                Stream requestStream = request.GetRequestStream();
                requestStream.Write(bfile, 0, bfile.Length);
                requestStream.Close();
                FtpWebResponse response = (FtpWebResponse)request.GetResponse();
                response.Close();
                // 226 is the FTP reply that confirms a completed transfer. Any other final status
                // counts as failure.
                if (response.StatusDescription.IndexOf("226") >= 0)
                    return true;
            }
            catch
            {
            }
            return false;
        }
        /// <summary>
        /// Uploads "&lt;current directory&gt;\FileName" to "/&lt;User&gt;/FileName" on the SFTP
        /// server. It returns true after the upload, or false on any exception inside the try.
        /// </summary>
        public Boolean SFtpUpload(String Server, String User, String PW, String FileName, String PortNr)
        {
            // An empty or "0" PortNr falls back to 22. Non-numeric text makes Convert.ToInt32
            // throw before the try, so that exception reaches the caller.
            int port = 0;
            if (PortNr != "")
            {
                port = Convert.ToInt32(PortNr);
            }
            if (port == 0)
            {
                port = 22;
            }
            try
            {
                var connectionInfo = new ConnectionInfo(Server, port, User, new PasswordAuthenticationMethod(User, PW));

                using (var client = new SftpClient(connectionInfo))
                {
                    String localFilePath = System.IO.Directory.GetCurrentDirectory() + @"\" + FileName;
                    client.Connect();

                    Stream fileStream = new FileStream(localFilePath, System.IO.FileMode.Open);
                    client.BufferSize = 4096;
                    client.UploadFile(fileStream, "/" + User + "/" + FileName);
                    client.Disconnect();
                    fileStream.Close();
                }

                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Same as the five-argument overload, except that a non-empty FtpFileName gives the remote
        /// path "/&lt;FtpFileName&gt;" instead of "/&lt;User&gt;/&lt;FileName&gt;".
        /// </summary>
        public Boolean SFtpUpload(String Server, String User, String PW, String FileName, String PortNr, String FtpFileName)
        {
            int port = 0;
            if (PortNr != "")
            {
                port = Convert.ToInt32(PortNr);
            }
            if (port == 0)
            {
                port = 22;
            }
            try
            {
                var connectionInfo = new ConnectionInfo(Server, port, User, new PasswordAuthenticationMethod(User, PW));

                using (var client = new SftpClient(connectionInfo))
                {
                    string localFilePath = Directory.GetCurrentDirectory() + @"\" + FileName;
                    client.Connect();

                    Stream fileStream = new FileStream(localFilePath, System.IO.FileMode.Open);
                    client.BufferSize = 4096;
                    
                    if(FtpFileName != "")
                    {
                        client.UploadFile(fileStream, "/" + FtpFileName);
                    }
                    else
                    {
                        client.UploadFile(fileStream, "/" + User + "/" + FileName);
                    }
                    
                    client.Disconnect();
                    fileStream.Close();
                }

                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Downloads a file over FTP into the system temp folder under FileName and returns that
        /// local path. It returns "" on any error or when FileName would resolve outside the temp
        /// folder. Server is handled as in FtpUpload.
        /// </summary>
        public String FtpDownload(String Server, String User, String PW, String FileName)
        {
            if (Server.IndexOf("ftp://") < 0)
            {
                Server = "ftp://" + Server + "/" + Path.GetFileName(FileName);
            }
            try
            {
                FtpWebRequest request = (FtpWebRequest)WebRequest.Create(Server);
                request.Method = WebRequestMethods.Ftp.DownloadFile;
                request.UseBinary = true;
                request.Credentials = new NetworkCredential(User, PW);
                FtpWebResponse response = (FtpWebResponse)request.GetResponse();
                Stream responseStream = response.GetResponseStream();
                int buffLength = 65536;
                byte[] buffer = new byte[buffLength];
                // GetTempFileName creates a unique empty file, which is deleted at once. Only its
                // folder is used: "C:\Temp\tmp1A2.tmp" with FileName "a.xml" gives
                // "C:\Temp\a.xml".
                String ftpTempFileName = Path.GetTempFileName();
                if (File.Exists(ftpTempFileName))
                {
                    File.Delete(ftpTempFileName);
                }
                String ftpLocalTempFile = ftpTempFileName.Replace(Path.GetFileName(ftpTempFileName), FileName);
                // The check rejects names such as "..\x.xml" whose full path leaves the temp
                // folder. In that case the response is closed and no file is written.
                if (!IsInsideFolder(Path.GetDirectoryName(ftpTempFileName), ftpLocalTempFile))
                {
                    response.Close();
                    return "";
                }
                FileStream fs = File.Create(ftpLocalTempFile);
                // The response is copied in 64 KiB chunks until Read returns 0, the end of the
                // stream.
                while (true)
                {
                    int read = responseStream.Read(buffer, 0, buffLength);
                    if (read <= 0)
                        break;
                    fs.Write(buffer, 0, read);
                }
                fs.Close();
                response.Close();
                return ftpLocalTempFile;

            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Downloads "/&lt;User&gt;/FileName" into "&lt;current directory&gt;\FileName" and returns
        /// that path, or "" on failure. An existing local file is truncated first. The
        /// IsInsideFolder check returns "" before connecting if FileName escapes the current
        /// directory.
        /// </summary>
        public String SFtpDownload(String Server, String User, String PW, String FileName, String PortNr)
        {
            String ftpLocalTempFile = "";
            int port = 0;
            if (PortNr != "")
            {
                port = Convert.ToInt32(PortNr);
            }
            if (port == 0)
            {
                port = 22;
            }
            try
            {
                using (var client = new SftpClient(Server, port, User, PW))
                {
                    String ftpTempFileName = System.IO.Directory.GetCurrentDirectory() + @"\" + FileName;
                    if (!IsInsideFolder(System.IO.Directory.GetCurrentDirectory(), ftpTempFileName))
                    {
                        return "";
                    }
                    ftpLocalTempFile = ftpTempFileName.Replace(Path.GetFileName(ftpTempFileName), FileName);
                    Stream fileStream = new FileStream(ftpTempFileName, System.IO.FileMode.OpenOrCreate);
                    // OpenOrCreate keeps an existing file's bytes, so the length is reset to 0 to
                    // prevent a shorter download from leaving old trailing data.
                    fileStream.SetLength(0);
                    client.Connect();
                    client.BufferSize = 4096;
                    client.DownloadFile("/" + User + "/" + FileName, fileStream);
                    client.Disconnect();
                    fileStream.Close();
                }
                return ftpLocalTempFile;
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Reports whether path, once resolved to a full path, lies under baseFolder, ignoring
        /// case. The root gets exactly one trailing separator, so base "C:\Temp" accepts
        /// "C:\Temp\a.xml" but not "C:\Temp2\a.xml".
        /// </summary>
        private static Boolean IsInsideFolder(String baseFolder, String path)
        {
            String root = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            return Path.GetFullPath(path).StartsWith(root, StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>
        /// Like SFtpDownload, but FileName is used as the full remote path, and only its last
        /// segment names the local file. "/in/2024/a.xml" is fetched into "&lt;current
        /// directory&gt;\a.xml". No IsInsideFolder check is made, because Path.GetFileName already
        /// drops directory parts.
        /// </summary>
        public String SFtpDownload2(String Server, String User, String PW, String FileName, String PortNr)
        {
            String ftpLocalTempFile = "";
            int port = 0;
            if (PortNr != "")
            {
                port = Convert.ToInt32(PortNr);
            }
            if (port == 0)
            {
                port = 22;
            }
            try
            {
                using (var client = new SftpClient(Server, port, User, PW))
                {
                    String ftpTempFileName = System.IO.Directory.GetCurrentDirectory() + @"\" + Path.GetFileName(FileName);
                    ftpLocalTempFile = ftpTempFileName.Replace(Path.GetFileName(ftpTempFileName), Path.GetFileName(FileName));
                    Stream fileStream = new FileStream(ftpTempFileName, System.IO.FileMode.OpenOrCreate);
                    fileStream.SetLength(0);
                    client.Connect();
                    client.BufferSize = 4096;
                    client.DownloadFile(FileName, fileStream);
                    client.Disconnect();
                    fileStream.Close();
                }
                return ftpLocalTempFile;
            }
            catch
            {
                return "";
            }
        }

        public String FtpDirectory(String Server, String User, String PW)
        {
            if (Server.IndexOf("ftp://") < 0)
            {
                Server = "ftp://" + Server;
            }
            try
            {
                FtpWebRequest request = (FtpWebRequest)WebRequest.Create(Server);
                request.Credentials = new NetworkCredential(User, PW);
                request.Method = WebRequestMethods.Ftp.ListDirectory;
                FtpWebResponse response = (FtpWebResponse)request.GetResponse();
                Stream responseStream = response.GetResponseStream();
                int buffLength = 65537;
                int nBytes = 0;
                byte[] buffer = new byte[buffLength];
                String fileList = "";
                while (true)
                {
                    // Each read takes at most 65536 bytes, one less than the buffer size. Each
                    // chunk is decoded with the system default code page and appended to the
                    // result.
                    nBytes = responseStream.Read(buffer, 0, buffLength - 1);
                    if (nBytes <= 0)
                        break;
                    fileList += System.Text.Encoding.Default.GetString(buffer, 0, nBytes);
                }
                response.Close();
                return fileList;
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Lists the names in "/&lt;User&gt;" on the SFTP server, each followed by "\n", so a
        /// non-empty result ends with a newline. It returns "" on any error.
        /// </summary>
        public String SFtpDirectory(String Server, String User, String PW, String PortNr)
        {
            int port = 0;
            if (PortNr != "")
            {
                port = Convert.ToInt32(PortNr);
            }
            if (port == 0)
            {
                port = 22;
            }
            try
            {
                using (var client = new SftpClient(Server, port, User, PW))
                {
                    client.Connect();
                    var files = client.ListDirectory("/" + User).ToList();
                    String fileList = "";
                    foreach (var file in files)
                    {
                        fileList += file.Name + "\n";
                    }
                    client.Disconnect();
                    return fileList;
                }
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Same listing as the overload above, but for the directory path given by the caller.
        /// </summary>
        public String SFtpDirectory(String Server, String User, String PW, String PortNr, String Directory)
        {
            int port = 0;
            if (PortNr != "")
            {
                port = Convert.ToInt32(PortNr);
            }
            if (port == 0)
            {
                port = 22;
            }
            try
            {
                using (var client = new SftpClient(Server, port, User, PW))
                {
                    client.Connect();
                    var files = client.ListDirectory(Directory).ToList();
                    String fileList = "";
                    foreach (var file in files)
                    {
                        fileList += file.Name + "\n";
                    }
                    client.Disconnect();
                    return fileList;
                }
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Deletes a file over FTP, addressing Server as in FtpUpload. It returns "Deleted"
        /// followed by any response body text, or "" on any error.
        /// </summary>
        public String FtpDelete(String Server, String User, String PW, String FileName)
        {
            if (Server.IndexOf("ftp://") < 0)
            {
                Server = "ftp://" + Server + "/" + Path.GetFileName(FileName);
            }
            try
            {
                FtpWebRequest request = (FtpWebRequest)WebRequest.Create(Server);
                request.Method = WebRequestMethods.Ftp.DeleteFile;
                request.Credentials = new NetworkCredential(User, PW);
                FtpWebResponse response = (FtpWebResponse)request.GetResponse();
                Stream responseStream = response.GetResponseStream();
                int buffLength = 65537;
                byte[] buffer = new byte[buffLength];
                String fileList = "Deleted";
                while (true)
                {
                    int nBytes = responseStream.Read(buffer, 0, buffLength - 1);
                    if (nBytes <= 0)
                        break;
                    fileList += System.Text.Encoding.Default.GetString(buffer, 0, nBytes);
                }
                response.Close();
                return fileList;
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Deletes "/&lt;User&gt;/FileName" over SFTP and returns "Deleted", or "" on any error.
        /// Port parsing follows the same rules as the upload methods.
        /// </summary>
        public String SFtpDelete(String Server, String User, String PW, String FileName, String PortNr)
        {
            String reply = "Deleted";
            int port = 0;
            if (PortNr != "")
            {
                port = Convert.ToInt32(PortNr);
            }
            if (port == 0)
            {
                port = 22;
            }
            try
            {
                using (var client = new SftpClient(Server, port, User, PW))
                {
                    client.Connect();
                    client.DeleteFile("/" + User + "/" + FileName);
                    client.Disconnect();
                }
                return reply;
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Like SFtpDelete, but FileName is used as the complete remote path.
        /// </summary>
        public String SFtpDelete2(String Server, String User, String PW, String FileName, String PortNr)
        {
            String reply = "Deleted";
            int port = 0;
            if (PortNr != "")
            {
                port = Convert.ToInt32(PortNr);
            }
            if (port == 0)
            {
                port = 22;
            }
            try
            {
                using (var client = new SftpClient(Server, port, User, PW))
                {
                    client.Connect();
                    client.DeleteFile(FileName);
                    client.Disconnect();
                }
                return reply;
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Makes a general HTTP call with optional Basic credentials, one extra header, and either
        /// a JSON body, an XML body converted to JSON, or a multipart file upload. A JSON reply is
        /// converted to XML unless ForceUnchangedOutput is set. It returns true on a successful
        /// response. An HTTP error yields false with "HTTPrequest ERROR: &lt;code&gt; &lt;body&gt;"
        /// in Reply.
        /// </summary>
        public Boolean WebrequestJson(String Url, String Method, String User, String PW, String HeaderKey, String HeaderValue, String Message, String FileName, Boolean ForceUnchangedInput, Boolean ForceUnchangedOutput, out String Reply)
        {
            Boolean brc = true;
            String message = "";
            int errors = 0;

            // The loop body runs once and then breaks. Only a 504 response goes round again, and
            // each pass builds a fresh request, because an HttpWebRequest cannot be sent twice.
            while (true)
            {
                brc = true;
                message = "";
                Reply = "";

                try
                {
                    // This error is itself JSON, so callers expecting XML get it converted like a
                    // normal reply.
                    if (String.IsNullOrWhiteSpace(Url) || String.IsNullOrWhiteSpace(Method))
                    {
                        Reply = "{\"error\":\"Missing Url or Method\"}";
                        if (!ForceUnchangedOutput)
                            Reply = JsonToXml(Reply);
                        return false;
                    }
                    HttpWebRequest req = (HttpWebRequest)WebRequest.Create(Url);
                    req.ReadWriteTimeout = 30000;
                    req.ContentType = "application/json";
                    req.Accept = "*/*";
                    req.Method = Method;

                    if (!String.IsNullOrWhiteSpace(HeaderKey) && !String.IsNullOrWhiteSpace(HeaderValue))
                    {
                        req.Headers.Add(HeaderKey, HeaderValue);
                    }
                    if (!String.IsNullOrWhiteSpace(User) && !String.IsNullOrWhiteSpace(PW))
                    {
                        req.Credentials = new NetworkCredential(User, PW);
                    }

                    // Only a Message starting with "{" or "<" at its very first character is sent.
                    // Anything else, including leading whitespace, leaves message empty, so no
                    // JSON body is written.
                    if (Message.IndexOf("{") == 0)
                    {
                        message = Message;
                    }
                    else if (Message.IndexOf("<") == 0)
                    {
                        if (!ForceUnchangedInput)
                        {
                            // XML becomes JSON through XmlToJson. With ForceUnchangedInput set,
                            // the XML is posted as is, though ContentType still says JSON.
                            message = XmlToJson(Message);
                        }
                        else
                        {
                            message = Message;
                        }
                    }

                    if (!String.IsNullOrWhiteSpace(message))
                    {
                        try
                        {
                            // Line breaks are stripped before encoding, and ContentLength is set
                            // from the UTF-8 byte count, not the character count.
                            var postString = message.Replace("\n", "").Replace("\r", "");
                            byte[] byteArray = Encoding.UTF8.GetBytes(postString);
                            req.ContentLength = byteArray.Length;
                            Stream stream = req.GetRequestStream();
                            stream.Write(byteArray, 0, byteArray.Length);
                            stream.Close();
                        }
                        catch
                        {
                            Reply = "";
                            return false;
                        }
                    }

                    // A backslash in FileName is what marks it as a local path to upload. A plain
                    // name without one sends no file.
                    if (FileName.IndexOf("\\") != -1)
                    {
                        // The boundary is built from the current tick count in hex, so it changes
                        // with every request.
                        String boundary = "-------------------" + DateTime.Now.Ticks.ToString("x");
                        req.UserAgent = "curl/7.54.0";
                        // This overrides the JSON content type set earlier for the multipart body.
                        // The body layout matches PepPolUBLUpload.
                        req.ContentType = "multipart/form-data; boundary=" + boundary;

                        FileStream fs = new FileStream(FileName, FileMode.Open);
                        Stream requestStream = req.GetRequestStream();
                        byte[] boundarybytes = System.Text.Encoding.ASCII.GetBytes("--" + boundary + System.Environment.NewLine);
                        requestStream.Write(boundarybytes, 0, boundarybytes.Length);
                        string header = string.Format("Content-Disposition: form-data; name=\"file\"; filename=\"" + Path.GetFileName(FileName) + "\"\r\n");
                        var headerBytes = Encoding.UTF8.GetBytes(header);
                        requestStream.Write(headerBytes, 0, headerBytes.Length);
                        var contentType = "Content-Type: application/xml\r\n\r\n";
                        var contentTypeBytes = Encoding.ASCII.GetBytes(contentType);
                        requestStream.Write(contentTypeBytes, 0, contentTypeBytes.Length);
                        fs.CopyTo(requestStream);
                        byte[] lineBreak = System.Text.Encoding.ASCII.GetBytes(System.Environment.NewLine);
                        requestStream.Write(lineBreak, 0, lineBreak.Length);
                        byte[] endBytes = System.Text.Encoding.ASCII.GetBytes("--" + boundary + "--");
                        requestStream.Write(endBytes, 0, endBytes.Length);
                        requestStream.Close();
                        fs.Close();
                    }

                    try
                    {
                        ServicePointManager.SecurityProtocol =  SecurityProtocolType.Ssl3 | SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

                        var streamReader = new StreamReader(((HttpWebResponse)req.GetResponse()).GetResponseStream());
                        String strResponse = streamReader.ReadToEnd();
                        Reply = strResponse;
                        streamReader.Close();
                    }
                    catch (WebException ex)
                    {
                        HttpWebResponse httpErrorResponse = ex.Response as HttpWebResponse;
                        brc = false;
                        // When the failure has no HTTP response, httpErrorResponse is null. The
                        // exception this raises lands in the outer catch, which returns false with
                        // an empty Reply.
                        int intErrorCode = (int)httpErrorResponse.StatusCode;
                        // 504 is retried: the first two 504s continue the loop, and the third
                        // falls through to report its error. That makes at most three requests.
                        if (intErrorCode == 504)
                        {
                            errors++;
                            if (errors < 3)
                            {
                                httpErrorResponse.Close();
                                continue;
                            }
                        }
                        var streamReader = new StreamReader(httpErrorResponse.GetResponseStream());
                        String errorText = streamReader.ReadToEnd();
                        streamReader.Close();
                        // For example, a 404 with body "not found" gives "HTTPrequest ERROR: 404
                        // not found". That text does not start with "{", so it is never converted
                        // to XML.
                        Reply = "HTTPrequest ERROR: " + intErrorCode + " " + errorText;
                    }
                    if (!String.IsNullOrWhiteSpace(Reply))
                    {
                        // Only replies beginning exactly with "{" are converted. JSON arrays or
                        // replies with leading whitespace pass through unchanged.
                        if (Reply.IndexOf("{") == 0 && ForceUnchangedOutput == false)
                        {
                            Reply = JsonToXml(Reply);
                        }
                    }

                }
                catch
                {
                    // Any other exception, such as a missing upload file, ends the call with false
                    // and an empty Reply.
                    brc = false;
                    Reply = "";
                }
                break;
            }
            return brc;
        }
        /// <summary>
        /// Converts a JSON object to XML without a root element. Text starting with "&lt;" is
        /// returned unchanged, and any other text or any failure gives "". For example, {"a":1}
        /// becomes an element a with text 1, no longer inside the temporary root.
        /// </summary>
        public String JsonToXml(String Json)
        {
            // Every '|' is replaced by a space before parsing, so that character never reaches the
            // output.
            Json = Json.Replace('|', ' ');
            String Xml = "";
            String nornedexXml = "nornedexXml";
            try
            {
                if (String.IsNullOrWhiteSpace(Json))
                {
                    return Xml;
                }
                if (Json.IndexOf("{") == 0)
                {
                    try
                    {
                        var jObject = JObject.Parse(Json); // Returns a JObject.
                        var jsonString = jObject.ToString();
                        // DeserializeXNode wraps everything in a root named nornedexXml, so
                        // objects with several top-level properties still form one valid document.
                        Xml = JsonConvert.DeserializeXNode(jsonString, nornedexXml).ToString();
                    }
                    catch
                    {
                        // The fallback path goes through DeserializeXmlNode with the same root
                        // name and serializes the result with XmlTextWriter.
                        XmlDocument dsXml = JsonConvert.DeserializeXmlNode(Json, nornedexXml);
                        using (var stringWriter = new StringWriter())
                        using (var xmlTextWriter = new XmlTextWriter(stringWriter))
                        {
                            dsXml.WriteTo(xmlTextWriter);
                            Xml = stringWriter.ToString();
                        }
                    }
                    // The temporary root is stripped from both the indented and the self-closing
                    // form, leaving only the child elements, or an empty string for "{}".
                    if (Xml.IndexOf("<" + nornedexXml + ">") == 0 || Xml.IndexOf("<" + nornedexXml + " />") == 0)
                    {
                        Xml = Xml.Replace("<" + nornedexXml + ">\r\n", "");
                        Xml = Xml.Replace("<" + nornedexXml + ">", "");
                        Xml = Xml.Replace("</" + nornedexXml + ">", "");
                        Xml = Xml.Replace("<" + nornedexXml + " />", "");
                    }
                }
                else if (Json.IndexOf("<") == 0)
                {
                    Xml = Json;
                }

            }
            catch
            {
                Xml = "";
            }
            return Xml;
        }
        /// <summary>
        /// Converts XML to JSON, returning JSON input unchanged and "" for empty text or on
        /// failure. For example, "&lt;a&gt;1&lt;/a&gt;" gives {"a":"1"}. Several top-level elements
        /// are first wrapped in a temporary root, which is removed again afterwards.
        /// </summary>
        public String XmlToJson(String XML)
        {
            XML = XML.Replace('|', ' ');
            String Json = "";
            String nornedexXml = "nornedexXml";
            try
            {
                if (!String.IsNullOrWhiteSpace(XML))
                {
                    if (XML.IndexOf("<") == 0)
                    {
                        try
                        {
                            // Double quotes become single quotes, so attribute values keep valid
                            // XML quoting. Double quotes inside text content are changed as well.
                            XML = XML.Replace("\"", "'");
                            var doc = new XmlDocument();
                            doc.LoadXml(XML);
                            Json = JsonConvert.SerializeXmlNode(doc);
                        }
                        catch
                        {
                            // LoadXml rejects fragments such as "<a>1</a><b>2</b>", so the retry
                            // wraps them in a temporary root element.
                            XML = "<" + nornedexXml + ">" + XML + "</" + nornedexXml + ">";
                            var doc = new XmlDocument();
                            doc.LoadXml(XML);
                            Json = JsonConvert.SerializeXmlNode(doc);
                        }
                        // XML starts with the wrapper only after the retry above. The prefix and
                        // the final "}" are then cut, so {"nornedexXml":{"a":"1","b":"2"}} becomes
                        // {"a":"1","b":"2"}.
                        if (XML.IndexOf("<" + nornedexXml + ">") == 0)
                        {
                            Json = Json.Replace("{\"" + nornedexXml + "\":", "");
                            Json = Json.Substring(0, Json.LastIndexOf("}"));
                        }
                    }
                    else if (XML.IndexOf("{") == 0)
                    {
                        Json = XML;
                    }
                }
            }
            catch
            {
                Json = "";
            }
            return Json;
        }

        /// <summary>
        /// Looks up a VAT number through the EU VIES checkVat SOAP service. It returns its validity
        /// flag and passes back the registered name and address. Input without a two-letter prefix
        /// is treated as Belgian.
        /// </summary>
        public Boolean ViesGetVatAddress(String VAT, out String CompanyName, out String Address)
        {
            Boolean Valid = false;
            String myCompanyName = "";
            String myAddress = "";
            String myLand = "BE";
            VAT = VAT.ToUpper();
            if (VAT.Length > 3)
                if ((VAT[0] >= 'A' && VAT[0] <= 'Z') && (VAT[1] >= 'A' && VAT[1] <= 'Z'))
                {
                    myLand = VAT.Substring(0,2);
                    VAT = VAT.Substring(2);
                }

            String myVat = VAT.Replace(".", "").Trim();
            // A nine-digit Belgian number gains a leading zero: "BE123.456.789" becomes country
            // "BE" with number "0123456789".
            if (myLand == "BE" && myVat.Length == 9)
            {
                myVat = "0" + myVat;
            }

            // The binding and endpoint are built in code, so no configuration file entry is needed
            // for this client.
            BasicHttpBinding binding = new BasicHttpBinding();
            binding.Name = "checkVatPort";
            EndpointAddress endpointAddress = new EndpointAddress("http://ec.europa.eu/taxation_customs/vies/services/checkVatService");
            Vies.checkVatPortTypeClient client = new Vies.checkVatPortTypeClient(binding, endpointAddress);

            try
            {
                // Exceptions from the call are swallowed. If it throws before setting its outputs,
                // the method returns false with empty name and address.
                client.checkVat(ref myLand, ref myVat, out Valid, out myCompanyName, out myAddress);
            }
            catch
            {
            }
            CompanyName = myCompanyName;
            Address = myAddress;

            return Valid;
        }
    }
}
