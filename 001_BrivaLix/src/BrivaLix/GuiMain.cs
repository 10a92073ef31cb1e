/*
 * Loads translated interface texts from an XML file and draws two small screen controls.
 * LanguageFile parses each language element into a LanguageInfo keyed by its shortcut. Its
 * SelectLanguage then copies that language's texts over Program's static fields through ref, and
 * any key the language lacks leaves its field unchanged. TransparentImage paints one image at its
 * bounds' corner. Calendar shows a date header and a row of seven weekday cells ordered by
 * Program.FirstDayOfWeek, and tapping a cell moves Date to that weekday within the shown week. The
 * column order is fixed when a Calendar is built, so the language must be selected before that.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;

namespace BrivaLix
{
	#region Language and description, texts

	/// <summary>
	/// Language - description map
	/// </summary>
	public class LanguageFile
	{
		/// <summary>
		/// Parsed languages keyed by the shortcut attribute exactly as written in the file, so the
		/// lookup in SelectLanguage is case-sensitive.
		/// </summary>
		public System.Collections.Generic.Dictionary<string, LanguageInfo> Languages = new System.Collections.Generic.Dictionary<string,LanguageInfo>();

		/// <summary>
		/// Parses the file at once, so a new instance is ready for SelectLanguage; when no file is
		/// found Languages stays empty.
		/// </summary>
		public LanguageFile()
		{
			Load();
		}

		public void Load()
		{
			string dllPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase);
			// A relative name, resolved against the process's current directory; if no file exists
			// there, Load returns before touching Languages.
			string filePath = "BrivaLixLng.xml";
			System.Collections.Generic.Dictionary<string, string> PathMap = new System.Collections.Generic.Dictionary<string,string>();
			if (!System.IO.File.Exists(filePath)) return;
			System.Xml.XmlDocument doc = new XmlDocument();
			// With no resolver, loading does not fetch external DTDs or entities that the file
			// refers to.
			doc.XmlResolver = null;
			doc.Load(filePath);
			XmlElement mainRootEl = doc.DocumentElement;
			// Only direct children of the root named exactly "language" are read; any other node
			// is skipped.
			foreach (XmlNode rootNode in mainRootEl.ChildNodes)
			{
				string rootNodeName = rootNode.Name;
				if (rootNodeName == "language")
				{
					LanguageInfo li = new LanguageInfo();

					// A missing attribute makes the indexer return null and the member access
					// throw; the empty catch swallows that, so the field keeps whatever
					// LanguageInfo starts it with.
					try
					{ li.Shortcut = rootNode.Attributes["shortcut"].Value; }
					catch { }
					try
					{ li.Name = rootNode.Attributes["name"].Value; }
					catch { }
					try
					{ li.LocalName = rootNode.Attributes["localName"].Value; }
					catch { }
					try
					{ li.Author = rootNode.Attributes["author"].Value; }
					catch { }
					try
					{ li.Contact = rootNode.Attributes["contact"].Value; }
					catch { }
					try
					{ li.Web = rootNode.Attributes["web"].Value; }
					catch { }

					foreach (XmlNode stringNode in rootNode.ChildNodes)
					{
						// Entries are add elements whose name is matched case-insensitively. Keys
						// are stored lowercased so GetString finds them whatever case the caller
						// uses.
						if (stringNode.Name.ToLower() == "add")
						{
							string key = "";
							string value = "";
							try
							{
								key = stringNode.Attributes["key"].Value.ToLower();
								value = stringNode.Attributes["value"].Value;
								// Empty keys or values are skipped, so an empty translation never
								// replaces a built-in default text.
								if (!string.IsNullOrEmpty(key) && !string.IsNullOrEmpty(value))
								{
									li.StringTable.Add(key, value);
								}
							}
							catch
							{ }
						}
					}

					// A language is kept only when shortcut, name and local name are all
					// non-empty; one lacking any of them is parsed and then dropped.
					if (!string.IsNullOrEmpty(li.Shortcut) && !string.IsNullOrEmpty(li.Name) &&
						!string.IsNullOrEmpty(li.LocalName))
					{
						Languages.Add(li.Shortcut, li);
					}
				}
			}
		}

		/// <summary>
		/// Overwrites str only when the table holds the key in lower case ("ExitButton" finds
		/// "exitbutton"). Otherwise the caller's value stays, which is how default texts survive
		/// gaps in a translation.
		/// </summary>
		public void GetString(ref string str, LanguageInfo li, string shortcut)
		{
			if (li.StringTable.ContainsKey(shortcut.ToLower()))
				str = li.StringTable[shortcut.ToLower()];
		}

		/// <summary>
		/// An unknown shortcut changes nothing. For a known one, each text the language lacks keeps
		/// its earlier value, so the result depends on defaults having been filled first.
		/// </summary>
		public void SelectLanguage(string shortcut)
		{
			if (Languages.ContainsKey(shortcut))
			{
				LanguageInfo li = Languages[shortcut];
				GetString(ref Program.ExitButtonText, li, "ExitButton");
				GetString(ref Program.OptionsButtonText, li, "OptionsButton");
				GetString(ref Program.BackButtonText, li, "BackButton");

				GetString(ref Program.MoonPhaseUnknown, li, "MoonPhaseUnknown");
				GetString(ref Program.MoonPhaseNew, li, "MoonPhaseNew");
				GetString(ref Program.MoonPhaseWaxingCrescent, li, "MoonPhaseWaxingCrescent");
				GetString(ref Program.MoonPhaseFirstQuarter, li, "MoonPhaseFirstQuarter");
				GetString(ref Program.MoonPhaseWaxingGibbous, li, "MoonPhaseWaxingGibbous");
				GetString(ref Program.MoonPhaseFull, li, "MoonPhaseFull");
				GetString(ref Program.MoonPhaseWaningGibbous, li, "MoonPhaseWaningGibbous");
				GetString(ref Program.MoonPhaseLastQuarter, li, "MoonPhaseLastQuarter");
				GetString(ref Program.MoonPhaseWaningCrescent, li, "MoonPhaseWaningCrescent");

				GetString(ref Program.ZodiacSighnUnknown, li, "ZodiacSighnUnknown");
				GetString(ref Program.ZodiacSighnPisces, li, "ZodiacSighnPisces");
				GetString(ref Program.ZodiacSighnAries, li, "ZodiacSighnAries");
				GetString(ref Program.ZodiacSighnTaurus, li, "ZodiacSighnTaurus");
				GetString(ref Program.ZodiacSighnGemini, li, "ZodiacSighnGemini");
				GetString(ref Program.ZodiacSighnCancer, li, "ZodiacSighnCancer");
				GetString(ref Program.ZodiacSighnLeo, li, "ZodiacSighnLeo");
				GetString(ref Program.ZodiacSighnVirgo, li, "ZodiacSighnVirgo");
				GetString(ref Program.ZodiacSighnLibra, li, "ZodiacSighnLibra");
				GetString(ref Program.ZodiacSighnScorpio, li, "ZodiacSighnScorpio");
				GetString(ref Program.ZodiacSighnSagittarius, li, "ZodiacSighnSagittarius");
				GetString(ref Program.ZodiacSighnCapricorn, li, "ZodiacSighnCapricorn");
				GetString(ref Program.ZodiacSighnAquarius, li, "ZodiacSighnAquarius");

				GetString(ref Program.GpsStateOff, li, "GpsStateOff");
				GetString(ref Program.GpsStateOn, li, "GpsStateOn");
				GetString(ref Program.GpsStateStartingUp, li, "GpsStateStartingUp");
				GetString(ref Program.GpsStateShuttingDown, li, "GpsStateShuttingDown");
				GetString(ref Program.GpsStateUnloading, li, "GpsStateUnloading");
				GetString(ref Program.GpsStateUninitialized, li, "GpsStateUninitialized");
				GetString(ref Program.GpsStateUnknown, li, "GpsStateUnknown");

				GetString(ref Program.DateFormat, li, "DateFormat");
				GetString(ref Program.YearFormat, li, "YearFormat");

				// DaysOfWeek is indexed by DayOfWeek number, Sunday = 0 through Saturday = 6, and
				// Calendar relies on that when labelling its columns.
				GetString(ref Program.DaysOfWeek[0], li, "Su");
				GetString(ref Program.DaysOfWeek[1], li, "Mo");
				GetString(ref Program.DaysOfWeek[2], li, "Tu");
				GetString(ref Program.DaysOfWeek[3], li, "We");
				GetString(ref Program.DaysOfWeek[4], li, "Th");
				GetString(ref Program.DaysOfWeek[5], li, "Fr");
				GetString(ref Program.DaysOfWeek[6], li, "Sa");


				GetString(ref Program.TapHereText, li, "TapHere");
				GetString(ref Program.ResetDateText, li, "ResetDate");
				GetString(ref Program.MoonPhaseText, li, "MoonPhase");
				GetString(ref Program.MyLocationText, li, "MyLocation");
				GetString(ref Program.TimeSinceText, li, "TimeSince");
				GetString(ref Program.TimeUntilText, li, "TimeUntil");

				GetString(ref Program.TimeMoonriseText, li, "TimeMoonrise");
				GetString(ref Program.TimeMoonsetText, li, "TimeMoonset");

				GetString(ref Program.AgeText, li, "Age");
				GetString(ref Program.DayText, li, "Day");
				GetString(ref Program.DaysText, li, "Days");
				GetString(ref Program.MoonriseText, li, "Moonrise");
				GetString(ref Program.MoonsetText, li, "Moonset");
				GetString(ref Program.ZenithText, li, "Zenith");
				GetString(ref Program.NadirText, li, "Nadir");

				GetString(ref Program.OptionsScreenText, li, "OptionsScreen");
				GetString(ref Program.UseGPSPositioningMenuItemText, li, "UseGPSPositioningMenuItem");
				GetString(ref Program.UsedByDefaultText, li, "UsedByDefault");
				GetString(ref Program.UseGPSPositioningDescription, li, "UseGPSPositioningDescription");
				GetString(ref Program.UseCellTowerPositioningMenuItemText, li, "UseCellTowerPositioningMenuItem");
				GetString(ref Program.UseCellTowerPositioningDescription1, li, "UseCellTowerPositioningDescription1");
				GetString(ref Program.UseCellTowerPositioningDescription2, li, "UseCellTowerPositioningDescription2");
				GetString(ref Program.ManualPositionMenuItemText, li, "ManualPositionMenuItem");
				GetString(ref Program.ManualPositionDescription, li, "ManualPositionDescription");
				GetString(ref Program.LocatorMenuItemText, li, "LocatorMenuItem");
				GetString(ref Program.LocatorMenuItemDescription, li, "LocatorMenuItemDescription");
				GetString(ref Program.SupportMenuItemText, li, "SupportMenuItem");
				GetString(ref Program.AboutMenuItemText, li, "AboutMenuItem");

				GetString(ref Program.LocatorScreenText, li, "LocatorScreen");
				GetString(ref Program.SelectYourLocationText, li, "SelectYourLocation");
				GetString(ref Program.LongitudeText, li, "Longitude");
				GetString(ref Program.LatitudeText, li, "Latitude");
				GetString(ref Program.CellText, li, "Cell");
				GetString(ref Program.StatusText, li, "Status");
				GetString(ref Program.StatusUnknownText, li, "StatusUnknown");
				GetString(ref Program.StatusAvailableText, li, "StatusAvailable");
				GetString(ref Program.StatusDetectedText, li, "StatusDetected");
				GetString(ref Program.StatusDisabledText, li, "StatusDisabled");
				GetString(ref Program.CellTowerText, li, "CellTower");

				GetString(ref Program.AboutText, li, "About");
				GetString(ref Program.AboutSiteText, li, "AboutSite");
				GetString(ref Program.AboutPaiment, li, "AboutPaiment");

				GetString(ref Program.SupportText, li, "Support");
				GetString(ref Program.SupportSiteText, li, "SupportSite");
				GetString(ref Program.SupportText2, li, "Support2");

				// Starts as "0", so a language without the key gives Sunday first. A non-numeric
				// value lands in the catch and sets 6. A numeric value outside 0..6 is stored as
				// is, and Calendar then keeps its Sunday-first order.
				string firstDayOfWeek = "0";
				GetString(ref firstDayOfWeek, li, "FirstDayOfWeek");
				try
				{
					Program.FirstDayOfWeek = int.Parse(firstDayOfWeek);
				}
				catch
				{
					Program.FirstDayOfWeek = 6;
				}
			}
		}
	}

	#endregion

	public class TransparentImage : ScreenControl
	{
		protected ImageClass image;

		/// <summary>
		/// Turns on renderOnPropertyChanged, so assigning a different Image repaints at once;
		/// assigning the same reference does nothing.
		/// </summary>
		public TransparentImage(BaseScreen parent, Rectangle bounds, ScreenRenderInfo screenRenderInfo) :
			base(parent, bounds, screenRenderInfo, false)
		{
			renderOnPropertyChanged = true;
		}

		public ImageClass Image
		{
			get { return image; }
			set
			{
				if (image != value)
				{
					image = value;
					if (renderOnPropertyChanged)
						OnRender();
				}
			}
		}

		/// <summary>
		/// Draws only while visible, with the image's top-left at the bounds' top-left, then lets
		/// the base finish rendering.
		/// </summary>
		public override void OnRender()
		{
			if (visible)
			{
				DrawImage(image, bounds.X, bounds.Y, true);
				base.OnRender();
			}
		}
	}

	/// <summary>
	/// A date header plus a one-row week strip: seven cells spaced 21 px apart, each 20x18,
	/// starting 25 px below the control's top.
	/// </summary>
	public class Calendar : ScreenControl
	{
		protected DateTime date = DateTime.Now;
		protected ImageClass image;
		protected ImageClass imageSelected;
		protected Font dayFont;
		/// <summary>
		/// Maps column to DayOfWeek number, with column 0 holding the first day of the week; the
		/// constructor rotates it from Program.FirstDayOfWeek.
		/// </summary>
		protected int[] dayOfWeekIndex = new int[] { 0, 1, 2, 3, 4, 5, 6 };

		public Calendar(BaseScreen parent, Rectangle bounds, ScreenRenderInfo screenRenderInfo) :
			base(parent, bounds, screenRenderInfo, true)
		{
			horizontalAlignment = StringAlignment.Center;
			verticalAlignment = StringAlignment.Center;
			// Read only here, so a later language switch does not reorder an existing calendar.
			// Example: a value of 1 gives {1,2,3,4,5,6,0}, Monday first and Sunday last. A value
			// outside 0..6 matches no case and keeps the Sunday-first initializer.
			switch (Program.FirstDayOfWeek)
			{
				case 0:
					dayOfWeekIndex = new int[] { 0, 1, 2, 3, 4, 5, 6 };
					break;
				case 1:
					dayOfWeekIndex = new int[] { 1, 2, 3, 4, 5, 6, 0 };
					break;
				case 2:
					dayOfWeekIndex = new int[] { 2, 3, 4, 5, 6, 0, 1 };
					break;
				case 3:
					dayOfWeekIndex = new int[] { 3, 4, 5, 6, 0, 1, 2 };
					break;
				case 4:
					dayOfWeekIndex = new int[] { 4, 5, 6, 0, 1, 2, 3 };
					break;
				case 5:
					dayOfWeekIndex = new int[] { 5, 6, 0, 1, 2, 3, 4 };
					break;
				case 6:
					dayOfWeekIndex = new int[] { 6, 0, 1, 2, 3, 4, 5 };
					break;
			}
		}

		public event EventHandler DateChanged;
		public DateTime Date
		{
			get { return date; }
			// Only a real change does anything: DateChanged is raised first, then the control
			// repaints. Setting the same date fires nothing.
			set
			{
				if (date != value)
				{
					date = value;
					if (DateChanged != null)
						DateChanged(this, new EventArgs());

					OnRender();
				}
			}
		}

		public ImageClass Image
		{
			get { return image; }
			set
			{
				if (image != value)
				{
					image = value;
					if (renderOnPropertyChanged)
						OnRender();
				}
			}
		}

		public ImageClass ImageSelected
		{
			get { return imageSelected; }
			set
			{
				if (imageSelected != value)
				{
					imageSelected = value;
					if (renderOnPropertyChanged)
						OnRender();
				}
			}
		}

		public Font DayFont
		{
			get { return dayFont; }
			set
			{
				if (dayFont != value)
				{
					dayFont = value;
					if (renderOnPropertyChanged)
						OnRender();
				}
			}
		}

		public override void Dispose()
		{
			base.Dispose();
		}

		/// <summary>
		/// Finds the tapped column by hit-testing the seven cells, finds the column showing the
		/// current date, and shifts Date by the difference. Example with Monday first: the date is
		/// a Wednesday in column 2 and the tap lands in column 5 (Saturday), so AddDays(5 - 2)
		/// moves three days forward. A tap outside the strip leaves Date unchanged.
		/// </summary>
		public override void OnMouseUp(MouseEventArgs e)
		{
			int hmargin = 3;
			int dy = 0;

			int idDayOfWeek = -1;
			for (int i = 0; i < 7; i++)
			{

				Rectangle rect = new Rectangle(bounds.Left + i * 21 + hmargin, bounds.Top + 25 + dy + 1, 20, 18);

				if (rect.Contains(new Point(e.X, e.Y)))
				{
					idDayOfWeek = i;
					break;
				}
			}



			int activeDay = -1;
			for (int i = 0; i < 7; i++)
			{

				if ((int)date.DayOfWeek == dayOfWeekIndex[i])
				{
					activeDay = i;
					break;
				}
			}
			if (idDayOfWeek > -1 && activeDay > -1)
				Date = date.AddDays(idDayOfWeek - activeDay);

			base.OnMouseUp(e);
		}

		/// <summary>
		/// The header is the date formatted with DateFormat, a comma, then YearFormat, centred 5 px
		/// below the top. With the defaults "m" and "yyyy" it shows the culture's month-day pattern
		/// followed by the four-digit year.
		/// </summary>
		public override void OnRender()
		{
			StringFormat sf = new StringFormat();
			sf.Alignment = StringAlignment.Center;
			sf.LineAlignment = StringAlignment.Near;

			Rectangle r = bounds;
			r.Offset(0, 5);

			string text = date.ToString(Program.DateFormat) + ", " + date.ToString(Program.YearFormat);

			DrawText(text, font, color, true, r, sf);
			sf.Dispose();
			// Draw days of week
			RenderDays((int)date.DayOfWeek);

			base.OnRender();

		}
		/// <summary>
		/// Clears the 19 px strip first so the old highlight disappears. Then each column gets the
		/// selected image and lighter text when its weekday number equals activeDay, and the normal
		/// image and grey-blue text otherwise.
		/// </summary>
		protected void RenderDays(int activeDay)
		{
			int hmargin = 0;
			int dy = 0;

			EraseBackground(new Rectangle(bounds.Left, bounds.Top + 25 + dy, bounds.Width, 19));

			

			string[] daysOfWeek = Program.DaysOfWeek;

			for (int i = 0; i < 7; i++)
			{

				if (dayOfWeekIndex[i] == activeDay)
				{
					DrawImage(imageSelected, bounds.Left + i * 21 + hmargin, bounds.Top + 25 + dy, false);
				}
				else
				{
					DrawImage(image, bounds.Left + i * 21 + hmargin, bounds.Top + 25 + dy, false);
				}

				StringFormat sf = new StringFormat();
				sf.Alignment = StringAlignment.Center;
				sf.LineAlignment = StringAlignment.Center;

				
				Color c = Color.FromArgb(148, 162, 180);
				if (dayOfWeekIndex[i] == activeDay)
				{
					c = Color.FromArgb(191, 193, 195);
				}
				
				// The label is looked up by weekday number, not by column, so translated names
				// stay with their days after the rotation.
				DrawText(daysOfWeek[dayOfWeekIndex[i]], dayFont, c, false,
					new Rectangle(bounds.Left - 1 + i * 21 + hmargin, bounds.Top + 25 + dy, 20 + hmargin, 18), sf);
				sf.Dispose();
			}
		}
	}

}
