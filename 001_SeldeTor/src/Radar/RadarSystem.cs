/*
 * Renders a radar view into an offscreen bitmap. Nearby world objects, quest messages and airnotes
 * become echoes, and their screen offsets are rotated, scaled and drawn over a map-tile or
 * parchment background, with one echo selected at a time and cycled by the user. RadarSystem owns
 * the descriptor, the bitmap, the map client and an EchoContainer. UpdateContent rebuilds the
 * echoes from the service provider's models, while MoveBeacon only accumulates a translation that
 * Draw applies to the existing echoes until InvalidateContent forces a rebuild. The background
 * mode decides both the range shown (map viewport versus a table of standard ranges) and whether
 * the picture turns with the bearing. EchoContainer keeps the echoes in a list for index cycling
 * and in a hashtable for lookup by target id, and carries the selection across rebuilds.
 */
using System;
using System.Drawing;
using AWEClientLibrary.WorldModel;
using AWEClientLibrary.Client;
using System.Collections;
using System.Collections.Generic;
using AWEClientLibrary.Types;
using SeldeTor;
using ZalleRex;
using GeoFramework;

namespace Radar
{
	/// <summary>
	/// Public members change view settings (mode, range, type filter), move the beacon, change the
	/// selection or produce a frame with Draw; the echo set is rebuilt lazily, only while
	/// invalidContent is set and the descriptor has a position.
	/// </summary>
	public class RadarSystem
	{
		public static Pen fatBlackPen=new Pen(Color.Black,3);

		#region Constructor/Destructor
		public RadarSystem(IRadarDescriptor specification, IAWEServiceProvider serviceProvider, RadarSkin skin, IMediaLoadObserver mapLoadListener, MapProviderDescriptor mapProvider, Boolean showQuestElements, Boolean showAirnotes)
        {
            this.serviceProvider = serviceProvider;
            this.specification = specification;
            this.skin = skin;
            this.showQuestElements = showQuestElements;
            this.showAirnotes = showAirnotes;

            selectedStandardRange = specification.getRefRangeIndex();
            // The center is half the pixel size, e.g. a 480x640 radar gives (240, 320); every
            // screen offset is added to it to get bitmap coordinates.
            centerX = specification.getXPixels() / 2;
            centerY = specification.getYPixels() / 2;

            if (skin.compass != null)
            {
                // Offset of the compass bitmap's top-left corner from the center, so a 100x100
                // compass starts at (-50, -50) and sits centered.
                compassPos = new ScreenPosition(specification, -(skin.compass.Width() / 2), -(skin.compass.Height() / 2), false);
            }

            // The bitmap and its Graphics are created once; every Draw clears and repaints them
            // and returns the same Bitmap instance.
            radarImage = new Bitmap(specification.getXPixels(), specification.getYPixels());
            radarGraphics = Graphics.FromImage(radarImage);

            echoes = new EchoContainer(this.serviceProvider);
            dueNorth = new ScreenPosition(this.specification, 0, -10, false);
            origin = new ScreenPosition(specification, 0, 0, false);
            translation = new ScreenPosition(this.specification);

            // Template for triangle markers: tip at the origin, base corners 20 px lower and 10 px
            // to either side, so unrotated it points up the screen; GetTriangle rotates and places
            // it.
            stdNorthTriangle[0] = new ScreenPosition(this.specification, 0, 0, false);
            stdNorthTriangle[1] = new ScreenPosition(this.specification, -10, 20, false);
            stdNorthTriangle[2] = new ScreenPosition(this.specification, 10, 20, false);

            // The map client is centered on the radar center and caches its tiles in the TileCache
            // directory.
            map = new MapClient(centerX, centerY, mapProvider, LocalDirectoryManager.EnsureDirectory("TileCache"), mapLoadListener);


            // Must stay after the map client is created, because MAP mode asks the map for its
            // viewport range to compute scaleFactor.
            SetMode(BackgroundMode.MAP);
		}
		#endregion Constructor/Destructor
		/// <summary>
		/// Replaces the set of world object types to hide and forces a rebuild on the next Draw or
		/// GetSelected; null hides no type.
		/// </summary>
		public void ApplyTypeFilterList(LinkedList<WorldObjectType> dontShows)
		{
			this.dontShows=dontShows;
			InvalidateContent();
		}
		/// <summary>
		/// Moves the selection with wrap-around over the current echo list; nothing moves while no
		/// echo is selected.
		/// </summary>
		public void SelectNextEcho()
		{
			if (echoes == null) return;
			echoes.SelectNextEcho();
		}
		public void SelectPreviousEcho()
		{
			if (echoes == null) return;
			echoes.SelectPreviousEcho();
		}
		/// <summary>
		/// Updates the descriptor's bearing and position and, instead of rebuilding echoes, adds
		/// the screen offset of the old position to the accumulated translation, which Draw applies
		/// to the existing echoes. Without a previous position or translation the offset starts
		/// fresh. Returns null only when there is no descriptor.
		/// </summary>
		public IRadarDescriptor MoveBeacon(TemporaryPosition newPos, Azimuth newBearing)
		{
			if (specification == null)
			{
				return null;
			}
			TemporaryPosition oldPos = specification.getPosition();
			specification.setBearing(newBearing);
			specification.setPosition(newPos);
			if ((oldPos != null) && (translation != null))
			{
				translation = translation.Add(new ScreenPosition(specification, oldPos));
			}
			else
			{
				translation = new ScreenPosition(specification);
			}
			return specification;
		}

