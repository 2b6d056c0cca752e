// Stand-in for the partner's adapter to the iManage WorkSite document server (PbsKeyhouseIntegration):
// the called members only, working on the local folder store of WorksiteStore. There is no sign-in
// service: Connect takes the user it is given (or the Windows user) and checks no password.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using PbsKeyhouseIntegration.Domain;

namespace PbsKeyhouseIntegration {
	public class WorksiteAdapter {
		private WorksiteStore moStore;
		private string msUser;

		public WorksiteAdapter() {
			MaxRowsForSearch = 500;
			MaxRowsNonSearch = 500;
		}

		// Most documents a search by client and matter returns.
		public int MaxRowsForSearch { get; set; }
		// Most documents a folder listing returns.
		public int MaxRowsNonSearch { get; set; }

		// Integrated security: the session runs as the Windows user.
		public void Connect(string server) {
			Connect(server, Environment.UserName, null);
		}

		public void Connect(string server, string user, string password) {
			if (string.IsNullOrEmpty(user)) throw new ArgumentException("No user given.", "user");
			moStore = new WorksiteStore(server);
			msUser = user;
		}

		public void Disconnect() {
			moStore = null;
			msUser = null;
		}

		public string ImportDocument(ImportDocumentInput input) {
			WorksiteStore oStore = Store();
			List<KeyValuePair<string, string>> oAttributes = new List<KeyValuePair<string, string>>();
			if (input.ProfileAttributes != null)
				foreach (KeyValuePair<ProfileAttribute, string> oItem in input.ProfileAttributes)
					oAttributes.Add(new KeyValuePair<string, string>(ProfileDataItems.StoredName(oItem.Key), oItem.Value));
			return oStore.Import(input.FilePath, input.DatabaseName, input.DestinationFolderPath, oAttributes).ToString(CultureInfo.InvariantCulture);
		}

		// Copies the latest (else the first) version into the folder given, over an older copy.
		public GetCopyOutput GetCopy(GetCopyInput input) {
			StoredDocument oDoc = Store().Find(input.DocumentId);
			if (string.IsNullOrEmpty(input.Path) || !Directory.Exists(input.Path)) throw new DirectoryNotFoundException("The folder '" + input.Path + "' was not found.");
			string sVersion = oDoc.VersionFile(input.LatestVersion);
			string sCopy = Path.Combine(input.Path, CopyName(oDoc, sVersion));
			File.Copy(sVersion, sCopy, true);
			GetCopyOutput oOutput = new GetCopyOutput();
			oOutput.FilePath = sCopy;
			return oOutput;
		}

		// Checks the document out to this user's check-out folder in the store. A document checked
		// out to someone else is refused; one already checked out to this user keeps its file.
		public CheckOutDocumentOutput CheckOutDocument(CheckOutDocumentInput input) {
			WorksiteStore oStore = Store();
			StoredDocument oDoc = oStore.Find(input.DocumentId);
			if (oDoc.CheckedOutBy.Length > 0 && !string.Equals(oDoc.CheckedOutBy, msUser, StringComparison.OrdinalIgnoreCase))
				throw new InvalidOperationException("Document " + oDoc.Id + " is checked out to " + oDoc.CheckedOutBy + ".");
			if (oDoc.CheckedOutBy.Length == 0 || !File.Exists(oDoc.CheckedOutPath)) {
				string sUserFolder = msUser;
				foreach (char c in Path.GetInvalidFileNameChars()) sUserFolder = sUserFolder.Replace(c, '_');
				string sFolder = Path.Combine(Path.Combine(oStore.ServerFolder, "CheckedOut"), sUserFolder);
				Directory.CreateDirectory(sFolder);
				string sVersion = oDoc.VersionFile(input.LatestVersion);
				string sPath = Path.Combine(sFolder, CopyName(oDoc, sVersion));
				File.Copy(sVersion, sPath, true);
				oDoc.CheckedOutBy = msUser;
				oDoc.CheckedOutPath = sPath;
				oStore.Save(oDoc);
			}
			CheckOutDocumentOutput oOutput = new CheckOutDocumentOutput();
			oOutput.FilePath = oDoc.CheckedOutPath;
			return oOutput;
		}

		public Documents SearchDocumentsByClientAndMatter(SearchDocumentsByClientAndMatterInput input) {
			return Search(input.Database, input.ClientId, input.MatterId, null, false, MaxRowsForSearch);
		}

		// Documents filed in the folder of the client and matter (and its subfolders when recursive).
		public Documents SearchDocumentsByFolder(SearchDocumentsByFolderInput input) {
			return Search(input.Database, input.ClientId, input.MatterId, WorksiteStore.NormaliseFolder(input.FolderPath), input.RecursiveSearch, MaxRowsNonSearch);
		}

		private Documents Search(string database, string client, string matter, string folder, bool recursive, int maxRows) {
			Documents oFound = new Documents();
			foreach (StoredDocument oDoc in Store().All()) {
				if (oFound.Count >= maxRows) break;
				if (!string.IsNullOrEmpty(database) && !Same(oDoc.Database, database)) continue;
				if (!Same(oDoc.Attribute("Client"), client) || !Same(oDoc.Attribute("Matter"), matter)) continue;
				if (folder != null && !Same(oDoc.FolderPath, folder)
					&& !(recursive && oDoc.FolderPath.StartsWith(folder + "\\", StringComparison.OrdinalIgnoreCase))) continue;
				oFound.Add(ToDocument(oDoc));
			}
			return oFound;
		}

		private static Document ToDocument(StoredDocument doc) {
			Document oDocument = new Document();
			oDocument.Id = doc.Id;
			oDocument.Description = doc.Attribute("Description");
			oDocument.TypeId = doc.Attribute("TypeId");
			oDocument.ClassId = doc.Attribute("ClassId");
			oDocument.Custom13 = doc.Attribute("Custom13");
			oDocument.Custom14 = doc.Attribute("Custom14");
			oDocument.Custom15 = doc.Attribute("Custom15");
			DateTime dSent;
			if (DateTime.TryParse(doc.Attribute("Custom21"), CultureInfo.InvariantCulture, DateTimeStyles.None, out dSent)) oDocument.Custom21 = dSent;
			oDocument.FileModifyDate = File.GetLastWriteTime(doc.VersionFile(true));
			return oDocument;
		}

		// A copy is named by document and version number: 1234_1.docx.
		private static string CopyName(StoredDocument doc, string versionFile) {
			return doc.Id.ToString(CultureInfo.InvariantCulture) + "_" + doc.VersionNumber(versionFile).ToString(CultureInfo.InvariantCulture) + Path.GetExtension(versionFile);
		}

		private static bool Same(string a, string b) {
			return string.Equals((a ?? string.Empty).Trim(), (b ?? string.Empty).Trim(), StringComparison.OrdinalIgnoreCase);
		}

		private WorksiteStore Store() {
			if (moStore == null) throw new InvalidOperationException("Not connected to a document server.");
			return moStore;
		}
	}
}
