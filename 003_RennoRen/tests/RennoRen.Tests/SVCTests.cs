using System;
using System.IO;
using System.Linq;
using TestKit;
using Xunit;

namespace RennoRen.Tests
{
    /// <summary>
    /// The local servers of SVC's calls: FTP (pyftpdlib), SFTP (OpenSSH's sshd, user rennoren of
    /// sftp-user.sh) and the VIES stand-in, reached through Mono's proxy variable.
    /// </summary>
    public sealed class ServersFixture : IDisposable
    {
        public const string SftpUser = "rennoren", SftpPassword = "rennoren-pw";
        public readonly string FtpRoot = StandIn.NewFolder("ftp-root");
        public readonly string Work = StandIn.NewFolder("svc-work");
        public readonly LocalServer Ftp, Sftp;
        public readonly StandIn Vies;

        public ServersFixture()
        {
            // pyftpdlib serves FtpRoot with write permission (-w) for one user; LocalServer fills
            // in {port}.
            Ftp = new LocalServer("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p {port} -u ftpuser -P ftp-pw -w -d " + FtpRoot);

            string ssh = StandIn.NewFolder("sshd");
            string hostKey = Path.Combine(ssh, "host_key");
            // A fresh host key without a passphrase is made, and WaitForExit ensures it exists
            // before sshd reads the config.
            System.Diagnostics.Process.Start("ssh-keygen", "-q -t ed25519 -N \"\" -f " + hostKey).WaitForExit();
            // sshd listens on loopback only and allows password login without PAM. StrictModes is
            // off so the temporary folder's permissions are accepted, only the test user may log
            // in, and SFTP runs in-process.
            File.WriteAllText(Path.Combine(ssh, "sshd_config"),
                "ListenAddress 127.0.0.1\nHostKey " + hostKey + "\nPasswordAuthentication yes\nUsePAM no\n" +
                "PidFile none\nStrictModes no\nAllowUsers " + SftpUser + "\nSubsystem sftp internal-sftp\n");
            // -D keeps sshd in the foreground and -e logs to stderr, so the process LocalServer
            // kills is the server itself.
            Sftp = new LocalServer("/usr/sbin/sshd", "-D -e -p {port} -f " + Path.Combine(ssh, "sshd_config"));

            string table = Path.Combine(Work, "vies.json");
            // The table holds the one number the VIES test expects to find.
            File.WriteAllText(table, "{\"BE0123456789\": {\"name\": \"NV Voorbeeld\", \"address\": \"Kerkstraat 1, 2000 Antwerpen\"}}");
            Vies = new StandIn("vies.py", table);
            Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" + Vies.Port + "/");
            Environment.SetEnvironmentVariable("no_proxy", "127.0.0.1,localhost");
        }

        public void Dispose()
        {
            Ftp.Dispose();
            Sftp.Dispose();
            Vies.Dispose();
        }
    }

    public class SVCTests : IClassFixture<ServersFixture>
    {
        private readonly ServersFixture servers;
        private readonly SVC svc = new SVC();

        public SVCTests(ServersFixture fixture)
        {
            servers = fixture;
            Directory.SetCurrentDirectory(servers.Work);
        }

        [Fact]
        public void JsonToXmlAndBack()
        {
            string xml = svc.JsonToXml("{\"invoice\":{\"number\":\"42\",\"line\":[\"a\",\"b\"]}}");
            // A JSON array becomes repeated elements of the same name, and the way back rebuilds
            // the array.
            Assert.Equal("<invoice><number>42</number><line>a</line><line>b</line></invoice>", Flat(xml));
            Assert.Equal("{\"invoice\":{\"number\":\"42\",\"line\":[\"a\",\"b\"]}}", svc.XmlToJson(Flat(xml)));

            // Two top elements need the wrapper root, which neither result keeps.
            Assert.Equal("<number>42</number><total>12.5</total>", Flat(svc.JsonToXml("{\"number\":\"42\",\"total\":12.5}")));
            // Numbers come back as strings, so 12.5 returns as "12.5".
            Assert.Equal("{\"number\":\"42\",\"total\":\"12.5\"}", svc.XmlToJson("<number>42</number><total>12.5</total>"));
        }

