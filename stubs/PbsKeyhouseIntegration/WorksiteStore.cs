// Stand-in for the iManage WorkSite document server behind the partner's adapter: a local folder
// store. Its root is the environment variable WORKSITE_STORE, else the application setting
// "WorksiteStore", else %LOCALAPPDATA%\WorksiteStore. Under the root each server has a folder with
// nextid.txt (the last document number given) and one folder per document number holding
// profile.xml (database, folder, profile attributes, versions, check-out) and one file per version.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Threading;
using System.Xml;

namespace PbsKeyhouseIntegration {
	internal class StoredDocument {
		internal int Id;
		internal string Folder;
		internal string Database = string.Empty;
		internal string FolderPath = string.Empty;
		internal readonly List<KeyValuePair<string, string>> Attributes = new List<KeyValuePair<string, string>>();
		internal readonly SortedDictionary<int, string> Versions = new SortedDictionary<int, string>();
		internal string CheckedOutBy = string.Empty;
		internal string CheckedOutPath = string.Empty;

		internal string Attribute(string name) {
			foreach (KeyValuePair<string, string> oItem in Attributes)
				if (string.Equals(oItem.Key, name, StringComparison.OrdinalIgnoreCase)) return oItem.Value;
			return string.Empty;
		}

		internal string VersionFile(bool latest) {
			int nVersion = 0;
			foreach (int n in Versions.Keys) {
				nVersion = n;
				if (!latest) break;
			}
			if (nVersion == 0) throw new InvalidOperationException("Document " + Id + " has no version.");
			return Path.Combine(Folder, Versions[nVersion]);
		}

		internal int VersionNumber(string versionFile) {
			foreach (KeyValuePair<int, string> oVersion in Versions)
				if (string.Equals(Path.Combine(Folder, oVersion.Value), versionFile, StringComparison.OrdinalIgnoreCase)) return oVersion.Key;
			return 0;
		}
	}

	internal class WorksiteStore {
		private const string ProfileFile = "profile.xml";

		internal WorksiteStore(string server) {
			if (string.IsNullOrEmpty(server)) throw new ArgumentException("No document server named.", "server");
			string sName = server;
			foreach (char c in Path.GetInvalidFileNameChars()) sName = sName.Replace(c, '_');
			ServerFolder = Path.Combine(StoreRoot(), sName);
			Directory.CreateDirectory(ServerFolder);
		}

		internal string ServerFolder { get; private set; }

		internal static string StoreRoot() {
			string sRoot = Environment.GetEnvironmentVariable("WORKSITE_STORE");
			if (string.IsNullOrEmpty(sRoot)) sRoot = ConfigurationManager.AppSettings["WorksiteStore"];
			if (string.IsNullOrEmpty(sRoot)) {
				string sData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
				if (string.IsNullOrEmpty(sData)) sData = Path.GetTempPath();
				sRoot = Path.Combine(sData, "WorksiteStore");
			}
			return sRoot;
		}

		// Files a copy of the file as version 1 of a new document and returns its number.
		internal int Import(string filePath, string database, string folderPath, IEnumerable<KeyValuePair<string, string>> attributes) {
			if (string.IsNullOrEmpty(filePath) || !File.Exists(filePath)) throw new FileNotFoundException("The file to import was not found.", filePath);
			StoredDocument oDoc = new StoredDocument();
			oDoc.Id = NextId();
			oDoc.Folder = Path.Combine(ServerFolder, oDoc.Id.ToString(CultureInfo.InvariantCulture));
			oDoc.Database = database ?? string.Empty;
			oDoc.FolderPath = NormaliseFolder(folderPath);
			oDoc.Attributes.AddRange(attributes);
			oDoc.Versions.Add(1, "1" + Path.GetExtension(filePath));
			Directory.CreateDirectory(oDoc.Folder);
			File.Copy(filePath, Path.Combine(oDoc.Folder, oDoc.Versions[1]), true);
			Save(oDoc);
			return oDoc.Id;
		}

		internal StoredDocument Find(string documentId) {
			int nId;
			if (!int.TryParse((documentId ?? string.Empty).Trim(), NumberStyles.None, CultureInfo.InvariantCulture, out nId))
				throw new ArgumentException("'" + documentId + "' is no document number.", "documentId");
			string sFolder = Path.Combine(ServerFolder, nId.ToString(CultureInfo.InvariantCulture));
			if (!File.Exists(Path.Combine(sFolder, ProfileFile))) throw new FileNotFoundException("Document " + nId + " is not in the store.");
			return Load(sFolder);
		}

