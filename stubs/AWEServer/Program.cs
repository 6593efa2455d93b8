// Stand-in for the game server (not rebuilt): the HTTP side.
// Listens on http://127.0.0.1:<port>/ and serves the game requests (<dir>/exec.gasc), media
// uploads (POST <dir>/media/<session>/<TYPE>), media downloads (GET <dir>/media/<id>, stored
// uploads or blank placeholder images, fitted to maxWidth/maxHeight) and the registration
// (<dir>/eregister.do). Usage: AWEServer.exe [port (8080)] [data file (world.xml beside the exe)].
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace AWEServer
{
    /// <summary>The server: request routing, media store and the main loop.</summary>
    public sealed class Program
    {
        private readonly World world;
        private readonly Game game;
        private readonly Dictionary<string, byte[]> uploads = new Dictionary<string, byte[]>(StringComparer.OrdinalIgnoreCase);
        private int nextMediaId = 20480;

        private Program(World world)
        {
            this.world = world;
            game = new Game(world);
        }

        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 8080;
            string file = args.Length > 1 ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "world.xml");
            var server = new Program(World.Load(file));
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.WriteLine("AWEServer (game-server stand-in) on http://127.0.0.1:" + port + "/ with " + file);
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => server.Handle(context));
            }
        }

        /// <summary>Answers one request and prints one line about it.</summary>
        private void Handle(HttpListenerContext context)
        {
            HttpListenerRequest request = context.Request;
            string raw = request.RawUrl, path = raw, query = "";
            int mark = raw.IndexOf('?');
            if (mark >= 0)
            {
                path = raw.Substring(0, mark);
                query = raw.Substring(mark + 1);
            }
            string[] seg = path.Split('/');
            int n = seg.Length;
            Dictionary<string, string> q = ParseQuery(query);
            int status = 200;
            string type = "text/plain";
            byte[] body;
            try
            {
                if (seg[n - 1] == "exec.gasc")
                {
                    type = "text/xml; charset=utf-8";
                    body = Encoding.UTF8.GetBytes(game.Execute(q));
                }
                else if (seg[n - 1] == "eregister.do")
                {
                    body = Encoding.ASCII.GetBytes(game.Register(q));
                }
                else if (request.HttpMethod == "POST" && n >= 3 && seg[n - 3] == "media" && seg[n - 1] != "")
                {
                    body = Encoding.ASCII.GetBytes(Store(ReadAll(request.InputStream), seg[n - 1]));
                }
                else
                {
                    body = request.HttpMethod == "GET" && n >= 2 && seg[n - 2] == "media" ? Media(Uri.UnescapeDataString(seg[n - 1]), q, out type) : null;
                }
                if (body == null)
                {
                    status = 404;
                    type = "text/plain";
                    body = Encoding.ASCII.GetBytes("Not found");
                }
            }
            catch (Exception ex)
            {
                status = 500;
                type = "text/plain";
                body = Encoding.ASCII.GetBytes(ex.Message);
            }
            try
            {
                context.Response.StatusCode = status;
                context.Response.ContentType = type;
                context.Response.ContentLength64 = body.Length;
                context.Response.OutputStream.Write(body, 0, body.Length);
                context.Response.OutputStream.Close();
            }
            catch (Exception ex)
            {
                Console.WriteLine("  (reply not sent: " + ex.Message + ")");
            }
            Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") + " " + request.HttpMethod + " " + Regex.Replace(raw, "password(2?)=[^&]*", "password$1=***") + " -> " + status + " " + body.Length + " bytes");
        }

        /// <summary>Keeps an upload; the answer is its new id, "&lt;number&gt;.&lt;TYPE&gt;".</summary>
        private string Store(byte[] data, string fileType)
        {
            lock (uploads)
            {
                string id = (nextMediaId++) + "." + fileType;
                uploads[id] = data;
                return id;
            }
        }

        /// <summary>A stored upload or a placeholder image, fitted to the size query; null when unknown.</summary>
        private byte[] Media(string id, Dictionary<string, string> q, out string type)
        {
            string ext = Path.GetExtension(id).ToLowerInvariant();
            bool image = ext == ".png" || ext == ".jpg" || ext == ".jpeg" || ext == ".bmp";
            type = ext == ".png" ? "image/png" : ext == ".bmp" ? "image/bmp" : image ? "image/jpeg" : "application/octet-stream";
            byte[] data;
            lock (uploads)
            {
                uploads.TryGetValue(id, out data);
            }
            if (data == null && !image && !world.ImageIds.Contains(id))
            {
                return null;
            }
            q.TryGetValue("maxWidth", out string w);
            q.TryGetValue("maxHeight", out string h);
            int.TryParse(w, out int maxWidth);
            int.TryParse(h, out int maxHeight);
            if (data == null)
            {
                type = image ? type : "image/png";
                return Fit(null, ext, maxWidth, maxHeight);
            }
            return image ? Fit(data, ext, maxWidth, maxHeight) : data;
        }

        /// <summary>
        /// Scales an image down to fit maxWidth x maxHeight (0 = no limit), never up. Without data it
        /// draws a blank 240x180 placeholder. Data that is no image, or already fits, is returned as is.
        /// </summary>
        private static byte[] Fit(byte[] data, string ext, int maxWidth, int maxHeight)
        {
            Image source = null;
            try
            {
                source = data == null ? null : Image.FromStream(new MemoryStream(data));
            }
            catch (ArgumentException)
            {
                return data;
            }
            using (source)
            {
                int width = source?.Width ?? 240, height = source?.Height ?? 180;
                double scale = 1;
                scale = maxWidth > 0 ? Math.Min(scale, (double)maxWidth / width) : scale;
                scale = maxHeight > 0 ? Math.Min(scale, (double)maxHeight / height) : scale;
                if (source != null && scale >= 1)
                {
                    return data;
                }
                using (var bitmap = new Bitmap(Math.Max(1, (int)(width * scale)), Math.Max(1, (int)(height * scale))))
                using (Graphics g = Graphics.FromImage(bitmap))
                using (var output = new MemoryStream())
                {
                    if (source != null)
                    {
                        g.DrawImage(source, 0, 0, bitmap.Width, bitmap.Height);
                    }
                    else
                    {
                        g.Clear(Color.FromArgb(224, 224, 224));
                        g.DrawRectangle(Pens.Gray, 0, 0, bitmap.Width - 1, bitmap.Height - 1);
                    }
                    ImageFormat format = ext == ".jpg" || ext == ".jpeg" ? ImageFormat.Jpeg : ext == ".bmp" ? ImageFormat.Bmp : ImageFormat.Png;
                    bitmap.Save(output, format);
                    return output.ToArray();
                }
            }
        }

        /// <summary>Splits a query; values are percent-decoded byte by byte as ISO-8859-1, as the client encodes them.</summary>
        private static Dictionary<string, string> ParseQuery(string query)
        {
            var result = new Dictionary<string, string>();
            foreach (string part in query.Split('&'))
            {
                int eq = part.IndexOf('=');
                string key = Decode(eq < 0 ? part : part.Substring(0, eq));
                if (key != "" && !result.ContainsKey(key))
                {
                    result[key] = eq < 0 ? "" : Decode(part.Substring(eq + 1));
                }
            }
            return result;
        }

        private static string Decode(string s)
        {
            var sb = new StringBuilder();
            for (int i = 0; i < s.Length; i++)
            {
                if (s[i] == '%' && i + 2 < s.Length && Uri.IsHexDigit(s[i + 1]) && Uri.IsHexDigit(s[i + 2]))
                {
                    sb.Append((char)Convert.ToInt32(s.Substring(i + 1, 2), 16));
                    i += 2;
                }
                else
                {
                    sb.Append(s[i] == '+' ? ' ' : s[i]);
                }
            }
            return sb.ToString();
        }

        private static byte[] ReadAll(Stream input)
        {
            using (var ms = new MemoryStream())
            {
                input.CopyTo(ms);
                return ms.ToArray();
            }
        }
    }
}
