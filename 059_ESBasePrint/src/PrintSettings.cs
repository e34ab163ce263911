/*
 * Holds per-page print settings as string tables, and converts Excel-style border, alignment,
 * colour and header codes into values for System.Drawing printing. PageSettingsTable maps a page
 * index to setting-name/value pairs, and the instance readers look names up through positions in
 * SettingKeys. The static helpers need no state and can be called on their own. The instance
 * readers throw if the index has no entry in PageSettingsTable.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;

internal class PrintSettings
{
	/// <summary>
	/// Inner keys are names from SettingKeys; values stay as text and are parsed only when read.
	/// </summary>
	internal Dictionary<int, Dictionary<string, string>> PageSettingsTable = new Dictionary<int, Dictionary<string, string>>();
	private PrintDocument document;
    internal string FontName = "宋体";
    internal Dictionary<string, int> FieldIndexes = new Dictionary<string, int>();
    internal Dictionary<int, PaperSize> PaperSizes = new Dictionary<int, PaperSize>();
    internal string PrintTitle = "";
    internal PrintDocument Document
	{
		get
		{
			return this.document;
		}
		set
		{
			this.document = value;
		}
	}

	private const StringAlignment NearAlignment = StringAlignment.Near;

	private const StringAlignment CenterAlignment = StringAlignment.Center;

	private const double CentimeterPoints = 28.35;

	private const double PointsPerInch = 72.0;

	internal const int DefaultFontSize = 10;

	internal const string TextColor = "black";

	internal const string BorderColor = "black";

	internal const int DefaultPrintMode = 0;

	internal const int DefaultPadding = 7;

	internal const int DefaultBorderWidth = 0;

	internal const string PageNumberToken = "PageNumber";

	internal const string TotalPageToken = "TotalPage";

	internal const string PrintTimeToken = "PrintTime";

	internal const string SumInPageToken = "SumInPage";

	/// <summary>
	/// Readers depend on positions here (3 is Orientation, 15 PaperWidth, 16 PaperHeight), so
	/// reordering this array changes what they read.
	/// </summary>
	internal static string[] SettingKeys = new string[]
		{
			"PageHeader",
			"PageFooter",
			"Margin",
			"Orientation",
			"Zoom",
			"WebPageHeader",
			"WebPageFooter",
			"IgnoreColor",
			"IgnoreLine",
			"PrintArea",
			"MarginL",
			"MarginT",
			"MarginR",
			"MarginB",
			"PaperSize",
			"PaperWidth",
			"PaperHeight",
			"PaperSizeUnit",
			"Overprint",
			"PrintFlds",
			"NotPrint_rngType",
			"FldsNotPrint",
			"ComputerName",
			"PaperName",
			"FooterFixed",
			"RptFooterFixed",
			"RefreshHeight",
			"FitToPagesWide",
			"FitToPagesTall"
		};

	/// <summary>
	/// Non-numeric text and unlisted codes both give style 0. dashPattern is written only for
	/// xlDouble and keeps the caller's value otherwise.
	/// </summary>
	internal static void ParseLineStyle(string value, ref int lineStyle, ref string dashPattern)
	{
		if (!PrintSettings.IsInteger(value))
		{
			lineStyle = 0;
			return;
		}
		BorderLineStyle style = (BorderLineStyle)int.Parse(value);
		switch (style)
		{
		case BorderLineStyle.xlContinuous:
			lineStyle = 0;
			return;
		case BorderLineStyle.xlDash:
			lineStyle = 1;
			return;
		case BorderLineStyle.xlDot:
			lineStyle = 2;
			return;
		case BorderLineStyle.xlDouble:
			lineStyle = 0;
			dashPattern = "0 0.3 0.7 1";
			return;
		case BorderLineStyle.xlLineStyleNone:
			lineStyle = 5;
			return;
		case BorderLineStyle.xlDashDot:
			lineStyle = 3;
			return;
		case BorderLineStyle.xlDashDotDot:
			lineStyle = 4;
			return;
		case BorderLineStyle.xlSlantDashDot:
			lineStyle = 3;
			return;
		}
		lineStyle = 0;
	}

	private static bool IsInteger(string value)
	{
		int num;
		return int.TryParse(value, out num);
	}

	/// <summary>
	/// Medium gives 2, thick gives 3, and every other weight gives 1.
	/// </summary>
	internal static double BorderWeightToWidth(BorderWeight weight)
	{
		BorderWeight borderWeight = weight;
		if (borderWeight == BorderWeight.xlMedium)
		{
			return 2.0;
		}
		if (borderWeight != BorderWeight.xlThick)
		{
			return 1.0;
		}
		return 3.0;
	}

	/// <summary>
	/// Splits on single spaces and needs at least four parts, using only the first four. It returns
	/// them as third, first, then fourth joined directly to second: "a b c d" gives "c a db".
	/// Repeated spaces create empty parts that shift positions.
	/// </summary>
	internal string FormatDateString(string value)
	{
		value = value.Trim();
		if (string.IsNullOrEmpty(value))
		{
			return "";
		}
		string[] parts = value.Split(new char[]
			{
				' '
			});
		if (parts.Length < 4)
		{
			return "";
		}
		return parts[2] + " " + parts[0] + " " + parts[3] + parts[1];
	}

	/// <summary>
	/// A non-blank value must have at least two comma-separated parts, or parts[1] fails. The third
	/// part is ignored. indent changes only when a fourth integer part exists: "right,top,x,5"
	/// gives Far, Near, indent 5. A blank value leaves indent unchanged.
	/// </summary>
	internal static void ParseAlignment(string value, ref StringAlignment horizontal, ref StringAlignment vertical, ref int indent)
	{
		if (string.IsNullOrEmpty(value.Trim()))
		{
			horizontal = StringAlignment.Near;
			vertical = StringAlignment.Center;
			return;
		}
		string[] parts = value.Split(new char[]
			{
				','
			});
		switch (parts[0])
		{
		case "left":
			horizontal = StringAlignment.Near;
			break;
		case "center":
			horizontal = StringAlignment.Center;
			break;
		case "right":
			horizontal = StringAlignment.Far;
			break;
		default:
			horizontal = StringAlignment.Near;
			break;
		}
		switch (parts[1])
		{
		case "top":
			vertical = StringAlignment.Near;
			break;
		case "center":
			vertical = StringAlignment.Center;
			break;
		case "bottom":
			vertical = StringAlignment.Far;
			break;
		default:
			vertical = StringAlignment.Center;
			break;
		}
		if (parts.Length >= 4 && PrintSettings.IsInteger(parts[3]))
		{
			indent = int.Parse(parts[3]);
		}
	}

	/// <summary>
	/// Modes 1 to 5 return templates whose bracketed tokens match the token constants above. Mode 0
	/// and unknown modes return text as given.
	/// </summary>
	internal static string FormatHeaderText(int mode, string text)
	{
		switch (mode)
		{
		case 0:
			return text;
		case 1:
			return "[PageNumber]";
		case 2:
			return ResourceHelper.GetResourceText(22617) + " [PageNumber] " + ResourceHelper.GetResourceText(22618);
		case 3:
			return "[PageNumber] / [TotalPage]";
		case 4:
			return ResourceHelper.GetResourceText(22619) + " [PageNumber] " + ResourceHelper.GetResourceText(22620) + " [TotalPage] " + ResourceHelper.GetResourceText(22621);
		case 5:
			return "[PrintTime]";
		default:
			return text;
		}
	}

	internal PaperSize GetPaperSize(int index)
	{
		PaperSize paperSize = new PaperSize();
		Dictionary<string, string> dictionary = this.PageSettingsTable[index];
		if (dictionary.ContainsKey(PrintSettings.SettingKeys[16]))
		{
			// PaperSize counts hundredths of an inch. Dividing by 2.54 and truncating turns 2100
			// into 826. Text that is not a number throws here.
			paperSize.Height = (int)(double.Parse(dictionary[PrintSettings.SettingKeys[16]]) / 2.54);
		}
		else
		{
			// Fallback when no height is stored: 11.69 inches.
			paperSize.Height = 1169;
		}
		if (dictionary.ContainsKey(PrintSettings.SettingKeys[15]))
		{
			paperSize.Width = (int)(double.Parse(dictionary[PrintSettings.SettingKeys[15]]) / 2.54);
		}
		else
		{
			paperSize.Width = 827;
		}
		return paperSize;
	}

	private double CentimetersToPoints(double value)
	{
		// 28.35 is about 72 / 2.54, the number of points in a centimetre.
		return value * 28.35;
	}

	internal static double InchesToPoints(double value)
	{
		return value * 72.0;
	}

	private double HundredthCentimetersToPoints(double value)
	{
		// 100 hundredths is 1 cm, which gives 28.35 points.
		return this.CentimetersToPoints(value * 0.01);
	}

	/// <summary>
	/// Red is the low byte, then green, then blue. For example, 65535 gives R255 G255 B0. Alpha is
	/// always opaque.
	/// </summary>
	internal static System.Drawing.Color IntToColor(int value)
	{
		int red = 255 & value;
		int green = 65280 & value;
		green >>= 8;
		int blue = 16711680 & value;
		blue >>= 16;
		return System.Drawing.Color.FromArgb(red, green, blue);
	}

	internal static int ColorToInt(System.Drawing.Color color)
	{
		// Inverse of IntToColor that drops alpha.
		return (int)color.B * 256 * 256 + (int)color.G * 256 + (int)color.R;
	}

	internal bool IsLandscape(int index)
	{
		Dictionary<string, string> dictionary = this.PageSettingsTable[index];
		// Only the exact text "2" counts as landscape. A missing key means portrait.
		return dictionary.ContainsKey(PrintSettings.SettingKeys[3]) && dictionary[PrintSettings.SettingKeys[3]] == "2";
	}
}