        private static string Flat(string xml)
        {
            // Each line is trimmed and the lines are joined, so indentation and \r\n disappear.
            return string.Concat(xml.Split('\n').Select(line => line.Trim()));
        }

        [Fact]
        public void WebrequestJsonSendsJsonAndConvertsTheReply()
        {
            using (JsonEndpoint endpoint = new JsonEndpoint())
            {
                string reply;
                // The final flag is false here, so the endpoint's JSON reply comes back converted
                // to XML.
                Assert.True(svc.WebrequestJson(endpoint.Url, "GET", "", "", "", "", "", "", false, false, out reply));
                Assert.Equal("<result><method>GET</method><length>0</length></result>", Flat(reply));

                // An XML message goes out as JSON; the JSON reply stays as it is when forced.
                Assert.True(svc.WebrequestJson(endpoint.Url, "POST", "", "", "X-Key", "k1", "<order><id>7</id></order>", "", false, true, out reply));
                // The endpoint records the method, content type and body, which shows the XML
                // message was sent as JSON.
                Assert.Equal("POST application/json\n{\"order\":{\"id\":\"7\"}}", endpoint.Received.Last());
                Assert.StartsWith("{\"result\"", reply);
                // Accented and non-Latin letters arrive unchanged, so the body is encoded and
                // decoded consistently.
                Assert.True(svc.WebrequestJson(endpoint.Url, "POST", "", "", "", "", "{\"name\":\"Café Ørsted\"}", "", false, true, out reply));
                Assert.Equal("POST application/json\n{\"name\":\"Café Ørsted\"}", endpoint.Received.Last());

                string file = Path.Combine(servers.Work, "invoice.xml");
                File.WriteAllText(file, "<Invoice>1</Invoice>");
                // Given a file path, the request goes out as multipart form data with the file's
                // name and an application/xml part.
                Assert.True(svc.WebrequestJson(endpoint.Url, "POST", "", "", "", "", "", servers.Work + "\\invoice.xml", false, false, out reply));
                Assert.StartsWith("POST multipart/form-data; boundary=", endpoint.Received.Last());
                Assert.Contains("filename=\"invoice.xml\"\r\nContent-Type: application/xml\r\n\r\n<Invoice>1</Invoice>", endpoint.Received.Last());
            }
        }

        [Fact]
        public void WebrequestJsonCallsInARowToOneServerEachAnswer()
        {
            using (JsonEndpoint endpoint = new JsonEndpoint())
            {
                for (int call = 1; call <= 4; call++)
                {
                    string reply = null;
                    // Each call runs under a 10-second limit so a hang fails the test instead of
                    // blocking it. The count check shows each call reached the server exactly
                    // once.
                    Assert.True(System.Threading.Tasks.Task.Run(() => svc.WebrequestJson(endpoint.Url + "?name=call" + call, "GET", "", "", "", "", "", "", false, true, out reply)).Wait(10000));
                    Assert.Equal("{\"result\":{\"method\":\"GET\",\"length\":0}}", reply);
                    Assert.Equal(call, endpoint.Received.Count);
                }
            }
        }

        [Fact]
        public void WebrequestJsonTriesThreeTimesOn504()
        {
            using (JsonEndpoint endpoint = new JsonEndpoint())
            {
                string reply;
                // Two queued 504s and then the default 200 make three requests and succeed. Three
                // more 504s exhaust the attempts, so the count reaches 3 + 3 = 6 and the reply
                // carries the status and body.
                endpoint.Statuses.Enqueue(504);
                endpoint.Statuses.Enqueue(504);
                Assert.True(svc.WebrequestJson(endpoint.Url, "GET", "", "", "", "", "", "", false, true, out reply));
                Assert.Equal(3, endpoint.Received.Count);

                foreach (int status in new[] { 504, 504, 504 })
                    endpoint.Statuses.Enqueue(status);
                Assert.False(svc.WebrequestJson(endpoint.Url, "GET", "", "", "", "", "", "", false, true, out reply));
                Assert.Equal("HTTPrequest ERROR: 504 {\"error\":\"status 504\"}", reply);
                Assert.Equal(6, endpoint.Received.Count);
            }
        }