        /// <summary>
        /// The translation is reset because rebuilt echoes are measured from the current position,
        /// so an earlier move must not be applied again.
        /// </summary>
        public void InvalidateContent()
        {
            invalidContent = true;
            translation = new ScreenPosition(specification);
        }

        /// <summary>
        /// Rebuilds stale echoes first so the returned target matches what the next frame shows;
        /// without a known position the old echoes are used. Returns null when nothing is selected.
        /// </summary>
        public ILocatable GetSelected()
        {
            if ((invalidContent) && (specification.getPosition() != null))
            {
                UpdateContent();
            }

            ILocatable result = null;
            Echo echo = echoes.GetSelectedEcho();
            if (echo != null)
            {
                result = echo.GetTarget();
            }
            return result;
        }
		#region Radar Range Handling

        public BackgroundMode GetMode()
        {
            return bckgMode;
        }
        /// <summary>
        /// MAP mode takes its range from the map viewport, so only scaleFactor is recomputed; WHITE
        /// mode jumps to the widest standard range. E.g. a reference range of 200 and a 1000 m
        /// viewport give scaleFactor 0.2.
        /// </summary>
        public void SetMode(BackgroundMode bckgMode)
        {
            this.bckgMode = bckgMode;
            if (bckgMode == BackgroundMode.MAP)
            {
                this.scaleFactor = specification.getRefRange() / GetRangeMeters();
            }
            else
            {
                SelectHighestRange();
            }
        }
        #region private double GetRangeMeters()
        /// <summary>
        /// In WHITE mode the range is the entry of the descriptor's standard range table at
        /// selectedStandardRange; in MAP mode that index is ignored and the map viewport's
        /// horizontal extent in meters is used.
        /// </summary>
        private double GetRangeMeters()
        {
            if (bckgMode == BackgroundMode.WHITE)
            {
                return specification.getStandardRanges()[selectedStandardRange];
            }
            else
            {
                return map.GetMapViewportXRange().ToMeters().Value;
            }
        }
        #endregion private double GetRangeMeters()

		/// <summary>
		/// Compares the index with the last entry of the standard range table; the index only sets
		/// the range in WHITE mode.
		/// </summary>
		public bool IsHighestRange()
		{
			return (selectedStandardRange == specification.getStandardRanges().GetLength(0)-1);
		}
		public bool IsLowestRange()
		{
			return (selectedStandardRange == 0);
		}
		public void SelectHighestRange()
		{
			this.selectedStandardRange = specification.getStandardRanges().GetLength(0)-1;
			this.scaleFactor = specification.getRefRange() / GetRangeMeters();
		}
		/// <summary>
		/// Steps through the standard ranges with wrap-around, e.g. with four ranges index 3 goes
		/// to 0, and recomputes scaleFactor so echoes are scaled to the new range.
		/// </summary>
		public void SelectNextRange()
		{
			if (selectedStandardRange < specification.getStandardRanges().GetLength(0)-1)
			{
				selectedStandardRange++;
			}
			else
			{
				selectedStandardRange = 0;
			}
			this.scaleFactor = specification.getRefRange() / GetRangeMeters();
		}
		/// <summary>
		/// Mirror of SelectNextRange: index 0 wraps to the last entry.
		/// </summary>
		public void SelectPreviousRange()
		{
			if (selectedStandardRange > 0)
			{
				selectedStandardRange--;
			}
			else
			{
				selectedStandardRange = specification.getStandardRanges().GetLength(0)-1;
			}
			this.scaleFactor = specification.getRefRange() / GetRangeMeters();
		}
        #endregion Radar Range Handling

