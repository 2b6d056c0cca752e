// Stand-in for Crystal Reports' ReportDocument (CrystalDecisions.CrystalReports.Engine; a report
// engine and renderer, not rebuilt): it loads a report file, takes parameter values and a database
// logon, and refuses to export, as there is no engine here to read or render the report.
using System;
using System.IO;
using CrystalDecisions.Shared;

namespace CrystalDecisions.CrystalReports.Engine {
	public class ReportDocument : IDisposable {
		private string msFileName;

		public ReportDocument() {
			ParameterFields = new ParameterFields();
			ExportOptions = new ExportOptions();
		}

		// The report's parameters. No engine reads the report's own definitions, so the list holds
		// the parameters that values were set for.
		public ParameterFields ParameterFields { get; private set; }

		public ExportOptions ExportOptions { get; private set; }

		internal string LogonUser { get; private set; }
		internal string LogonServer { get; private set; }
		internal string LogonDatabase { get; private set; }

		public void Load(string filename) {
			if (string.IsNullOrEmpty(filename) || !File.Exists(filename)) throw new FileNotFoundException("Report file not found.", filename);
			msFileName = filename;
			ParameterFields = new ParameterFields();
		}

		public void SetParameterValue(string name, object val) {
			Loaded();
			ParameterField oField = ParameterFields[name];
			if (oField == null) {
				oField = new ParameterField();
				oField.Name = name;
				ParameterFields.Add(oField);
			}
			oField.CurrentValue = val;
		}

		public void SetDatabaseLogon(string user, string password, string server, string database) {
			Loaded();
			LogonUser = user;
			LogonServer = server;
			LogonDatabase = database;
		}

		public void Export() {
			Loaded();
			DiskFileDestinationOptions oDisk = ExportOptions.DestinationOptions as DiskFileDestinationOptions;
			if (ExportOptions.ExportDestinationType != ExportDestinationType.DiskFile || oDisk == null || string.IsNullOrEmpty(oDisk.DiskFileName))
				throw new InvalidOperationException("No disk file to export to.");
			ExportToDisk(ExportOptions.ExportFormatType, oDisk.DiskFileName);
		}

		public void ExportToDisk(ExportFormatType formatType, string fileName) {
			Loaded();
			throw new NotSupportedException("Exporting " + Path.GetFileName(msFileName) + " needs the report engine, which this stand-in does not hold.");
		}

		public void Close() { msFileName = null; }

		public void Dispose() { Close(); }

		private void Loaded() {
			if (msFileName == null) throw new InvalidOperationException("No report is loaded.");
		}
	}
}
