// Stand-in for the game server (not rebuilt): the game commands.
// Answers each exec.gasc request (login, ping, updatePos, playerAction, pickup, drop, cancelQuest,
// dropAirnote, equip, unequip, attack, raise) and the registration from the kept world state, in
// the client's reply XML; every element is written in the forms the client's parser accepts.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security;
using System.Text;
using System.Text.RegularExpressions;

namespace AWEServer
{
    /// <summary>Turns requests into changes of the world and replies.</summary>
    public sealed class Game
    {
        private readonly World world;

        public Game(World world)
        {
            this.world = world;
        }

        /// <summary>The parts of one reply; written in the order messages, c, e, in, qs, ans.</summary>
        private sealed class Reply
        {
            public string Head = "";
            public readonly List<string> Messages = new List<string>();
            public bool Character, Environment, Inventory, Quests, Airnotes;
        }

        /// <summary>Answers one exec.gasc request with the reply XML.</summary>
        public string Execute(IDictionary<string, string> q)
        {
            lock (world)
            {
                string action = Get(q, "action");
                if (action == "login")
                {
                    return Login(q);
                }
                Player p = world.BySession(Get(q, "session"));
                if (p == null)
                {
                    return "<o s=\"\"><err code=\"3\"></err></o>";
                }
                var r = new Reply();
                bool moved = TakePosition(p, q);
                switch (action)
                {
                    case "ping":
                        r.Head = "<p/>";
                        break;
                    case "updatePos":
                        r.Environment = r.Inventory = r.Quests = r.Airnotes = true;
                        break;
                    case "playerAction":
                        PlayerAction(p, q, r);
                        break;
                    case "pickup":
                        GoldHeap heap = world.Heaps.FirstOrDefault(h => h.Id == Get(q, "item_id"));
                        if (heap != null && p.PickedUp.Add(heap.Id))
                        {
                            p.Gold += heap.Count;
                        }
                        r.Inventory = r.Environment = true;
                        break;
                    case "drop":
                        int.TryParse(Get(q, "count"), out int count);
                        count = Math.Min(count, p.Gold);
                        if (Get(q, "item_id") == "gold" && count > 0 && p.HasPosition)
                        {
                            p.Gold -= count;
                            world.Heaps.Add(new GoldHeap { Id = world.NewHeapId(), Lat = p.Lat, Lon = p.Lon, Count = count, Text = "Gold dropped by " + p.Name + "." });
                        }
                        r.Inventory = r.Environment = true;
                        break;
                    case "cancelQuest":
                        if (p.Quest != null && (Get(q, "quest_id") == "" || Get(q, "quest_id") == p.Quest.Id.ToString(CultureInfo.InvariantCulture)))
                        {
                            p.Quest = null;
                        }
                        r.Quests = true;
                        break;
                    case "dropAirnote":
                        if (p.HasPosition)
                        {
                            world.Airnotes.Add(new Airnote { User = p.Name, Lat = p.Lat, Lon = p.Lon, Text = Get(q, "msg"), Style = Get(q, "style"), ImageId = Get(q, "imageId") });
                        }
                        else
                        {
                            r.Messages.Add(Message("NORMAL", "No position", "The note was not dropped: your position is not known yet.", ""));
                        }
                        r.Airnotes = true;
                        break;
                    case "equip":
                    case "unequip":
                        r.Inventory = true;
                        break;
                    case "attack":
                        r.Character = r.Environment = true;
                        break;
                    case "raise":
                        r.Character = true;
                        break;
                    default:
                        r.Head = "<err code=\"1\">" + Message("NORMAL", "Unknown action", "The server does not know the action '" + action + "'.", "") + "</err>";
                        break;
                }
                if (moved)
                {
                    CheckLocation(p, r);
                }
                return Write(p, r, "");
            }
        }

        /// <summary>Adds an account for the registration request; "OK" or an error text.</summary>
        public string Register(IDictionary<string, string> q)
        {
            lock (world)
            {
                string name = Get(q, "username").Trim(), password = Get(q, "password");
                if (name == "")
                {
                    return "Please enter a user name.";
                }
                if (password == "")
                {
                    return "Please enter a password.";
                }
                if (password != Get(q, "password2"))
                {
                    return "The passwords do not match.";
                }
                if (Get(q, "accept") != "1")
                {
                    return "You have to accept the terms and conditions.";
                }
                if ((name + password).Contains(","))
                {
                    return "User name and password must not contain commas.";
                }
                if (world.Players.ContainsKey(name))
                {
                    return "The user name " + name + " is already taken.";
                }
                world.Players[name] = new Player { Name = name, Password = password };
                return "OK";
            }
        }

