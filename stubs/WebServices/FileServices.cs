// Stand-in for the maker's FileServices web service (used by 004 WebFileTransfer): keeps files under
// the data folder given to the host (Host.DataFolder), moves them in chunks, lists, deletes and
// hashes them. Every request carries a RequestHeader whose labels and MD5 token are checked; the
// replies that WebFileTransfer checks carry the labels and tokens it expects.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Web.Configuration;
using System.Web.Services;
using System.Web.Services.Protocols;

namespace WebServicesHost
{
    [WebService(Namespace = "http://www.TeldeVan.com/WebServices/FileServices")]
    [WebServiceBinding(Name = "FileServicesSoap", Namespace = "http://www.TeldeVan.com/WebServices/FileServices")]
    public class FileServices : WebService
    {
        public RequestHeader RequestHeaderValue;

        [WebMethod]
        public void Ping() { }

        [WebMethod]
        [SoapHeader("RequestHeaderValue", Direction = SoapHeaderDirection.InOut)]
        public long GetMaxRequestLength()
        {
            Check("MaxLength", null);
            // The largest request ASP.NET takes here, in KB.
            var runtime = (HttpRuntimeSection)WebConfigurationManager.GetSection("system.web/httpRuntime");
            long length = runtime.MaxRequestLength;
            Reply("ReturnMaxLength", Hash(length.ToString()));
            return length;
        }

        [WebMethod]
        [SoapHeader("RequestHeaderValue", Direction = SoapHeaderDirection.InOut)]
        public long GetFileSize(string fileName)
        {
            Check("GetServerFileSize", Hash(fileName));
            long size = new FileInfo(Local(fileName)).Length;
            Reply("ReplyServerFileSize", Hash(size.ToString()));
            return size;
        }

        [WebMethod]
        [SoapHeader("RequestHeaderValue", Direction = SoapHeaderDirection.InOut)]
        public byte[] GetFile(string fileName, long offset, int bufferSize)
        {
            Check("DownloadServerFile", Hash(fileName + offset.ToString() + bufferSize.ToString()));
            byte[] chunk;
            using (var file = new FileStream(Local(fileName), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                file.Position = offset;
                chunk = new byte[Math.Max(0, Math.Min(bufferSize, file.Length - offset))];
                int read = 0, n;
                while (read < chunk.Length && (n = file.Read(chunk, read, chunk.Length - read)) > 0)
                    read += n;
            }
            Reply("ReplyGetFile", Hash(chunk));
            return chunk;
        }

        [WebMethod]
        [SoapHeader("RequestHeaderValue")]
        public void PutFile(string fileName, byte[] buffer, long offset)
        {
            Check("UploadServerFile", Hash(fileName) + Hash(buffer) + Hash(offset.ToString()));
            string path = Local(fileName);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            // The first chunk starts the file anew.
            using (var file = new FileStream(path, offset == 0 ? FileMode.Create : FileMode.Open, FileAccess.Write))
            {
                file.Position = offset;
                file.Write(buffer, 0, buffer.Length);
            }
        }

        [WebMethod]
        [SoapHeader("RequestHeaderValue", Direction = SoapHeaderDirection.InOut)]
        public WebFileData[] ListFiles(string dir)
        {
            Check("ListServerFiles", Hash(dir));
            var files = new List<WebFileData>();
            var sb = new StringBuilder();
            string path = Local(dir);
            if (Directory.Exists(path))
                foreach (string name in Directory.GetFiles(path))
                {
                    var info = new FileInfo(name);
                    var data = new WebFileData
                    {
                        filename = info.Name,
                        filesize = info.Length.ToString(),
                        accessdate = info.LastAccessTime.ToString("M/d/yyyy", CultureInfo.InvariantCulture)
                    };
                    files.Add(data);
                    sb.Append(data.accessdate).Append(data.filename).Append(data.filesize);
                }
            Reply("ReplyServerFileList", Hash(sb.ToString()));
            return files.ToArray();
        }

        [WebMethod]
        [SoapHeader("RequestHeaderValue")]
        public bool DeleteFile(string fileName)
        {
            Check("DeleteServerFile", Hash(fileName));
            string path = Local(fileName);
            if (!File.Exists(path))
                return false;
            File.Delete(path);
            return true;
        }

        [WebMethod]
        [SoapHeader("RequestHeaderValue", Direction = SoapHeaderDirection.InOut)]
        public string CheckFileHash(string fileName)
        {
            Check("HashServerFile", Hash(fileName));
            string hash;
            using (var file = File.OpenRead(Local(fileName)))
            using (var md5 = MD5.Create())
                hash = BitConverter.ToString(md5.ComputeHash(file));
            Reply("ReplyHashServerFile", Hash(hash));
            return hash;
        }

        /// <summary>Refuses a request whose header lacks the client's labels, or whose token (when
        /// one is sent) is not the one its arguments give.</summary>
        void Check(string label, string token)
        {
            RequestHeader h = RequestHeaderValue;
            if (h == null || h.userName != "Client" || h.password != label)
                throw new SoapException("Request header does not match", SoapException.ClientFaultCode);
            if (token != null && !string.IsNullOrEmpty(h.token) && h.token != token)
                throw new SoapException("Request hash code does not match", SoapException.ClientFaultCode);
        }

        void Reply(string label, string token)
        {
            RequestHeaderValue = new RequestHeader { userName = "Server", password = label, token = token, tokenLen = token.Length.ToString() };
        }

        /// <summary>A path of the client ('\'-separated, relative) inside the data folder.</summary>
        static string Local(string name)
        {
            string root = Path.GetFullPath(Host.DataFolder);
            string path = Path.GetFullPath(Path.Combine(root, (name ?? "").Replace('\\', '/').TrimStart('/')));
            if (path != root && !path.StartsWith(root.TrimEnd('/') + "/"))
                throw new ArgumentException("Path outside the file store: " + name);
            return path;
        }

        static string Hash(string text) => Hash(Encoding.ASCII.GetBytes(text));

        static string Hash(byte[] data)
        {
            using (var md5 = MD5.Create())
                return BitConverter.ToString(md5.ComputeHash(data));
        }

        [System.Xml.Serialization.XmlType(Namespace = "http://www.TeldeVan.com/WebServices/FileServices")]
        [System.Xml.Serialization.XmlRoot(Namespace = "http://www.TeldeVan.com/WebServices/FileServices")]
        public class RequestHeader : SoapHeader
        {
            public string userName;
            public string password;
            public string token;
            public string tokenLen;
        }

        public class WebFileData
        {
            public string filename;
            public string filesize;
            public string accessdate;
        }
    }
}
