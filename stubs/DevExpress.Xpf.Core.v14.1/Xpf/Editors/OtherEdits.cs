// Stand-in for DevExpress (DevExpress.Xpf.Editors): the color, image, list box and progress bar editors.
using System.Collections;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace DevExpress.Xpf.Editors {
	public class ColorEdit : BaseEdit {
		public static readonly DependencyProperty ColorProperty = DP.TwoWay<ColorEdit, Color>("Color");
		public Color Color { get => (Color)GetValue(ColorProperty); set => SetValue(ColorProperty, value); }
	}

	public class ImageEdit : BaseEdit {
		public static readonly DependencyProperty SourceProperty = DP.Reg<ImageEdit, ImageSource>("Source");
		public static readonly DependencyProperty ShowMenuProperty = DP.Reg<ImageEdit, bool>("ShowMenu", true);
		public static readonly DependencyProperty StretchProperty = DP.Reg<ImageEdit, Stretch>("Stretch", Stretch.Uniform);

		public event RoutedEventHandler Click;

		public ImageSource Source { get => (ImageSource)GetValue(SourceProperty); set => SetValue(SourceProperty, value); }
		public bool ShowMenu { get => (bool)GetValue(ShowMenuProperty); set => SetValue(ShowMenuProperty, value); }
		public Stretch Stretch { get => (Stretch)GetValue(StretchProperty); set => SetValue(StretchProperty, value); }
	}

	public partial class ListBoxEdit : BaseEdit {
		public static readonly DependencyProperty ItemsSourceProperty = DP.Reg<ListBoxEdit, object>("ItemsSource");
		public static readonly DependencyProperty DisplayMemberProperty = DP.Reg<ListBoxEdit, string>("DisplayMember");
		public static readonly DependencyProperty ValueMemberProperty = DP.Reg<ListBoxEdit, string>("ValueMember");
		public static readonly DependencyProperty SelectedItemProperty = DP.TwoWay<ListBoxEdit, object>("SelectedItem");
		public static readonly DependencyProperty SelectedIndexProperty = DP.TwoWay<ListBoxEdit, int>("SelectedIndex", -1,
			(d, e) => ((ListBoxEdit)d).SelectedIndexChanged?.Invoke(d, new RoutedEventArgs()));
		public static readonly DependencyProperty ItemTemplateProperty = DP.Reg<ListBoxEdit, DataTemplate>("ItemTemplate");
		public static readonly DependencyProperty IsTextSearchEnabledProperty = DP.Reg<ListBoxEdit, bool>("IsTextSearchEnabled");
		public static readonly DependencyProperty SelectionModeProperty = DP.Reg<ListBoxEdit, SelectionMode>("SelectionMode");

		public event RoutedEventHandler SelectedIndexChanged;

		readonly ArrayList items = new ArrayList();
		readonly ArrayList selectedItems = new ArrayList();
		public IList Items => items;
		public IList SelectedItems => selectedItems;

		public object ItemsSource { get => GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
		public string DisplayMember { get => (string)GetValue(DisplayMemberProperty); set => SetValue(DisplayMemberProperty, value); }
		public string ValueMember { get => (string)GetValue(ValueMemberProperty); set => SetValue(ValueMemberProperty, value); }
		public object SelectedItem { get => GetValue(SelectedItemProperty); set => SetValue(SelectedItemProperty, value); }
		public int SelectedIndex { get => (int)GetValue(SelectedIndexProperty); set => SetValue(SelectedIndexProperty, value); }
		public DataTemplate ItemTemplate { get => (DataTemplate)GetValue(ItemTemplateProperty); set => SetValue(ItemTemplateProperty, value); }
		public bool IsTextSearchEnabled { get => (bool)GetValue(IsTextSearchEnabledProperty); set => SetValue(IsTextSearchEnabledProperty, value); }
		public SelectionMode SelectionMode { get => (SelectionMode)GetValue(SelectionModeProperty); set => SetValue(SelectionModeProperty, value); }
	}

	public class RangeBaseEdit : BaseEdit {
		public static readonly DependencyProperty MinimumProperty = DP.Reg<RangeBaseEdit, double>("Minimum");
		public static readonly DependencyProperty MaximumProperty = DP.Reg<RangeBaseEdit, double>("Maximum", 100d);
		public static readonly DependencyProperty ValueProperty = DP.TwoWay<RangeBaseEdit, double>("Value");

		public double Minimum { get => (double)GetValue(MinimumProperty); set => SetValue(MinimumProperty, value); }
		public double Maximum { get => (double)GetValue(MaximumProperty); set => SetValue(MaximumProperty, value); }
		public double Value { get => (double)GetValue(ValueProperty); set => SetValue(ValueProperty, value); }
	}

	public class ProgressBarEdit : RangeBaseEdit {
	}
}
