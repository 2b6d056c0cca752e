/*
 * Converts office documents to DOCX or XLSX through Word and Excel COM automation, edits the
 * resulting Open XML package, and can write custom properties into an existing package.
 * ConvertDocument picks a converter from the file extension. Each converter first makes a scratch
 * folder with CreateTempPath and validates the source through ExtractFilePath, CheckTargetPath,
 * CheckOriginalFile and ExtractFileExtension. It then has Word or Excel save a scratch copy in the
 * new format, merges split text runs with MergeDocXRuns or MergeXlsXRuns, stamps the package with
 * SetEvlavelXML, and copies the result to the target folder. Later calls compare the stamp's
 * lastevlavelsave value with the file's last write time to skip files this code produced and that
 * have not changed since. Failures come back in a DocManagerResult whose CurrentAction names the
 * step reached, and each converter asks NetworkSecurity to delete its scratch folder before it
 * returns.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Xml;
using Word = Microsoft.Office.Interop.Word;
using Excel = Microsoft.Office.Interop.Excel;
using Ionic.Zip;
using KHNetworkSecurity;
using LanneVan;

namespace KHDocManager
{
    /// <summary>
    /// Every member is static, so the two token properties are shared by every caller in the
    /// process; the conversion methods keep their working state in locals and in the per-call
    /// scratch folder.
    /// </summary>
    public class DocManager
    {
        /// <summary>
        /// Backing value for BespokeStartToken. Because it is static, a value set by one caller is
        /// seen by every other caller, including callers on other threads.
        /// </summary>
        private static string _BespokeStartToken;

        private static string _BespokeEndToken;

        /// <summary>
        /// Plain accessor with no validation; null and empty strings are stored exactly as given.
        /// </summary>
        public static string BespokeStartToken
        {
            get
            {
                return _BespokeStartToken;
            }
            set
            {
                _BespokeStartToken = value;
            }
        }

        /// <summary>
        /// Pairs with BespokeStartToken and has the same static, unvalidated storage.
        /// </summary>
        public static string BespokeEndToken
        {
            get
            {
                return _BespokeEndToken;
            }
            set
            {
                _BespokeEndToken = value;
            }
        }

        /// <summary>
        /// The type is the text after the last dot anywhere in sOriginal, upper-cased, so
        /// "Notes.txt" goes to ConvertToDOCX and "data.csv" goes to ConvertToXLSX. The dot search
        /// covers the full path. A file without an extension inside a folder such as "old.files"
        /// therefore gets the type "FILES\NAME" and falls through to the no-converter result. A
        /// null sOriginal throws at the LastIndexOf call instead of producing a result.
        /// </summary>
        public static DocManagerResult ConvertDocument(string sOriginal, string sPath)
        {
            string sFileType = ((sOriginal.LastIndexOf(".") >= 0) ? sOriginal.Substring(sOriginal.LastIndexOf(".") + 1).ToUpper() : string.Empty);
            // These two case lists repeat the type checks inside ConvertToDOCX and ConvertToXLSX.
            // A type added here but not there is rejected by the converter with
            // NoConverterForThisType.
            switch (sFileType)
            {
                case "HTM":
                case "HTML":
                case "DOCX":
                case "DOC":
                case "RTF":
                case "TXT":
                case "WPS":
                case "ODT":
                    return ConvertToDOCX(sOriginal, sPath);
                case "XLS":
                case "XLSX":
                case "CSV":
                case "ODS":
                    return ConvertToXLSX(sOriginal, sPath);
            }
            // Reached only for an unknown or empty type. No scratch folder exists yet, so there is
            // nothing to clean up.
            DocManagerResult docManagerResult = new DocManagerResult();
            docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.NoConverterForThisType;
            docManagerResult.DocManagerException = new Exception("There is no converter for this type of document");
            docManagerResult.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo;
            // The message changes for an empty type, which happens when sOriginal contains no dot
            // at all.
            docManagerResult.DocManagerAdditionalOutput = ((Operators.CompareString(sFileType, string.Empty, TextCompare: false) != 0) ? ("Cannot convert document " + sOriginal + " of type \"" + sFileType + "\"") : ("Cannot convert document " + sOriginal + ". It contains no extension so we cannot establish its type"));
            return docManagerResult;
        }

        /// <summary>
        /// Produces &lt;name&gt;.docx in sPath by having Word open a scratch copy and save it in
        /// its default format, then editing the package. An empty sPath means the source's own
        /// folder. A DOCX source with a recent evlavel stamp is reported as already done, or only
        /// copied, without starting Word. After the type check everything sits inside one
        /// try/finally, so the early returns inside it still close any open document and remove the
        /// scratch folder.
        /// </summary>
        public static DocManagerResult ConvertToDOCX(string sOriginal, string sPath)
        {
            // Set only when the main conversion path creates the Word instance itself. The finally
            // block uses it to choose between Quit plus FinalReleaseComObject and a plain
            // ReleaseComObject.
            bool bWordStarted = false;
            // Plays the same role as bWordStarted, but for the separate Word instance used only to
            // resave a .docx that does not open as a zip.
            bool bResaveWordStarted = false;
            DocManagerResult docManagerResult = new DocManagerResult();
            Word.Application application = null;
            Word.Document document = null;
            // The scratch folder is created before any validation. Every later failure therefore
            // has to remove it, and the helper methods below do that themselves before they return
            // false.
            DocManagerResult oTempPathResult = CreateTempPath();
            if (oTempPathResult.DocManagerException != null)
            {
                return oTempPathResult;
            }
            string sTempFolder = oTempPathResult.Output;
            oTempPathResult = null;
            // CurrentAction is updated before each step, so a returned failure shows how far the
            // conversion got.
            docManagerResult.CurrentAction = "Extract File Name";
            string sFileName = string.Empty;
            string sFilePath = string.Empty;
            // ExtractFilePath fills sFileName and sFilePath; sFilePath is used only as the default
            // target folder in CheckTargetPath.
            if (!ExtractFilePath(sOriginal, sTempFolder, docManagerResult, ref sFileName, ref sFilePath))
            {
                return docManagerResult;
            }
            docManagerResult.CurrentAction = "Check target path";
            // sPath is passed by ref and may be replaced with the source folder, so every later
            // Path.Combine(sPath, …) uses the resolved folder.
            if (!CheckTargetPath(docManagerResult, sTempFolder, sFilePath, ref sPath))
            {
                return docManagerResult;
            }
            docManagerResult.CurrentAction = "Check original file";
            // Fails when NetworkSecurity.FileGetAttributes throws for sOriginal, and the failure
            // is reported as a FileAccessError.
            if (!CheckOriginalFile(sOriginal, docManagerResult, sTempFolder))
            {
                return docManagerResult;
            }
            docManagerResult.CurrentAction = "Extract File Extension";
            string sFileExtension = string.Empty;
            // The extension comes from sOriginal, not sFileName, so a dot in a folder name can end
            // up in it. A source path with no dot at all gives an empty type, which the switch
            // below rejects.
            if (!ExtractFileExtension(sOriginal, sTempFolder, sFileName, docManagerResult, ref sFileExtension))
            {
                return docManagerResult;
            }
            string sFileType = sFileExtension.ToUpper();
            docManagerResult.CurrentAction = "Check file type";
            // Repeats ConvertDocument's list because this method is public and can be called
            // directly with any file.
            switch (sFileType)
            {
                case "HTM":
                case "HTML":
                case "DOCX":
                case "DOC":
                case "RTF":
                case "TXT":
                case "WPS":
                case "ODT":
                    break;
                default:
                    docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.NoConverterForThisType;
                    docManagerResult.DocManagerException = new Exception("Cannot convert a document of type " + sFileType + " to DOCX");
                    // This check runs before the try/finally, so the scratch folder has to be
                    // removed here explicitly.
                    try
                    {
                        if (NetworkSecurity.DirectoryExists(sTempFolder))
                        {
                            NetworkSecurity.DirectoryDelete(sTempFolder, true);
                        }
                    }
                    catch (Exception)
                    {
                    }
                    return docManagerResult;
            }
            string sTargetFile = string.Empty;
            docManagerResult.CurrentAction = "Check if already DOCX";
            // From here on a return still reaches the finally block, which closes Word objects and
            // removes the scratch folder.
            try
            {
                if (Operators.CompareString(sFileType, "DOCX", TextCompare: false) == 0)
                {
                    // For a DOCX the target keeps the source file name: C:\in\a.docx with sPath
                    // C:\out gives C:\out\a.docx.
                    sTargetFile = Path.Combine(sPath, sFileName);
                    // A .docx that does not open as a zip, such as a binary document with a .docx
                    // name, is opened by Word and saved in place in Word's default format before
                    // the stamp check. This step overwrites the source file itself, not a scratch
                    // copy.
                    if (!Conversions.ToBoolean(IsValidZip(sOriginal)))
                    {
                        Exception oResaveWordError = null;
                        try
                        {
                            // Word is found by trying a running instance, then GetObject, then a
                            // new instance. bResaveWordStarted is set only for a new instance, so
                            // Quit is called only on an instance this code started. A shared
                            // instance is only released.
                            application = Marshal.GetActiveObject("Word.Application") as Word.Application;
                            // Setting the error back to null when an instance is found means that
                            // only a failure of every lookup step leaves an error to report.
                            if (application != null)
                            {
                                oResaveWordError = null;
                            }
                        }
                        catch (Exception ex)
                        {
                            application = null;
                            oResaveWordError = ex;
                        }
                        if (application == null)
                        {
                            try
                            {
                                application = Interaction.GetObject("", "Word.Application") as Word.Application;
                                if (application != null)
                                {
                                    oResaveWordError = null;
                                }
                            }
                            catch (Exception ex)
                            {
                                if (oResaveWordError == null)
                                {
                                    oResaveWordError = ex;
                                }
                                application = null;
                            }
                        }
                        if (application == null)
                        {
                            try
                            {
                                application = (Word.Application)Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid("000209FF-0000-0000-C000-000000000046")));
                                if (application != null)
                                {
                                    oResaveWordError = null;
                                    bResaveWordStarted = true;
                                }
                            }
                            catch (Exception ex)
                            {
                                oResaveWordError = ex;
                            }
                        }
                        // When no lookup step produced an instance, the last recorded exception is
                        // reported as MicrosoftApplicationError.
                        if (oResaveWordError != null)
                        {
                            if (application != null)
                            {
                                if (bResaveWordStarted)
                                {
                                    try
                                    {
                                        object SaveChanges = Word.WdSaveOptions.wdDoNotSaveChanges;
                                        object OriginalFormat = Missing.Value;
                                        object RouteDocument = Missing.Value;
                                        ((Word._Application)application).Quit(ref SaveChanges, ref OriginalFormat, ref RouteDocument);
                                    }
                                    catch (Exception)
                                    {
                                    }
                                }
                                try
                                {
                                    Marshal.ReleaseComObject(application);
                                }
                                catch (Exception)
                                {
                                }
                                application = null;
                            }
                            docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError;
                            docManagerResult.DocManagerException = oResaveWordError;
                            return docManagerResult;
                        }
                        docManagerResult.CurrentAction = "Open temporary copy";
                        try
                        {
                            // Opens the source itself with conversion prompts off and a fixed
                            // document password argument. FileName is passed by ref, so sOriginal
                            // is read back from it afterwards.
                            object FileName = sOriginal;
                            object ConfirmConversions = false;
                            object ReadOnly = false;
                            object AddToRecentFiles = Missing.Value;
                            object PasswordDocument = "***nope***";
                            object PasswordTemplate = Missing.Value;
                            object Revert = Missing.Value;
                            object WritePasswordDocument = Missing.Value;
                            object WritePasswordTemplate = Missing.Value;
                            object Format = Missing.Value;
                            object Encoding = Missing.Value;
                            object Visible = Missing.Value;
                            object OpenAndRepair = Missing.Value;
                            object DocumentDirection = Missing.Value;
                            object NoEncodingDialog = Missing.Value;
                            object XMLTransform = Missing.Value;
                            document = application.Documents.Open(ref FileName, ref ConfirmConversions, ref ReadOnly, ref AddToRecentFiles, ref PasswordDocument, ref PasswordTemplate, ref Revert, ref WritePasswordDocument, ref WritePasswordTemplate, ref Format, ref Encoding, ref Visible, ref OpenAndRepair, ref DocumentDirection, ref NoEncodingDialog, ref XMLTransform);
                            sOriginal = Conversions.ToString(FileName);
                        }
                        catch (Exception ex)
                        {
                            // Only a message that contains "corrupted", in any case, earns one
                            // retry with OpenAndRepair set. If the retry also fails, the first
                            // exception is reported, not the retry's.
                            if (ex.Message.IndexOf("corrupted", 0, StringComparison.CurrentCultureIgnoreCase) > -1)
                            {
                                try
                                {
                                    object FileName = sOriginal;
                                    object ConfirmConversions = false;
                                    object ReadOnly = false;
                                    object AddToRecentFiles = Missing.Value;
                                    object PasswordDocument = "***nope***";
                                    object PasswordTemplate = Missing.Value;
                                    object Revert = Missing.Value;
                                    object WritePasswordDocument = Missing.Value;
                                    object WritePasswordTemplate = Missing.Value;
                                    object Format = Missing.Value;
                                    object Encoding = Missing.Value;
                                    object Visible = Missing.Value;
                                    object OpenAndRepair = true;
                                    object DocumentDirection = Missing.Value;
                                    object NoEncodingDialog = Missing.Value;
                                    object XMLTransform = Missing.Value;
                                    document = application.Documents.Open(ref FileName, ref ConfirmConversions, ref ReadOnly, ref AddToRecentFiles, ref PasswordDocument, ref PasswordTemplate, ref Revert, ref WritePasswordDocument, ref WritePasswordTemplate, ref Format, ref Encoding, ref Visible, ref OpenAndRepair, ref DocumentDirection, ref NoEncodingDialog, ref XMLTransform);
                                    sOriginal = Conversions.ToString(FileName);
                                }
                                catch (Exception)
                                {
                                    docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError;
                                    docManagerResult.DocManagerException = ex;
                                    return docManagerResult;
                                }
                            }
                            else
                            {
                                docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError;
                                docManagerResult.DocManagerException = ex;
                                return docManagerResult;
                            }
                        }
                        // Saves back to the same path in Word's default format. A failure here is
                        // ignored, and the IsValidZip test below decides what happens next.
                        try
                        {
                            object FileName = sOriginal;
                            object FileFormat = Word.WdSaveFormat.wdFormatDocumentDefault;
                            object LockComments = Missing.Value;
                            object Password = Missing.Value;
                            object AddToRecentFiles = Missing.Value;
                            object WritePassword = Missing.Value;
                            object ReadOnlyRecommended = Missing.Value;
                            object EmbedTrueTypeFonts = Missing.Value;
                            object SaveNativePictureFormat = Missing.Value;
                            object SaveFormsData = Missing.Value;
                            object SaveAsAOCELetter = Missing.Value;
                            object Encoding = Missing.Value;
                            object InsertLineBreaks = Missing.Value;
                            object AllowSubstitutions = Missing.Value;
                            object LineEnding = Missing.Value;
                            object AddBiDiMarks = Missing.Value;
                            object CompatibilityMode = Missing.Value;
                            document.SaveAs2(ref FileName, ref FileFormat, ref LockComments, ref Password, ref AddToRecentFiles, ref WritePassword, ref ReadOnlyRecommended, ref EmbedTrueTypeFonts, ref SaveNativePictureFormat, ref SaveFormsData, ref SaveAsAOCELetter, ref Encoding, ref InsertLineBreaks, ref AllowSubstitutions, ref LineEnding, ref AddBiDiMarks, ref CompatibilityMode);
                            sOriginal = Conversions.ToString(FileName);
                        }
                        catch (Exception)
                        {
                        }
                        // Closed without saving because SaveAs2 has already written the file.
                        try
                        {
                            object SaveChanges = Word.WdSaveOptions.wdDoNotSaveChanges;
                            object OriginalFormat = Missing.Value;
                            object RouteDocument = Missing.Value;
                            ((Word._Document)document).Close(ref SaveChanges, ref OriginalFormat, ref RouteDocument);
                        }
                        catch (Exception)
                        {
                        }
                        try
                        {
                            Marshal.ReleaseComObject(document);
                        }
                        catch (Exception)
                        {
                        }
                        document = null;
                        // A resave instance started here is quit and fully released. An instance
                        // found through GetActiveObject or GetObject loses only this reference.
                        if (bResaveWordStarted)
                        {
                            try
                            {
                                object SaveChanges = Word.WdSaveOptions.wdDoNotSaveChanges;
                                object OriginalFormat = Missing.Value;
                                object RouteDocument = Missing.Value;
                                ((Word._Application)application).Quit(ref SaveChanges, ref OriginalFormat, ref RouteDocument);
                            }
                            catch (Exception)
                            {
                            }
                            try
                            {
                                if (application != null)
                                {
                                    Marshal.FinalReleaseComObject(application);
                                }
                            }
                            catch (Exception)
                            {
                            }
                        }
                        else
                        {
                            try
                            {
                                if (application != null)
                                {
                                    Marshal.ReleaseComObject(application);
                                }
                            }
                            catch (Exception)
                            {
                            }
                        }
                        application = null;
                    }
                    XmlDocument xmlDocument = null;
                    // A DOCX counts as already converted only if it opens as a zip, contains
                    // evlavel.xml, and has a last write time within the tolerance of its stamp.
                    if (Conversions.ToBoolean(IsValidZip(sOriginal)))
                    {
                        xmlDocument = GetEvlavelXML(sOriginal, sTempFolder);
                        DateTime lastWriteTime = NetworkSecurity.FileGetLastWriteTime(sOriginal);
                        if (xmlDocument != null)
                        {
                            // Expects an evlavel root element that carries a lastevlavelsave
                            // attribute. A package whose evlavel.xml lacks either throws here, and
                            // the exception propagates to the caller after the finally block runs.
                            XmlAttribute oLastSaveAttribute = (XmlAttribute)xmlDocument.SelectSingleNode("evlavel").Attributes.GetNamedItem("lastevlavelsave");
                            // Both stamps are in yyyyMMddHHmmssfff form and are read as 17-digit
                            // longs, so the difference is taken between those digits, not in true
                            // milliseconds. When only the seconds differ, 05.000 against 01.000
                            // gives 4000 and passes. Across a minute boundary, 59.900 against
                            // 00.100 of the next minute differ by 40200 in these digits.
                            long nStampWritten = Convert.ToInt64(lastWriteTime.ToString("yyyyMMddHHmmssfff"));
                            long nStampSaved = Convert.ToInt64(oLastSaveAttribute.Value);
                            // A difference above 5000 drops the XML, so the file is converted
                            // again as if it had no stamp.
                            if (Math.Abs(checked(nStampWritten - nStampSaved)) > 5000L)
                            {
                                xmlDocument = null;
                            }
                        }
                        if (xmlDocument != null)
                        {
                            try
                            {
                                docManagerResult.CurrentAction = "Check if already DOCX - check whether target = original";
                                // Compares the directory strings with a binary compare, so paths
                                // that differ only in letter case count as different folders, and
                                // the file is copied.
                                if (Operators.CompareString(Path.GetDirectoryName(sOriginal), Path.GetDirectoryName(sTargetFile), TextCompare: false) == 0)
                                {
                                    // Output stays unset in this branch; only the copy branch
                                    // below fills it.
                                    docManagerResult.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.FileAlreadyConvertedSuccessfully;
                                    docManagerResult.DocManagerAdditionalOutput = "File has already been converted successfully";
                                }
                                else
                                {
                                    NetworkSecurity.FileCopy(sOriginal, sTargetFile, true);
                                    docManagerResult.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.SuccessfullyConvertedOriginalCopiedToNewLocation;
                                    docManagerResult.DocManagerAdditionalOutput = "Original file was converted successfully. Copied to new location.";
                                    docManagerResult.Output = sTargetFile;
                                }
                                // The attributes and write time are set on the target in both
                                // branches, so the file keeps a write time that matches its stamp
                                // and passes the check again next time.
                                NetworkSecurity.FileSetAttributes(sTargetFile, FileAttributes.Normal);
                                NetworkSecurity.FileSetLastWriteTime(sTargetFile, lastWriteTime);
                            }
                            catch (Exception ex)
                            {
                                docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError;
                                docManagerResult.DocManagerException = ex;
                            }
                            // Returning here still runs the finally block, which removes the
                            // scratch folder.
                            return docManagerResult;
                        }
                    }
                }
                docManagerResult.CurrentAction = "Copy Original file to Temporary location";
                string sTempCopy = string.Empty;
                string sTempDocx = string.Empty;
                try
                {
                    // The scratch copy keeps the source file name, and Word works only on this
                    // copy in the main path.
                    sTempCopy = Path.Combine(sTempFolder, sFileName);
                    NetworkSecurity.FileCopy(sOriginal, sTempCopy, true);
                    // Only the last extension is replaced: "report.v2.rtf" becomes report.v2.docx,
                    // and a name with no dot has .docx appended. For a .docx source the scratch
                    // DOCX path equals the scratch copy.
                    int nLastDot = sFileName.LastIndexOf(".");
                    if (nLastDot < 0)
                    {
                        sTempDocx = Path.Combine(sTempFolder, sFileName + ".docx");
                        sTargetFile = Path.Combine(sPath, sFileName + ".docx");
                    }
                    else
                    {
                        sTempDocx = Path.Combine(sTempFolder, sFileName.Substring(0, nLastDot) + ".docx");
                        sTargetFile = Path.Combine(sPath, sFileName.Substring(0, nLastDot) + ".docx");
                    }
                }
                catch (Exception ex)
                {
                    docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError;
                    docManagerResult.DocManagerException = ex;
                    return docManagerResult;
                }
                docManagerResult.CurrentAction = "Make sure temporary copy is not read only";
                try
                {
                    // Clears attributes the copy may have kept, such as read-only, so Word can
                    // save over it or beside it.
                    NetworkSecurity.FileSetAttributes(sTempCopy, FileAttributes.Normal);
                }
                catch (Exception ex)
                {
                    docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError;
                    docManagerResult.DocManagerException = ex;
                    return docManagerResult;
                }
                // bWordStarted is true only when Word is started below. It decides whether the
                // finally block quits Word.
                bWordStarted = false;
                docManagerResult.CurrentAction = "Create Word Application Object";
                Exception oWordError = null;
                try
                {
                    application = Marshal.GetActiveObject("Word.Application") as Word.Application;
                    if (application != null)
                    {
                        oWordError = null;
                    }
                }
                catch (Exception ex)
                {
                    application = null;
                    oWordError = ex;
                }
                if (application == null)
                {
                    try
                    {
                        application = Interaction.GetObject("", "Word.Application") as Word.Application;
                        if (application != null)
                        {
                            oWordError = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        if (oWordError == null)
                        {
                            oWordError = ex;
                        }
                        application = null;
                    }
                }
                if (application == null)
                {
                    try
                    {
                        application = (Word.Application)Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid("000209FF-0000-0000-C000-000000000046")));
                        if (application != null)
                        {
                            oWordError = null;
                            bWordStarted = true;
                        }
                    }
                    catch (Exception ex)
                    {
                        oWordError = ex;
                    }
                }
                // Failing to get Word ends the call with MicrosoftApplicationError, and the
                // finally block still removes the scratch folder.
                if (oWordError != null)
                {
                    if (application != null)
                    {
                        if (bWordStarted)
                        {
                            try
                            {
                                object SaveChanges = Word.WdSaveOptions.wdDoNotSaveChanges;
                                object OriginalFormat = Missing.Value;
                                object RouteDocument = Missing.Value;
                                ((Word._Application)application).Quit(ref SaveChanges, ref OriginalFormat, ref RouteDocument);
                            }
                            catch (Exception)
                            {
                            }
                        }
                        try
                        {
                            Marshal.ReleaseComObject(application);
                        }
                        catch (Exception)
                        {
                        }
                        application = null;
                    }
                    docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError;
                    docManagerResult.DocManagerException = oWordError;
                    return docManagerResult;
                }
                docManagerResult.CurrentAction = "Open temporary copy";
                try
                {
                    // Opens the scratch copy writable with conversion prompts off. FileName is
                    // passed by ref, so the path Word hands back replaces sTempCopy.
                    object FileName = sTempCopy;
                    object ConfirmConversions = false;
                    object ReadOnly = false;
                    object AddToRecentFiles = Missing.Value;
                    object PasswordDocument = "***nope***";
                    object PasswordTemplate = Missing.Value;
                    object Revert = Missing.Value;
                    object WritePasswordDocument = Missing.Value;
                    object WritePasswordTemplate = Missing.Value;
                    object Format = Missing.Value;
                    object Encoding = Missing.Value;
                    object Visible = Missing.Value;
                    object OpenAndRepair = Missing.Value;
                    object DocumentDirection = Missing.Value;
                    object NoEncodingDialog = Missing.Value;
                    object XMLTransform = Missing.Value;
                    document = application.Documents.Open(ref FileName, ref ConfirmConversions, ref ReadOnly, ref AddToRecentFiles, ref PasswordDocument, ref PasswordTemplate, ref Revert, ref WritePasswordDocument, ref WritePasswordTemplate, ref Format, ref Encoding, ref Visible, ref OpenAndRepair, ref DocumentDirection, ref NoEncodingDialog, ref XMLTransform);
                    sTempCopy = Conversions.ToString(FileName);
                }
                catch (Exception ex)
                {
                    // Two messages are treated as recoverable, matched by substring and ignoring
                    // case. "corrupted" retries with OpenAndRepair, and "Trust Center" first
                    // passes the file through Pose.ConvertToDocX. Any other error, or a failed
                    // retry, reports the first exception.
                    if (ex.Message.IndexOf("corrupted", 0, StringComparison.CurrentCultureIgnoreCase) > -1)
                    {
                        try
                        {
                            object FileName = sTempCopy;
                            object ConfirmConversions = false;
                            object ReadOnly = false;
                            object AddToRecentFiles = Missing.Value;
                            object PasswordDocument = "***nope***";
                            object PasswordTemplate = Missing.Value;
                            object Revert = Missing.Value;
                            object WritePasswordDocument = Missing.Value;
                            object WritePasswordTemplate = Missing.Value;
                            object Format = Missing.Value;
                            object Encoding = Missing.Value;
                            object Visible = Missing.Value;
                            object OpenAndRepair = true;
                            object DocumentDirection = Missing.Value;
                            object NoEncodingDialog = Missing.Value;
                            object XMLTransform = Missing.Value;
                            document = application.Documents.Open(ref FileName, ref ConfirmConversions, ref ReadOnly, ref AddToRecentFiles, ref PasswordDocument, ref PasswordTemplate, ref Revert, ref WritePasswordDocument, ref WritePasswordTemplate, ref Format, ref Encoding, ref Visible, ref OpenAndRepair, ref DocumentDirection, ref NoEncodingDialog, ref XMLTransform);
                            sTempCopy = Conversions.ToString(FileName);
                        }
                        catch (Exception)
                        {
                            docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError;
                            docManagerResult.DocManagerException = ex;
                            return docManagerResult;
                        }
                    }
                    else if (ex.Message.IndexOf("Trust Center", 0, StringComparison.CurrentCultureIgnoreCase) > -1)
                    {
                        try
                        {
                            // Pose.ConvertToDocX receives the scratch copy, its folder and its
                            // base name. The code then expects the result beside it with a .docx
                            // extension, so scratch\memo.doc leads to opening scratch\memo.docx.
                            Pose.ConvertToDocX(sTempCopy, Path.GetDirectoryName(sTempCopy), Path.GetFileNameWithoutExtension(sTempCopy), true);
                            sTempCopy = Path.Combine(Path.GetDirectoryName(sTempCopy), Path.GetFileNameWithoutExtension(sTempCopy) + ".docx");
                            object FileName = sTempCopy;
                            object ConfirmConversions = false;
                            object ReadOnly = false;
                            object AddToRecentFiles = Missing.Value;
                            object PasswordDocument = "***nope***";
                            object PasswordTemplate = Missing.Value;
                            object Revert = Missing.Value;
                            object WritePasswordDocument = Missing.Value;
                            object WritePasswordTemplate = Missing.Value;
                            object Format = Missing.Value;
                            object Encoding = Missing.Value;
                            object Visible = Missing.Value;
                            object OpenAndRepair = Missing.Value;
                            object DocumentDirection = Missing.Value;
                            object NoEncodingDialog = Missing.Value;
                            object XMLTransform = Missing.Value;
                            document = application.Documents.Open(ref FileName, ref ConfirmConversions, ref ReadOnly, ref AddToRecentFiles, ref PasswordDocument, ref PasswordTemplate, ref Revert, ref WritePasswordDocument, ref WritePasswordTemplate, ref Format, ref Encoding, ref Visible, ref OpenAndRepair, ref DocumentDirection, ref NoEncodingDialog, ref XMLTransform);
                            sTempCopy = Conversions.ToString(FileName);
                        }
                        catch (Exception)
                        {
                            docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError;
                            docManagerResult.DocManagerException = ex;
                            return docManagerResult;
                        }
                    }
                    else
                    {
                        docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError;
                        docManagerResult.DocManagerException = ex;
                        return docManagerResult;
                    }
                }
                // Spelling and grammar checking are switched off on the document and in the
                // application options while the saves run. The previous values are kept in these
                // locals so they can be put back afterwards.
                docManagerResult.CurrentAction = "Unset problematic application settings";
                bool bNoProofing = false;
                bool showGrammaticalErrors = false;
                bool showSpellingErrors = false;
                bool checkGrammarAsYouType = false;
                bool checkGrammarWithSpelling = false;
                bool contextualSpeller = false;
                bool checkSpellingAsYouType = false;
                try
                {
                    application.ResetIgnoreAll();
                    object start = Missing.Value;
                    object end = Missing.Value;
                    // A NoProofing reading of 9999999 is stored as off, and any other non-zero
                    // value counts as on. Calling Range with both ends omitted gives the whole
                    // document.
                    if (document.Range(ref start, ref end).NoProofing == 9999999)
                    {
                        bNoProofing = false;
                    }
                    else
                    {
                        object start2 = Missing.Value;
                        object end2 = Missing.Value;
                        bNoProofing = document.Range(ref start2, ref end2).NoProofing != 0;
                    }
                    showGrammaticalErrors = document.ShowGrammaticalErrors;
                    showSpellingErrors = document.ShowSpellingErrors;
                    object start3 = Missing.Value;
                    object end3 = Missing.Value;
                    // -1 is the COM true value, so the entire text is marked as not to be proofed
                    // during the saves.
                    document.Range(ref start3, ref end3).NoProofing = -1;
                    document.ShowGrammaticalErrors = false;
                    document.ShowSpellingErrors = false;
                    document.SpellingChecked = true;
                    document.GrammarChecked = true;
                    // These are application-wide options, so with a Word instance obtained from
                    // GetActiveObject or GetObject the change affects every document open in it
                    // until the options are restored below.
                    checkGrammarAsYouType = application.Options.CheckGrammarAsYouType;
                    application.Options.CheckGrammarAsYouType = false;
                    checkGrammarWithSpelling = application.Options.CheckGrammarWithSpelling;
                    application.Options.CheckGrammarWithSpelling = false;
                    contextualSpeller = application.Options.ContextualSpeller;
                    application.Options.ContextualSpeller = false;
                    checkSpellingAsYouType = application.Options.CheckSpellingAsYouType;
                    application.Options.CheckSpellingAsYouType = false;
                }
                catch (Exception ex)
                {
                    docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError;
                    docManagerResult.DocManagerException = ex;
                    return docManagerResult;
                }
                docManagerResult.CurrentAction = "Save Temporary Docx";
                try
                {
                    // The first save converts the scratch copy to the default format at sTempDocx;
                    // for a .docx source this overwrites the copy at the same path.
                    object FileName = sTempDocx;
                    object FileFormat = Word.WdSaveFormat.wdFormatDocumentDefault;
                    object LockComments = Missing.Value;
                    object Password = Missing.Value;
                    object AddToRecentFiles = Missing.Value;
                    object WritePassword = Missing.Value;
                    object ReadOnlyRecommended = Missing.Value;
                    object EmbedTrueTypeFonts = Missing.Value;
                    object SaveNativePictureFormat = Missing.Value;
                    object SaveFormsData = Missing.Value;
                    object SaveAsAOCELetter = Missing.Value;
                    object Encoding = Missing.Value;
                    object InsertLineBreaks = Missing.Value;
                    object AllowSubstitutions = Missing.Value;
                    object LineEnding = Missing.Value;
                    object AddBiDiMarks = Missing.Value;
                    object CompatibilityMode = Missing.Value;
                    document.SaveAs2(ref FileName, ref FileFormat, ref LockComments, ref Password, ref AddToRecentFiles, ref WritePassword, ref ReadOnlyRecommended, ref EmbedTrueTypeFonts, ref SaveNativePictureFormat, ref SaveFormsData, ref SaveAsAOCELetter, ref Encoding, ref InsertLineBreaks, ref AllowSubstitutions, ref LineEnding, ref AddBiDiMarks, ref CompatibilityMode);
                    sTempDocx = Conversions.ToString(FileName);
                    // Raises the compatibility mode to wdCurrent and saves that change before the
                    // per-paragraph pass.
                    document.SetCompatibilityMode((int)Word.WdCompatibilityMode.wdCurrent);
                    document.Save();
                    Word.Paragraph paragraph = null;
                    Word.Range range = null;
                    // Word paragraphs are numbered from 1, and the count is read once because the
                    // loop adds or removes no paragraphs.
                    int count = document.Paragraphs.Count;
                    for (int i = 1; i <= count; i++)
                    {
                        try
                        {
                            paragraph = document.Paragraphs[i];
                            range = paragraph.Range;
                            try
                            {
                                // A paragraph marked no-proof has proofing turned back on and, if
                                // it was flagged as already checked, is marked for checking again.
                                if (range.NoProofing != 0)
                                {
                                    range.NoProofing = 0;
                                    if (range.SpellingChecked)
                                    {
                                        range.SpellingChecked = false;
                                    }
                                }
                            }
                            catch (Exception)
                            {
                            }
                        }
                        catch (Exception)
                        {
                        }
                        finally
                        {
                            // The Range and Paragraph COM references are released on every
                            // iteration, so proxies do not pile up over a long document.
                            if (range != null)
                            {
                                try
                                {
                                    Marshal.ReleaseComObject(range);
                                }
                                catch (Exception)
                                {
                                }
                                range = null;
                            }
                            if (paragraph != null)
                            {
                                try
                                {
                                    Marshal.ReleaseComObject(paragraph);
                                }
                                catch (Exception)
                                {
                                }
                                paragraph = null;
                            }
                        }
                    }
                    // The application options are restored here, followed by the document's
                    // NoProofing and display flags captured earlier.
                    document.SpellingChecked = false;
                    document.Save();
                    application.Options.CheckSpellingAsYouType = checkSpellingAsYouType;
                    application.Options.ContextualSpeller = contextualSpeller;
                    application.Options.CheckGrammarWithSpelling = checkGrammarWithSpelling;
                    application.Options.CheckGrammarAsYouType = checkGrammarAsYouType;
                    object start4 = Missing.Value;
                    object end4 = Missing.Value;
                    // A true bNoProofing writes -1 and a false one writes 0, matching the -1 used
                    // for true above.
                    document.Range(ref start4, ref end4).NoProofing = -(bNoProofing ? 1 : 0);
                    document.ShowSpellingErrors = showSpellingErrors;
                    document.ShowGrammaticalErrors = showGrammaticalErrors;
                    // The final SaveAs2 to the same path writes the restored proofing settings
                    // into sTempDocx.
                    object FileName2 = sTempDocx;
                    object FileFormat2 = Word.WdSaveFormat.wdFormatDocumentDefault;
                    object LockComments2 = Missing.Value;
                    object Password2 = Missing.Value;
                    object AddToRecentFiles2 = Missing.Value;
                    object WritePassword2 = Missing.Value;
                    object ReadOnlyRecommended2 = Missing.Value;
                    object EmbedTrueTypeFonts2 = Missing.Value;
                    object SaveNativePictureFormat2 = Missing.Value;
                    object SaveFormsData2 = Missing.Value;
                    object SaveAsAOCELetter2 = Missing.Value;
                    object Encoding2 = Missing.Value;
                    object InsertLineBreaks2 = Missing.Value;
                    object AllowSubstitutions2 = Missing.Value;
                    object LineEnding2 = Missing.Value;
                    object AddBiDiMarks2 = Missing.Value;
                    object CompatibilityMode2 = Missing.Value;
                    document.SaveAs2(ref FileName2, ref FileFormat2, ref LockComments2, ref Password2, ref AddToRecentFiles2, ref WritePassword2, ref ReadOnlyRecommended2, ref EmbedTrueTypeFonts2, ref SaveNativePictureFormat2, ref SaveFormsData2, ref SaveAsAOCELetter2, ref Encoding2, ref InsertLineBreaks2, ref AllowSubstitutions2, ref LineEnding2, ref AddBiDiMarks2, ref CompatibilityMode2);
                    sTempDocx = Conversions.ToString(FileName2);
                }
                catch (Exception ex)
                {
                    docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError;
                    docManagerResult.DocManagerException = ex;
                    return docManagerResult;
                }
                // Unlike in the resave block, a failure to close the document ends the call here
                // with MicrosoftApplicationError.
                docManagerResult.CurrentAction = "Close Temporary Docx";
                try
                {
                    object SaveChanges = Word.WdSaveOptions.wdDoNotSaveChanges;
                    object OriginalFormat = Missing.Value;
                    object RouteDocument = Missing.Value;
                    ((Word._Document)document).Close(ref SaveChanges, ref OriginalFormat, ref RouteDocument);
                }
                catch (Exception ex)
                {
                    docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError;
                    docManagerResult.DocManagerException = ex;
                    return docManagerResult;
                }
                try
                {
                    if (document != null)
                    {
                        Marshal.FinalReleaseComObject(document);
                    }
                }
                catch (Exception)
                {
                }
                // Setting the reference to null keeps the finally block from closing or releasing
                // the document a second time.
                document = null;
                // Quit and a full release happen only for an instance started here. An instance
                // found through GetActiveObject or GetObject stays open and loses only this
                // reference.
                if (bWordStarted)
                {
                    try
                    {
                        object SaveChanges = Word.WdSaveOptions.wdDoNotSaveChanges;
                        object OriginalFormat = Missing.Value;
                        object RouteDocument = Missing.Value;
                        ((Word._Application)application).Quit(ref SaveChanges, ref OriginalFormat, ref RouteDocument);
                    }
                    catch (Exception)
                    {
                    }
                    try
                    {
                        if (application != null)
                        {
                            Marshal.FinalReleaseComObject(application);
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
                else
                {
                    try
                    {
                        if (application != null)
                        {
                            Marshal.ReleaseComObject(application);
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
                // With application set to null, the finally block skips its Quit and release steps
                // for this instance.
                application = null;
                try
                {
                    // Merging comes before stamping, so SetEvlavelXML's save and last-write-time
                    // update are the last changes to the package before it is copied. A returned
                    // exception is reported as ParseError; an exception thrown here is swallowed,
                    // and the conversion continues.
                    Exception oMergeError = MergeDocXRuns(sTempDocx, sTempFolder);
                    if (oMergeError != null)
                    {
                        docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.ParseError;
                        docManagerResult.DocManagerException = oMergeError;
                        return docManagerResult;
                    }
                }
                catch (Exception)
                {
                }
                try
                {
                    // SetEvlavelXML catches its own errors and returns them, which maps to
                    // ArchiveHandlerError here.
                    Exception oStampError = SetEvlavelXML(sTempDocx, sTempFolder);
                    if (oStampError != null)
                    {
                        docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.ArchiveHandlerError;
                        docManagerResult.DocManagerException = oStampError;
                        return docManagerResult;
                    }
                }
                catch (Exception)
                {
                }
                try
                {
                    // Overwrites any existing target. A failure is reported as FileAccessError,
                    // and the scratch files are left for the finally block to remove.
                    NetworkSecurity.FileCopyWithError(sTempDocx, sTargetFile, true);
                }
                catch (Exception ex)
                {
                    docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError;
                    docManagerResult.DocManagerException = ex;
                    return docManagerResult;
                }
                // On success CurrentAction keeps its last value, and both the message and Output
                // carry the target path.
                docManagerResult.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.Info;
                docManagerResult.DocManagerAdditionalOutput = "File saved as: " + sTargetFile;
                docManagerResult.Output = sTargetFile;
            }
            finally
            {
                // Cleanup for every way out of the try: a document still open after an early
                // return is closed without saving and then released.
                try
                {
                    if (document != null)
                    {
                        object SaveChanges = Word.WdSaveOptions.wdDoNotSaveChanges;
                        object OriginalFormat = Missing.Value;
                        object RouteDocument = Missing.Value;
                        ((Word._Document)document).Close(ref SaveChanges, ref OriginalFormat, ref RouteDocument);
                    }
                }
                catch (Exception)
                {
                }
                try
                {
                    if (document != null)
                    {
                        Marshal.FinalReleaseComObject(document);
                    }
                }
                catch (Exception)
                {
                }
                document = null;
                // Follows the same quit-or-release rule as the main path. The null checks matter
                // because application is already null after a normal finish.
                if (bWordStarted)
                {
                    try
                    {
                        if (application != null)
                        {
                            object SaveChanges = Word.WdSaveOptions.wdDoNotSaveChanges;
                            object OriginalFormat = Missing.Value;
                            object RouteDocument = Missing.Value;
                            ((Word._Application)application).Quit(ref SaveChanges, ref OriginalFormat, ref RouteDocument);
                        }
                    }
                    catch (Exception)
                    {
                    }
                    try
                    {
                        if (application != null)
                        {
                            Marshal.FinalReleaseComObject(application);
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
                else
                {
                    try
                    {
                        if (application != null)
                        {
                            Marshal.ReleaseComObject(application);
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
                application = null;
                // Removes the whole per-call scratch folder, including files extracted during the
                // zip edits. Errors are ignored, so a locked file does not change the result.
                try
                {
                    if (NetworkSecurity.DirectoryExists(sTempFolder))
                    {
                        NetworkSecurity.DirectoryDelete(sTempFolder, true);
                    }
                }
                catch (Exception)
                {
                }
            }
            return docManagerResult;
        }

        /// <summary>
        /// Follows the same flow as ConvertToDOCX for CSV, XLS, XLSX and ODS and produces
        /// &lt;name&gt;.xlsx in sPath. Excel is always requested as a new instance from a fixed
        /// CLSID and is always quit afterwards. The already-converted shortcut and every failure
        /// before the Excel work happen outside the try/finally, so each of those paths removes the
        /// scratch folder itself.
        /// </summary>
        public static DocManagerResult ConvertToXLSX(string sOriginal, string sPath)
        {
            DocManagerResult docManagerResult = new DocManagerResult();
            Excel.Application application = null;
            Excel.Workbook workbook = null;
            DocManagerResult oTempPathResult = CreateTempPath();
            if (oTempPathResult.DocManagerException != null)
            {
                return oTempPathResult;
            }
            string sTempFolder = oTempPathResult.Output;
            oTempPathResult = null;
            docManagerResult.CurrentAction = "Extract File Name";
            string sFileName = string.Empty;
            string sFilePath = string.Empty;
            if (!ExtractFilePath(sOriginal, sTempFolder, docManagerResult, ref sFileName, ref sFilePath))
            {
                return docManagerResult;
            }
            docManagerResult.CurrentAction = "Check target path";
            if (!CheckTargetPath(docManagerResult, sTempFolder, sFilePath, ref sPath))
            {
                return docManagerResult;
            }
            docManagerResult.CurrentAction = "Check original file";
            if (!CheckOriginalFile(sOriginal, docManagerResult, sTempFolder))
            {
                return docManagerResult;
            }
            docManagerResult.CurrentAction = "Extract File Extension";
            string sFileExtension = string.Empty;
            if (!ExtractFileExtension(sOriginal, sTempFolder, sFileName, docManagerResult, ref sFileExtension))
            {
                return docManagerResult;
            }
            string sFileType = sFileExtension.ToUpper();
            docManagerResult.CurrentAction = "Check file type";
            // The accepted set is spelled out as chained binary comparisons and matches
            // ConvertDocument's spreadsheet cases.
            if (Operators.CompareString(sFileType, "CSV", TextCompare: false) != 0 && Operators.CompareString(sFileType, "XLS", TextCompare: false) != 0 && Operators.CompareString(sFileType, "XLSX", TextCompare: false) != 0 && Operators.CompareString(sFileType, "ODS", TextCompare: false) != 0)
            {
                docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.NoConverterForThisType;
                docManagerResult.DocManagerException = new Exception("Cannot convert a document of type " + sFileType + " to XLSX");
                try
                {
                    if (NetworkSecurity.DirectoryExists(sTempFolder))
                    {
                        NetworkSecurity.DirectoryDelete(sTempFolder, true);
                    }
                }
                catch (Exception)
                {
                }
                return docManagerResult;
            }
            string sTargetFile = string.Empty;
            docManagerResult.CurrentAction = "Check if already XLSX";
            // An XLSX source gets the same stamp shortcut as a DOCX but no resave step. An .xlsx
            // that does not open as a zip goes straight to Excel.
            if (Operators.CompareString(sFileType, "XLSX", TextCompare: false) == 0)
            {
                sTargetFile = Path.Combine(sPath, sFileName);
                XmlDocument xmlDocument = null;
                if (Conversions.ToBoolean(IsValidZip(sOriginal)))
                {
                    xmlDocument = GetEvlavelXML(sOriginal, sTempFolder);
                    DateTime lastWriteTime = NetworkSecurity.FileGetLastWriteTime(sOriginal);
                    if (xmlDocument != null)
                    {
                        XmlAttribute oLastSaveAttribute = (XmlAttribute)xmlDocument.SelectSingleNode("evlavel").Attributes.GetNamedItem("lastevlavelsave");
                        long nStampWritten = Convert.ToInt64(lastWriteTime.ToString("yyyyMMddHHmmssfff"));
                        long nStampSaved = Convert.ToInt64(oLastSaveAttribute.Value);
                        // Uses the same digit-based tolerance as ConvertToDOCX: above 5000 the
                        // stamp is ignored and the workbook is converted again.
                        if (Math.Abs(checked(nStampWritten - nStampSaved)) > 5000L)
                        {
                            xmlDocument = null;
                        }
                    }
                    if (xmlDocument != null)
                    {
                        try
                        {
                            docManagerResult.CurrentAction = "Check if already XLSX - check whether target = original";
                            // When the target folder is the source folder, nothing is copied and
                            // Output stays unset.
                            if (Operators.CompareString(Path.GetDirectoryName(sOriginal), Path.GetDirectoryName(sTargetFile), TextCompare: false) == 0)
                            {
                                docManagerResult.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.FileAlreadyConvertedSuccessfully;
                                docManagerResult.DocManagerAdditionalOutput = "File has already been converted successfully";
                            }
                            else
                            {
                                NetworkSecurity.FileCopy(sOriginal, sTargetFile, true);
                                docManagerResult.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.SuccessfullyConvertedOriginalCopiedToNewLocation;
                                docManagerResult.DocManagerAdditionalOutput = "Original file was converted successfully. Copied to new location.";
                                docManagerResult.Output = sTargetFile;
                            }
                            NetworkSecurity.FileSetAttributes(sTargetFile, FileAttributes.Normal);
                            NetworkSecurity.FileSetLastWriteTime(sTargetFile, lastWriteTime);
                            // This shortcut lies outside the try/finally below, so both its
                            // success path and its error path remove the scratch folder here.
                            try
                            {
                                if (NetworkSecurity.DirectoryExists(sTempFolder))
                                {
                                    NetworkSecurity.DirectoryDelete(sTempFolder, true);
                                }
                            }
                            catch (Exception)
                            {
                            }
                        }
                        catch (Exception ex)
                        {
                            docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError;
                            docManagerResult.DocManagerException = ex;
                            try
                            {
                                if (NetworkSecurity.DirectoryExists(sTempFolder))
                                {
                                    NetworkSecurity.DirectoryDelete(sTempFolder, true);
                                }
                            }
                            catch (Exception)
                            {
                            }
                        }
                        return docManagerResult;
                    }
                }
            }
            docManagerResult.CurrentAction = "Copy Original file to Temporary location";
            string sTempCopy = string.Empty;
            string sTempXlsx = string.Empty;
            try
            {
                // "sales.csv" gives scratch sales.xlsx and target sales.xlsx in sPath. An .xlsx
                // source gives a scratch XLSX path equal to its scratch copy.
                sTempCopy = Path.Combine(sTempFolder, sFileName);
                NetworkSecurity.FileCopy(sOriginal, sTempCopy, true);
                int nLastDot = sFileName.LastIndexOf(".");
                if (nLastDot < 0)
                {
                    sTempXlsx = Path.Combine(sTempFolder, sFileName + ".xlsx");
                    sTargetFile = Path.Combine(sPath, sFileName + ".xlsx");
                }
                else
                {
                    sTempXlsx = Path.Combine(sTempFolder, sFileName.Substring(0, nLastDot) + ".xlsx");
                    sTargetFile = Path.Combine(sPath, sFileName.Substring(0, nLastDot) + ".xlsx");
                }
            }
            catch (Exception ex)
            {
                docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError;
                docManagerResult.DocManagerException = ex;
                try
                {
                    if (NetworkSecurity.DirectoryExists(sTempFolder))
                    {
                        NetworkSecurity.DirectoryDelete(sTempFolder, true);
                    }
                }
                catch (Exception)
                {
                }
                return docManagerResult;
            }
            docManagerResult.CurrentAction = "Make sure temporary copy is not read only";
            try
            {
                NetworkSecurity.FileSetAttributes(sTempCopy, FileAttributes.Normal);
            }
            catch (Exception ex)
            {
                docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError;
                docManagerResult.DocManagerException = ex;
                try
                {
                    if (NetworkSecurity.DirectoryExists(sTempFolder))
                    {
                        NetworkSecurity.DirectoryDelete(sTempFolder, true);
                    }
                }
                catch (Exception)
                {
                }
                return docManagerResult;
            }
            docManagerResult.CurrentAction = "Create Excel Application Object";
            try
            {
                // The instance is created from the CLSID rather than looked up, which is why the
                // later Quit calls are unconditional.
                application = (Excel.Application)Activator.CreateInstance(Type.GetTypeFromCLSID(new Guid("00024500-0000-0000-C000-000000000046")));
            }
            catch (Exception ex)
            {
                docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError;
                docManagerResult.DocManagerException = ex;
                try
                {
                    if (NetworkSecurity.DirectoryExists(sTempFolder))
                    {
                        NetworkSecurity.DirectoryDelete(sTempFolder, true);
                    }
                }
                catch (Exception)
                {
                }
                return docManagerResult;
            }
            docManagerResult.CurrentAction = "Open temporary copy";
            // Records whether this code turned DisplayAlerts off, so it turns them back on only in
            // that case.
            bool bRestoreAlerts = false;
            try
            {
                try
                {
                    // The first attempt is a plain writable open. On any failure the second
                    // attempt asks Excel to repair the file with alerts suppressed, and if that
                    // also fails, the first exception is reported.
                    workbook = application.Workbooks.Open(sTempCopy, Missing.Value, false, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value);
                }
                catch (Exception ex)
                {
                    try
                    {
                        if (application.DisplayAlerts)
                        {
                            application.DisplayAlerts = false;
                            bRestoreAlerts = true;
                        }
                        workbook = application.Workbooks.Open(sTempCopy, Missing.Value, false, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Excel.XlCorruptLoad.xlRepairFile);
                        if (bRestoreAlerts)
                        {
                            application.DisplayAlerts = true;
                        }
                        bRestoreAlerts = false;
                    }
                    catch (Exception)
                    {
                        docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError;
                        docManagerResult.DocManagerException = ex;
                        return docManagerResult;
                    }
                }
                docManagerResult.CurrentAction = "Save Temporary Xlsx";
                try
                {
                    // Alerts are off during the save so that prompts, such as the one for
                    // replacing a file at the same path, do not block the automation.
                    if (application.DisplayAlerts)
                    {
                        application.DisplayAlerts = false;
                        bRestoreAlerts = true;
                    }
                    workbook.SaveAs(sTempXlsx, Excel.XlFileFormat.xlOpenXMLWorkbook, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Excel.XlSaveAsAccessMode.xlNoChange, Missing.Value, Missing.Value, Missing.Value, Missing.Value, Missing.Value);
                    if (bRestoreAlerts)
                    {
                        application.DisplayAlerts = true;
                    }
                }
                catch (Exception ex)
                {
                    docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError;
                    docManagerResult.DocManagerException = ex;
                    return docManagerResult;
                }
                // Unlike the cleanup in the finally block, a close failure here is reported as
                // MicrosoftApplicationError.
                docManagerResult.CurrentAction = "Close Temporary Xlsx";
                try
                {
                    ((Excel._Workbook)workbook).Close(Excel.XlSaveAction.xlDoNotSaveChanges, Missing.Value, Missing.Value);
                }
                catch (Exception ex)
                {
                    docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.MicrosoftApplicationError;
                    docManagerResult.DocManagerException = ex;
                    return docManagerResult;
                }
                try
                {
                    if (workbook != null)
                    {
                        Marshal.FinalReleaseComObject(workbook);
                    }
                }
                catch (Exception)
                {
                }
                workbook = null;
                // The workbook is released before Excel quits, and both references are then set to
                // null so the finally block has nothing left to do with them.
                try
                {
                    if (application != null)
                    {
                        application.Quit();
                    }
                }
                catch (Exception)
                {
                }
                try
                {
                    if (application != null)
                    {
                        Marshal.FinalReleaseComObject(application);
                    }
                }
                catch (Exception)
                {
                }
                application = null;
                try
                {
                    // In this path the stamp is written first, and MergeXlsXRuns saves the package
                    // again afterwards.
                    Exception oStampError = SetEvlavelXML(sTempXlsx, sTempFolder);
                    if (oStampError != null)
                    {
                        docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.ArchiveHandlerError;
                        docManagerResult.DocManagerException = oStampError;
                        return docManagerResult;
                    }
                }
                catch (Exception)
                {
                }
                try
                {
                    Exception oMergeError = MergeXlsXRuns(sTempXlsx, sTempFolder);
                    if (oMergeError != null)
                    {
                        docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.ParseError;
                        docManagerResult.DocManagerException = oMergeError;
                        return docManagerResult;
                    }
                }
                catch (Exception)
                {
                }
                try
                {
                    // Overwrites any existing target, and a failure is reported as
                    // FileAccessError.
                    NetworkSecurity.FileCopy(sTempXlsx, sTargetFile, true);
                }
                catch (Exception ex)
                {
                    docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError;
                    docManagerResult.DocManagerException = ex;
                    return docManagerResult;
                }
                docManagerResult.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.Info;
                docManagerResult.DocManagerAdditionalOutput = "File saved as: " + sTargetFile;
                docManagerResult.Output = sTargetFile;
            }
            finally
            {
                // Runs on every exit from the try, including the early returns after a failed
                // open, save or close, and closes the workbook without saving.
                try
                {
                    if (workbook != null)
                    {
                        ((Excel._Workbook)workbook).Close(Excel.XlSaveAction.xlDoNotSaveChanges, Missing.Value, Missing.Value);
                    }
                }
                catch (Exception)
                {
                }
                try
                {
                    if (workbook != null)
                    {
                        Marshal.FinalReleaseComObject(workbook);
                    }
                }
                catch (Exception)
                {
                }
                workbook = null;
                try
                {
                    if (application != null)
                    {
                        application.Quit();
                    }
                }
                catch (Exception)
                {
                }
                try
                {
                    if (application != null)
                    {
                        Marshal.FinalReleaseComObject(application);
                    }
                }
                catch (Exception)
                {
                }
                application = null;
                try
                {
                    if (NetworkSecurity.DirectoryExists(sTempFolder))
                    {
                        NetworkSecurity.DirectoryDelete(sTempFolder, true);
                    }
                }
                catch (Exception)
                {
                }
            }
            return docManagerResult;
        }

        /// <summary>
        /// Runs MergeXMLRuns over each text-bearing part of a DOCX package and writes the edited
        /// parts back with a single Save. Each stage runs only while result is still null, so the
        /// first failure skips everything after it, including the Save, and is the value returned.
        /// Parts are extracted under sTempFolder\word, inside the scratch folder of the current
        /// conversion.
        /// </summary>
        private static Exception MergeDocXRuns(string sPath, string sTempFolder)
        {
            ZipFile zipFile = null;
            Exception result = null;
            try
            {
                zipFile = new ZipFile(sPath);
            }
            catch (Exception ex)
            {
                result = ex;
            }
            if (result == null)
            {
                try
                {
                    // The entry is selected by name inside the archive's word folder and lands in
                    // the scratch folder at word\document.xml, overwriting any earlier copy.
                    zipFile.ExtractSelectedEntries("document.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently);
                    string sDocumentFile = Path.Combine(sTempFolder, "word", "document.xml");
                    if (NetworkSecurity.FileExists(sDocumentFile))
                    {
                        result = MergeXMLRuns(sDocumentFile, sTempFolder, "", "", "docx");
                        // UpdateFile replaces the word entry of the same name in the open archive;
                        // nothing reaches the file until the Save below.
                        zipFile.UpdateFile(Path.Combine(sTempFolder, "word", "document.xml"), "word");
                    }
                }
                catch (Exception ex)
                {
                    result = ex;
                }
            }
            if (result == null)
            {
                try
                {
                    // Headers are numbered from 1, and the loop stops at the first number that has
                    // no file, so header1, header2 and header4 would have only the first two
                    // processed.
                    int nHeader = 1;
                    while (true)
                    {
                        string sHeaderName = "header" + nHeader.ToString() + ".xml";
                        zipFile.ExtractSelectedEntries(sHeaderName, "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently);
                        string sHeaderFile = Path.Combine(sTempFolder, "word", sHeaderName);
                        if (!NetworkSecurity.FileExists(sHeaderFile))
                        {
                            break;
                        }
                        result = MergeXMLRuns(sHeaderFile, sTempFolder, "", "", "docx");
                        zipFile.UpdateFile(Path.Combine(sTempFolder, "word", sHeaderName), "word");
                        nHeader++;
                    }
                }
                catch (Exception ex)
                {
                    result = ex;
                }
            }
            if (result == null)
            {
                try
                {
                    // Footers use the same numbering and the same stop at the first gap.
                    int nFooter = 1;
                    while (true)
                    {
                        string sFooterName = "footer" + nFooter.ToString() + ".xml";
                        zipFile.ExtractSelectedEntries(sFooterName, "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently);
                        string sFooterFile = Path.Combine(sTempFolder, "word", sFooterName);
                        if (!NetworkSecurity.FileExists(sFooterFile))
                        {
                            break;
                        }
                        result = MergeXMLRuns(sFooterFile, sTempFolder, "", "", "docx");
                        zipFile.UpdateFile(Path.Combine(sTempFolder, "word", sFooterName), "word");
                        nFooter++;
                    }
                }
                catch (Exception ex)
                {
                    result = ex;
                }
            }
            if (result == null)
            {
                try
                {
                    // Footnotes, endnotes, comments and commentsExtended are single parts, each
                    // processed only if it exists.
                    zipFile.ExtractSelectedEntries("footnotes.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently);
                    string sFootnotesFile = Path.Combine(sTempFolder, "word", "footnotes.xml");
                    if (NetworkSecurity.FileExists(sFootnotesFile))
                    {
                        result = MergeXMLRuns(sFootnotesFile, sTempFolder, "", "", "docx");
                        zipFile.UpdateFile(Path.Combine(sTempFolder, "word", "footnotes.xml"), "word");
                    }
                }
                catch (Exception ex)
                {
                    result = ex;
                }
            }
            if (result == null)
            {
                try
                {
                    zipFile.ExtractSelectedEntries("endnotes.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently);
                    string sEndnotesFile = Path.Combine(sTempFolder, "word", "endnotes.xml");
                    if (NetworkSecurity.FileExists(sEndnotesFile))
                    {
                        result = MergeXMLRuns(sEndnotesFile, sTempFolder, "", "", "docx");
                        zipFile.UpdateFile(Path.Combine(sTempFolder, "word", "endnotes.xml"), "word");
                    }
                }
                catch (Exception ex)
                {
                    result = ex;
                }
            }
            if (result == null)
            {
                try
                {
                    zipFile.ExtractSelectedEntries("comments.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently);
                    string sCommentsFile = Path.Combine(sTempFolder, "word", "comments.xml");
                    if (NetworkSecurity.FileExists(sCommentsFile))
                    {
                        result = MergeXMLRuns(sCommentsFile, sTempFolder, "", "", "docx");
                        zipFile.UpdateFile(Path.Combine(sTempFolder, "word", "comments.xml"), "word");
                    }
                }
                catch (Exception ex)
                {
                    result = ex;
                }
            }
            if (result == null)
            {
                try
                {
                    zipFile.ExtractSelectedEntries("commentsExtended.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently);
                    string sCommentsExtendedFile = Path.Combine(sTempFolder, "word", "commentsExtended.xml");
                    if (NetworkSecurity.FileExists(sCommentsExtendedFile))
                    {
                        result = MergeXMLRuns(sCommentsExtendedFile, sTempFolder, "", "", "docx");
                        zipFile.UpdateFile(Path.Combine(sTempFolder, "word", "commentsExtended.xml"), "word");
                    }
                }
                catch (Exception ex)
                {
                    result = ex;
                }
            }
            if (result == null)
            {
                try
                {
                    // One Save rewrites the package with every updated entry.
                    zipFile.Save();
                }
                catch (Exception ex)
                {
                    result = ex;
                }
            }
            // A Dispose failure after a good save is reported. The block after it disposes quietly
            // of whatever is left after an earlier error.
            if (result == null)
            {
                try
                {
                    if (zipFile != null)
                    {
                        zipFile.Dispose();
                        zipFile = null;
                    }
                }
                catch (Exception ex)
                {
                    result = ex;
                }
            }
            try
            {
                if (zipFile != null)
                {
                    zipFile.Dispose();
                    zipFile = null;
                }
            }
            catch (Exception)
            {
            }
            return result;
        }

        /// <summary>
        /// The XLSX counterpart edits only xl/sharedStrings.xml, using MergeXMLRuns' xlsx rules,
        /// and uses the same chain in which the first error wins.
        /// </summary>
        private static Exception MergeXlsXRuns(string sPath, string sTempFolder)
        {
            ZipFile zipFile = null;
            Exception result = null;
            try
            {
                zipFile = new ZipFile(sPath);
            }
            catch (Exception ex)
            {
                result = ex;
            }
            if (result == null)
            {
                try
                {
                    zipFile.ExtractSelectedEntries("sharedStrings.xml", "xl", sTempFolder, ExtractExistingFileAction.OverwriteSilently);
                    string sSharedStringsFile = Path.Combine(sTempFolder, "xl", "sharedStrings.xml");
                    if (NetworkSecurity.FileExists(sSharedStringsFile))
                    {
                        result = MergeXMLRuns(sSharedStringsFile, sTempFolder, "", "", "xlsx");
                        zipFile.UpdateFile(Path.Combine(sTempFolder, "xl", "sharedStrings.xml"), "xl");
                    }
                }
                catch (Exception ex)
                {
                    result = ex;
                }
            }
            if (result == null)
            {
                try
                {
                    zipFile.Save();
                }
                catch (Exception ex)
                {
                    result = ex;
                }
            }
            if (result == null)
            {
                try
                {
                    if (zipFile != null)
                    {
                        zipFile.Dispose();
                        zipFile = null;
                    }
                }
                catch (Exception ex)
                {
                    result = ex;
                }
            }
            try
            {
                if (zipFile != null)
                {
                    zipFile.Dispose();
                    zipFile = null;
                }
            }
            catch (Exception)
            {
            }
            return result;
        }

        /// <summary>
        /// Joins text runs split around bracket tokens and edits the XML file at sPath in place.
        /// For each token pair, the docx branch merges adjacent runs with identical formatting in
        /// paragraphs that contain a token. The xlsx branch merges the runs of a shared string from
        /// the run holding an opening token up to the run that closes it. A file that does not
        /// exist returns null; XML errors are thrown rather than returned, and the callers' catch
        /// blocks record them.
        /// </summary>
        private static Exception MergeXMLRuns(string sPath, string sTempFolder, string sStartToken, string sEndToken, string sTypeOfDoc)
        {
            if (!NetworkSecurity.FileExists(sPath))
            {
                return null;
            }
            XmlDocument xmlDocument = new XmlDocument();
            xmlDocument.Load(sPath);
            XmlNamespaceManager xmlNamespaceManager = new XmlNamespaceManager(xmlDocument.NameTable);
            // Only docx and xlsx register a prefix. Any other sTypeOfDoc skips both branches, and
            // the file is simply loaded and saved again.
            if (Operators.CompareString(sTypeOfDoc, "docx", TextCompare: false) == 0)
            {
                xmlNamespaceManager.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main");
            }
            else if (Operators.CompareString(sTypeOfDoc, "xlsx", TextCompare: false) == 0)
            {
                xmlNamespaceManager.AddNamespace("s", "http://schemas.openxmlformats.org/spreadsheetml/2006/main");
            }
            string[] aOpenTokens;
            string[] aCloseTokens;
            // With no custom start token, only square and curly brackets are handled. A custom
            // pair is added as a third pair and processed after them.
            if (string.IsNullOrEmpty(sStartToken))
            {
                aOpenTokens = new string[2] { "[", "{" };
                aCloseTokens = new string[2] { "]", "}" };
            }
            else
            {
                aOpenTokens = new string[3] { "[", "{", sStartToken };
                aCloseTokens = new string[3] { "]", "}", sEndToken };
            }
            // Each token pair is a full pass over the document, so runs merged in the "[" pass are
            // already joined when "{" is examined.
            int nTokenPairs = Enumerable.Count(aOpenTokens);
            for (int i = 0; i < nTokenPairs; i++)
            {
                if (Operators.CompareString(sTypeOfDoc, "docx", TextCompare: false) == 0)
                {
                    string sOpenToken = aOpenTokens[i];
                    string sCloseToken = aCloseTokens[i];
                    List<XmlElement> oParagraphs = new List<XmlElement>();
                    // Finds w:t elements whose text contains either token of the pair. Any double
                    // quotes in a token are doubled before the token is placed inside the quoted
                    // XPath literal.
                    foreach (XmlElement oTextElement in xmlDocument.SelectNodes(".//w:t[contains(text(), \"" + Strings.Replace(sOpenToken, "\"", "\"\"") + "\") or contains(text(), \"" + Strings.Replace(sCloseToken, "\"", "\"\"") + "\")]", xmlNamespaceManager))
                    {
                        XmlElement oParagraph = null;
                        // Only text whose run sits directly inside a w:p qualifies. A run nested
                        // in another wrapper, such as a w:hyperlink, leaves oParagraph null and is
                        // skipped.
                        if (oTextElement.ParentNode != null)
                        {
                            oParagraph = oTextElement.ParentNode as XmlElement;
                        }
                        if (oParagraph != null && Operators.CompareString(oParagraph.Name, "w:r", TextCompare: false) == 0)
                        {
                            oParagraph = ((oParagraph.ParentNode == null) ? null : (oParagraph.ParentNode as XmlElement));
                        }
                        if (oParagraph != null && Operators.CompareString(oParagraph.Name, "w:p", TextCompare: false) != 0)
                        {
                            oParagraph = null;
                        }
                        // List.Contains compares XmlElement references, so a paragraph holding
                        // several matching texts is queued once.
                        if (oParagraph != null && !oParagraphs.Contains(oParagraph))
                        {
                            oParagraphs.Add(oParagraph);
                        }
                    }
                    for (int nParagraph = 0; nParagraph < oParagraphs.Count; nParagraph++)
                    {
                        XmlElement oParagraph = oParagraphs[nParagraph];
                        // sGroupProperties holds the formatting signature of the current group,
                        // and oGroupText holds the text node of the group's first run, to which
                        // the text of later runs is appended.
                        string sGroupProperties = string.Empty;
                        int nRunCount = oParagraph.SelectNodes("w:r", xmlNamespaceManager).Count;
                        int nRun = 0;
                        XmlText oGroupText = null;
                        while (nRun < nRunCount)
                        {
                            // Runs are selected again by index on every pass because removing a
                            // run shifts the later ones down, while nRunCount follows the live
                            // count.
                            XmlElement oRun = (XmlElement)oParagraph.SelectNodes("w:r", xmlNamespaceManager).Item(nRun);
                            XmlElement oRunClone = (XmlElement)oRun.Clone();
                            XmlElement oCloneTextElement = null;
                            try
                            {
                                oCloneTextElement = (XmlElement)oRunClone.SelectSingleNode("w:t", xmlNamespaceManager);
                            }
                            catch (Exception)
                            {
                            }
                            // A run without w:t, such as one holding only a tab or a field
                            // character, ends the group so text is never joined across it. Its
                            // empty signature differs from that of the next run with text, which
                            // starts a new group.
                            if (oCloneTextElement == null)
                            {
                                sGroupProperties = string.Empty;
                                nRun++;
                                continue;
                            }
                            // The signature is the cloned run's XML with its text removed, so for
                            // a bold run it is the run element with its w:rPr but no w:t. Runs
                            // merge only when these strings match exactly, so differing attributes
                            // such as w:rsidR keep them apart.
                            oRunClone.RemoveChild(oRunClone.SelectSingleNode("w:t", xmlNamespaceManager));
                            string sRunProperties = oRunClone.OuterXml;
                            // A lastRenderedPageBreak marker is removed from the signature, so
                            // this page-break hint does not stop a run from merging with its
                            // neighbour.
                            sRunProperties = sRunProperties.Replace("<w:lastRenderedPageBreak />", "");
                            // A change of signature starts a new group at this run. The run is
                            // kept and becomes the one that later text is appended to.
                            if (Operators.CompareString(sRunProperties, sGroupProperties, TextCompare: false) != 0)
                            {
                                sGroupProperties = sRunProperties;
                                XmlElement oRunTextElement = null;
                                try
                                {
                                    oRunTextElement = (XmlElement)oRun.SelectSingleNode("w:t", xmlNamespaceManager);
                                }
                                catch (Exception)
                                {
                                }
                                oGroupText = null;
                                if (oRunTextElement != null)
                                {
                                    // Only the first child of w:t is used. If that child is not an
                                    // XmlText, oGroupText stays null, and following runs with the
                                    // same formatting are stepped over instead of merged.
                                    oGroupText = oRunTextElement.ChildNodes.Item(0) as XmlText;
                                }
                                nRun++;
                                continue;
                            }
                            // Three runs with the same formatting, "[Cl", "ient" and "Name]",
                            // become one run with "[ClientName]", and nRunCount drops from 3 to 1.
                            if (oGroupText != null)
                            {
                                XmlElement oRunTextElement = null;
                                try
                                {
                                    oRunTextElement = (XmlElement)oRun.SelectSingleNode("w:t", xmlNamespaceManager);
                                }
                                catch (Exception)
                                {
                                }
                                XmlText oRunText = null;
                                if (oRunTextElement != null)
                                {
                                    try
                                    {
                                        oRunText = oRunTextElement.ChildNodes.Item(0) as XmlText;
                                    }
                                    catch (Exception)
                                    {
                                    }
                                }
                                if (oRunText != null)
                                {
                                    // The following text is appended to the first run of the
                                    // group, and the absorbed run is removed. nRun is left as it
                                    // is because the next run has moved into this index.
                                    // nRunCount is reduced to keep the loop bound correct.
                                    oGroupText.InnerText += oRunText.InnerText;
                                    // The run is removed from the paragraph itself, which is its
                                    // parent because only runs directly under w:p were selected.
                                    oParagraph.RemoveChild(oRun);
                                    nRunCount--;
                                }
                                else
                                {
                                    nRun++;
                                }
                            }
                            else
                            {
                                nRun++;
                            }
                        }
                    }
                }
                // Each shared-string item is handled on its own. The pair index i is shared with
                // the docx branch because both run inside the same outer loop.
                if (Operators.CompareString(sTypeOfDoc, "xlsx", TextCompare: false) == 0)
                {
                    foreach (XmlElement oStringItem in xmlDocument.SelectNodes("*/s:si", xmlNamespaceManager))
                    {
                        bool bMergeToEnd = false;
                        string sOpenToken = aOpenTokens[i];
                        string sCloseToken = aCloseTokens[i];
                        if (oStringItem.SelectNodes("*/s:t[contains(text(), \"" + Strings.Replace(sOpenToken, "\"", "\"\"") + "\")]", xmlNamespaceManager).Count > 0)
                        {
                            int nRunCount = oStringItem.SelectNodes("s:r", xmlNamespaceManager).Count;
                            XmlElement oStartRun = null;
                            XmlText oRunText = null;
                            int nStartRun;
                            // If no run contains the start token, nStartRun ends equal to
                            // nRunCount, and the Item lookup below returns null.
                            for (nStartRun = 0; nStartRun < nRunCount; nStartRun++)
                            {
                                oStartRun = (XmlElement)oStringItem.SelectNodes("s:r", xmlNamespaceManager).Item(nStartRun);
                                // The run text is the first child of the run's s:t, read as
                                // XmlText; any other node type gives null, and that run is passed
                                // over in the search.
                                oRunText = oStartRun.SelectSingleNode("s:t", xmlNamespaceManager).ChildNodes.Item(0) as XmlText;
                                if (oRunText != null && oRunText.InnerText.IndexOf(sOpenToken) > -1)
                                {
                                    break;
                                }
                            }
                            if (nRunCount > 0)
                            {
                                oStartRun = (XmlElement)oStringItem.SelectNodes("s:r", xmlNamespaceManager).Item(nStartRun);
                                oRunText = oStartRun.SelectSingleNode("s:t", xmlNamespaceManager).ChildNodes.Item(0) as XmlText;
                                // The position of the first opening token is used to look for a
                                // second one after it in the same run.
                                int nStartTokenPos = oRunText.InnerText.IndexOf(sOpenToken);
                                // A second start token in the same run sets bMergeToEnd. From
                                // then on every following run up to the last one is merged into
                                // the starting run.
                                if (oRunText.InnerText.IndexOf(sOpenToken, nStartTokenPos + 1) > -1)
                                {
                                    bMergeToEnd = true;
                                }
                            }
                            // The walk starts at the run that holds the opening token. A run that
                            // already contains its closing token is left as it is, and the walk
                            // moves on.
                            while (nStartRun < nRunCount)
                            {
                                oStartRun = (XmlElement)oStringItem.SelectNodes("s:r", xmlNamespaceManager).Item(nStartRun);
                                oRunText = oStartRun.SelectSingleNode("s:t", xmlNamespaceManager).ChildNodes.Item(0) as XmlText;
                                // Merging starts only at a run whose text lacks the closing token.
                                // For the runs "Dear [Fir", "st" and "Name] and", the merge starts
                                // at the first of them.
                                if (oRunText != null && oRunText.InnerText.IndexOf(sCloseToken) < 0)
                                {
                                    string sMergedText = string.Empty;
                                    int nRun = nStartRun;
                                    // sMergedText grows run by run: "Dear [Fir", then "Dear
                                    // [First", then "Dear [FirstName] and". Once the closing token
                                    // appears, the text is written into the start run, runs 2 and
                                    // 1 are removed, and nRunCount drops from 3 to 1.
                                    while (nRun < nRunCount)
                                    {
                                        XmlElement oRun = (XmlElement)oStringItem.SelectNodes("s:r", xmlNamespaceManager).Item(nRun);
                                        oRunText = oRun.SelectSingleNode("s:t", xmlNamespaceManager).ChildNodes.Item(0) as XmlText;
                                        sMergedText += oRunText.InnerText;
                                        if (bMergeToEnd)
                                        {
                                            // In merge-to-end mode the text of every run from the
                                            // start run to the last is written into the start run
                                            // and the rest are removed, so the run formatting of
                                            // the removed runs is dropped.
                                            if (nRun == nRunCount - 1)
                                            {
                                                oRunText = oStartRun.SelectSingleNode("s:t", xmlNamespaceManager).ChildNodes.Item(0) as XmlText;
                                                oRunText.InnerText = sMergedText;
                                                // Runs are removed from the highest index downward,
                                                // so lower indexes stay valid while the item is
                                                // selected again.
                                                while (nRun > nStartRun)
                                                {
                                                    oRun = (XmlElement)oStringItem.SelectNodes("s:r", xmlNamespaceManager).Item(nRun);
                                                    oRun.ParentNode.RemoveChild(oRun);
                                                    nRun--;
                                                    nRunCount--;
                                                }
                                                break;
                                            }
                                            nRun++;
                                        }
                                        else if (sMergedText.IndexOf(sCloseToken) < 0)
                                        {
                                            nRun++;
                                        }
                                        else if (oRunText.InnerText.IndexOf(sOpenToken) > -1)
                                        {
                                            // If the run that closes the token also opens another,
                                            // as in "] and [Ad", merging switches to merge-to-end
                                            // mode instead of stopping in the middle of the second
                                            // token.
                                            bMergeToEnd = true;
                                            nRun++;
                                        }
                                        else
                                        {
                                            // The merged text replaces the start run's text node;
                                            // the start run's own formatting is the one kept.
                                            oRunText = oStartRun.SelectSingleNode("s:t", xmlNamespaceManager).ChildNodes.Item(0) as XmlText;
                                            oRunText.InnerText = sMergedText;
                                            while (nRun > nStartRun)
                                            {
                                                oRun = (XmlElement)oStringItem.SelectNodes("s:r", xmlNamespaceManager).Item(nRun);
                                                oRun.ParentNode.RemoveChild(oRun);
                                                nRun--;
                                                nRunCount--;
                                            }
                                            break;
                                        }
                                    }
                                }
                                // After a merge the removed runs have shifted, so the next index
                                // points at the run that followed the merged span.
                                nStartRun++;
                            }
                        }
                    }
                }
            }
            // The part is written back even when no run changed.
            xmlDocument.Save(sPath);
            return null;
        }

        /// <summary>
        /// Builds LocalApplicationData\KHDocManager\Temp\&lt;yyyyMMdd&gt;\&lt;HHmmss&gt;, creates
        /// each level as needed, and returns the path in Output. On each call, every other folder
        /// directly under Temp is passed to NetworkSecurity.DirectoryDelete, and failures are
        /// ignored, so earlier days' folders are cleared. Calls made within the same second receive
        /// the same folder.
        /// </summary>
        private static DocManagerResult CreateTempPath()
        {
            DocManagerResult docManagerResult = new DocManagerResult();
            string sTempPath = string.Empty;
            docManagerResult.CurrentAction = "Check Temporary Path Location";
            try
            {
                sTempPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            }
            catch (Exception ex)
            {
                docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError;
                docManagerResult.DocManagerException = ex;
                return docManagerResult;
            }
            docManagerResult.CurrentAction = "Check Temporary Path Location - Create app data path if it doesn't exist";
            try
            {
                sTempPath = Path.Combine(sTempPath, "KHDocManager");
                if (!NetworkSecurity.DirectoryExists(sTempPath))
                {
                    NetworkSecurity.DirectoryCreate(sTempPath);
                }
            }
            catch (Exception ex)
            {
                docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError;
                docManagerResult.DocManagerException = ex;
                return docManagerResult;
            }
            docManagerResult.CurrentAction = "Check Temporary Path Location - Create temp path if it doesn't exist";
            try
            {
                sTempPath = Path.Combine(sTempPath, "Temp");
                if (!NetworkSecurity.DirectoryExists(sTempPath))
                {
                    NetworkSecurity.DirectoryCreate(sTempPath);
                }
            }
            catch (Exception ex)
            {
                docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError;
                docManagerResult.DocManagerException = ex;
                return docManagerResult;
            }
            try
            {
                string sDayFolder = string.Empty;
                sDayFolder = DateTime.Now.ToString("yyyyMMdd");
                IEnumerable<string> oFoundFolders = NetworkSecurity.DirectoryEnumerateDirectories(sTempPath);
                List<string> oDayFolders = new List<string>();
                // The list is filled completely before any deletion starts, so folders are not
                // being removed while the directory enumeration is still being consumed.
                int nLastFound = Enumerable.Count(oFoundFolders) - 1;
                for (int i = 0; i <= nLastFound; i++)
                {
                    oDayFolders.Add(oFoundFolders.ElementAtOrDefault(i));
                }
                int nLastDayFolder = oDayFolders.Count - 1;
                for (int j = 0; j <= nLastDayFolder; j++)
                {
                    try
                    {
                        // The full paths are compared with a binary compare. The folder equal to
                        // today's path is kept, and every other one is deleted recursively.
                        if (Operators.CompareString(oDayFolders[j], Path.Combine(sTempPath, sDayFolder), TextCompare: false) != 0)
                        {
                            NetworkSecurity.DirectoryDelete(oDayFolders[j], true);
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
                sTempPath = Path.Combine(sTempPath, sDayFolder);
                if (!NetworkSecurity.DirectoryExists(sTempPath))
                {
                    NetworkSecurity.DirectoryCreate(sTempPath);
                }
            }
            catch (Exception ex)
            {
                docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError;
                docManagerResult.DocManagerException = ex;
                return docManagerResult;
            }
            try
            {
                string sTimeFolder = string.Empty;
                sTimeFolder = DateTime.Now.ToString("HHmmss");
                sTempPath = Path.Combine(sTempPath, sTimeFolder);
                if (!NetworkSecurity.DirectoryExists(sTempPath))
                {
                    NetworkSecurity.DirectoryCreate(sTempPath);
                }
            }
            catch (Exception ex)
            {
                docManagerResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError;
                docManagerResult.DocManagerException = ex;
                return docManagerResult;
            }
            // Output carries the path only on success; every failure step returns with
            // FileAccessError and the path left unset.
            docManagerResult.Output = sTempPath;
            return docManagerResult;
        }

        /// <summary>
        /// Reports whether Ionic.Zip's ZipFile constructor accepts sPath, boxed as object; callers
        /// turn it back into a bool with Conversions.ToBoolean. Only the open is tested, and no
        /// entry is read. DebuggerHidden stops the debugger from breaking inside this method while
        /// stepping.
        /// </summary>
        [DebuggerHidden]
        private static object IsValidZip(string sPath)
        {
            ZipFile zipFile = null;
            try
            {
                zipFile = new ZipFile(sPath);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
            finally
            {
                if (zipFile != null)
                {
                    try
                    {
                        zipFile.Dispose();
                    }
                    catch (Exception)
                    {
                    }
                    zipFile = null;
                }
            }
        }

        /// <summary>
        /// Returns null when the archive has no evlavel.xml or cannot be read. All exceptions are
        /// swallowed.
        /// </summary>
        private static XmlDocument GetEvlavelXML(string sPath, string sTempFolder)
        {
            ZipFile zipFile = null;
            XmlDocument result = null;
            try
            {
                zipFile = new ZipFile(sPath);
                // The entry is looked for at the archive root and extracted to
                // sTempFolder\evlavel.xml, overwriting a copy left there by an earlier step.
                zipFile.ExtractSelectedEntries("evlavel.xml", "", sTempFolder, ExtractExistingFileAction.OverwriteSilently);
                string sEvlavelXmlFile = Path.Combine(sTempFolder, "evlavel.xml");
                if (NetworkSecurity.FileExists(sEvlavelXmlFile))
                {
                    result = new XmlDocument();
                    result.Load(sEvlavelXmlFile);
                }
            }
            catch (Exception)
            {
            }
            // Disposal happens separately from the load, so the archive is closed even after a
            // failure, and the loaded XmlDocument does not depend on the archive.
            try
            {
                if (zipFile != null)
                {
                    zipFile.Dispose();
                    zipFile = null;
                }
            }
            catch (Exception)
            {
            }
            return result;
        }

        /// <summary>
        /// Writes evlavel.xml at the package root with the current save time, and links it from
        /// _rels/.rels when the entry is new.
        /// </summary>
        private static Exception SetEvlavelXML(string sPath, string sTempFolder)
        {
            ZipFile zipFile = null;
            Exception result = null;
            try
            {
                zipFile = new ZipFile(sPath);
                // Whether a root-level evlavel.xml exists decides both the choice between
                // UpdateFile and AddFile and whether .rels is touched.
                zipFile.ExtractSelectedEntries("evlavel.xml", "", sTempFolder, ExtractExistingFileAction.OverwriteSilently);
                string sEvlavelXmlFile = Path.Combine(sTempFolder, "evlavel.xml");
                bool bEvlavelXmlExists = false;
                if (NetworkSecurity.FileExists(sEvlavelXmlFile))
                {
                    bEvlavelXmlExists = true;
                }
                XmlDocument xmlDocument = null;
                XmlNamespaceManager xmlNamespaceManager;
                XmlAttribute xmlAttribute;
                if (!bEvlavelXmlExists)
                {
                    // The relationship is added only when evlavel.xml is new to the package and
                    // .rels has no entry targeting it.
                    zipFile.ExtractSelectedEntries(".rels", "_rels", sTempFolder, ExtractExistingFileAction.OverwriteSilently);
                    xmlDocument = new XmlDocument();
                    xmlDocument.Load(Path.Combine(sTempFolder, "_rels", ".rels"));
                    xmlNamespaceManager = new XmlNamespaceManager(xmlDocument.NameTable);
                    xmlNamespaceManager.AddNamespace("w", "http://schemas.openxmlformats.org/package/2006/relationships");
                    // Looks for a package relationship whose Target is exactly evlavel.xml; the
                    // prefix w is only a local alias for the relationships namespace.
                    XmlElement oRelationship = (XmlElement)xmlDocument.SelectSingleNode("w:Relationships/w:Relationship[@Target=\"evlavel.xml\"]", xmlNamespaceManager);
                    if (oRelationship == null)
                    {
                        // The new Id is one more than the highest numeric rId. With rId1, rId3 and
                        // rIdX present it is rId4, because rIdX fails to convert and counts as 0.
                        // Ids that do not start with rId are ignored.
                        int nMaxRId = 0;
                        foreach (XmlElement oExistingRelationship in xmlDocument.SelectNodes("w:Relationships/w:Relationship", xmlNamespaceManager))
                        {
                            xmlAttribute = (XmlAttribute)oExistingRelationship.Attributes.GetNamedItem("Id");
                            if (!string.IsNullOrEmpty(xmlAttribute.Value) && xmlAttribute.Value.IndexOf("rId") == 0)
                            {
                                string sRIdNumber = xmlAttribute.Value.Substring(3);
                                int nRId = 0;
                                try
                                {
                                    nRId = Conversions.ToInteger(sRIdNumber);
                                }
                                catch (Exception)
                                {
                                }
                                if (nRId != 0 && nRId > nMaxRId)
                                {
                                    nMaxRId = nRId;
                                }
                            }
                        }
                        oRelationship = xmlDocument.CreateElement("Relationship", "http://schemas.openxmlformats.org/package/2006/relationships");
                        xmlDocument.SelectSingleNode("w:Relationships", xmlNamespaceManager).AppendChild(oRelationship);
                        xmlAttribute = xmlDocument.CreateAttribute("Id");
                        xmlAttribute.Value = "rId" + (nMaxRId + 1).ToString();
                        oRelationship.Attributes.SetNamedItem(xmlAttribute);
                        xmlAttribute = xmlDocument.CreateAttribute("Type");
                        xmlAttribute.Value = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/xml";
                        oRelationship.Attributes.SetNamedItem(xmlAttribute);
                        xmlAttribute = xmlDocument.CreateAttribute("Target");
                        xmlAttribute.Value = "evlavel.xml";
                        oRelationship.Attributes.SetNamedItem(xmlAttribute);
                        // The edited .rels is saved in the scratch folder and replaced in the
                        // archive, and it is written out by the zipFile.Save below together with
                        // the stamp.
                        xmlDocument.Save(Path.Combine(sTempFolder, "_rels", ".rels"));
                        zipFile.UpdateFile(Path.Combine(sTempFolder, "_rels", ".rels"), "_rels");
                    }
                }
                // A fresh document is built on every call, so an existing evlavel.xml is replaced
                // by a single evlavel element that holds only lastevlavelsave.
                xmlDocument = new XmlDocument();
                XmlElement oEvlavelElement = xmlDocument.CreateElement("evlavel");
                xmlDocument.AppendChild(oEvlavelElement);
                // The same instant goes into the lastevlavelsave attribute and, after
                // zipFile.Save, into the file's last write time. The five-second check in the
                // converters depends on these two values matching.
                DateTime saveTime = DateTime.Now;
                xmlAttribute = xmlDocument.CreateAttribute("lastevlavelsave");
                xmlAttribute.Value = saveTime.ToString("yyyyMMddHHmmssfff");
                oEvlavelElement.Attributes.SetNamedItem(xmlAttribute);
                xmlDocument.Save(sEvlavelXmlFile);
                if (bEvlavelXmlExists)
                {
                    // An existing evlavel.xml entry is replaced and a missing one is added.
                    // AddFile would fail on an entry that already exists.
                    zipFile.UpdateFile(sEvlavelXmlFile, "");
                }
                else
                {
                    // AddFile places the new entry at the archive root, where the relationship
                    // added above points.
                    zipFile.AddFile(sEvlavelXmlFile, "");
                }
                zipFile.Save();
                NetworkSecurity.FileSetLastWriteTime(sPath, saveTime);
            }
            catch (Exception ex)
            {
                result = ex;
            }
            // A Dispose failure after a good save is still reported. The last block disposes
            // quietly after an earlier error.
            if (result == null)
            {
                try
                {
                    if (zipFile != null)
                    {
                        zipFile.Dispose();
                        zipFile = null;
                    }
                }
                catch (Exception ex)
                {
                    result = ex;
                }
            }
            try
            {
                if (zipFile != null)
                {
                    zipFile.Dispose();
                    zipFile = null;
                }
            }
            catch (Exception)
            {
            }
            return result;
        }

        /// <summary>
        /// Writes four string custom properties into docProps/custom.xml of an existing DOCX or
        /// XLSX package. When the package has word/document.xml, it also rewrites matching
        /// DOCPROPERTY fields there to show the new values. The package is edited in place through
        /// Ionic.Zip without Word. Only DocManagerException is filled on the returned result, so a
        /// null exception means success.
        /// </summary>
        public static DocManagerResult SetEvlavelDocumentProperties(string sPath, string sEvlavelSiteID, string sEvlavelTrackReference, string sEvlavelMatterReference, string sEvlavelVersionNumber)
        {
            ZipFile zipFile = null;
            Exception docManagerException = null;
            bool bCustomPartExists = false;
            // Path.GetExtension includes the dot, as in ".docx", so the first character is removed
            // below before the upper-case test.
            string sFileExtension = Path.GetExtension(sPath);
            if (string.IsNullOrEmpty(sFileExtension))
            {
                DocManagerResult oErrorResult = new DocManagerResult();
                oErrorResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.NoConverterForThisType;
                oErrorResult.DocManagerException = new Exception("We cannot add evlavel properties to this type of document");
                oErrorResult.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo;
                oErrorResult.DocManagerAdditionalOutput = "Cannot convert document " + sPath + ". It contains no extension so we cannot establish its type";
                return oErrorResult;
            }
            if (Operators.CompareString(sFileExtension.Substring(0, 1), ".", TextCompare: false) == 0)
            {
                sFileExtension = sFileExtension.Substring(1);
            }
            sFileExtension = sFileExtension.ToUpper();
            if (Operators.CompareString(sFileExtension, "DOCX", TextCompare: false) != 0 && Operators.CompareString(sFileExtension, "XLSX", TextCompare: false) != 0)
            {
                DocManagerResult oErrorResult = new DocManagerResult();
                oErrorResult.DocManagerExceptionCode = DocManagerResult.ExceptionCode.NoConverterForThisType;
                oErrorResult.DocManagerException = new Exception("We cannot add evlavel properties to this type of document");
                oErrorResult.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo;
                oErrorResult.DocManagerAdditionalOutput = "Cannot add evlavel properties to document " + sPath + " of type \"" + sFileExtension + "\"";
                return oErrorResult;
            }
            // Recomputes the extension from the last dot in the whole path. For a path that passed
            // the check above, this gives the same DOCX or XLSX.
            if (sPath.LastIndexOf(".") < 0)
            {
                sFileExtension = string.Empty;
            }
            else
            {
                sFileExtension = sPath.Substring(sPath.LastIndexOf(".") + 1).ToUpper();
            }
            DocManagerResult oTempPathResult = CreateTempPath();
            if (oTempPathResult.DocManagerException != null)
            {
                return oTempPathResult;
            }
            string sTempFolder = oTempPathResult.Output;
            oTempPathResult = null;
            DocManagerResult docManagerResult = new DocManagerResult();
            try
            {
                zipFile = new ZipFile(sPath);
                // When custom.xml is not in docProps, the relationship, the content type override
                // and the part itself all have to be created.
                zipFile.ExtractSelectedEntries("custom.xml", "docProps", sTempFolder, ExtractExistingFileAction.OverwriteSilently);
                string sCustomXmlFile = Path.Combine(sTempFolder, "docProps", "custom.xml");
                if (NetworkSecurity.FileExists(sCustomXmlFile))
                {
                    bCustomPartExists = true;
                }
                XmlDocument xmlDocument = null;
                XmlNamespaceManager xmlNamespaceManager;
                XmlAttribute xmlAttribute;
                if (!bCustomPartExists)
                {
                    zipFile.ExtractSelectedEntries(".rels", "_rels", sTempFolder, ExtractExistingFileAction.OverwriteSilently);
                    xmlDocument = new XmlDocument();
                    xmlDocument.Load(Path.Combine(sTempFolder, "_rels", ".rels"));
                    xmlNamespaceManager = new XmlNamespaceManager(xmlDocument.NameTable);
                    xmlNamespaceManager.AddNamespace("w", "http://schemas.openxmlformats.org/package/2006/relationships");
                    XmlElement oRelationship = (XmlElement)xmlDocument.SelectSingleNode("w:Relationships/w:Relationship[@Target=\"docProps/custom.xml\"]", xmlNamespaceManager);
                    if (oRelationship == null)
                    {
                        // Uses the same highest-rId-plus-one rule as SetEvlavelXML: rId2 and rId7
                        // give rId8.
                        int nMaxRId = 0;
                        foreach (XmlElement oExistingRelationship in xmlDocument.SelectNodes("w:Relationships/w:Relationship", xmlNamespaceManager))
                        {
                            xmlAttribute = (XmlAttribute)oExistingRelationship.Attributes.GetNamedItem("Id");
                            if (!string.IsNullOrEmpty(xmlAttribute.Value) && xmlAttribute.Value.IndexOf("rId") == 0)
                            {
                                string sRIdNumber = xmlAttribute.Value.Substring(3);
                                int nRId = 0;
                                try
                                {
                                    nRId = Conversions.ToInteger(sRIdNumber);
                                }
                                catch (Exception)
                                {
                                }
                                if (nRId != 0 && nRId > nMaxRId)
                                {
                                    nMaxRId = nRId;
                                }
                            }
                        }
                        oRelationship = xmlDocument.CreateElement("Relationship", "http://schemas.openxmlformats.org/package/2006/relationships");
                        xmlDocument.SelectSingleNode("w:Relationships", xmlNamespaceManager).AppendChild(oRelationship);
                        xmlAttribute = xmlDocument.CreateAttribute("Id");
                        xmlAttribute.Value = "rId" + (nMaxRId + 1).ToString();
                        oRelationship.Attributes.SetNamedItem(xmlAttribute);
                        xmlAttribute = xmlDocument.CreateAttribute("Type");
                        xmlAttribute.Value = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/custom-properties";
                        oRelationship.Attributes.SetNamedItem(xmlAttribute);
                        xmlAttribute = xmlDocument.CreateAttribute("Target");
                        xmlAttribute.Value = "docProps/custom.xml";
                        oRelationship.Attributes.SetNamedItem(xmlAttribute);
                        xmlDocument.Save(Path.Combine(sTempFolder, "_rels", ".rels"));
                        zipFile.UpdateFile(Path.Combine(sTempFolder, "_rels", ".rels"), "_rels");
                        // The new part also needs its content type, or Office ignores it.
                        zipFile["[Content_Types].xml"].Extract(sTempFolder, ExtractExistingFileAction.OverwriteSilently);
                        xmlDocument = new XmlDocument();
                        xmlDocument.Load(Path.Combine(sTempFolder, "[Content_Types].xml"));
                        // Reached only when the custom part is new and .rels had no relationship
                        // to docProps/custom.xml. The override is appended to the root Types
                        // element.
                        XmlElement oOverride = xmlDocument.CreateElement("Override", "http://schemas.openxmlformats.org/package/2006/content-types");
                        oOverride.SetAttribute("PartName", "/docProps/custom.xml");
                        oOverride.SetAttribute("ContentType", "application/vnd.openxmlformats-officedocument.custom-properties+xml");
                        xmlDocument.DocumentElement.AppendChild(oOverride);
                        xmlDocument.Save(Path.Combine(sTempFolder, "[Content_Types].xml"));
                        zipFile.UpdateFile(Path.Combine(sTempFolder, "[Content_Types].xml"), "");
                    }
                }
                xmlDocument = new XmlDocument();
                if (!bCustomPartExists)
                {
                    if (!NetworkSecurity.DirectoryExists(Path.Combine(sTempFolder, "docProps")))
                    {
                        NetworkSecurity.DirectoryCreate(Path.Combine(sTempFolder, "docProps"));
                    }
                    // A new custom.xml starts as an empty Properties element with the
                    // custom-properties and vt namespaces. It is written to the scratch folder and
                    // then loaded below in the same way as an existing file.
                    NetworkSecurity.FileWriteAllText(sCustomXmlFile, "<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?>\r\n<Properties xmlns=\"http://schemas.openxmlformats.org/officeDocument/2006/custom-properties\" xmlns:vt=\"http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes\"></Properties>");
                }
                xmlDocument.Load(sCustomXmlFile);
                xmlNamespaceManager = new XmlNamespaceManager(xmlDocument.NameTable);
                xmlNamespaceManager.AddNamespace("x", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties");
                xmlNamespaceManager.AddNamespace("vt", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes");
                XmlElement oProperties = (XmlElement)xmlDocument.SelectSingleNode("x:Properties", xmlNamespaceManager);
                // New pids start from 2, are raised to the largest positive pid present, and then
                // one is added. With no properties the first new pid is 3; with pids 2 and 5
                // present it is 6. Each property added after that takes the next number.
                int nNextPid = 2;
                XmlElement oProperty;
                foreach (XmlElement oExistingProperty in oProperties.SelectNodes("x:property", xmlNamespaceManager))
                {
                    xmlAttribute = (XmlAttribute)oExistingProperty.Attributes.GetNamedItem("pid");
                    if (xmlAttribute != null)
                    {
                        int nPid = 0;
                        try
                        {
                            nPid = Conversions.ToInteger(xmlAttribute.Value);
                        }
                        catch (Exception)
                        {
                        }
                        if (nPid > 0 && nNextPid < nPid)
                        {
                            nNextPid = nPid;
                        }
                    }
                }
                nNextPid++;
                // Each of the four names is found by its name attribute and created if absent. An
                // existing property keeps its pid and fmtid, and only its vt:lpwstr text is
                // replaced.
                oProperty = (XmlElement)oProperties.SelectSingleNode("x:property[@name=\"EvlavelSiteID\"]", xmlNamespaceManager);
                if (oProperty == null)
                {
                    oProperty = xmlDocument.CreateElement("property", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties");
                    oProperties.AppendChild(oProperty);
                    xmlAttribute = xmlDocument.CreateAttribute("fmtid");
                    // Every newly created property gets this same fixed fmtid value.
                    xmlAttribute.Value = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}";
                    oProperty.Attributes.SetNamedItem(xmlAttribute);
                    xmlAttribute = xmlDocument.CreateAttribute("pid");
                    xmlAttribute.Value = nNextPid.ToString();
                    oProperty.Attributes.SetNamedItem(xmlAttribute);
                    nNextPid++;
                    xmlAttribute = xmlDocument.CreateAttribute("name");
                    xmlAttribute.Value = "EvlavelSiteID";
                    oProperty.Attributes.SetNamedItem(xmlAttribute);
                }
                // If an existing property holds its value in a different vt type, a vt:lpwstr is
                // appended next to it rather than replacing it.
                XmlElement oPropertyValue = (XmlElement)oProperty.SelectSingleNode("vt:lpwstr", xmlNamespaceManager);
                if (oPropertyValue == null)
                {
                    oPropertyValue = xmlDocument.CreateElement("vt:lpwstr", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes");
                    oProperty.AppendChild(oPropertyValue);
                }
                // InnerText stores the value as escaped text, so characters such as < or & do not
                // become markup.
                oPropertyValue.InnerText = sEvlavelSiteID;
                oProperty = (XmlElement)oProperties.SelectSingleNode("x:property[@name=\"EvlavelTrackReference\"]", xmlNamespaceManager);
                if (oProperty == null)
                {
                    oProperty = xmlDocument.CreateElement("property", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties");
                    oProperties.AppendChild(oProperty);
                    xmlAttribute = xmlDocument.CreateAttribute("fmtid");
                    xmlAttribute.Value = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}";
                    oProperty.Attributes.SetNamedItem(xmlAttribute);
                    xmlAttribute = xmlDocument.CreateAttribute("pid");
                    xmlAttribute.Value = nNextPid.ToString();
                    oProperty.Attributes.SetNamedItem(xmlAttribute);
                    nNextPid++;
                    xmlAttribute = xmlDocument.CreateAttribute("name");
                    xmlAttribute.Value = "EvlavelTrackReference";
                    oProperty.Attributes.SetNamedItem(xmlAttribute);
                }
                oPropertyValue = (XmlElement)oProperty.SelectSingleNode("vt:lpwstr", xmlNamespaceManager);
                if (oPropertyValue == null)
                {
                    oPropertyValue = xmlDocument.CreateElement("vt:lpwstr", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes");
                    oProperty.AppendChild(oPropertyValue);
                }
                oPropertyValue.InnerText = sEvlavelTrackReference;
                oProperty = (XmlElement)oProperties.SelectSingleNode("x:property[@name=\"EvlavelMatterReference\"]", xmlNamespaceManager);
                if (oProperty == null)
                {
                    oProperty = xmlDocument.CreateElement("property", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties");
                    oProperties.AppendChild(oProperty);
                    xmlAttribute = xmlDocument.CreateAttribute("fmtid");
                    xmlAttribute.Value = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}";
                    oProperty.Attributes.SetNamedItem(xmlAttribute);
                    xmlAttribute = xmlDocument.CreateAttribute("pid");
                    xmlAttribute.Value = nNextPid.ToString();
                    oProperty.Attributes.SetNamedItem(xmlAttribute);
                    nNextPid++;
                    xmlAttribute = xmlDocument.CreateAttribute("name");
                    xmlAttribute.Value = "EvlavelMatterReference";
                    oProperty.Attributes.SetNamedItem(xmlAttribute);
                }
                oPropertyValue = (XmlElement)oProperty.SelectSingleNode("vt:lpwstr", xmlNamespaceManager);
                if (oPropertyValue == null)
                {
                    oPropertyValue = xmlDocument.CreateElement("vt:lpwstr", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes");
                    oProperty.AppendChild(oPropertyValue);
                }
                oPropertyValue.InnerText = sEvlavelMatterReference;
                oProperty = (XmlElement)oProperties.SelectSingleNode("x:property[@name=\"EvlavelVersionNumber\"]", xmlNamespaceManager);
                if (oProperty == null)
                {
                    oProperty = xmlDocument.CreateElement("property", "http://schemas.openxmlformats.org/officeDocument/2006/custom-properties");
                    oProperties.AppendChild(oProperty);
                    xmlAttribute = xmlDocument.CreateAttribute("fmtid");
                    xmlAttribute.Value = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}";
                    oProperty.Attributes.SetNamedItem(xmlAttribute);
                    xmlAttribute = xmlDocument.CreateAttribute("pid");
                    xmlAttribute.Value = nNextPid.ToString();
                    oProperty.Attributes.SetNamedItem(xmlAttribute);
                    nNextPid++;
                    xmlAttribute = xmlDocument.CreateAttribute("name");
                    xmlAttribute.Value = "EvlavelVersionNumber";
                    oProperty.Attributes.SetNamedItem(xmlAttribute);
                }
                oPropertyValue = (XmlElement)oProperty.SelectSingleNode("vt:lpwstr", xmlNamespaceManager);
                if (oPropertyValue == null)
                {
                    oPropertyValue = xmlDocument.CreateElement("vt:lpwstr", "http://schemas.openxmlformats.org/officeDocument/2006/docPropsVTypes");
                    oProperty.AppendChild(oPropertyValue);
                }
                oPropertyValue.InnerText = sEvlavelVersionNumber;
                xmlDocument.Save(sCustomXmlFile);
                // UpdateFile replaces an existing entry, while AddFile is used for a new part
                // because it does not replace an existing entry.
                if (bCustomPartExists)
                {
                    zipFile.UpdateFile(sCustomXmlFile, "docProps");
                }
                else
                {
                    zipFile.AddFile(sCustomXmlFile, "docProps");
                }
            }
            catch (Exception ex)
            {
                docManagerException = ex;
            }
            // This stage runs only if the properties stage succeeded. XLSX packages keep their
            // content under xl, so for them the file check below normally fails and the stage is
            // skipped.
            if (docManagerException == null)
            {
                try
                {
                    zipFile.ExtractSelectedEntries("document.xml", "word", sTempFolder, ExtractExistingFileAction.OverwriteSilently);
                    string sDocumentXmlFile = Path.Combine(sTempFolder, "word", "document.xml");
                    if (NetworkSecurity.FileExists(sDocumentXmlFile))
                    {
                        XmlDocument oDocumentXml = new XmlDocument();
                        oDocumentXml.Load(sDocumentXmlFile);
                        XmlNamespaceManager oDocumentNsManager = new XmlNamespaceManager(oDocumentXml.NameTable);
                        if (Operators.CompareString(sFileExtension, "DOCX", TextCompare: false) == 0)
                        {
                            oDocumentNsManager.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main");
                        }
                        else if (Operators.CompareString(sFileExtension, "XLSX", TextCompare: false) == 0)
                        {
                            oDocumentNsManager.AddNamespace("s", "http://schemas.openxmlformats.org/spreadsheetml/2006/main");
                        }
                        string sInstruction;
                        // Matches any w:instrText whose text has the property name between spaces.
                        // The instruction becomes " DOCPROPERTY EvlavelSiteID 42 \* MERGEFORMAT "
                        // for the value 42 and still matches on the next call. If the next sibling
                        // of the instruction's run holds a w:fldChar of type separate, the run
                        // after that, which holds the displayed result, gets the value in its w:t,
                        // so the field shows the new value without an update.
                        foreach (XmlElement oInstrText in oDocumentXml.SelectNodes("*//w:instrText[contains(., \" DOCPROPERTY EvlavelSiteID \")]", oDocumentNsManager))
                        {
                            sInstruction = " DOCPROPERTY EvlavelSiteID " + sEvlavelSiteID + " \\* MERGEFORMAT ";
                            oInstrText.InnerText = sInstruction;
                            XmlElement oFieldElement = (XmlElement)oInstrText.ParentNode;
                            bool bSeparateFollows = false;
                            if (oFieldElement != null)
                            {
                                // The sibling is cast straight to XmlElement, and the separate
                                // test looks up the attribute by its prefixed name, w:fldCharType.
                                oFieldElement = (XmlElement)oFieldElement.NextSibling;
                                if (oFieldElement.SelectSingleNode("w:fldChar", oDocumentNsManager) != null && oFieldElement.SelectSingleNode("w:fldChar", oDocumentNsManager).Attributes.GetNamedItem("w:fldCharType") != null && Operators.CompareString(oFieldElement.SelectSingleNode("w:fldChar", oDocumentNsManager).Attributes.GetNamedItem("w:fldCharType").Value, "separate", TextCompare: false) == 0)
                                {
                                    bSeparateFollows = true;
                                }
                            }
                            if (!bSeparateFollows)
                            {
                                oFieldElement = null;
                            }
                            if (oFieldElement != null)
                            {
                                oFieldElement = (XmlElement)oFieldElement.NextSibling;
                                if (oFieldElement != null)
                                {
                                    oFieldElement = (XmlElement)oFieldElement.SelectSingleNode("w:t", oDocumentNsManager);
                                    if (oFieldElement != null)
                                    {
                                        oFieldElement.InnerText = sEvlavelSiteID;
                                    }
                                }
                            }
                        }
                        // Repeats the same instruction and display rewrite for
                        // EvlavelTrackReference.
                        foreach (XmlElement oInstrText in oDocumentXml.SelectNodes("*//w:instrText[contains(., \" DOCPROPERTY EvlavelTrackReference \")]", oDocumentNsManager))
                        {
                            sInstruction = " DOCPROPERTY EvlavelTrackReference " + sEvlavelTrackReference + " \\* MERGEFORMAT ";
                            oInstrText.InnerText = sInstruction;
                            XmlElement oFieldElement = (XmlElement)oInstrText.ParentNode;
                            bool bSeparateFollows = false;
                            if (oFieldElement != null)
                            {
                                oFieldElement = (XmlElement)oFieldElement.NextSibling;
                                if (oFieldElement.SelectSingleNode("w:fldChar", oDocumentNsManager) != null && oFieldElement.SelectSingleNode("w:fldChar", oDocumentNsManager).Attributes.GetNamedItem("w:fldCharType") != null && Operators.CompareString(oFieldElement.SelectSingleNode("w:fldChar", oDocumentNsManager).Attributes.GetNamedItem("w:fldCharType").Value, "separate", TextCompare: false) == 0)
                                {
                                    bSeparateFollows = true;
                                }
                            }
                            if (!bSeparateFollows)
                            {
                                oFieldElement = null;
                            }
                            if (oFieldElement != null)
                            {
                                oFieldElement = (XmlElement)oFieldElement.NextSibling;
                                if (oFieldElement != null)
                                {
                                    oFieldElement = (XmlElement)oFieldElement.SelectSingleNode("w:t", oDocumentNsManager);
                                    if (oFieldElement != null)
                                    {
                                        oFieldElement.InnerText = sEvlavelTrackReference;
                                    }
                                }
                            }
                        }
                        // Repeats the same instruction and display rewrite for
                        // EvlavelVersionNumber.
                        foreach (XmlElement oInstrText in oDocumentXml.SelectNodes("*//w:instrText[contains(., \" DOCPROPERTY EvlavelVersionNumber \")]", oDocumentNsManager))
                        {
                            sInstruction = " DOCPROPERTY EvlavelVersionNumber " + sEvlavelVersionNumber + " \\* MERGEFORMAT ";
                            oInstrText.InnerText = sInstruction;
                            XmlElement oFieldElement = (XmlElement)oInstrText.ParentNode;
                            bool bSeparateFollows = false;
                            if (oFieldElement != null)
                            {
                                oFieldElement = (XmlElement)oFieldElement.NextSibling;
                                if (oFieldElement.SelectSingleNode("w:fldChar", oDocumentNsManager) != null && oFieldElement.SelectSingleNode("w:fldChar", oDocumentNsManager).Attributes.GetNamedItem("w:fldCharType") != null && Operators.CompareString(oFieldElement.SelectSingleNode("w:fldChar", oDocumentNsManager).Attributes.GetNamedItem("w:fldCharType").Value, "separate", TextCompare: false) == 0)
                                {
                                    bSeparateFollows = true;
                                }
                            }
                            if (!bSeparateFollows)
                            {
                                oFieldElement = null;
                            }
                            if (oFieldElement != null)
                            {
                                oFieldElement = (XmlElement)oFieldElement.NextSibling;
                                if (oFieldElement != null)
                                {
                                    oFieldElement = (XmlElement)oFieldElement.SelectSingleNode("w:t", oDocumentNsManager);
                                    if (oFieldElement != null)
                                    {
                                        oFieldElement.InnerText = sEvlavelVersionNumber;
                                    }
                                }
                            }
                        }
                        // Saved and replaced in the archive only when the part existed, alongside
                        // the custom.xml changes.
                        oDocumentXml.Save(Path.Combine(sTempFolder, "word", "document.xml"));
                        zipFile.UpdateFile(Path.Combine(sTempFolder, "word", "document.xml"), "word");
                    }
                }
                catch (Exception ex)
                {
                    docManagerException = ex;
                }
            }
            if (docManagerException == null)
            {
                try
                {
                    // Every archive edit made in this method reaches the file only through this
                    // Save.
                    zipFile.Save();
                }
                catch (Exception ex)
                {
                    try
                    {
                        if (zipFile != null)
                        {
                            zipFile.Dispose();
                            zipFile = null;
                        }
                    }
                    catch (Exception)
                    {
                    }
                    docManagerException = ex;
                }
            }
            if (docManagerException == null)
            {
                try
                {
                    if (zipFile != null)
                    {
                        zipFile.Dispose();
                        zipFile = null;
                    }
                }
                catch (Exception ex)
                {
                    docManagerException = ex;
                }
            }
            try
            {
                if (zipFile != null)
                {
                    zipFile.Dispose();
                    zipFile = null;
                }
            }
            catch (Exception)
            {
            }
            // Only the exception is set, so the result codes, CurrentAction and Output keep their
            // defaults.
            docManagerResult.DocManagerException = docManagerException;
            return docManagerResult;
        }

        /// <summary>
        /// Splits sOriginal at the last directory separator only (a backslash on Windows). A name
        /// without one is resolved against the current directory. The reassignment of sOriginal
        /// does not reach the caller.
        /// </summary>
        private static bool ExtractFilePath(string sOriginal, string sTempFolder, DocManagerResult oRes, ref string sFileName, ref string sFilePath)
        {
            try
            {
                int nLastSeparator = sOriginal.LastIndexOf(Path.DirectorySeparatorChar);
                if (nLastSeparator < 0)
                {
                    sFileName = sOriginal;
                    // A bare file name is resolved against the process's current directory, so
                    // "memo.doc" run from C:\work gives sFilePath C:\work, which later becomes the
                    // default target folder.
                    sFilePath = Directory.GetCurrentDirectory();
                    if (NetworkSecurity.FileExists(Path.Combine(sFilePath, sFileName)))
                    {
                        sOriginal = Path.Combine(sFilePath, sFileName);
                    }
                }
                else
                {
                    // "C:\in\a.rtf" splits into sFileName a.rtf and sFilePath C:\in; a path ending
                    // in a separator gives an empty file name.
                    sFileName = sOriginal.Substring(nLastSeparator + 1);
                    sFilePath = sOriginal.Substring(0, nLastSeparator);
                }
                return true;
            }
            catch (Exception ex)
            {
                // A failure is reported as FileNameError with sOriginal as extra output, and the
                // scratch folder is removed here so the caller can return at once.
                oRes.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileNameError;
                oRes.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo;
                oRes.DocManagerAdditionalOutput = sOriginal;
                oRes.DocManagerException = ex;
                try
                {
                    if (NetworkSecurity.DirectoryExists(sTempFolder))
                    {
                        NetworkSecurity.DirectoryDelete(sTempFolder, true);
                    }
                }
                catch (Exception)
                {
                }
                return false;
            }
        }

        /// <summary>
        /// Returns the text after the last dot of the full path, without the dot and with its case
        /// unchanged; callers upper-case it. sFileName and sTempFolder are used only on failure, to
        /// report the name and to clean up.
        /// </summary>
        private static bool ExtractFileExtension(string sOriginal, string sTempFolder, string sFileName, DocManagerResult oRes, ref string sFileExtension)
        {
            try
            {
                int nLastDot = sOriginal.LastIndexOf(".");
                // "C:\in\report.v2.Rtf" gives "Rtf", while "C:\in.old\readme" gives "old\readme",
                // which no type check accepts.
                sFileExtension = ((nLastDot >= 0) ? sOriginal.Substring(nLastDot + 1) : string.Empty);
                return true;
            }
            catch (Exception ex)
            {
                oRes.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo;
                oRes.DocManagerAdditionalOutput = sFileName;
                oRes.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileNameError;
                oRes.DocManagerException = ex;
                try
                {
                    if (NetworkSecurity.DirectoryExists(sTempFolder))
                    {
                        NetworkSecurity.DirectoryDelete(sTempFolder, true);
                    }
                }
                catch (Exception)
                {
                }
                return false;
            }
        }

        /// <summary>
        /// Resolves and validates the output folder. A null or empty sPath becomes the source
        /// folder, and the resolved value flows back through ref even when the check fails.
        /// </summary>
        private static bool CheckTargetPath(DocManagerResult oRes, string sTempFolder, string sFilePath, ref string sPath)
        {
            if (string.IsNullOrEmpty(sPath))
            {
                sPath = sFilePath;
            }
            try
            {
                if (!NetworkSecurity.DirectoryExists(sPath))
                {
                    oRes.DocManagerExceptionCode = DocManagerResult.ExceptionCode.PathDoesNotExist;
                    // PathDoesNotExist is set before the throw so the catch keeps it. An exception
                    // thrown by DirectoryExists itself leaves the code at its default.
                    throw new Exception("Directory " + sPath + " does not exist");
                }
                return true;
            }
            catch (Exception ex)
            {
                // The extra output carries the resolved path, so for an empty input it shows the
                // source folder that was tried.
                oRes.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo;
                oRes.DocManagerAdditionalOutput = sPath;
                oRes.DocManagerException = ex;
                try
                {
                    if (NetworkSecurity.DirectoryExists(sTempFolder))
                    {
                        NetworkSecurity.DirectoryDelete(sTempFolder, true);
                    }
                }
                catch (Exception)
                {
                }
                return false;
            }
        }

        /// <summary>
        /// Reads the file's attributes only as a test that sOriginal can be reached; the attributes
        /// themselves are discarded.
        /// </summary>
        private static bool CheckOriginalFile(string sOriginal, DocManagerResult oRes, string sTempFolder)
        {
            try
            {
                NetworkSecurity.FileGetAttributes(sOriginal);
                return true;
            }
            catch (Exception ex)
            {
                oRes.DocManagerAdditionalOutputCode = DocManagerResult.AdditionalOutputCode.AdditionalErrorInfo;
                oRes.DocManagerAdditionalOutput = sOriginal;
                // Reported as FileAccessError with sOriginal as extra output, and the scratch
                // folder is removed before returning false.
                oRes.DocManagerExceptionCode = DocManagerResult.ExceptionCode.FileAccessError;
                oRes.DocManagerException = ex;
                try
                {
                    if (NetworkSecurity.DirectoryExists(sTempFolder))
                    {
                        NetworkSecurity.DirectoryDelete(sTempFolder, true);
                    }
                }
                catch (Exception)
                {
                }
                return false;
            }
        }
    }
}