        private string Login(IDictionary<string, string> q)
        {
            if (!world.Players.TryGetValue(Get(q, "session"), out Player p) || p.Password != Get(q, "password"))
            {
                string why = p == null ? "Unknown login handle." : "Wrong password.";
                return "<o s=\"\"><err code=\"2\">" + Message("NORMAL", "Login failed", why, "") + "</err></o>";
            }
            p.Session = Guid.NewGuid().ToString("N").Substring(0, 16);
            var r = new Reply { Character = true, Environment = true, Inventory = true, Quests = true };
            var news = new StringBuilder("<n>");
            foreach (News n in world.NewsList)
            {
                news.Append(Message("NORMAL", n.Title, n.Text, n.Image));
            }
            r.Head = news.Append("</n>").ToString();
            return Write(p, r, " b=\"" + Esc(world.Build) + "\"");
        }

        private void PlayerAction(Player p, IDictionary<string, string> q, Reply r)
        {
            r.Quests = true;
            string id = Get(q, "action_id");
            if (id == "EnterQuest")
            {
                Quest quest = world.Quests.FirstOrDefault(x => x.Id.ToString(CultureInfo.InvariantCulture) == Get(q, "param0"));
                if (quest == null)
                {
                    r.Messages.Add(Message("NORMAL", "Unknown mission", "There is no mission " + Get(q, "param0") + ".", ""));
                }
                else
                {
                    p.Quest = quest;
                    p.RiddleIndex = 0;
                }
            }
            else if (id == "SolveRiddle" && p.Quest != null && !p.Quest.Riddles[p.RiddleIndex].IsLocation)
            {
                Riddle riddle = p.Quest.Riddles[p.RiddleIndex];
                string answer = Get(q, "paramanswer").Trim();
                answer = answer != "" ? answer : Get(q, "msg").Trim();
                if (riddle.Answers.Any(a => string.Compare(a, answer, CultureInfo.InvariantCulture, CompareOptions.IgnoreCase) == 0))
                {
                    r.Messages.Add(Message("RIDDLE_RESULT", "Solved", "Right! \"" + answer + "\" solves " + riddle.Title + ".", ""));
                    Advance(p, r);
                }
                else
                {
                    r.Messages.Add(Message("RIDDLE_RESULT_FAILED", "Wrong", "\"" + answer + "\" is not the answer. Try again.", ""));
                }
            }
            else
            {
                r.Environment = true;
            }
        }

        /// <summary>Gives the checkpoint result while the current riddle is a place within reach.</summary>
        private void CheckLocation(Player p, Reply r)
        {
            while (p.Quest != null && p.Quest.Riddles[p.RiddleIndex].IsLocation)
            {
                Riddle riddle = p.Quest.Riddles[p.RiddleIndex];
                if (World.Distance(p.Lat, p.Lon, riddle.Lat, riddle.Lon) > riddle.Radius)
                {
                    return;
                }
                r.Messages.Add(Message("RIDDLE_RESULT", "Checkpoint reached", "You have reached " + riddle.Title + ".", ""));
                Advance(p, r);
            }
        }

        /// <summary>Moves on to the next riddle; after the last one ends the quest with its reward.</summary>
        private void Advance(Player p, Reply r)
        {
            r.Quests = true;
            if (++p.RiddleIndex < p.Quest.Riddles.Count)
            {
                return;
            }
            Quest quest = p.Quest;
            p.Quest = null;
            p.Gold += quest.Gold;
            r.Inventory = true;
            r.Messages.Add(Message("EOQ", quest.Name + " completed", "You have completed " + quest.Name + " and won " + quest.Gold + " gold.", "", " am=\"" + quest.Gold + "\""));
        }

        /// <summary>Takes longitude/latitude from the query as the player's position; 0/0 (no fix) is ignored.</summary>
        private static bool TakePosition(Player p, IDictionary<string, string> q)
        {
            if (!double.TryParse(Get(q, "latitude"), NumberStyles.Float, CultureInfo.InvariantCulture, out double lat)
                || !double.TryParse(Get(q, "longitude"), NumberStyles.Float, CultureInfo.InvariantCulture, out double lon)
                || (lat == 0 && lon == 0))
            {
                return false;
            }
            p.Lat = lat;
            p.Lon = lon;
            p.HasPosition = true;
            return true;
        }

