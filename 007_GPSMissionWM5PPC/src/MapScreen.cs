using System;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using AlvaLin;
using AWEClientLibrary.Client;
using GeoFramework;
using GPSMission;
using Radar;
using SeldeTor;
using ZalleRex;

namespace GPSMissionWM5PPC
{
	/// <summary>
	/// The map tab: the radar around the player with the selected echo's name. Heading-up on the
	/// parchment, or north-up over the tiles of the map service in the config (without one, the
	/// parchment). Up and Down step the range, Enter selects the next echo, F2 (the right soft
	/// key) switches between parchment and map.
	/// </summary>
	public sealed class MapScreen : BaseScreen, IRadarDescriptor
	{
		/// <summary>Config keys: the URL the tiles are below (empty: no tiles), a tile's size in pixels and in metres.</summary>
		public const string KeyMapService = "map_service", KeyTilePixels = "map_tile_pixels", KeyTileMetres = "map_tile_metres";
		private static readonly double[] Ranges = { 100, 250, 500, 1000, 2500 };
		private const int RefRangeIndex = 2;

		private GPSMission.GPSMission game;
		private string art;
		private RadarSystem radar;
		private TemporaryPosition position;
		private Azimuth bearing = new Azimuth(0);

		public MapScreen(GPSMission.GPSMission game, Resolution res)
		{
			this.game = game;
			Layout(res);
		}

		protected override void Layout_240x320()
		{
			art = "GPSMissionWM5PPC.Graphics_240x320.";
		}

		protected override void Layout_480x640()
		{
			art = "GPSMissionWM5PPC.Graphics_480x640.";
		}

		private Bitmap Art(string name)
		{
			return ResourceHelper.LoadBitmapResource(art + name + ".png");
		}

		/// <summary>
		/// The radar is made when the tab first shows, once the config is loaded and the screen
		/// has its size; each time it starts again from the game's position and world.
		/// </summary>
		public override void enableUpdates()
		{
			if (radar == null)
			{
				Config config = Config.GetInstance();
				MapProviderDescriptor map = new MapProviderDescriptor();
				map.mapServiceUrl = config.GetConfig(KeyMapService);
				map.tileSizePixels = Convert.ToInt32(config.GetConfig(KeyTilePixels) ?? "256");
				map.tileSizeWorld = new Distance(Convert.ToDouble(config.GetConfig(KeyTileMetres) ?? "500", CultureInfo.InvariantCulture), DistanceUnit.Meters);
				RadarSystem.RadarSkin skin = new RadarSystem.RadarSkin
				{
					redEcho = Art("radar_echo_red"), blueEcho = Art("radar_echo_blue"),
					playerEchoInactive = Art("radar_echo_player"), playerEchoActive = Art("radar_echo_player_selected"),
					itemEchoInactive = Art("radar_echo_item"), itemEchoActive = Art("radar_echo_item_selected"),
					goldInactive = Art("radar_echo_gold"), goldActive = Art("radar_echo_gold_selected"),
					questEchoInactive = Art("radar_echo_quest"), questEchoActive = Art("radar_echo_quest_selected"),
					airnoteEchoInactive = Art("radar_echo_airnote"), airnoteEchoActive = Art("radar_echo_airnote_selected"),
					photoTaskEchoInactive = Art("radar_echo_photo"), photoTaskEchoActive = Art("radar_echo_photo_selected"),
					parchment = Art("radar_parchment"), noPositionParchment = Art("radar_no_position"),
					reticule = Art("radar_reticule"), compass = new ProgressingSymbol(new Bitmap[] { Art("radar_compass") }),
				};
				// MapClient reports no tile arrivals (no observer); RefreshMedia redraws each second.
				radar = new RadarSystem(this, new AWEServiceProvider(), skin, null, map, true, true);
				if (String.IsNullOrEmpty(map.mapServiceUrl))
				{
					radar.SetMode(RadarSystem.BackgroundMode.WHITE);
				}
			}
			position = game.CurrentPosition;
			radar.InvalidateContent();
			game.GPSPositionUpdate += new GPSPositionUpdateHandler(game_GPSPositionUpdate);
			game.NewEnvironment += new GPSMissionGeneralUpdateHandler(game_NewEnvironment);
			Invalidate();
		}

		public override void disableUpdates()
		{
			game.GPSPositionUpdate -= new GPSPositionUpdateHandler(game_GPSPositionUpdate);
			game.NewEnvironment -= new GPSMissionGeneralUpdateHandler(game_NewEnvironment);
		}

		/// <summary>Raised on any thread.</summary>
		private void game_GPSPositionUpdate(GPSHelperEventArgs data)
		{
			BeginInvoke(new MethodInvoker(delegate
			{
				radar.MoveBeacon(data.Position, data.Azimuth);
				Invalidate();
			}));
		}

		private void game_NewEnvironment()
		{
			BeginInvoke(new MethodInvoker(delegate
			{
				radar.InvalidateContent();
				Invalidate();
			}));
		}

		public override void RefreshMedia()
		{
			Invalidate();
		}

		protected override void OnPaintBackground(PaintEventArgs e)
		{
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			if (radar != null)
			{
				e.Graphics.DrawImage(radar.Draw(), 0, 0);
				NiceNamer name = new NiceNamer(radar.GetSelected());
				e.Graphics.DrawString(name.Headline + "\n" + name.Subline, GlobalDrawingObjects.plainFont, GlobalDrawingObjects.blackBrush, 5, 5);
			}
		}

		public override void ProcessKeyEvent(KeyEventArgs e)
		{
			if (radar == null)
			{
				return;
			}
			switch (e.KeyCode)
			{
				case Keys.Up: radar.SelectNextRange(); break;
				case Keys.Down: radar.SelectPreviousRange(); break;
				case Keys.Return: radar.SelectNextEcho(); break;
				case Keys.F2: radar.SetMode(radar.GetMode() == RadarSystem.BackgroundMode.MAP ? RadarSystem.BackgroundMode.WHITE : RadarSystem.BackgroundMode.MAP); break;
			}
			Invalidate();
		}

		#region IRadarDescriptor

		public int getXPixels() { return Width; }
		public int getYPixels() { return Height; }
		public double[] getStandardRanges() { return Ranges; }
		public int getRefRangeIndex() { return RefRangeIndex; }
		public double getRefRange() { return Ranges[RefRangeIndex]; }
		public TemporaryPosition getPosition() { return position; }
		public void setPosition(TemporaryPosition p) { position = p; }
		public Azimuth getBearing() { return bearing; }
		public void setBearing(Azimuth b) { bearing = b; }

		#endregion
	}
}
