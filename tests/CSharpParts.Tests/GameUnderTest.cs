using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using AWEClientLibrary.Client;
using AWEClientLibrary.Protocol;
using AWEClientLibrary.WorldModel;
using GPSMission;
using ZalleRex;

namespace CSharpParts.Tests
{
    /// <summary>
    /// Runs a test body in a fresh application domain, so that the process-wide singletons of the
    /// parts (Config, CommandQueueClient, the type system, the main form) start anew.
    /// </summary>
    public static class Isolated
    {
        public static void Run(CrossAppDomainDelegate body)
        {
            AppDomain domain = AppDomain.CreateDomain("test", null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                Runner runner = (Runner)domain.CreateInstanceAndUnwrap(typeof(Runner).Assembly.FullName, typeof(Runner).FullName);
                string failure = runner.Run(body);
                if (failure != null)
                {
                    throw new Xunit.Sdk.XunitException(failure);
                }
            }
            finally
            {
                object servers = domain.GetData(Servers);
                AppDomain.Unload(domain);
                foreach (string id in ((string)servers ?? "").Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    try
                    {
                        Process server = Process.GetProcessById(int.Parse(id));
                        server.Kill();
                        server.WaitForExit();
                    }
                    catch (ArgumentException)
                    {
                        // It has already ended.
                    }
                }
            }
        }

        private const string Servers = "servers";

        /// <summary>
        /// Has the server stand-in stopped once the domain is unloaded. Stopped earlier, it would
        /// cut off a download of the program, which then retries without end, and the unload
        /// would wait for that forever.
        /// </summary>
        public static void StopAfterUnload(Process server)
        {
            AppDomain.CurrentDomain.SetData(Servers, AppDomain.CurrentDomain.GetData(Servers) + " " + server.Id);
        }

        /// <summary>Runs the body inside the domain and hands a failure back as text.</summary>
        private class Runner : MarshalByRefObject
        {
            public string Run(CrossAppDomainDelegate body)
            {
                try
                {
                    body();
                    return null;
                }
                catch (Exception e)
                {
                    return e.ToString();
                }
            }
        }
    }

    /// <summary>The game-server stand-in on a free loopback port, as a process of its own.</summary>
    public sealed class StandInServer : IDisposable
    {
        private readonly Process process;
        public readonly int Port;
        /// <summary>The lines the server printed: its banner, then one for each request.</summary>
        private readonly List<string> Log = new List<string>();

        public StandInServer()
        {
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            Port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            process = Process.Start(new ProcessStartInfo("mono", "AWEServer.exe " + Port)
            {
                WorkingDirectory = LocalDirectoryManager.InstallationDirectory,
                UseShellExecute = false,
                RedirectStandardOutput = true,
            });
            process.OutputDataReceived += delegate(object sender, DataReceivedEventArgs line)
            {
                lock (Log)
                {
                    Log.Add(line.Data);
                }
            };
            process.BeginOutputReadLine();
            Assert(Game.WaitFor(delegate
            {
                try
                {
                    new TcpClient("127.0.0.1", Port).Close();
                    return true;
                }
                catch (SocketException)
                {
                    return false;
                }
            }, 10000), "the server stand-in did not start");
        }

        public string Url
        {
            get { return "http://127.0.0.1:" + Port; }
        }

        /// <summary>How many requests so far contained the text.</summary>
        public int Requests(string text)
        {
            lock (Log)
            {
                return Log.FindAll(line => line != null && line.Contains(text)).Count;
            }
        }

        private static void Assert(bool condition, string message)
        {
            Xunit.Assert.True(condition, message);
        }

        /// <summary>Stops the server now, as a lost connection.</summary>
        public void Stop()
        {
            if (!process.HasExited)
            {
                process.Kill();
                process.WaitForExit();
            }
        }

        public void Dispose()
        {
            Isolated.StopAfterUnload(process);
        }
    }

