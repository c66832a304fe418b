/*
 * Scans this assembly's embedded resources for theme XML files and builds one DblTheme per
 * matching name prefix, skipping any that fail to load.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Text.RegularExpressions;

using prisarex.ui;
using trig;


namespace prisarex.themes
{
	public class DblThemes 
	{
		/// <summary>
		/// Case-insensitive; for "prisarex.themes.dark.theme.xml" the "ns" group captures
		/// "prisarex.themes.dark".
		/// </summary>
		private static Regex ResRegex = new Regex(@"^(?<ns>prisarex.themes.[a-z0-9_-]+).theme.xml$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
		
		public static List<DblTheme> GetAvailableThemes() 
		{
			Dictionary<string, DblTheme> names = new Dictionary<string, DblTheme>();
			
			Assembly ass_this = typeof(DblThemes).Assembly;
			foreach(string name in ass_this.GetManifestResourceNames())
			{
				Match m = ResRegex.Match(name);
				if (m.Success == true)
				{
					string nsUrl = m.Groups["ns"].Value;
					
					try {
						DblTheme themeTest = new DblTheme(new DblThemeLoader(ass_this, nsUrl));
						// Keyed by prefix, so a repeated prefix replaces the earlier theme.
						names[nsUrl] = themeTest;
					}
					catch (Exception e) {
						// A theme that throws while loading is logged and left out.
						TLog.LogWrite(e);
					}
				}
			}
			
			return new List<DblTheme>(names.Values);
		}
	}
}
