using System;
using System.Drawing;
using GeoFramework;
using SeldeTor;
using ZalleRex;

namespace Radar
{
	/// <summary>
	/// Draws the map tiles around a position, north-up, at the provider's tile scale. Tiles are
	/// square, tileSizeWorld on a side; a row of tiles spans tileSizeWorld of latitude and its
	/// columns are counted eastwards along the row's middle latitude. A tile is fetched through
	/// the MAP image manager as "tile_&lt;metres&gt;m_&lt;pixels&gt;px_&lt;column&gt;_&lt;row&gt;.png" below the
	/// provider's mapServiceUrl, cached in the tile directory, and drawn once it has arrived.
	/// </summary>
	public class MapClient
	{
		/// <summary>
		/// Metres per degree of latitude on the mean earth sphere.
		/// </summary>
		private const double METRES_PER_DEGREE = 111194.9;

		private int centerX;
		private int centerY;
		private MapProviderDescriptor provider;

		/// <summary>
		/// Sets up the MAP image manager for the provider's service, storing tiles in
		/// tileCacheDir. Without a service URL no tile is ever drawn. The image manager reports
		/// no arrivals, so observer is not called: a tile shows from the next draw after it came.
		/// </summary>
		public MapClient(int centerX, int centerY, MapProviderDescriptor provider, string tileCacheDir, IMediaLoadObserver observer)
		{
			this.centerX = centerX;
			this.centerY = centerY;
			this.provider = provider;
			if (!String.IsNullOrEmpty(provider.mapServiceUrl))
			{
				ImageManager.Init(ImageManager.MAP_MANAGER, provider.mapServiceUrl, "", tileCacheDir, Size.Empty);
			}
		}

		/// <summary>
		/// The ground distance from the viewport's centre to its left or right edge.
		/// </summary>
		public Distance GetMapViewportXRange()
		{
			return new Distance(centerX * provider.tileSizeWorld.ToMeters().Value / provider.tileSizePixels, DistanceUnit.Meters);
		}

		/// <summary>
		/// Draws every tile that covers the viewport around center and has arrived; asks for the
		/// others. Returns false when no tile was drawn.
		/// </summary>
		public bool DrawTiles(Graphics g, TemporaryPosition center)
		{
			ImageManager tiles = ImageManager.GetInstance(ImageManager.MAP_MANAGER);
			if (String.IsNullOrEmpty(provider.mapServiceUrl) || tiles == null || !center.IsValid())
			{
				return false;
			}
			double tileMetres = provider.tileSizeWorld.ToMeters().Value;
			double pixelsPerMetre = provider.tileSizePixels / tileMetres;
			double north = center.Latitude.DecimalDegrees * METRES_PER_DEGREE;
			bool drawn = false;
			for (long row = TileIndex(north - centerY / pixelsPerMetre, tileMetres); row <= TileIndex(north + centerY / pixelsPerMetre, tileMetres); row++)
			{
				double rowLatitude = (row + 0.5) * tileMetres / METRES_PER_DEGREE;
				double east = center.Longitude.DecimalDegrees * METRES_PER_DEGREE * Math.Cos(rowLatitude * Math.PI / 180);
				int top = (int)Math.Floor(centerY - ((row + 1) * tileMetres - north) * pixelsPerMetre);
				int bottom = (int)Math.Floor(centerY - (row * tileMetres - north) * pixelsPerMetre);
				for (long column = TileIndex(east - centerX / pixelsPerMetre, tileMetres); column <= TileIndex(east + centerX / pixelsPerMetre, tileMetres); column++)
				{
					string tileId = String.Format("tile_{0}m_{1}px_{2}_{3}.png", (int)tileMetres, provider.tileSizePixels, column, row);
					tiles.DeclareRemoteBitmap(tileId);
					Bitmap tile = tiles.GetImage(tileId);
					if (tile != null && !tiles.IsDownloadingBitmap(tile))
					{
						int left = (int)Math.Floor(centerX + (column * tileMetres - east) * pixelsPerMetre);
						int right = (int)Math.Floor(centerX + ((column + 1) * tileMetres - east) * pixelsPerMetre);
						g.DrawImage(tile, left, top, right - left, bottom - top);
						drawn = true;
					}
				}
			}
			return drawn;
		}

		private static long TileIndex(double metres, double tileMetres)
		{
			return (long)Math.Floor(metres / tileMetres);
		}
	}
}
