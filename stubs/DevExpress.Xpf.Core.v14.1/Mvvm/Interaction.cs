// Stand-in for DevExpress (DevExpress.Mvvm.UI.Interactivity): behaviors attached to an element through Interaction.Behaviors.
// A behavior added to an element's collection is attached to that element, as the library does.
using System;
using System.Collections.ObjectModel;
using System.Windows;

namespace DevExpress.Mvvm.UI.Interactivity {
	public abstract class Behavior : Freezable {
		protected Behavior(Type type) { AssociatedType = type; }
		protected Type AssociatedType { get; }
		public DependencyObject AssociatedObject { get; private set; }
		public bool IsAttached => AssociatedObject != null;

		public void Attach(DependencyObject obj) { AssociatedObject = obj; OnAttached(); }
		public void Detach() { OnDetaching(); AssociatedObject = null; }
		protected virtual void OnAttached() { }
		protected virtual void OnDetaching() { }
		protected override Freezable CreateInstanceCore() { return (Freezable)Activator.CreateInstance(GetType()); }
	}

	public abstract class Behavior<T> : Behavior where T : DependencyObject {
		protected Behavior() : base(typeof(T)) { }
		public new T AssociatedObject => (T)base.AssociatedObject;
	}

	public class BehaviorCollection : ObservableCollection<Behavior> {
		readonly DependencyObject owner;
		public BehaviorCollection(DependencyObject owner) { this.owner = owner; }
		protected override void InsertItem(int index, Behavior item) { base.InsertItem(index, item); item.Attach(owner); }
		protected override void RemoveItem(int index) { this[index].Detach(); base.RemoveItem(index); }
	}

	public static class Interaction {
		static readonly DependencyPropertyKey BehaviorsPropertyKey = DependencyProperty.RegisterAttachedReadOnly("BehaviorsInternal",
			typeof(BehaviorCollection), typeof(Interaction), new PropertyMetadata(null));
		public static readonly DependencyProperty BehaviorsProperty = BehaviorsPropertyKey.DependencyProperty;

		public static BehaviorCollection GetBehaviors(DependencyObject d) {
			var behaviors = (BehaviorCollection)d.GetValue(BehaviorsProperty);
			if (behaviors == null) { behaviors = new BehaviorCollection(d); d.SetValue(BehaviorsPropertyKey, behaviors); }
			return behaviors;
		}
	}
}