		#region Draw and helpers for Draw
		/// <summary>
		/// Produces one frame: background, then echoes, text and reticule, so each step paints over
		/// the earlier ones. Stale echoes are rebuilt; otherwise the accumulated beacon translation
		/// is applied to each existing echo. Without a position only a placeholder parchment or a
		/// text line is drawn.
		/// </summary>
		public Bitmap Draw()
		{
			radarGraphics.Clear(GlobalDrawingObjects.BackgroundColor);

			if (specification.getPosition() != null)
			{
				DrawBackgroundWithPosition();
				if (invalidContent)
				{
					UpdateContent();
				}
				else
				{
					for (int i = 0; i < echoes.Count(); i++)
					{
						echoes.GetEcho(i).Translate(translation);
					}
				}
				RotateContentsAndDraw();
			}
            else if (skin.noPositionParchment != null)
            {
                radarGraphics.DrawImage(skin.noPositionParchment, 0, 0);
            }
            else
            {
                radarGraphics.DrawString("Searching position.", GlobalDrawingObjects.fontLargeBold, GlobalDrawingObjects.blackBrush, 40, 30);
            }
			return radarImage;
		}
		/// <summary>
		/// In WHITE mode the picture is turned by the negative bearing so the direction of travel
		/// points up; in MAP mode the fixed due-north angle keeps north up to match the map tiles.
		/// Sine and cosine are computed once and reused for every echo.
		/// </summary>
		private void RotateContentsAndDraw()
		{
			Azimuth bearing = specification.getBearing();
			Radian negBearing = bearing.Multiply(-1).ToRadians();
			Radian negDueNorthRad = negBearing;

			if (bckgMode == BackgroundMode.MAP)
			{ 
				negDueNorthRad = dueNorthRad;
			}
            double sinAngle = negDueNorthRad.Sine().Value;
            double cosAngle = negDueNorthRad.Cosine().Value;

			int missedPCs = 0;
			for (int i = 0; i < echoes.Count(); i++)
			{
				Echo echo = echoes.GetEcho(i);
				// The selected echo is skipped here and drawn after the loop, so it lands on top
				// of all others.
				if (!echoes.IsSelectedEcho(echo))
				{
                    // Echoes nearer than CLOSE_RANGE are counted in missedPCs and not drawn.
                    if (echo.GetTranslatedScreenPosition().approxDist < CLOSE_RANGE)
					{
						missedPCs++;
						continue;
					}
					// Converts the echo's offset to the current range and orientation, then shifts
					// it by the center to get pixel coordinates.
					ScreenPosition rPos = echo.GetTranslatedScreenPosition().RotateAndScale(scaleFactor, sinAngle, cosAngle);
					if (rPos.InViewport(centerX, centerY))
					{
						int x = (int)rPos.x + centerX;
						int y = (int)rPos.y + centerY;
						DrawEcho(echo, x, y);
					} 
					else if (echoes.IsSelectedEcho(echo))
					{
						// An echo outside the viewport is shown as a red arrow where its direction
						// meets the viewport edge, pointing along the echo's true bearing.
						ScreenPosition ipPos = rPos.IntersectViewport(centerX, centerY);
						Azimuth arrowBearing = echo.GetTrueBearing();
						Point[] arrow = GetTriangle(1, ipPos, negDueNorthRad, arrowBearing.ToRadians());
						radarGraphics.FillPolygon(GlobalDrawingObjects.redBrush, arrow);
					}
				}
			}
			// Drawn last so no other echo covers it.
			Echo selected = echoes.GetSelectedEcho();
			if (selected != null)
			{
                if (selected.GetTranslatedScreenPosition().approxDist < CLOSE_RANGE)
				{
					missedPCs++;
				}
				else
				{

					ScreenPosition rPos = selected.GetTranslatedScreenPosition().RotateAndScale(scaleFactor, sinAngle, cosAngle);
					if (rPos.InViewport(centerX, centerY))
					{
						int x = (int)rPos.x + centerX;
						int y = (int)rPos.y + centerY;
						DrawEcho(selected, x, y);
					} 
					else if (echoes.IsSelectedEcho(selected))
					{
						ScreenPosition ipPos = rPos.IntersectViewport(centerX, centerY);
						Azimuth arrowBearing = selected.GetTrueBearing();
						Point[] arrow = GetTriangle(1, ipPos, negDueNorthRad, arrowBearing.ToRadians());
						radarGraphics.FillPolygon(GlobalDrawingObjects.redBrush, arrow);
					}
				}
			}

			// draw some infos
			radarGraphics.DrawString("Range: " + GetRangeMeters().ToString("#####") + "m", 
				GlobalDrawingObjects.fontSmall, GlobalDrawingObjects.blackBrush, 10, specification.getYPixels() - 20);

			// The reticule is drawn after the echoes and the range text so it stays visible over
			// them.
			DrawReticule();
		}

