// Stand-in for DevExpress (DevExpress.Xpf.Editors): the base of the list editors (combo box, lookup).
// As a plain WPF selector does, it keeps the selected item, its index and the edit value (the value member of the item) in step.
using System.Collections;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using DevExpress.Data.Filtering;

namespace DevExpress.Xpf.Editors {
	public class LookUpEditBase : PopupBaseEdit {
		public static readonly DependencyProperty ItemsSourceProperty = DP.Reg<LookUpEditBase, object>("ItemsSource");
		public static readonly DependencyProperty DisplayMemberProperty = DP.Reg<LookUpEditBase, string>("DisplayMember");
		public static readonly DependencyProperty ValueMemberProperty = DP.Reg<LookUpEditBase, string>("ValueMember");
		public static readonly DependencyProperty SelectedIndexProperty = DP.TwoWay<LookUpEditBase, int>("SelectedIndex", -1,
			(d, e) => ((LookUpEditBase)d).OnSelectedIndexChanged((int)e.NewValue));
		public static readonly DependencyProperty SelectedItemProperty = DP.TwoWay<LookUpEditBase, object>("SelectedItem", null,
			(d, e) => ((LookUpEditBase)d).OnSelectedItemChanged(e.NewValue));
		public static readonly DependencyProperty AutoCompleteProperty = DP.Reg<LookUpEditBase, bool>("AutoComplete");
		public static readonly DependencyProperty ImmediatePopupProperty = DP.Reg<LookUpEditBase, bool>("ImmediatePopup");
		public static readonly DependencyProperty IncrementalFilteringProperty = DP.Reg<LookUpEditBase, bool?>("IncrementalFiltering");
		public static readonly DependencyProperty FilterConditionProperty = DP.Reg<LookUpEditBase, FilterCondition?>("FilterCondition");
		public static readonly DependencyProperty SeparatorStringProperty = DP.Reg<LookUpEditBase, string>("SeparatorString");
		public static readonly DependencyProperty ShowCustomItemsProperty = DP.Reg<LookUpEditBase, bool?>("ShowCustomItems");

		public event RoutedEventHandler SelectedIndexChanged;

		readonly ArrayList items = new ArrayList();
		public ArrayList Items => items;

		public object ItemsSource { get => GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
		public string DisplayMember { get => (string)GetValue(DisplayMemberProperty); set => SetValue(DisplayMemberProperty, value); }
		public string ValueMember { get => (string)GetValue(ValueMemberProperty); set => SetValue(ValueMemberProperty, value); }
		public int SelectedIndex { get => (int)GetValue(SelectedIndexProperty); set => SetValue(SelectedIndexProperty, value); }
		public object SelectedItem { get => GetValue(SelectedItemProperty); set => SetValue(SelectedItemProperty, value); }
		/// <summary>The items chosen: the selected item alone, as a single-choice editor has it.</summary>
		public IList SelectedItems => SelectedItem == null ? new ArrayList() : new ArrayList { SelectedItem };
		public bool AutoComplete { get => (bool)GetValue(AutoCompleteProperty); set => SetValue(AutoCompleteProperty, value); }
		public bool ImmediatePopup { get => (bool)GetValue(ImmediatePopupProperty); set => SetValue(ImmediatePopupProperty, value); }
		public bool? IncrementalFiltering { get => (bool?)GetValue(IncrementalFilteringProperty); set => SetValue(IncrementalFilteringProperty, value); }
		public FilterCondition? FilterCondition { get => (FilterCondition?)GetValue(FilterConditionProperty); set => SetValue(FilterConditionProperty, value); }
		public string SeparatorString { get => (string)GetValue(SeparatorStringProperty); set => SetValue(SeparatorStringProperty, value); }
		public bool? ShowCustomItems { get => (bool?)GetValue(ShowCustomItemsProperty); set => SetValue(ShowCustomItemsProperty, value); }

		/// <summary>The items shown: those of ItemsSource, else those added to Items.</summary>
		protected IList ListItems {
			get {
				object source = ItemsSource;
				if (source is IListSource listSource) source = listSource.GetList();
				if (source is IList list) return list;
				if (source is IEnumerable enumerable) { var copy = new ArrayList(); foreach (object item in enumerable) copy.Add(item); return copy; }
				return items;
			}
		}

		public object GetValueMember(object item) { return MemberValue(item, ValueMember); }
		public object GetDisplayMember(object item) { return MemberValue(item, DisplayMember); }

		static object MemberValue(object item, string member) {
			if (item == null || string.IsNullOrEmpty(member)) return item;
			PropertyDescriptor property = TypeDescriptor.GetProperties(item).Find(member, true);
			return property == null ? item : property.GetValue(item);
		}

		bool syncing;
		void OnSelectedIndexChanged(int index) {
			if (!syncing) {
				IList list = ListItems;
				syncing = true;
				SelectedItem = index >= 0 && index < list.Count ? list[index] : null;
				EditValue = GetValueMember(SelectedItem);
				syncing = false;
			}
			SelectedIndexChanged?.Invoke(this, new RoutedEventArgs());
		}
		void OnSelectedItemChanged(object item) {
			if (syncing) return;
			syncing = true;
			SelectedIndex = item == null ? -1 : ListItems.IndexOf(item);
			EditValue = GetValueMember(item);
			syncing = false;
			SelectedIndexChanged?.Invoke(this, new RoutedEventArgs());
		}
		protected override void OnEditValueChanged(object oldValue, object newValue) {
			if (!syncing) {
				IList list = ListItems;
				int index = -1;
				for (int i = 0; i < list.Count; i++) if (Equals(GetValueMember(list[i]), newValue)) { index = i; break; }
				syncing = true;
				SelectedIndex = index;
				SelectedItem = index < 0 ? null : list[index];
				syncing = false;
			}
			base.OnEditValueChanged(oldValue, newValue);
		}
	}

	[System.Windows.Markup.ContentProperty("Items")]
	public partial class ComboBoxEdit : LookUpEditBase {
		public static readonly DependencyProperty FreeFormInputProperty = DP.Reg<ComboBoxEdit, bool>("FreeFormInput");
		public bool FreeFormInput { get => (bool)GetValue(FreeFormInputProperty); set => SetValue(FreeFormInputProperty, value); }
	}

	public class ListBoxEditItem : ListBoxItem {
	}

	public class ComboBoxEditItem : ListBoxEditItem {
	}
}
