// Stand-in for the adapter's profile attributes (the partner's iManage WorkSite adapter): the fields
// a document is filed with. The second names are the ones 019 uses for the same fields as 013.
using System.Collections;
using System.Collections.Generic;

namespace PbsKeyhouseIntegration.Domain {
	public enum ProfileAttribute {
		TypeId,
		ClassId,
		SubClassId,
		Author,
		Operator,
		Comment,
		CustomText5,
		CustomText6,
		DocType = TypeId,
		Class = ClassId,
		SubClass = SubClassId,
		Typist = Operator,
		Description = Comment,
		Client = CustomText5,
		Matter = CustomText6
	}

	// The attributes to file a document with, in the order they were added; a second value for the
	// same attribute replaces the first.
	public class ProfileDataItems : IEnumerable<KeyValuePair<ProfileAttribute, string>> {
		private readonly List<KeyValuePair<ProfileAttribute, string>> moItems = new List<KeyValuePair<ProfileAttribute, string>>();

		public void Add(ProfileAttribute attribute, string value) {
			int nIndex = moItems.FindIndex(o => o.Key == attribute);
			KeyValuePair<ProfileAttribute, string> oItem = new KeyValuePair<ProfileAttribute, string>(attribute, value ?? string.Empty);
			if (nIndex < 0) moItems.Add(oItem); else moItems[nIndex] = oItem;
		}

		public int Count { get { return moItems.Count; } }

		public IEnumerator<KeyValuePair<ProfileAttribute, string>> GetEnumerator() { return moItems.GetEnumerator(); }
		IEnumerator IEnumerable.GetEnumerator() { return moItems.GetEnumerator(); }

		// The name an attribute is stored under in a profile file (one name for both spellings).
		internal static string StoredName(ProfileAttribute attribute) {
			switch ((int)attribute) {
				case (int)ProfileAttribute.TypeId: return "TypeId";
				case (int)ProfileAttribute.ClassId: return "ClassId";
				case (int)ProfileAttribute.SubClassId: return "SubClassId";
				case (int)ProfileAttribute.Author: return "Author";
				case (int)ProfileAttribute.Operator: return "Operator";
				case (int)ProfileAttribute.Comment: return "Description";
				case (int)ProfileAttribute.CustomText5: return "Client";
				default: return "Matter";
			}
		}
	}
}
