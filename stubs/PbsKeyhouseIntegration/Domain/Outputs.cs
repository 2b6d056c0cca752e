// Stand-in for the adapter's result types (the partner's iManage WorkSite adapter).
using System;
using System.Collections.Generic;

namespace PbsKeyhouseIntegration.Domain {
	public class GetCopyOutput {
		public string FilePath { get; internal set; }
	}

	public class CheckOutDocumentOutput {
		public string FilePath { get; internal set; }
	}

	// A filed document's profile as a search returns it.
	public class Document {
		public int Id { get; internal set; }
		public string Description { get; internal set; }
		public string TypeId { get; internal set; }
		public string ClassId { get; internal set; }
		public string Custom13 { get; internal set; }
		public string Custom14 { get; internal set; }
		public string Custom15 { get; internal set; }
		public DateTime? Custom21 { get; internal set; }
		public DateTime FileModifyDate { get; internal set; }
	}

	public class Documents : List<Document> { }
}