		internal List<StoredDocument> All() {
			List<StoredDocument> oDocs = new List<StoredDocument>();
			foreach (string sFolder in Directory.GetDirectories(ServerFolder)) {
				int nId;
				if (!int.TryParse(Path.GetFileName(sFolder), NumberStyles.None, CultureInfo.InvariantCulture, out nId)) continue;
				if (!File.Exists(Path.Combine(sFolder, ProfileFile))) continue;
				oDocs.Add(Load(sFolder));
			}
			oDocs.Sort((a, b) => a.Id.CompareTo(b.Id));
			return oDocs;
		}

		internal static string NormaliseFolder(string folderPath) {
			string sFolder = (folderPath ?? string.Empty).Trim().TrimEnd('\\');
			if (sFolder.Length > 0 && !sFolder.StartsWith("\\", StringComparison.Ordinal)) sFolder = "\\" + sFolder;
			return sFolder;
		}

		internal void Save(StoredDocument doc) {
			XmlDocument oXml = new XmlDocument();
			XmlElement oRoot = oXml.CreateElement("Document");
			oXml.AppendChild(oRoot);
			oRoot.SetAttribute("id", doc.Id.ToString(CultureInfo.InvariantCulture));
			oRoot.SetAttribute("database", doc.Database);
			oRoot.SetAttribute("folder", doc.FolderPath);
			oRoot.SetAttribute("checkedoutby", doc.CheckedOutBy);
			oRoot.SetAttribute("checkedoutpath", doc.CheckedOutPath);
			foreach (KeyValuePair<string, string> oItem in doc.Attributes) {
				XmlElement oAttribute = oXml.CreateElement("Attribute");
				oAttribute.SetAttribute("name", oItem.Key);
				oAttribute.InnerText = oItem.Value;
				oRoot.AppendChild(oAttribute);
			}
			foreach (KeyValuePair<int, string> oVersion in doc.Versions) {
				XmlElement oElement = oXml.CreateElement("Version");
				oElement.SetAttribute("number", oVersion.Key.ToString(CultureInfo.InvariantCulture));
				oElement.SetAttribute("file", oVersion.Value);
				oRoot.AppendChild(oElement);
			}
			oXml.Save(Path.Combine(doc.Folder, ProfileFile));
		}

		private static StoredDocument Load(string folder) {
			XmlDocument oXml = new XmlDocument();
			oXml.XmlResolver = null;
			oXml.Load(Path.Combine(folder, ProfileFile));
			XmlElement oRoot = oXml.DocumentElement;
			StoredDocument oDoc = new StoredDocument();
			oDoc.Folder = folder;
			oDoc.Id = int.Parse(oRoot.GetAttribute("id"), CultureInfo.InvariantCulture);
			oDoc.Database = oRoot.GetAttribute("database");
			oDoc.FolderPath = oRoot.GetAttribute("folder");
			oDoc.CheckedOutBy = oRoot.GetAttribute("checkedoutby");
			oDoc.CheckedOutPath = oRoot.GetAttribute("checkedoutpath");
			foreach (XmlElement oAttribute in oRoot.SelectNodes("Attribute"))
				oDoc.Attributes.Add(new KeyValuePair<string, string>(oAttribute.GetAttribute("name"), oAttribute.InnerText));
			foreach (XmlElement oVersion in oRoot.SelectNodes("Version"))
				oDoc.Versions[int.Parse(oVersion.GetAttribute("number"), CultureInfo.InvariantCulture)] = oVersion.GetAttribute("file");
			return oDoc;
		}

		// Takes the next document number; the counter file is held open alone while it is moved on,
		// so programs filing at the same time get different numbers.
		private int NextId() {
			string sCounter = Path.Combine(ServerFolder, "nextid.txt");
			for (int nTry = 0; ; nTry++) {
				try {
					using (FileStream oFS = new FileStream(sCounter, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)) {
						StreamReader oReader = new StreamReader(oFS);
						int nLast;
						int.TryParse(oReader.ReadToEnd().Trim(), NumberStyles.None, CultureInfo.InvariantCulture, out nLast);
						int nId = nLast + 1;
						while (Directory.Exists(Path.Combine(ServerFolder, nId.ToString(CultureInfo.InvariantCulture)))) nId++;
						oFS.SetLength(0);
						StreamWriter oWriter = new StreamWriter(oFS);
						oWriter.Write(nId.ToString(CultureInfo.InvariantCulture));
						oWriter.Flush();
						return nId;
					}
				} catch (IOException) {
					if (nTry >= 50) throw;
					Thread.Sleep(100);
				}
			}
		}
	}
}
