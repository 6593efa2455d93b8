// Stand-in for the game server (not rebuilt): the world it keeps.
// Loads users, news, quests with their riddles, gold heaps and photo tasks from the data file
// (format: the comment at the top of world.xml) and holds the players' state in memory.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;

namespace AWEServer
{
    /// <summary>A text riddle (Answers set) or a location riddle (a place and a radius).</summary>
    public sealed class Riddle
    {
        public string Title, Text, Image;
        public string[] Answers;
        public bool IsLocation;
        public double Lat, Lon, Radius;
    }

    /// <summary>A quest entry in the world and the quest behind it.</summary>
    public sealed class Quest
    {
        public int Id, Rating, Gold;
        public string Name, Description, Image;
        public double Lat, Lon;
        public List<Riddle> Riddles = new List<Riddle>();
    }

    /// <summary>A gold heap lying in the world.</summary>
    public sealed class GoldHeap
    {
        public string Id, Text;
        public double Lat, Lon;
        public int Count;
    }

    /// <summary>A photo task placed in the world.</summary>
    public sealed class PhotoTask
    {
        public string Id, Name, Text, Image;
        public double Lat, Lon;
    }

    /// <summary>A news message sent at login.</summary>
    public sealed class News
    {
        public string Title, Text, Image;
    }

    /// <summary>A note a player dropped at a position.</summary>
    public sealed class Airnote
    {
        public string User, Style, Text, ImageId;
        public double Lat, Lon;
    }

    /// <summary>An account and its game state.</summary>
    public sealed class Player
    {
        public string Name, Password, Session;
        public int Gold;
        public bool HasPosition;
        public double Lat, Lon;
        /// <summary>The active quest, or null; RiddleIndex is the riddle to solve now.</summary>
        public Quest Quest;
        public int RiddleIndex;
        /// <summary>Gold heaps this player has picked up (they are gone for him).</summary>
        public HashSet<string> PickedUp = new HashSet<string>();
    }

    /// <summary>The kept world: data from the file plus everything players changed.</summary>
    public sealed class World
    {
        /// <summary>Distance within which objects and notes count as near, in metres.</summary>
        public const double NearRadius = 5000;

        public string Build = "";
        public readonly Dictionary<string, Player> Players = new Dictionary<string, Player>(StringComparer.OrdinalIgnoreCase);
        public readonly List<Quest> Quests = new List<Quest>();
        public readonly List<GoldHeap> Heaps = new List<GoldHeap>();
        public readonly List<PhotoTask> PhotoTasks = new List<PhotoTask>();
        public readonly List<News> NewsList = new List<News>();
        public readonly List<Airnote> Airnotes = new List<Airnote>();
        /// <summary>Image ids the world names; served as placeholders.</summary>
        public readonly HashSet<string> ImageIds = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        /// <summary>Reads the data file.</summary>
        public static World Load(string path)
        {
            var w = new World();
            XElement root = XDocument.Load(path).Root;
            w.Build = Str(root, "build");
            foreach (XElement u in root.Elements("user"))
            {
                w.Players[Str(u, "name")] = new Player { Name = Str(u, "name"), Password = Str(u, "password"), Gold = (int)Num(u, "gold") };
            }
            foreach (XElement n in root.Elements("news"))
            {
                w.NewsList.Add(new News { Title = Str(n, "title"), Text = n.Value.Trim(), Image = w.Img(n) });
            }
            foreach (XElement q in root.Elements("quest"))
            {
                var quest = new Quest
                {
                    Id = (int)Num(q, "id"), Name = Str(q, "name"), Lat = Num(q, "lat"), Lon = Num(q, "lon"),
                    Rating = (int)Num(q, "rating"), Gold = (int)Num(q, "gold"), Image = w.Img(q),
                    Description = ((string)q.Element("description") ?? "").Trim()
                };
                foreach (XElement r in q.Elements().Where(e => e.Name == "text" || e.Name == "location"))
                {
                    quest.Riddles.Add(new Riddle
                    {
                        Title = Str(r, "title"), Text = r.Value.Trim(), Image = w.Img(r),
                        IsLocation = r.Name == "location", Lat = Num(r, "lat"), Lon = Num(r, "lon"), Radius = Num(r, "radius"),
                        Answers = Str(r, "answer").Split('|').Select(a => a.Trim()).Where(a => a != "").ToArray()
                    });
                }
                w.Quests.Add(quest);
            }
            foreach (XElement g in root.Elements("gold"))
            {
                w.Heaps.Add(new GoldHeap { Id = Str(g, "id"), Lat = Num(g, "lat"), Lon = Num(g, "lon"), Count = (int)Num(g, "count"), Text = g.Value.Trim() });
            }
            foreach (XElement p in root.Elements("photo"))
            {
                w.PhotoTasks.Add(new PhotoTask { Id = Str(p, "id"), Name = Str(p, "name"), Lat = Num(p, "lat"), Lon = Num(p, "lon"), Text = p.Value.Trim(), Image = w.Img(p) });
            }
            return w;
        }

        /// <summary>Great-circle distance in metres (haversine).</summary>
        public static double Distance(double lat1, double lon1, double lat2, double lon2)
        {
            double r = Math.PI / 180, dLat = (lat2 - lat1) * r, dLon = (lon2 - lon1) * r;
            double a = Math.Sin(dLat / 2) * Math.Sin(dLat / 2) + Math.Cos(lat1 * r) * Math.Cos(lat2 * r) * Math.Sin(dLon / 2) * Math.Sin(dLon / 2);
            return 2 * 6371000 * Math.Asin(Math.Min(1, Math.Sqrt(a)));
        }

        /// <summary>True when the player has a position within NearRadius of lat/lon.</summary>
        public static bool Near(Player p, double lat, double lon)
        {
            return p.HasPosition && Distance(p.Lat, p.Lon, lat, lon) <= NearRadius;
        }

        /// <summary>The player with this session, or null.</summary>
        public Player BySession(string session)
        {
            return string.IsNullOrEmpty(session) ? null : Players.Values.FirstOrDefault(p => p.Session == session);
        }

        /// <summary>The next free gold heap id gN.</summary>
        public string NewHeapId()
        {
            int n = Heaps.Count + 1;
            while (Heaps.Any(h => h.Id == "g" + n))
            {
                n++;
            }
            return "g" + n;
        }

        private string Img(XElement e)
        {
            string id = Str(e, "image");
            if (id != "")
            {
                ImageIds.Add(id);
            }
            return id;
        }

        private static string Str(XElement e, string name)
        {
            return ((string)e.Attribute(name) ?? "").Trim();
        }

        private static double Num(XElement e, string name)
        {
            double.TryParse(Str(e, name), NumberStyles.Float, CultureInfo.InvariantCulture, out double v);
            return v;
        }
    }
}
