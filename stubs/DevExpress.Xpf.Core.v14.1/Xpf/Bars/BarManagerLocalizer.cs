// Stand-in for DevExpress (DevExpress.Xpf.Bars): the localizer of the bars' own texts and the converter that reads them.
// The stand-in has no translations: a text is the name of its id.
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Markup;

namespace DevExpress.Xpf.Bars {
	public class BarManagerLocalizer {
		public static BarManagerLocalizer Instance { get; } = new BarManagerLocalizer();
		public virtual string GetLocalizedString(string id) { return id; }
	}

	public class BarManagerStringIdConverter : MarkupExtension, IValueConverter {
		public override object ProvideValue(IServiceProvider serviceProvider) { return this; }
		public object Convert(object value, Type targetType, object parameter, CultureInfo culture) {
			var localizer = value as BarManagerLocalizer ?? BarManagerLocalizer.Instance;
			return parameter == null ? null : localizer.GetLocalizedString(parameter.ToString());
		}
		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) { throw new NotSupportedException(); }
	}
}
