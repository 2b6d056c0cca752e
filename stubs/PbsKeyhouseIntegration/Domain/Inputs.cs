// Stand-in for the adapter's request types (the partner's iManage WorkSite adapter).
namespace PbsKeyhouseIntegration.Domain {
	public class GetCopyInput {
		public string DocumentId { get; set; }
		public bool LatestVersion { get; set; }
		// The folder the copy is written to.
		public string Path { get; set; }
	}

	public class CheckOutDocumentInput {
		public string DocumentId { get; set; }
		public bool IntegratedCheckout { get; set; }
		public bool LatestVersion { get; set; }
	}

	public class ImportDocumentInput {
		public string DatabaseName { get; set; }
		public string FilePath { get; set; }
		public ProfileDataItems ProfileAttributes { get; set; }
		public string DestinationFolderPath { get; set; }
		// The store has no profile dialog: the import files with the attributes given.
		public bool ShowFileSaveDialog { get; set; }
		public int WindowHandle { get; set; }
	}

	public class SearchDocumentsByClientAndMatterInput {
		public string Database { get; set; }
		public string ClientId { get; set; }
		public string MatterId { get; set; }
	}

	public class SearchDocumentsByFolderInput {
		public string Database { get; set; }
		public string ClientId { get; set; }
		public string MatterId { get; set; }
		public string FolderPath { get; set; }
		public bool RecursiveSearch { get; set; }
	}
}