        private string Write(Player p, Reply r, string rootAttributes)
        {
            var sb = new StringBuilder("<?xml version=\"1.0\" encoding=\"UTF-8\"?><o s=\"" + Esc(p.Session) + "\"" + rootAttributes + ">");
            sb.Append(r.Head);
            r.Messages.ForEach(m => sb.Append(m));
            if (r.Character)
            {
                sb.Append("<c i=\"pc-" + Esc(p.Name) + "\" t=\"PC\" n=\"" + Esc(p.Name) + "\" r=\"human\"" + Pos(p.HasPosition, p.Lat, p.Lon) + " lf=\"100\" mn=\"100\"></c>");
            }
            if (r.Environment)
            {
                sb.Append("<e>");
                foreach (Quest x in world.Quests.Where(x => World.Near(p, x.Lat, x.Lon)))
                {
                    sb.Append("<it i=\"" + x.Id + "\" t=\"QUESTENTRY\" n=\"" + Esc(x.Name) + "\"" + Pos(true, x.Lat, x.Lon)
                        + (x.Rating > 0 ? " rnd=\"RATING" + Math.Min(x.Rating, 5) + "\"" : "") + "><d>" + Esc(x.Description) + "</d>"
                        + Image(x.Image) + "<acs><ac i=\"EnterQuest\"><d>Start this mission</d></ac></acs></it>");
                }
                foreach (GoldHeap h in world.Heaps.Where(h => !p.PickedUp.Contains(h.Id) && World.Near(p, h.Lat, h.Lon)))
                {
                    sb.Append("<it i=\"" + Esc(h.Id) + "\" t=\"GOLD\" n=\"Gold heap\" cnt=\"" + h.Count + "\"" + Pos(true, h.Lat, h.Lon) + "><d>" + Esc(h.Text) + "</d></it>");
                }
                foreach (PhotoTask t in world.PhotoTasks.Where(t => World.Near(p, t.Lat, t.Lon)))
                {
                    sb.Append("<it i=\"" + Esc(t.Id) + "\" t=\"PHOTOTASK\" n=\"" + Esc(t.Name) + "\"" + Pos(true, t.Lat, t.Lon) + "><d>" + Esc(t.Text) + "</d>" + Image(t.Image) + "</it>");
                }
                sb.Append("</e>");
            }
            if (r.Inventory)
            {
                sb.Append("<in><it i=\"gold\" t=\"GOLD\" n=\"Gold\" cnt=\"" + p.Gold + "\"></it></in>");
            }
            if (r.Quests)
            {
                sb.Append("<qs>");
                if (p.Quest != null)
                {
                    Riddle x = p.Quest.Riddles[p.RiddleIndex];
                    sb.Append("<q i=\"" + p.Quest.Id + "\" n=\"" + Esc(p.Quest.Name) + "\"><d>" + Esc(p.Quest.Description) + "</d>");
                    sb.Append(x.IsLocation
                        ? Message("RIDDLE_LOC", x.Title, x.Text, x.Image, Pos(true, x.Lat, x.Lon))
                        : Message("RIDDLE_TEXT", x.Title, x.Text, x.Image, "", "<acs><ac i=\"SolveRiddle\"><d>Answer</d><pr i=\"answer\" t=\"TEXT\"/></ac></acs>"));
                    sb.Append("</q>");
                }
                sb.Append("</qs>");
            }
            if (r.Airnotes)
            {
                sb.Append("<ans>");
                foreach (Airnote a in world.Airnotes.Where(a => World.Near(p, a.Lat, a.Lon)))
                {
                    sb.Append(Message(Esc(a.Style), "Note from " + a.User, a.Text, a.ImageId, " f=\"" + Esc(a.User) + "\" fn=\"" + Esc(a.User) + "\"" + Pos(true, a.Lat, a.Lon)));
                }
                sb.Append("</ans>");
            }
            return sb.Append("</o>").ToString();
        }

        /// <summary>A message element: text, optional image, further attributes and children (actions).</summary>
        private static string Message(string type, string title, string text, string image, string attributes = "", string children = "")
        {
            return "<m t=\"" + type + "\" tit=\"" + Esc(title) + "\"" + attributes + "><d>" + Esc(text) + "</d>" + Image(image) + children + "</m>";
        }

        /// <summary>An image element typed by the id's suffix, or nothing for an empty id.</summary>
        private static string Image(string id)
        {
            if (string.IsNullOrEmpty(id))
            {
                return "";
            }
            string lower = id.ToLowerInvariant();
            string type = lower.EndsWith(".png") ? "image/png" : lower.EndsWith(".bmp") ? "image/bmp" : "image/jpeg";
            return "<i t=\"" + type + "\" i=\"" + Esc(id) + "\"/>";
        }

        private static string Pos(bool known, double lat, double lon)
        {
            return known ? " p=\"" + lat.ToString("0.0##########", CultureInfo.InvariantCulture) + ";" + lon.ToString("0.0##########", CultureInfo.InvariantCulture) + "\"" : "";
        }

        private static string Get(IDictionary<string, string> q, string key)
        {
            return q.TryGetValue(key, out string v) ? v : "";
        }

        /// <summary>Escapes text for XML and drops the control characters XML cannot carry.</summary>
        private static string Esc(string s)
        {
            return SecurityElement.Escape(Regex.Replace(s ?? "", "[\\x00-\\x08\\x0B\\x0C\\x0E-\\x1F]", ""));
        }
    }
}
