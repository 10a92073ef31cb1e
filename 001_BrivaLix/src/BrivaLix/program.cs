/*
 * Starts the application and holds its shared state: the interface texts as public static fields,
 * plus the options, language file, location providers and main form. Main fills in English texts,
 * creates Options, and lets LanguageFile overwrite the texts for the chosen language. It then
 * picks the time format, starts each GPS or cell-tower provider that is both enabled and detected,
 * and runs the form. When the form closes it stops and disposes the providers and saves options.
 * OptionsChanged keeps the providers in step with later option edits, and the two Get…Text methods
 * turn enum values into current-language texts.
 */
using System;
using System.Windows.Forms;

namespace BrivaLix
{
	static class Program
	{
		/// <summary>
		/// Title written into the start and stop log messages.
		/// </summary>
		public static string ProgramTitle = "BrivaLix 1.23";
		/// <summary>
		/// Link targets and link texts for the About and Support screens. FillDefaultStrings
		/// assigns them again with the same values, and LanguageFile.SelectLanguage never replaces
		/// them.
		/// </summary>
		public static string AboutSiteUrl = "http://www.moonware.example/brivalix_wm.html";
		public static string AboutPaimentText = "www.moonware.example/dmw/checkout";
		public static string AboutPaimentUrl = "www.moonware.example/dmw/checkout";
		public static string SupportSiteUrl = "http://www.moonware.example/support";
		public static string SupportEMailText = "support@moonware.example";
		public static string SupportEMailUrl = "mailto:support@moonware.example?subject=BrivaLix";

		#region Public stuff (language)

		// Text descripions
		public static string ExitButtonText;
		/// <summary>
		/// Filled by FillDefaultStrings, then overwritten through ref by
		/// LanguageFile.SelectLanguage for each key the chosen language supplies.
		/// </summary>
		public static string OptionsButtonText;
		public static string BackButtonText;

		public static string MoonPhaseUnknown;
		public static string MoonPhaseNew;
		public static string MoonPhaseWaxingCrescent;
		public static string MoonPhaseFirstQuarter;
		public static string MoonPhaseWaxingGibbous;
		public static string MoonPhaseFull;
		public static string MoonPhaseWaningGibbous;
		public static string MoonPhaseLastQuarter;
		public static string MoonPhaseWaningCrescent;

		public static string ZodiacSighnUnknown;
		public static string ZodiacSighnPisces;
		public static string ZodiacSighnAries;
		public static string ZodiacSighnTaurus;
		public static string ZodiacSighnGemini;
		public static string ZodiacSighnCancer;
		public static string ZodiacSighnLeo;
		public static string ZodiacSighnVirgo;
		public static string ZodiacSighnLibra;
		public static string ZodiacSighnScorpio;
		public static string ZodiacSighnSagittarius;
		public static string ZodiacSighnCapricorn;
		public static string ZodiacSighnAquarius;

		public static string GpsStateOff;
		public static string GpsStateOn;
		public static string GpsStateStartingUp;
		public static string GpsStateShuttingDown;
		public static string GpsStateUnloading;
		public static string GpsStateUninitialized;
		public static string GpsStateUnknown;

		/// <summary>
		/// Format strings passed to DateTime.ToString. DateFormat and YearFormat can come from the
		/// language, while Main sets TimeFormat from the 24-hour option after languages load.
		/// </summary>
		public static string DateFormat;
		public static string TimeFormat;
		public static string YearFormat;
		/// <summary>
		/// 0 = Sunday through 6 = Saturday, matching DayOfWeek numbering; Calendar rotates its
		/// columns from this value.
		/// </summary>
		public static int FirstDayOfWeek;

		/// <summary>
		/// Seven short day names indexed by DayOfWeek number, with Sunday at 0.
		/// </summary>
		public static string[] DaysOfWeek;

		public static string TapHereText;
		public static string ResetDateText;
		public static string MoonPhaseText;
		public static string MyLocationText;
		public static string TimeSinceText;
		public static string TimeUntilText;
		public static string TimeMoonriseText;
		public static string TimeMoonsetText;

		public static string AgeText;
		public static string DayText;
		public static string DaysText;
		public static string MoonriseText;
		public static string MoonsetText;
		public static string ZenithText;
		public static string NadirText;

		public static string OptionsScreenText;
		public static string UseGPSPositioningMenuItemText;
		public static string UsedByDefaultText;
		public static string UseGPSPositioningDescription;
		public static string UseCellTowerPositioningMenuItemText;
		public static string UseCellTowerPositioningDescription1;
		public static string UseCellTowerPositioningDescription2;
		/// <summary>
		/// These four texts are assigned only by FillDefaultStrings; LanguageFile.SelectLanguage
		/// reads no keys for them.
		/// </summary>
		public static string UseTropicalZodiacMenuItemText;
		public static string UseTropicalZodiacDescription;
		public static string Use24hMenuItemText;
		public static string Use24hMenuItemDescription;
		public static string ManualPositionMenuItemText;
		
