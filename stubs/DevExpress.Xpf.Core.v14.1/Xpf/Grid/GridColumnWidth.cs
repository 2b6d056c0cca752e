// Stand-in for DevExpress (DevExpress.Xpf.Grid): a column width in pixels, "Auto" or stars ("*", "5*").
using System;
using System.ComponentModel;
using System.Globalization;

namespace DevExpress.Xpf.Grid {
	public enum GridColumnUnitType { Auto, Pixel, Star }

	[TypeConverter(typeof(GridColumnWidthConverter))]
	public struct GridColumnWidth {
		public GridColumnWidth(double value) : this(value, GridColumnUnitType.Pixel) { }
		public GridColumnWidth(double value, GridColumnUnitType unitType) { Value = value; UnitType = unitType; }
		public double Value { get; }
		public GridColumnUnitType UnitType { get; }
		public bool IsAbsolute => UnitType == GridColumnUnitType.Pixel;
		public bool IsAuto => UnitType == GridColumnUnitType.Auto;
		public bool IsStar => UnitType == GridColumnUnitType.Star;
		public static implicit operator GridColumnWidth(double value) { return double.IsNaN(value) ? new GridColumnWidth(1, GridColumnUnitType.Auto) : new GridColumnWidth(value); }
		public static implicit operator double(GridColumnWidth width) { return width.IsAbsolute ? width.Value : double.NaN; }
		public override string ToString() {
			return IsAuto ? "Auto" : IsStar ? (Value == 1 ? "*" : Value.ToString(CultureInfo.InvariantCulture) + "*") : Value.ToString(CultureInfo.InvariantCulture);
		}
		public static GridColumnWidth Parse(string text) {
			text = text.Trim();
			if (text.Equals("Auto", StringComparison.OrdinalIgnoreCase)) return new GridColumnWidth(1, GridColumnUnitType.Auto);
			if (text.EndsWith("*")) {
				string factor = text.Substring(0, text.Length - 1);
				return new GridColumnWidth(factor.Length == 0 ? 1 : double.Parse(factor, CultureInfo.InvariantCulture), GridColumnUnitType.Star);
			}
			return new GridColumnWidth(double.Parse(text, CultureInfo.InvariantCulture));
		}
	}

	public class GridColumnWidthConverter : TypeConverter {
		public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType) {
			return sourceType == typeof(string) || sourceType == typeof(double) || sourceType == typeof(int) || base.CanConvertFrom(context, sourceType);
		}
		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) {
			if (value is string text) return GridColumnWidth.Parse(text);
			if (value is double || value is int) return new GridColumnWidth(Convert.ToDouble(value));
			return base.ConvertFrom(context, culture, value);
		}
	}
}