    /// <summary>
    /// The game object as the program starts it, with a test GUI that hands the server replies to
    /// the client library on the thread they arrive on.
    /// </summary>
    public sealed class Game : IGPSMissionGUI, IDisposable
    {
        public readonly StandInServer Server = new StandInServer();
        public readonly GPSMission.GPSMission Mission;
        public readonly List<MessageModelSeen> Messages = new List<MessageModelSeen>();
        public int RedoLogins;
        public int NewRiddles;

        public struct MessageModelSeen
        {
            public AWEClientLibrary.WorldModel.MessageModel.MessageType Type;
            public string Title;
        }

        /// <summary>Writes the configuration (test values over the defaults) and starts the game.</summary>
        public Game(params string[] settings)
        {
            WriteConfig(Server, settings);
            Mission = new GPSMission.GPSMission(this);
            Mission.NewMessage += delegate(NewMessageEventArgs args)
            {
                lock (Messages)
                {
                    Messages.Add(new MessageModelSeen { Type = args.Message.Type, Title = args.Message.MessageTitle });
                }
            };
            Mission.NewRiddle += delegate { NewRiddles++; };
            Mission.Start();
        }

        /// <summary>
        /// Writes the game's configuration file: the server stand-in, the player demo, no GPS
        /// replay, and the given key and value pairs over these.
        /// </summary>
        public static void WriteConfig(StandInServer server, params string[] settings)
        {
            Dictionary<string, string> config = new Dictionary<string, string>
            {
                { "ip", server.Url }, { "subdir", "gps-mission" }, { "player", "demo" }, { "password", "secret" },
                { "offline", "False" }, { "remote_media", "False" }, { "replay_file", "" }, { "cheating", "False" },
                { "serverbuild", "" },
            };
            for (int i = 0; i < settings.Length; i += 2)
            {
                config[settings[i]] = settings[i + 1];
            }
            List<string> lines = new List<string>();
            foreach (KeyValuePair<string, string> pair in config)
            {
                lines.Add(pair.Key + "," + pair.Value);
            }
            lines.Add("THEENB");
            File.WriteAllLines(Path.Combine(LocalDirectoryManager.EnsureDirectory("Config"), GPSMission.GPSMission.ConfigFile), lines);
        }

        public static bool WaitFor(Func<bool> condition, int milliseconds)
        {
            Stopwatch watch = Stopwatch.StartNew();
            while (!condition())
            {
                if (watch.ElapsedMilliseconds > milliseconds)
                {
                    return false;
                }
                Thread.Sleep(100);
            }
            return true;
        }

        public bool WaitFor(Func<bool> condition)
        {
            return WaitFor(condition, 30000);
        }

        public bool HasMessage(AWEClientLibrary.WorldModel.MessageModel.MessageType type)
        {
            lock (Messages)
            {
                return Messages.Exists(m => m.Type == type);
            }
        }

        /// <summary>Whether an airnote with the text and a picture id ending so has come back.</summary>
        public static bool HasAirnote(string text, string image)
        {
            AirnotesModel notes = CommandQueueClient.GetConfigurationInstance().GetAirnotes();
            if (notes != null)
            {
                foreach (MessageModel note in notes.AirNotes)
                {
                    if (note.MessageText == text && note.ImageId.EndsWith(image))
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>Teleports to a place (the Cheating screen's call).</summary>
        public void GoTo(string longitude, string latitude)
        {
            Mission.CheatingSetPosition(new TemporaryPosition(longitude, latitude));
        }

        public void HandleServerEvents(ServerEventList serverevents)
        {
            if (serverevents != null)
            {
                CommandQueueClient.GetConfigurationInstance().HandleServerEvent(serverevents);
            }
        }

        public string DoAlphaConfigDialog()
        {
            return Server.Url;
        }

        public void DoErrorDialog(string message, bool fatal)
        {
            throw new InvalidOperationException(message);
        }

        public void RedoLogin()
        {
            RedoLogins++;
        }

        public void Close()
        {
        }

        public void DoTestrunnerDialog()
        {
        }

        public void Dispose()
        {
            Mission.Shutdown();
            Server.Dispose();
        }
    }
}
