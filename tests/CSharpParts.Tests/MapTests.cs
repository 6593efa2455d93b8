using System;
using System.Drawing;
using System.Globalization;
using System.Reflection;
using System.Windows.Forms;
using GPSMissionWM5PPC;
using Xunit;
using ZalleRex;

namespace CSharpParts.Tests
{
    /// <summary>
    /// The map tab of the program against the server stand-in, with the player teleported west of
    /// the office: its quest entries and photo task show where their distance and bearing put them.
    /// </summary>
    public class MapTests
    {
        private static readonly double[] West = { 49.0081, 8.4075 }, FurtherSouth = { 49.0075, 8.4072 };
        private static readonly double[] Quest1 = { 49.0081, 8.4101 }, Quest2 = { 49.0113, 8.4040 }, PhotoTask = { 49.0082, 8.4097 };
        // The colours of the placeholder art and of the stand-in's placeholder tiles.
        private static readonly Color Item = Color.FromArgb(96, 0, 160), ItemSelected = Color.FromArgb(176, 64, 255),
            Photo = Color.FromArgb(0, 128, 128), Parchment = Color.FromArgb(236, 222, 184), Tile = Color.FromArgb(224, 224, 224);

        [Fact]
        public void EchoesShowAtTheirDistanceAndBearingOverTheMapTilesAndFollowThePlayer()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = new ProgramUnderTest("map_tile_pixels", "240", "map_tile_metres", "500"))
                {
                    // North-up over tiles of 240 px for 500 m: 250 m from the centre to the side.
                    MapScreen map = OpenMap(program, program.Server.Url + "/gps-mission/media/", West);
                    Assert.True(program.WaitFor(delegate
                    {
                        Bitmap shot = Shot(map);
                        return Is(ItemSelected, shot, 250, West, Quest1) && Is(Photo, shot, 250, West, PhotoTask) && Share(shot, Tile) > 0.5;
                    }), "the echoes or the tiles are not where they belong");

                    // A new world comes, then the player moves before the map is drawn again.
                    program.OnUi(delegate
                    {
                        GameOf(program).NotifyNewWorld();
                        GameOf(program).CheatingSetPosition(Position(FurtherSouth));
                        return true;
                    });
                    foreach (Bitmap shot in program.OnUi(() => new Bitmap[] { Shot(map), Shot(map) }))
                    {
                        Assert.True(Is(ItemSelected, shot, 250, FurtherSouth, Quest1) && Is(Photo, shot, 250, FurtherSouth, PhotoTask), "the echoes did not follow the player");
                    }
                }
            });
        }

        [Fact]
        public void DownAndUpStepTheRangeOnTheParchment()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = new ProgramUnderTest())
                {
                    // Without a map service: heading-up on the parchment, from the highest range.
                    MapScreen map = OpenMap(program, "", West);
                    Assert.True(program.WaitFor(() => Is(Item, Shot(map), 2500, West, Quest2) && Share(Shot(map), Parchment) > 0.5), "no echo at 2500 m on the parchment");
                    Assert.True(program.OnUi(() => Key(map, Keys.Down) && Is(Item, Shot(map), 1000, West, Quest2)), "Down did not go to 1000 m");
                    Assert.True(program.OnUi(() => Key(map, Keys.Up) && Is(Item, Shot(map), 2500, West, Quest2)), "Up did not go back to 2500 m");
                }
            });
        }

        [Fact]
        public void EnterSelectsTheNextEcho()
        {
            Isolated.Run(delegate
            {
                using (ProgramUnderTest program = new ProgramUnderTest())
                {
                    MapScreen map = OpenMap(program, "", West);
                    Assert.True(program.WaitFor(() => Is(ItemSelected, Shot(map), 2500, West, Quest1) && Is(Item, Shot(map), 2500, West, Quest2)), "the first quest entry is not selected");
                    Bitmap shot = program.OnUi(() => Key(map, Keys.Return) ? Shot(map) : null);
                    Assert.True(Is(ItemSelected, shot, 2500, West, Quest2) && !Is(ItemSelected, shot, 2500, West, Quest1), "the selection did not move to the next quest entry");
                }
            });
        }

        /// <summary>Sets the map service, shows the Map tab and teleports the player.</summary>
        private static MapScreen OpenMap(ProgramUnderTest program, string mapService, double[] place)
        {
            MapScreen map = program.Find<MapScreen>();
            NavigationBar tabs = program.Find<NavigationBar>();
            program.OnUi(delegate
            {
                Config.GetInstance().SetConfig(MapScreen.KeyMapService, mapService);
                tabs.SetIndex("Map");
                GameOf(program).CheatingSetPosition(Position(place));
                return true;
            });
            return map;
        }

        internal static GPSMission.GPSMission GameOf(ProgramUnderTest program)
        {
            return (GPSMission.GPSMission)typeof(MainForm).GetField("gpsMission", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(program.Form);
        }

        private static TemporaryPosition Position(double[] place)
        {
            return new TemporaryPosition(place[1].ToString(CultureInfo.InvariantCulture), place[0].ToString(CultureInfo.InvariantCulture));
        }

        private static bool Key(MapScreen map, Keys key)
        {
            map.ProcessKeyEvent(new KeyEventArgs(key));
            return true;
        }

        /// <summary>The screen as it paints itself (on the UI thread).</summary>
        private static Bitmap Shot(MapScreen map)
        {
            Bitmap shot = new Bitmap(map.Width, map.Height);
            using (Graphics g = Graphics.FromImage(shot))
            {
                typeof(Control).GetMethod("OnPaint", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(map, new object[] { new PaintEventArgs(g, map.ClientRectangle) });
            }
            return shot;
        }

        /// <summary>
        /// Whether the pixel where the target shows, seen from the player with bearing 0 at the
        /// range (metres from the centre to the side), has the colour: pixels = metres x (width / 2) / range.
        /// </summary>
        private static bool Is(Color colour, Bitmap shot, double range, double[] player, double[] target)
        {
            double north = (target[0] - player[0]) * 111195, east = (target[1] - player[1]) * 111195 * Math.Cos(player[0] * Math.PI / 180);
            double scale = shot.Width / 2.0 / range;
            return shot.GetPixel(shot.Width / 2 + (int)Math.Round(east * scale), shot.Height / 2 - (int)Math.Round(north * scale)).ToArgb() == colour.ToArgb();
        }

        /// <summary>The share of every fifth pixel in both directions that has the colour.</summary>
        private static double Share(Bitmap shot, Color colour)
        {
            int all = 0, found = 0;
            for (int x = 0; x < shot.Width; x += 5)
            {
                for (int y = 0; y < shot.Height; y += 5, all++)
                {
                    found += shot.GetPixel(x, y).ToArgb() == colour.ToArgb() ? 1 : 0;
                }
            }
            return (double)found / all;
        }
    }
}