		public static string ManualPositionDescription;
		public static string LocatorMenuItemText;
		public static string LocatorMenuItemDescription;
		public static string SupportMenuItemText;
		public static string AboutMenuItemText;

		public static string LocatorScreenText;
		public static string SelectYourLocationText;
		public static string LongitudeText;
		public static string LatitudeText;
		public static string CellText;
		public static string StatusText;
		public static string StatusUnknownText;
		public static string StatusAvailableText;
		public static string StatusDetectedText;
		public static string StatusDisabledText;
		public static string CellTowerText;

		public static string AboutText;
		public static string AboutSiteText;
		public static string AboutPaiment;
		
		public static string SupportText;
		public static string SupportSiteText;
		public static string SupportText2;

		/// <summary>
		/// Shared objects built by Main; each stays null until Main reaches the line that creates
		/// it.
		/// </summary>
		public static LanguageFile LanguageFile;
		public static Options Options;
		public static GsmLocationProvider GsmLocationProvider;
		public static GpsLocationProvider GpsLocationProvider;
		public static CountryLocationProvider CountryLocationProvider;
		public static Form MainForm;

		/// <summary>
		/// Any value not listed, including a number outside the enum, falls back to the Unknown
		/// text.
		/// </summary>
		public static string GetZodiacSighnText(ZodiacSighn zs)
		{
			string ret = ZodiacSighnUnknown;
			switch (zs)
			{
				case ZodiacSighn.Unknown: ret = ZodiacSighnUnknown; break;
				case ZodiacSighn.Pisces: ret = ZodiacSighnPisces; break;
				case ZodiacSighn.Aries: ret = ZodiacSighnAries; break;
				case ZodiacSighn.Taurus: ret = ZodiacSighnTaurus; break;
				case ZodiacSighn.Gemini: ret = ZodiacSighnGemini; break;
				case ZodiacSighn.Cancer: ret = ZodiacSighnCancer; break;
				case ZodiacSighn.Leo: ret = ZodiacSighnLeo; break;
				case ZodiacSighn.Virgo: ret = ZodiacSighnVirgo; break;
				case ZodiacSighn.Libra: ret = ZodiacSighnLibra; break;
				case ZodiacSighn.Scorpio: ret = ZodiacSighnScorpio; break;
				case ZodiacSighn.Sagittarius: ret = ZodiacSighnSagittarius; break;
				case ZodiacSighn.Capricorn: ret = ZodiacSighnCapricorn; break;
				case ZodiacSighn.Aquarius: ret = ZodiacSighnAquarius; break;
			}
			return ret;
		}

		/// <summary>
		/// An unlisted state value returns the Unknown text, because ret starts there.
		/// </summary>
		public static string GetGpsServiceStateText(GpsServiceState state)
		{
			string ret = GpsStateUnknown;
			switch (state)
			{
				case GpsServiceState.Off: ret = GpsStateOff; break;
				case GpsServiceState.On: ret = GpsStateOn; break;
				case GpsServiceState.StartingUp: ret = GpsStateStartingUp; break;
				case GpsServiceState.ShuttingDown: ret = GpsStateShuttingDown; break;
				case GpsServiceState.Unloading: ret = GpsStateUnloading; break;
				case GpsServiceState.Uninitialized: ret = GpsStateUninitialized; break;
				case GpsServiceState.Unknown: ret = GpsStateUnknown; break;
			}
			return ret;
		}

