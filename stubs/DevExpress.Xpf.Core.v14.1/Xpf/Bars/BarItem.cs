// Stand-in for DevExpress (DevExpress.Xpf.Bars): the bar items (buttons, check items, static text, sub-menus, editors)
// and the ItemClick event they raise.
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;
using DevExpress.Xpf.Editors.Settings;

namespace DevExpress.Xpf.Bars {
	public delegate void ItemClickEventHandler(object sender, ItemClickEventArgs e);

	public class ItemClickEventArgs : RoutedEventArgs {
		public ItemClickEventArgs(BarItem item, BarItemLink link) { Item = item; Link = link; }
		public BarItem Item { get; }
		public BarItemLink Link { get; }
	}

	public abstract class BarItem : FrameworkContentElement {
		public static readonly DependencyProperty ContentProperty = DP.Reg<BarItem, object>("Content");
		public static readonly DependencyProperty GlyphProperty = DP.Reg<BarItem, ImageSource>("Glyph");
		public static readonly DependencyProperty LargeGlyphProperty = DP.Reg<BarItem, ImageSource>("LargeGlyph");
		public static readonly DependencyProperty GlyphSizeProperty = DP.Reg<BarItem, GlyphSize>("GlyphSize");
		public static readonly DependencyProperty HintProperty = DP.Reg<BarItem, object>("Hint");
		public static readonly DependencyProperty IsVisibleProperty = DP.Reg<BarItem, bool>("IsVisible", true);
		public static readonly DependencyProperty KeyGestureProperty = DP.Reg<BarItem, KeyGesture>("KeyGesture");
		public static readonly DependencyProperty CommandProperty = DP.Reg<BarItem, ICommand>("Command");
		public static readonly DependencyProperty CommandParameterProperty = DP.Reg<BarItem, object>("CommandParameter");
		public static readonly DependencyProperty RibbonStyleProperty = DP.Reg<BarItem, RibbonItemStyles>("RibbonStyle");
		public static readonly DependencyProperty ImageSourceProperty = DP.Reg<BarItem, ImageSource>("ImageSource");
		public static readonly DependencyProperty ItemStyleProperty = DP.Reg<BarItem, Style>("ItemStyle");
		public static readonly DependencyProperty CategoryNameProperty = DP.Reg<BarItem, string>("CategoryName");

		public event ItemClickEventHandler ItemClick;
		public event RoutedEventHandler Click;

		public object Content { get => GetValue(ContentProperty); set => SetValue(ContentProperty, value); }
		public ImageSource Glyph { get => (ImageSource)GetValue(GlyphProperty); set => SetValue(GlyphProperty, value); }
		public ImageSource LargeGlyph { get => (ImageSource)GetValue(LargeGlyphProperty); set => SetValue(LargeGlyphProperty, value); }
		public GlyphSize GlyphSize { get => (GlyphSize)GetValue(GlyphSizeProperty); set => SetValue(GlyphSizeProperty, value); }
		public object Hint { get => GetValue(HintProperty); set => SetValue(HintProperty, value); }
		public bool IsVisible { get => (bool)GetValue(IsVisibleProperty); set => SetValue(IsVisibleProperty, value); }
		public KeyGesture KeyGesture { get => (KeyGesture)GetValue(KeyGestureProperty); set => SetValue(KeyGestureProperty, value); }
		public ICommand Command { get => (ICommand)GetValue(CommandProperty); set => SetValue(CommandProperty, value); }
		public object CommandParameter { get => GetValue(CommandParameterProperty); set => SetValue(CommandParameterProperty, value); }
		public RibbonItemStyles RibbonStyle { get => (RibbonItemStyles)GetValue(RibbonStyleProperty); set => SetValue(RibbonStyleProperty, value); }
		public ImageSource ImageSource { get => (ImageSource)GetValue(ImageSourceProperty); set => SetValue(ImageSourceProperty, value); }
		public Style ItemStyle { get => (Style)GetValue(ItemStyleProperty); set => SetValue(ItemStyleProperty, value); }
		public string CategoryName { get => (string)GetValue(CategoryNameProperty); set => SetValue(CategoryNameProperty, value); }

		/// <summary>Clicks the item: raises ItemClick and runs its command, as a click on one of its links does.</summary>
		public void PerformClick() { PerformClick(null); }
		protected internal void PerformClick(BarItemLink link) {
			ItemClick?.Invoke(this, new ItemClickEventArgs(this, link));
			Click?.Invoke(this, new RoutedEventArgs());
			if (Command != null && Command.CanExecute(CommandParameter)) Command.Execute(CommandParameter);
		}
	}

	public class BarButtonItem : BarItem {
	}

	public class BarCheckItem : BarItem {
		public static readonly DependencyProperty IsCheckedProperty = DP.TwoWay<BarCheckItem, bool?>("IsChecked", false,
			(d, e) => ((BarCheckItem)d).CheckedChanged?.Invoke(d, new ItemClickEventArgs((BarItem)d, null)));
		public static readonly DependencyProperty GroupIndexProperty = DP.Reg<BarCheckItem, int>("GroupIndex");

		public event ItemClickEventHandler CheckedChanged;

		public bool? IsChecked { get => (bool?)GetValue(IsCheckedProperty); set => SetValue(IsCheckedProperty, value); }
		public int GroupIndex { get => (int)GetValue(GroupIndexProperty); set => SetValue(GroupIndexProperty, value); }
	}

	public class BarStaticItem : BarItem {
	}

	/// <summary>A sub-menu: holds its items and links.</summary>
	[ContentProperty("Items")]
	public class BarSubItem : BarItem {
		public ObservableCollection<object> Items { get; } = new ObservableCollection<object>();
		public ObservableCollection<object> ItemLinks { get; } = new ObservableCollection<object>();
	}

	public class BarEditItem : BarItem {
		public static readonly DependencyProperty EditValueProperty = DP.TwoWay<BarEditItem, object>("EditValue", null,
			(d, e) => ((BarEditItem)d).EditValueChanged?.Invoke(d, new RoutedEventArgs()));
		public static readonly DependencyProperty EditSettingsProperty = DP.Reg<BarEditItem, BaseEditSettings>("EditSettings");
		public static readonly DependencyProperty EditStyleProperty = DP.Reg<BarEditItem, Style>("EditStyle");
		public static readonly DependencyProperty EditWidthProperty = DP.Reg<BarEditItem, double>("EditWidth", double.NaN);

		public event RoutedEventHandler EditValueChanged;

		public object EditValue { get => GetValue(EditValueProperty); set => SetValue(EditValueProperty, value); }
		public BaseEditSettings EditSettings { get => (BaseEditSettings)GetValue(EditSettingsProperty); set => SetValue(EditSettingsProperty, value); }
		public Style EditStyle { get => (Style)GetValue(EditStyleProperty); set => SetValue(EditStyleProperty, value); }
		public double EditWidth { get => (double)GetValue(EditWidthProperty); set => SetValue(EditWidthProperty, value); }
	}
}