		/// <summary>
		/// Chooses the bitmap by selection state (active or inactive set) and by target kind,
		/// falling back to the plain red or blue echo for other kinds. For world objects the checks
		/// run in the order player, gold, photo task, so an object of several of these types gets
		/// the first match. The bitmap is centered on (x, y): a 16x16 bitmap at (100, 50) is drawn
		/// from (92, 42).
		/// </summary>
		private void DrawEcho(Echo e, int x, int y)
		{
            Bitmap echoBitmap;
			Boolean shockwave = false;
			if (echoes.IsSelectedEcho(e))
			{
				echoBitmap = skin.redEcho;
                if (e.GetTarget().GetTypeInfo() == ILocatable.LocatableType.WorldObject)
				{
                    WorldObject wo = e.GetTarget() as WorldObject;
                    if (wo.GetItemType().HasType(TypeSystem.GetWOType("PC")))
					{
						echoBitmap = skin.playerEchoActive;
					}
                    else if (wo.GetItemType().HasType(TypeSystem.GetWOType(TypeSystem.GOLD_ID)))
					{
						echoBitmap = skin.goldActive;
					}
                    else if (wo.GetItemType().HasType(TypeSystem.GetWOType("PHOTOTASK")))
                    {
                        echoBitmap = skin.photoTaskEchoActive;
					}
					else
					{
						echoBitmap = skin.itemEchoActive;
					}
				}
                else if (e.GetTarget().GetTypeInfo() == ILocatable.LocatableType.QuestMessage)
                {
                    MessageModel msg = e.GetTarget() as MessageModel;
                    if (msg.Type == MessageModel.MessageType.RIDDLE_LOC)
                    {
                        // A location riddle also gets a red ring, drawn at four times the bitmap
                        // size and centered on the echo.
                        shockwave = true;
                    }
                    echoBitmap = skin.questEchoActive;
                }
                else if (e.GetTarget().GetTypeInfo() == ILocatable.LocatableType.Airnote)
                {
                    echoBitmap = skin.airnoteEchoActive;
                }
			}
			else
			{
				echoBitmap = skin.blueEcho;
                if (e.GetTarget().GetTypeInfo() == ILocatable.LocatableType.WorldObject)
				{
                    WorldObject wo = e.GetTarget() as WorldObject;
                    if (wo.GetItemType().HasType(TypeSystem.GetWOType("PC")))
					{
						echoBitmap = skin.playerEchoInactive;
					}
                    else if (wo.GetItemType().HasType(TypeSystem.GetWOType(TypeSystem.GOLD_ID)))
					{
						echoBitmap = skin.goldInactive;
					}
                    else if (wo.GetItemType().HasType(TypeSystem.GetWOType("PHOTOTASK")))
                    {
                        echoBitmap = skin.photoTaskEchoInactive;
					}
					else
					{
						echoBitmap = skin.itemEchoInactive;
					}
				}
                else if (e.GetTarget().GetTypeInfo() == ILocatable.LocatableType.QuestMessage)
                {
                    MessageModel msg = e.GetTarget() as MessageModel;
                    if (msg.Type == MessageModel.MessageType.RIDDLE_LOC)
                    {
                        shockwave = true;
                    }
                    echoBitmap = skin.questEchoInactive;
                }
                else if (e.GetTarget().GetTypeInfo() == ILocatable.LocatableType.Airnote)
                {
                    echoBitmap = skin.airnoteEchoInactive;
                }
			}
			if (shockwave)
			{
				// For a 16x16 bitmap at (100, 50) the ring's bounding box runs from (68, 18) to
				// (132, 82).
				radarGraphics.DrawEllipse(GlobalDrawingObjects.fatRed, 
					x-echoBitmap.Width*2, y-echoBitmap.Height*2, echoBitmap.Width*4, echoBitmap.Height*4);
			}
			radarGraphics.DrawImage(echoBitmap, x-echoBitmap.Width/2, y-echoBitmap.Height/2);
		}