		#endregion

		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		[MTAThread]
		static void Main()
		{
			// Registered first, so failures that nothing else catches are logged too.
			AppDomain currentDomain = AppDomain.CurrentDomain;
			currentDomain.UnhandledException += new UnhandledExceptionEventHandler(CurrentDomain_UnhandledException);

			try
			{
				// Defaults must exist before LoadLanguages, because the language file only
				// overwrites texts it defines. LoadOptions must also come first, since
				// LoadLanguages reads Options.Language.
				FillDefaultStrings();
				LoadOptions();
				LoadLanguages();

				// Chosen after languages load: "HH:mm" shows a time such as 14:05, while "t" is
				// the culture's short time pattern, which may use a 12-hour clock.
				if (Options.Use24hTimeFormat)
				{
					TimeFormat = "HH:mm";
				}
				else
				{
					TimeFormat = "t";
				}

				// File logging is registered only when the option is on; the writer gets the
				// directory of the executing assembly.
				if (Options.LogMessages)
				{
					SystemLog.RegisterWriter(new FileMessageLogWriter(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)));
				}

				SystemLog.Info(ProgramTitle + " started.");
				GsmLocationProvider = new GsmLocationProvider();
				GpsLocationProvider = new GpsLocationProvider();
				CountryLocationProvider = new CountryLocationProvider();

				// Detection results are stored in Options, so both the start rule below and
				// OptionsChanged can test them.
				Options.GpsDetected = GpsLocationProvider.Detected;
				Options.GsmDetected = GsmLocationProvider.Detected;

				// A provider starts only when the user enabled it and it was detected; otherwise
				// it is created but left idle.
				if (Options.EnableGps && Options.GpsDetected)
					GpsLocationProvider.Start();
				if (Options.EnableGsm && Options.GsmDetected)
					GsmLocationProvider.Start();
				// Subscribed after the initial starts, so later edits on the Options screen start
				// or stop providers through OptionsChanged.
				Options.OptionsChanged += new EventHandler(OptionsChanged);

				MainForm = new Form240x320();
				// Blocks until the main form closes; the cleanup below runs only after that.
				Application.Run(MainForm);

				GsmLocationProvider.Stop();
				GpsLocationProvider.Stop();
				GsmLocationProvider.Dispose();
				GpsLocationProvider.Dispose();

				// Options are saved only on this normal path; an exception anywhere above jumps
				// straight to the catch and skips the save.
				Options.Save();
				SystemLog.Info(ProgramTitle + " stopped.");
			}
			catch (Exception e)
			{
				SystemLog.Exception(e);
			}

			// Outside the try, so the log is closed both after a normal exit and after a caught
			// exception.
			SystemLog.Close();
		}

		/// <summary>
		/// If the thrown object is not an Exception the cast fails. That error, like any failure
		/// while logging, is swallowed so the handler itself does not throw.
		/// </summary>
		private static void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
		{
			try
			{
				Exception ex = (Exception)e.ExceptionObject;
				if (ex != null)
				{
					SystemLog.Exception(ex);
				}

			}
			catch
			{ }
		}

		/// <summary>
		/// Starts or stops each provider as the Options screen changes it, by the rule Main uses at
		/// start: enabled and detected.
		/// </summary>
		private static void OptionsChanged(object sender, EventArgs args)
		{
			if (Options.EnableGps && Options.GpsDetected)
				GpsLocationProvider.Start();
			else
				GpsLocationProvider.Stop();
			if (Options.EnableGsm && Options.GsmDetected)
				GsmLocationProvider.Start();
			else
				GsmLocationProvider.Stop();
		}

		/// <summary>
		/// Returns the local offset from UTC without the daylight-saving hour: the current offset,
		/// minus one hour while daylight saving is in effect. Example: a zone at UTC+1 reports
		/// +2:00 in summer, and this returns +1:00.
		/// </summary>
		public static TimeSpan GetGMTOffset()
		{
			TimeZone localTimeZone = TimeZone.CurrentTimeZone;
			
			TimeSpan tsOffset = TimeZone.CurrentTimeZone.GetUtcOffset(DateTime.Now);
			if (localTimeZone.IsDaylightSavingTime(System.DateTime.Now))
			{
				tsOffset = tsOffset.Add(TimeSpan.FromHours(-1));
			}
			return tsOffset;
		}