        [Fact]
        public void FtpUploadDirectoryDownloadDelete()
        {
            string server = "127.0.0.1:" + servers.Ftp.Port;
            string file = Path.Combine(servers.Work, "ftp-up.txt");
            File.WriteAllText(file, "over FTP");

            Assert.True(svc.FtpUpload(server, "ftpuser", "ftp-pw", file));
            Assert.Equal("over FTP", File.ReadAllText(Path.Combine(servers.FtpRoot, "ftp-up.txt")));
            // The file name shows up in the directory listing, and the download returns a local
            // path whose file holds the uploaded text.
            Assert.Contains("ftp-up.txt", svc.FtpDirectory(server, "ftpuser", "ftp-pw"));
            string local = svc.FtpDownload(server, "ftpuser", "ftp-pw", "ftp-up.txt");
            Assert.Equal("over FTP", File.ReadAllText(local));
            Assert.StartsWith("Deleted", svc.FtpDelete(server, "ftpuser", "ftp-pw", "ftp-up.txt"));
            Assert.False(File.Exists(Path.Combine(servers.FtpRoot, "ftp-up.txt")));
            // A wrong password makes the upload return false.
            Assert.False(svc.FtpUpload(server, "ftpuser", "wrong", file));
        }

        [Fact]
        public void SftpUploadDirectoryDownloadDelete()
        {
            const string user = ServersFixture.SftpUser, pw = ServersFixture.SftpPassword;
            string port = servers.Sftp.Port.ToString();
            // 20,000 lines of 10 characters give the 200,000 bytes mentioned below.
            string content = string.Concat(Enumerable.Repeat("over SFTP\n", 20000));
            File.WriteAllText(Path.Combine(servers.Work, "sftp-up.txt"), content);

            Assert.True(svc.SFtpUpload("127.0.0.1", user, pw, "sftp-up.txt", port));
            // The extra argument is the remote name, relative to the login folder; the next line
            // reads it straight from /rennoren on disk.
            Assert.True(svc.SFtpUpload("127.0.0.1", user, pw, "sftp-up.txt", port, user + "/renamed.txt"));
            Assert.Equal(content, File.ReadAllText("/" + user + "/renamed.txt"));
            string[] names = svc.SFtpDirectory("127.0.0.1", user, pw, port).Split('\n');
            Assert.Contains("sftp-up.txt", names);
            Assert.Contains("renamed.txt", svc.SFtpDirectory("127.0.0.1", user, pw, port, "/" + user).Split('\n'));

            // The local copy is removed so the download has to recreate it.
            File.Delete(Path.Combine(servers.Work, "sftp-up.txt"));
            // 200,000 bytes come down about as fast as they went up.
            string local = null;
            Assert.True(System.Threading.Tasks.Task.Run(() => local = svc.SFtpDownload("127.0.0.1", user, pw, "sftp-up.txt", port)).Wait(10000));
            Assert.Equal(content, File.ReadAllText(local));
            // A remote name with a parent step is not downloaded, and the result is an empty
            // string.
            Assert.Equal("", svc.SFtpDownload("127.0.0.1", user, pw, "..\\escaped.txt", port));
            // The "2" variants take a full remote path rather than a name in the login folder.
            Assert.Equal(content, File.ReadAllText(svc.SFtpDownload2("127.0.0.1", user, pw, "/" + user + "/renamed.txt", port)));

            Assert.Equal("Deleted", svc.SFtpDelete("127.0.0.1", user, pw, "sftp-up.txt", port));
            Assert.Equal("Deleted", svc.SFtpDelete2("127.0.0.1", user, pw, "/" + user + "/renamed.txt", port));
            Assert.False(File.Exists("/" + user + "/sftp-up.txt") || File.Exists("/" + user + "/renamed.txt"));
            Assert.False(svc.SFtpUpload("127.0.0.1", user, "wrong", "sftp-up.txt", port));
        }

        [Fact]
        public void ViesLooksUpRegisteredAndUnknownNumbers()
        {
            string name, address;
            // The country prefix is taken off, the dots dropped, and a nine-digit BE number gets its 0.
            Assert.True(svc.ViesGetVatAddress("be123.456.789", out name, out address));
            Assert.Equal("NV Voorbeeld", name);
            Assert.Equal("Kerkstraat 1, 2000 Antwerpen", address);
            Assert.False(svc.ViesGetVatAddress("BE0999.999.999", out name, out address));
        }
    }
}
