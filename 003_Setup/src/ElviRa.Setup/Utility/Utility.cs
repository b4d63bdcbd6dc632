/*
 * Holds the helpers Setup uses: building SQL Server connection strings, shrinking a database,
 * reading an assembly's full name, posting files as multipart/form-data, and writing the indented
 * log. HttpMultipartPost keeps the whole body in memory. Each AddUpload appends one part, and Post
 * appends the closing boundary and sends, so every upload must come before Post. Logger opens its
 * file on the first write, overwriting it, and flushes each line.
 */
using System;
using System.Collections.Specialized;
using System.Data.SqlClient;
using System.IO;
using System.Net;
using System.Reflection;
using System.Text;

namespace ElviRa.Setup.Utility
{
    public static class Database
    {
        /// <summary>A SQL Server connection string; with no user it uses Windows authentication.</summary>
        public static string BuildConnectionString(string appName, string webApp, string server, string db, string user, string pwd)
        {
            // ApplicationName joins both names with a space: "ElviRa" and "Inst1" give "ElviRa
            // Inst1".
            var builder = new SqlConnectionStringBuilder { DataSource = server, InitialCatalog = db, ApplicationName = appName + " " + webApp };
            if (string.IsNullOrEmpty(user))
                builder.IntegratedSecurity = true;
            else
            {
                builder.UserID = user;
                // A null password becomes empty, so the builder always gets a string.
                builder.Password = pwd ?? "";
            }
            return builder.ConnectionString;
        }

        /// <summary>Shrinks the database; runs at once, outside any install sequence.</summary>
        public static void ShakeDatabase(string db, Connection connection)
        {
            // The database name enters only as @Name and is bracketed by quotename inside the SQL
            // before exec runs the dbcc statement.
            connection.Server.Execute(null, "declare @sql nvarchar(max) = N'dbcc shrinkdatabase(' + quotename(@Name) + N')'; exec(@sql)", "@Name", db);
        }
    }

    public static class DotNet
    {
        /// <summary>The assembly's full name; BadImageFormatException for a file that is not a managed assembly.</summary>
        public static string GetAssemblyFullName(string file) { return AssemblyName.GetAssemblyName(file).FullName; }
    }

    /// <summary>Posts files and headers as multipart/form-data.</summary>
    public class HttpMultipartPost
    {
        readonly string _url;
        /// <summary>
        /// A new random boundary for each post, so it is unlikely to occur inside uploaded bytes.
        /// </summary>
        readonly string _boundary = "----ElviRaSetup" + Guid.NewGuid().ToString("N");
        readonly MemoryStream _body = new MemoryStream();

        public HttpMultipartPost(string url)
        {
            _url = url;
            Headers = new NameValueCollection();
        }

        public NameValueCollection Headers { get; private set; }

        public void AddUpload(string field, string file, string contentType)
        {
            // Each part has a boundary line, headers giving only the file name without its folder,
            // a blank line, the raw bytes, and then CRLF before the next boundary.
            Write(string.Format("--{0}\r\nContent-Disposition: form-data; name=\"{1}\"; filename=\"{2}\"\r\nContent-Type: {3}\r\n\r\n",
                _boundary, field, Path.GetFileName(file), contentType));
            byte[] data = File.ReadAllBytes(file);
            _body.Write(data, 0, data.Length);
            Write("\r\n");
        }

        /// <summary>Sends the request; a reply other than success throws WebException.</summary>
        public void Post()
        {
            Write("--" + _boundary + "--\r\n");
            var request = (HttpWebRequest)WebRequest.Create(_url);
            request.Method = "POST";
            request.ContentType = "multipart/form-data; boundary=" + _boundary;
            // Headers added by the caller go in alongside the content type and length set here.
            request.Headers.Add(Headers);
            // The length is known in advance because the whole body sits in the MemoryStream.
            request.ContentLength = _body.Length;
            using (Stream stream = request.GetRequestStream())
                _body.WriteTo(stream);
            // Getting the response completes the request; its body is not read.
            using (request.GetResponse()) { }
        }

        void Write(string text)
        {
            byte[] data = Encoding.UTF8.GetBytes(text);
            _body.Write(data, 0, data.Length);
        }
    }

    /// <summary>The Setup log file; lines are indented by Indent/Outdent.</summary>
    public class Logger : IDisposable
    {
        readonly string _path;
        StreamWriter _writer;
        int _indent;

        public Logger(string path) { _path = path; }

        public void Open()
        {
            // Opened with append false, so the first write of a run replaces any earlier log.
            if (_writer == null)
                _writer = new StreamWriter(_path, false) { AutoFlush = true };
        }

        public void Close()
        {
            if (_writer != null)
                _writer.Close();
            _writer = null;
        }

        public void WriteLine(string line)
        {
            Open();
            // Two spaces per Indent level; after two Indent calls a line starts with four spaces.
            _writer.WriteLine(new string(' ', 2 * _indent) + line);
        }

        public void Write(string heading, Exception e)
        {
            WriteLine(heading);
            WriteLine(e.ToString());
        }

        public void Indent() { _indent++; }

        /// <summary>
        /// Clamped at zero, like ProgressMonitor.Outdent.
        /// </summary>
        public void Outdent() { _indent = Math.Max(0, _indent - 1); }

        public void Dispose() { Close(); }
    }
}
