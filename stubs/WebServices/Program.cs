// Stand-in for the maker's web services, which can't be had here. One small HTTP server on
// 127.0.0.1 answers the three requests the program makes; the program finds it through the
// appSettings key "ServiceAddress" of its .config (for example http://127.0.0.1:8321/).
//
//   mono WebServices.exe PORT [DATAFILE]
//
// Requests (paths under the base address; form fields are application/x-www-form-urlencoded):
//   POST activate   email=ADDRESS   -> 200 "refused"  (activation by e-mail; always refused)
//   POST checkkey   key=KEY         -> 200 "refused"  (licence-key check; always refused)
//   GET  version?product=NAME       -> 200 "MAJOR.MINOR" from DATAFILE, a text file of lines
//                                      "NAME=MAJOR.MINOR" (default: versions.txt beside the exe);
//                                      404 with an empty body when NAME is not listed
// A request missing its field gets 400, any other path 404. An accepted activation would be a
// 19-character code and an accepted key "valid"; this stand-in gives neither.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;

namespace WebServices
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: WebServices.exe PORT [DATAFILE]");
                return 2;
            }
            string dataFile = args.Length > 1 ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "versions.txt");
            Start(int.Parse(args[0]), dataFile);
            Console.WriteLine("listening on http://127.0.0.1:" + args[0] + "/");
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        /// <summary>Starts serving on 127.0.0.1:port on a background thread; Stop the listener to end.</summary>
        public static HttpListener Start(int port, string dataFile)
        {
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Thread thread = new Thread(() => Serve(listener, dataFile));
            thread.IsBackground = true;
            thread.Start();
            return listener;
        }

        private static void Serve(HttpListener listener, string dataFile)
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = listener.GetContext();
                }
                catch (HttpListenerException)
                {
                    return;
                }
                catch (ObjectDisposedException)
                {
                    return;
                }
                int status = 200;
                string body = Answer(context.Request, dataFile, ref status);
                byte[] bytes = Encoding.UTF8.GetBytes(body);
                context.Response.StatusCode = status;
                context.Response.ContentType = "text/plain; charset=utf-8";
                context.Response.ContentLength64 = bytes.Length;
                context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                context.Response.Close();
            }
        }

        private static string Answer(HttpListenerRequest request, string dataFile, ref int status)
        {
            string path = request.Url.AbsolutePath.Trim('/').ToLowerInvariant();
            Dictionary<string, string> fields = ParseForm(request.Url.Query.TrimStart('?'));
            if (request.HasEntityBody)
            {
                using (StreamReader reader = new StreamReader(request.InputStream, Encoding.UTF8))
                {
                    foreach (KeyValuePair<string, string> field in ParseForm(reader.ReadToEnd()))
                        fields[field.Key] = field.Value;
                }
            }
            string field0 = path == "activate" ? "email" : path == "checkkey" ? "key" : path == "version" ? "product" : null;
            if (field0 == null)
            {
                status = 404;
                return "";
            }
            string value;
            if (!fields.TryGetValue(field0, out value) || value.Trim().Length == 0)
            {
                status = 400;
                return "";
            }
            if (path != "version")
                return "refused";
            foreach (string line in File.ReadAllLines(dataFile))
            {
                int eq = line.IndexOf('=');
                if (eq > 0 && string.Equals(line.Substring(0, eq).Trim(), value.Trim(), StringComparison.OrdinalIgnoreCase))
                    return line.Substring(eq + 1).Trim();
            }
            status = 404;
            return "";
        }

        private static Dictionary<string, string> ParseForm(string text)
        {
            Dictionary<string, string> fields = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string pair in text.Split('&'))
            {
                if (pair.Length == 0) continue;
                int eq = pair.IndexOf('=');
                string name = eq < 0 ? pair : pair.Substring(0, eq);
                string value = eq < 0 ? "" : pair.Substring(eq + 1);
                fields[Uri.UnescapeDataString(name.Replace('+', ' '))] = Uri.UnescapeDataString(value.Replace('+', ' '));
            }
            return fields;
        }
    }
}