		/// <summary>
		/// Pixels in the global transparent color are keyed out so only the reticule shape covers
		/// the radar; the image is centered on the radar center.
		/// </summary>
		private void DrawReticule()
		{
            if (skin.reticule != null)
            {
                System.Drawing.Imaging.ImageAttributes clrAttrib = new System.Drawing.Imaging.ImageAttributes();
                clrAttrib.SetColorKey(GlobalDrawingObjects.globalTransparentColor, GlobalDrawingObjects.globalTransparentColor); // transparency
                Rectangle rect = new Rectangle(centerX - skin.reticule.Width / 2, centerY - skin.reticule.Height / 2, skin.reticule.Width, skin.reticule.Height);
                radarGraphics.DrawImage(skin.reticule, rect, 0, 0, skin.reticule.Width, skin.reticule.Height, GraphicsUnit.Pixel, clrAttrib);
            }
		}
		/// <summary>
		/// Parchment is the fallback whenever no map was drawn, either in WHITE mode or when
		/// DrawTiles returns false; with no parchment either, the cleared background color remains.
		/// </summary>
		private void DrawBackgroundWithPosition()
		{
			Boolean mapDrawn = false;
			if (bckgMode == BackgroundMode.MAP)
			{
				mapDrawn = DrawMap();
			}

            if (!mapDrawn && skin.parchment != null)
            {
				radarGraphics.DrawImage(skin.parchment, 0, 0);
            }

		}
        // zeichnet die Kartenkacheln
		private Boolean DrawMap()
		{
			return map.DrawTiles(radarGraphics, specification.getPosition());
		}
		/// <summary>
		/// In MAP mode no compass is drawn; otherwise the compass bitmap is used, and the vector
		/// marker only when the skin has no bitmap.
		/// </summary>
		private void DrawCompass(Radian negBearing, double sinAngle, double cosAngle)
		{
			if (bckgMode == BackgroundMode.MAP)
			{
				return;
			}
            specification.getBearing();
			if (skin.compass != null)
			{
				DrawCompassBitmap();
			}
			else
			{
				DrawCompassVector(negBearing, sinAngle, cosAngle);
			}
		}
        /// <summary>
        /// Fills the arrow white and then outlines the same polygon in green; its angle is the
        /// screen rotation plus the current bearing.
        /// </summary>
        private void DrawWalkDirection(Radian negBearing)
        {
            radarGraphics.FillPolygon(GlobalDrawingObjects.whiteBrush,
                GetRotatedPolygon(1, origin, origin, GetStandardArrow(), negBearing,
                specification.getBearing().ToRadians()));

            radarGraphics.DrawPolygon(GlobalDrawingObjects.fatGreen,
                GetRotatedPolygon(1, origin, origin, GetStandardArrow(), negBearing,
                specification.getBearing().ToRadians()));
        }
        /// <summary>
        /// Picks the compass frame by whole degrees of the bearing, e.g. 123.7 degrees selects
        /// symbol 123, and draws it at compassPos from the center with the transparent color keyed
        /// out.
        /// </summary>
        private void DrawCompassBitmap()
        {
            System.Drawing.Imaging.ImageAttributes clrAttrib = new System.Drawing.Imaging.ImageAttributes();
            clrAttrib.SetColorKey(GlobalDrawingObjects.globalTransparentColor, GlobalDrawingObjects.globalTransparentColor); // transparency
            Rectangle rect = new Rectangle(centerX + (int)compassPos.x, centerY + (int)compassPos.y, skin.compass.Width(), skin.compass.Height());
            radarGraphics.DrawImage(skin.compass.GetSymbol((int)specification.getBearing().Floor().DecimalDegrees),
                rect, 0, 0, skin.compass.Width(), skin.compass.Height(), GraphicsUnit.Pixel, clrAttrib);
        }

        /// <summary>
        /// Puts the north triangle's tip 100 px and the letter 130 px from the center, both rotated
        /// by the screen rotation, so they circle the center as the bearing changes.
        /// </summary>
        private void DrawCompassVector(Radian negBearing, double sinAngle, double cosAngle)
        {
            ScreenPosition pointyPos = new ScreenPosition(specification, 0, -100, false);
            ScreenPosition txtPos = new ScreenPosition(specification, 0, -130, false);
			pointyPos = pointyPos.RotateAndScale(1.0, sinAngle, cosAngle);
			txtPos = txtPos.RotateAndScale(1.0, sinAngle, cosAngle);
			// this is the due north marker:
			Point[] northTriangle = GetTriangle(1, pointyPos, negBearing, dueNorthRad);
			radarGraphics.FillPolygon(GlobalDrawingObjects.blueBrush, northTriangle);
			// this is the N radar letter:
			radarGraphics.DrawString("N",
				GlobalDrawingObjects.plainFont, GlobalDrawingObjects.blackBrush,
				centerX + (float)txtPos.x, centerY + (float)txtPos.y);

        }
		/// <summary>
		/// The tip stays at pointyPoint while the two base corners are rotated about it by screen
		/// rotation plus the bearing to show; the result is in bitmap pixel coordinates.
		/// </summary>
		private Point[] GetTriangle(double scaleFactor, ScreenPosition pointyPoint, Radian screenRotation, Radian bearingToShow)
		{
			Radian compassAngle = screenRotation.Add(bearingToShow);
			double sinAngle = compassAngle.Sine().Value;
			double cosAngle = compassAngle.Cosine().Value;

			ScreenPosition tmpPoint1 = stdNorthTriangle[0].Add(pointyPoint);
			ScreenPosition tmpPoint2 = stdNorthTriangle[1].RotateAndScale(1.0, sinAngle, cosAngle).Add(pointyPoint);
			ScreenPosition tmpPoint3 = stdNorthTriangle[2].RotateAndScale(1.0, sinAngle, cosAngle).Add(pointyPoint);
			
			Point point1 = new Point((int)tmpPoint1.x + centerX, (int)tmpPoint1.y + centerY);
			Point point2 = new Point((int)tmpPoint2.x + centerX, (int)tmpPoint2.y + centerY);
			Point point3 = new Point((int)tmpPoint3.x + centerX, (int)tmpPoint3.y + centerY);
			return new Point[] {point1, point2, point3};
		}

