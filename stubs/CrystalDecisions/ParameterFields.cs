// Stand-in for Crystal Reports' parameter fields (CrystalDecisions.Shared; a report engine, not rebuilt).
using System;
using System.Collections.Generic;

namespace CrystalDecisions.Shared {
	public enum ParameterValueKind { NumberParameter, StringParameter, DateParameter }

	public class ParameterField {
		public ParameterField() {
			Name = string.Empty;
			PromptText = string.Empty;
			ParameterValueType = ParameterValueKind.StringParameter;
		}
		public string Name { get; set; }
		public string PromptText { get; set; }
		public ParameterValueKind ParameterValueType { get; set; }
		internal object CurrentValue { get; set; }
	}

	public class ParameterFields : List<ParameterField> {
		// The field of that name, or null.
		public ParameterField this[string fieldName] {
			get { return Find(o => string.Equals(o.Name, fieldName, StringComparison.OrdinalIgnoreCase)); }
		}
	}
}
