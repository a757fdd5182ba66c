// Stand-in for the maker's web services, which can't be had here. One small HTTP server on
// 127.0.0.1 answers the requests the program makes; the program finds it through the
// appSettings key "ServiceAddress" of its .config (for example http://127.0.0.1:8321/).
//
//   mono WebServices.exe PORT [DATAFILE [LANGUAGEDIR]]
//
// Requests (paths under the base address; form fields are application/x-www-form-urlencoded):
//   POST activate   email=ADDRESS   -> 200 "1"        (activation by e-mail; always refused, with the
//                                                      answer the program reports to the user)
//   POST checkkey   key=KEY         -> 200 "refused"  (licence-key check; always refused)
//   GET  version?product=NAME       -> 200 "MAJOR.MINOR" from DATAFILE, a text file of lines
//                                      "NAME=MAJOR.MINOR" (default: versions.txt beside the exe);
//                                      404 with an empty body when NAME is not listed
//   POST PostError.ashx err=TEXT email=ADDRESS p=PRODUCT
//                                   -> 200 "1"; the report is appended to errors.txt beside DATAFILE
//   GET  Lang/default.xml           -> the language packs: <Languages><Language file="CODE.zip">NAME
//                                      </Language>...</Languages>, one for each folder CODE of
//                                      LANGUAGEDIR with a CODE/phrases.lr (LanguagePhrases/Language,
//                                      NAME as its text, CODE as its attribute "code")
//   GET  Lang/CODE.zip              -> that folder zipped, so that it extracts to CODE/phrases.lr, ...
// LANGUAGEDIR defaults to Languages beside the exe, a copy of the program's own Languages folder.
// A request missing its field gets 400, any other path 404. An accepted activation would be a
// 19-character code and an accepted key "valid"; this stand-in gives neither.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml;

namespace WebServices
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: WebServices.exe PORT [DATAFILE [LANGUAGEDIR]]");
                return 2;
            }
            string dataFile = args.Length > 1 ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "versions.txt");
            string languageDir = args.Length > 2 ? args[2] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Languages");
            Start(int.Parse(args[0]), dataFile, languageDir);
            Console.WriteLine("listening on http://127.0.0.1:" + args[0] + "/");
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        /// <summary>Starts serving on 127.0.0.1:port on a background thread; Stop the listener to end.</summary>
        public static HttpListener Start(int port, string dataFile, string languageDir)
        {
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Thread thread = new Thread(() => Serve(listener, dataFile, languageDir));
            thread.IsBackground = true;
            thread.Start();
            return listener;
        }

        private static void Serve(HttpListener listener, string dataFile, string languageDir)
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
                string path = context.Request.Url.AbsolutePath.Trim('/').ToLowerInvariant();
                byte[] bytes = path.StartsWith("lang/") ? LanguageFile(path.Substring(5), languageDir, ref status)
                    : Encoding.UTF8.GetBytes(Answer(context.Request, dataFile, ref status));
                context.Response.StatusCode = status;
                context.Response.ContentType = path.StartsWith("lang/") ? "application/octet-stream" : "text/plain; charset=utf-8";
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
            string field0 = path == "activate" ? "email" : path == "checkkey" ? "key" : path == "version" ? "product" : path == "posterror.ashx" ? "err" : null;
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
            if (path == "posterror.ashx")
            {
                string email;
                fields.TryGetValue("email", out email);
                File.AppendAllText(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(dataFile)), "errors.txt"),
                    DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + email + Environment.NewLine + value + Environment.NewLine + Environment.NewLine);
                return "1";
            }
            if (path == "activate")
                return "1";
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

        /// <summary>default.xml, the list of language packs, or CODE.zip, one pack; 404 for anything else.</summary>
        private static byte[] LanguageFile(string name, string languageDir, ref int status)
        {
            if (name == "default.xml")
            {
                XmlDocument list = new XmlDocument();
                XmlElement languages = list.CreateElement("Languages");
                list.AppendChild(languages);
                foreach (string dir in Directory.GetDirectories(languageDir))
                {
                    XmlNode language = ReadLanguage(dir);
                    if (language == null) continue;
                    XmlElement item = list.CreateElement("Language");
                    item.InnerText = language.InnerText;
                    item.SetAttribute("file", language.Attributes["code"].Value + ".zip");
                    languages.AppendChild(item);
                }
                return Encoding.UTF8.GetBytes(list.OuterXml);
            }
            string code = Path.GetFileNameWithoutExtension(name);
            string folder = Path.Combine(languageDir, code);
            if (name != code + ".zip" || code.Contains(".") || ReadLanguage(folder) == null)
            {
                status = 404;
                return new byte[0];
            }
            using (MemoryStream zip = new MemoryStream())
            {
                using (ZipArchive archive = new ZipArchive(zip, ZipArchiveMode.Create))
                {
                    foreach (string file in Directory.GetFiles(folder))
                        archive.CreateEntryFromFile(file, code + "/" + Path.GetFileName(file));
                }
                return zip.ToArray();
            }
        }

        /// <summary>The LanguagePhrases/Language element of DIR/phrases.lr, or null.</summary>
        private static XmlNode ReadLanguage(string dir)
        {
            string phrases = Path.Combine(dir, "phrases.lr");
            if (!File.Exists(phrases)) return null;
            XmlDocument document = new XmlDocument();
            document.Load(phrases);
            XmlNode language = document.SelectSingleNode("LanguagePhrases/Language");
            return language != null && language.Attributes["code"] != null ? language : null;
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