		/// <summary>
		/// Each vertex is shifted by the pivot, rotated by screen rotation plus bearing, shifted by
		/// translation and then moved to pixel coordinates around the center.
		/// </summary>
		private Point[] GetRotatedPolygon(double scaleFactor, 
			ScreenPosition pivot, ScreenPosition translation,
			ScreenPosition[] polygon, Radian screenRotation, Radian bearingToShow)
		{
			Point[] result = new Point[polygon.GetLength(0)];
			Radian compassAngle = screenRotation.Add(bearingToShow);
			double sinAngle = compassAngle.Sine().Value;
			double cosAngle = compassAngle.Cosine().Value;
			int i = 0;
			foreach (ScreenPosition vertex in polygon)
			{
				ScreenPosition rotPos = vertex.Add(pivot).RotateAndScale(1.0, sinAngle, cosAngle).Add(translation);
				
				result[i++] = new Point((int)rotPos.x + centerX, (int)rotPos.y + centerY);
			}
			return result;
		}
        /// <summary>
        /// Built on first call and reused, scaled to the bitmap width against a 480 px base: a 240
        /// px wide radar gives scale 0.5 and puts the tip at (0, -15). The seven vertices trace an
        /// upward arrow: tip, left wing, down the left side of the shaft, across and back up the
        /// right side to the right wing.
        /// </summary>
        private ScreenPosition[] GetStandardArrow()
        {
            if (standardArrow[0] == null)
            {
                double scale = specification.getXPixels() / 480.0;
                standardArrow[0] = new ScreenPosition(specification, (int)(0 * scale), (int)(-30 * scale), false);
                standardArrow[1] = new ScreenPosition(specification, (int)(-30 * scale), (int)(10 * scale), false);
                standardArrow[2] = new ScreenPosition(specification, (int)(-10 * scale), (int)(10 * scale), false);
                standardArrow[3] = new ScreenPosition(specification, (int)(-10 * scale), (int)(30 * scale), false);
                standardArrow[4] = new ScreenPosition(specification, (int)(10 * scale), (int)(30 * scale), false);
                standardArrow[5] = new ScreenPosition(specification, (int)(10 * scale), (int)(10 * scale), false);
                standardArrow[6] = new ScreenPosition(specification, (int)(30 * scale), (int)(10 * scale), false);
            }
            return standardArrow;
        }

		#endregion Draw and helpers for Draw
		#region Method to select a checkpoint
		/// <summary>
		/// Acts only when quest elements are shown. Each quest message with a valid position is
		/// selected in turn, so the selection ends on the echo of the last such message; if that
		/// message has no echo, the lookup yields null.
		/// </summary>
		public void selectNextCheckpoint()
		{
			if (showQuestElements)
			{
				QuestsModel quests = serviceProvider.GetCommandQueueClientWorldServer().GetQuestsModel();
				if (quests == null) return;
				foreach (Quest q in quests.QuestList)
				{
					if (q.Messages == null) continue;
					foreach (MessageModel m in q.Messages)
					{
						if ((m.Position == null) || (!m.Position.IsValid())) continue;
						echoes.SelectEcho(m.GetId());
					}
				}
			}
		}
		#endregion Method to select a checkpoint