		// Fill strings with English phrases
		private static void FillDefaultStrings()
		{
			// Runs twice at start-up, once from Main and once from LoadLanguages, and does nothing
			// beyond assigning these fields, so repeating it is harmless.
			ExitButtonText = "Exit";
			OptionsButtonText = "Options";
			BackButtonText = "Back";

			MoonPhaseUnknown = "Unknown";
			MoonPhaseNew = "New Moon";
			MoonPhaseWaxingCrescent = "Waxing Crescent";
			MoonPhaseFirstQuarter = "First Quarter";
			MoonPhaseWaxingGibbous = "Waxing Gibbous";
			MoonPhaseFull = "Full Moon";
			MoonPhaseWaningGibbous = "Waning Gibbous";
			MoonPhaseLastQuarter = "Last Quarter";
			MoonPhaseWaningCrescent = "Waning Crescent";
			
			ZodiacSighnUnknown = "Unknown";
			ZodiacSighnPisces = "Pisces";
			ZodiacSighnAries = "Aries";
			ZodiacSighnTaurus = "Taurus";
			ZodiacSighnGemini = "Gemini";
			ZodiacSighnCancer = "Cancer";
			ZodiacSighnLeo = "Leo";
			ZodiacSighnVirgo = "Virgo";
			ZodiacSighnLibra = "Libra";
			ZodiacSighnScorpio = "Scorpio";
			ZodiacSighnSagittarius = "Sagittarius";
			ZodiacSighnCapricorn = "Capricorn";
			ZodiacSighnAquarius = "Aquarius";

			GpsStateOff = "Off";
			GpsStateOn = "On";
			GpsStateStartingUp = "Starting up...";
			GpsStateShuttingDown = "Shutting down...";
			GpsStateUnloading = "Unloading...";
			GpsStateUninitialized = "Uninitialized";
			GpsStateUnknown = "Unknown";

			// Fill default values
			TimeFormat = "t";
			DateFormat = "m";
			YearFormat = "yyyy";
			FirstDayOfWeek = 0; // sunday first

			// The order must follow DayOfWeek numbering with Sunday first, since SelectLanguage
			// and Calendar index this array by that number.
			DaysOfWeek = new string[] { 
			"Su",
			"Mo",
			"Tu",
			"We",
			"Th",
			"Fr",
			"Sa" };

			TapHereText = "Tap here";
			ResetDateText = "to reset date";
			MoonPhaseText = "Moon phase";
			MyLocationText = "Your location";
			TimeSinceText = "Time since";
			TimeUntilText = "Time until";
			TimeMoonriseText = "Moonrise";
			TimeMoonsetText = "Moonset";

			AgeText = "Age";
			DayText = "day";
			DaysText = "days";
			MoonriseText = "Moonrise";
			MoonsetText = "Moonset";
			ZenithText = "Zenith";
			NadirText = "Nadir";

			OptionsScreenText = "BrivaLix Options";
			UseGPSPositioningMenuItemText = "Use GPS positioning";
			UsedByDefaultText = "Used by default";
			UseGPSPositioningDescription = "GPS status";
			UseCellTowerPositioningMenuItemText = "Use cell tower positioning";
			UseCellTowerPositioningDescription1 = "Locked in the settings file";
			UseCellTowerPositioningDescription2 = "Requires internet connection";
			UseTropicalZodiacMenuItemText = "Use Tropical Zodiac";
			UseTropicalZodiacDescription = "Uncheck for sidereal Zodiac";
			Use24hMenuItemText = "Use 24h time format";
			Use24hMenuItemDescription = "Uncheck for 12 hour";
			ManualPositionMenuItemText = "Set position manually";
			ManualPositionDescription = "TimeZone";
			LocatorMenuItemText = "Locator";
			LocatorMenuItemDescription = "Shows your current position";
			SupportMenuItemText = "Support";
			AboutMenuItemText = "About";

			LocatorScreenText = "Your Coordinates";
			SelectYourLocationText = "Select your location";
			LongitudeText = "Longitude";
			LatitudeText = "Latitude";
			CellText = "Cell";
			StatusText = "Status";
			StatusUnknownText = "Unknown";
			StatusAvailableText = "Available";
			StatusDetectedText = "Detected";
			StatusDisabledText = "Disabled";
			CellTowerText = "Cell Tower";

			AboutText = "This program helps you to explore moon phases. Find out more:";
			AboutSiteText = "BrivaLix web-site";
			AboutSiteUrl = "http://www.moonware.example/brivalix_wm.html";
			AboutPaiment = "BrivaLix is distributed as Shareware software. You have to make a payment if you use this application. Please visit our payment center:";
			AboutPaimentText = "www.moonware.example/dmw/checkout";
			AboutPaimentUrl = "www.moonware.example/dmw/checkout";
			
			SupportText = "Are there any features you would like to have? We appreciate your feedback. Let us know your opinion, send your suggestions and support questions:";
			SupportSiteText = "Ralrodor Solution Support Center";
			SupportSiteUrl = "http://www.moonware.example/support";
			SupportText2 = "For support email us at:";
			SupportEMailText = "support@moonware.example";
			SupportEMailUrl = "mailto:support@moonware.example?subject=BrivaLix";
		}

		/// <summary>
		/// Creates the Options instance that Main, LoadLanguages and OptionsChanged all read.
		/// </summary>
		private static void LoadOptions()
		{
			Options = new Options();
		}

		private static void SaveOptions()
		{
			Options.Save();
		}

		/// <summary>
		/// Refills the English texts, then builds LanguageFile, which parses the XML at once. An
		/// empty stored language becomes "Default", and if no language in the file has that
		/// shortcut the English texts stay.
		/// </summary>
		private static void LoadLanguages()
		{
			FillDefaultStrings();
			LanguageFile = new LanguageFile();

			if (Options.Language == "")
				Options.Language = "Default";

			SelectLanguage(Options.Language);
		}

		/// <summary>
		/// Delegates to LanguageFile without refilling defaults, so texts missing from the new
		/// language keep the values the previous language set.
		/// </summary>
		public static void SelectLanguage(string shortcut)
		{
			LanguageFile.SelectLanguage(shortcut);
		}

	}
}