		#region UpdateContent and its helpers
		/// <summary>
		/// Discards all echoes but remembers the selected target's id, so the echo recreated for
		/// that target is selected again. Echoes come from world objects (minus filtered types and
		/// the player's own character), then from quest messages and airnotes when enabled,
		/// messages only with a valid position. Target ids must be unique across all three sources,
		/// since Hashtable.Add in the container throws ArgumentException on a repeated key.
		/// </summary>
		private void UpdateContent()
		{
			echoes.ClearEchoes(true);
			// The new echoes are measured from the current position: no earlier move is pending.
			translation = new ScreenPosition(specification);
			EnvironmentModel environment = serviceProvider.GetCommandQueueClientWorldServer().GetEnvironmentModel();
			if (environment != null)
			{
				WorldObjectSet worldObjects = environment.WorldObjects;
				PlayerCharacterModel pcModel = serviceProvider.GetCommandQueueClientWorldServer().GetPCModel();
				// Stays empty without a player model; the check below also requires the model, so
				// the empty id filters nothing.
				string pcID = "";
				if (pcModel != null)
				{
					pcID = pcModel.GetStandardCharacter().GetId();
				}
				if (worldObjects != null)
				{
					foreach (WorldObject wo in worldObjects)
					{
						bool mayShow=true;
						WorldObjectType wot=wo.GetItemType();
						//apply type filter
						if ((dontShows!=null)&&dontShows.Contains(wot)) 
						{
							mayShow=false;
						}
						//don't show player
						if (mayShow && (pcModel != null) && (wo.GetId().Equals(pcID)))
						{
							mayShow = false;
						}
						if (mayShow)
						{
							echoes.CreateEcho(wo, specification);
						}
					}
				}
			}
			if (showQuestElements)
			{
				QuestsModel quests = serviceProvider.GetCommandQueueClientWorldServer().GetQuestsModel();
				if (quests != null)
				{
					foreach (Quest q in quests.QuestList)
					{
						if (q.Messages == null) continue;
						foreach (MessageModel m in q.Messages)
						{
							if ((m.Position == null) || (!m.Position.IsValid())) continue;
							echoes.CreateEcho(m, specification);
						}
					}
				}
			}
			if (showAirnotes)
			{
                AirnotesModel airnotes = serviceProvider.GetCommandQueueClientConfigurationInstance().GetAirnotes();
				if (airnotes != null)
				{
					foreach (MessageModel m in airnotes.AirNotes)
					{
						if ((m.Position == null) || (!m.Position.IsValid())) continue;
						echoes.CreateEcho(m, specification);
					}
				}
			}
			// Cleared only after every source has been added.
			invalidContent = false;
        }
		#endregion UpdateContent and its helpers
		public enum BackgroundMode {WHITE, MAP};

		////////////////////////// Instanzvariablen

        private const double CLOSE_RANGE = 0.0;

        // definiert alle returnbaren images und sonstigen ressourcen eines skins
        public struct RadarSkin
        {
            public Bitmap redEcho;
            public Bitmap blueEcho;
            public Bitmap playerEchoInactive;
            public Bitmap playerEchoActive;
            public Bitmap itemEchoInactive;
            public Bitmap itemEchoActive;
            public Bitmap goldInactive;
            public Bitmap goldActive;
            public Bitmap questEchoInactive;
            public Bitmap questEchoActive;
            public Bitmap airnoteEchoInactive;
            public Bitmap airnoteEchoActive;
            public Bitmap photoTaskEchoInactive;
            public Bitmap photoTaskEchoActive;
            public Bitmap parchment;
            public Bitmap noPositionParchment;
            public Bitmap reticule;
            public ProgressingSymbol compass;
        }

		////////////////////////// Feldvariablen
		private IRadarDescriptor specification;
		private EchoContainer echoes;
		/// <summary>
		/// Set by InvalidateContent and cleared by UpdateContent; while set, Draw and GetSelected
		/// rebuild the echoes once a position exists.
		/// </summary>
		private bool invalidContent = false;
		private int centerX;
		private int centerY;
		/// <summary>
		/// Reference range divided by the current range in meters, passed to RotateAndScale for
		/// every echo; recomputed on each mode or range change.
		/// </summary>
		private double scaleFactor = 1;
		/// <summary>
		/// Index into the descriptor's standard range table; it only sets the range in WHITE mode.
		/// </summary>
		private int selectedStandardRange = 0;
		/// <summary>
		/// Offset accumulated by MoveBeacon since the last rebuild; reset by UpdateContent and
		/// InvalidateContent.
		/// </summary>
		private ScreenPosition translation;
		/// <summary>
		/// Angle zero, used as the fixed north direction in MAP mode and by the vector compass
		/// marker.
		/// </summary>
		private GeoFramework.Radian dueNorthRad = new GeoFramework.Radian(0);
		private ScreenPosition dueNorth;
        private RadarSkin skin;
        private Bitmap radarImage;
        private Graphics radarGraphics;
        private IAWEServiceProvider serviceProvider = null;

		private ScreenPosition[] stdNorthTriangle = new ScreenPosition[3];


		private ScreenPosition[] standardArrow = new ScreenPosition[7];
		private ScreenPosition compassPos;
		private ScreenPosition origin;

        // background and mode
        private BackgroundMode bckgMode = BackgroundMode.MAP;
        // filter which type of echos
        private bool showQuestElements = true;
        private bool showAirnotes = true;

        private LinkedList<WorldObjectType> dontShows;

        private MapClient map;
	}
	/// <summary>
	/// echoList gives the order for index cycling and echoHash the lookup by target id; both always
	/// hold the same echoes, since only CreateEcho adds to them and only ClearEchoes empties them,
	/// both at once.
	/// </summary>
	public class EchoContainer
	{
		private IAWEServiceProvider serviceProvider = null; // by constructor
		private ArrayList echoList;
		private Hashtable echoHash;
		/// <summary>
		/// Position of selectedEcho in echoList; while it is NO_ECHO_SELECTED the next created echo
		/// is selected.
		/// </summary>
		private int selectedIndex = NO_ECHO_SELECTED;
		private Echo selectedEcho = null;
		private IEnumerator echoEnumerator;
		private int messageCount = 0;
		/// <summary>
		/// Target id kept by ClearEchoes(true); CreateEcho reselects the echo whose target has this
		/// id.
		/// </summary>
		private String oldSelectedId = "";
		public const int NO_ECHO_SELECTED = -1;

		public EchoContainer(IAWEServiceProvider serviceProvider)
		{
			this.serviceProvider = serviceProvider;
			echoList = new ArrayList();
			echoHash = new Hashtable();
		}
		public int Count()
		{
			return echoList.Count;
		}
		/// <summary>
		/// The first echo after a clear is selected, and an echo for the remembered id then takes
		/// the selection. E.g. with 'a' remembered and targets created in the order b, a: b is
		/// selected first, then a replaces it.
		/// </summary>
		public void CreateEcho(ILocatable target, IRadarDescriptor radar)
		{
			Echo newEcho = new Echo(target, radar, serviceProvider);

			echoList.Add(newEcho);
			echoHash.Add(target.GetId(), newEcho);

			if (selectedIndex == NO_ECHO_SELECTED || newEcho.GetTarget().GetId().Equals(oldSelectedId))
			{
				SelectEcho(newEcho.GetTarget().GetId());
			}
		}
		/// <summary>
		/// An unknown id makes selectedEcho null, because Hashtable returns null for a missing key,
		/// while selectedIndex keeps its old value.
		/// </summary>
		public void SelectEcho(String key)
		{
			selectedEcho = (Echo)echoHash[key];
			if (selectedEcho != null)
			{
				selectedIndex = echoList.IndexOf(selectedEcho);
			}
		}
		/// <summary>
		/// Compares target ids, not references, so an echo recreated for the same target still
		/// counts as selected; needs a selected echo to exist.
		/// </summary>
		public bool IsSelectedEcho(Echo e)
		{
			return e.GetTarget().GetId().Equals(selectedEcho.GetTarget().GetId());
		}
		public Echo GetSelectedEcho()
		{
			return selectedEcho;
		}
		/// <summary>
		/// Wraps from the first echo to the last; does nothing without a selection.
		/// </summary>
		public Echo SelectPreviousEcho()
		{
			Echo selected = null;
			if (selectedEcho != null)
			{
				if (selectedIndex == 0)
				{
					selectedIndex = echoList.Count-1;
				}
				else
				{
					selectedIndex--;
				}
				selectedEcho = GetEcho(selectedIndex);
			}
			return selected;
		}
		/// <summary>
		/// Wraps from the last echo to the first; does nothing without a selection.
		/// </summary>
		public Echo SelectNextEcho()
		{
			Echo selected = null;
			if (selectedEcho != null)
			{                            
				if (selectedIndex == echoList.Count-1)
				{
					selectedIndex = 0;
				}
				else
				{
					selectedIndex++;
				}
				selectedEcho = GetEcho(selectedIndex);
			}
			return selected;
		}
		public Echo GetEcho(int index)
		{
			return (Echo)echoList[index];
		}
		/// <summary>
		/// Empties both collections together and resets the index so the next CreateEcho selects
		/// again; with keepSelection the selected target's id is kept for CreateEcho to restore.
		/// </summary>
		public void ClearEchoes(bool keepSelection)
		{
			oldSelectedId = "";
			if (keepSelection)
			{
				if (selectedEcho != null)
				{
					oldSelectedId = selectedEcho.GetTarget().GetId();
				}
			}
			echoHash.Clear();
			echoList.Clear();
			selectedEcho = null;
			selectedIndex = NO_ECHO_SELECTED;
			echoEnumerator = null;
		}
	}
}
