using System;

namespace KHDocManager
{
    /// <summary>
    /// The outcome of a DocManager call: the step it reached (CurrentAction), the file it produced
    /// (Output), the error and its code when it failed, and any further output with its code. A new
    /// result has neither an error nor an output code.
    /// </summary>
    public class DocManagerResult
    {
        public enum ExceptionCode
        {
            None,
            NoConverterForThisType,
            FileAccessError,
            FileNameError,
            MicrosoftApplicationError,
            ArchiveHandlerError,
            ParseError,
            PathDoesNotExist,
            UnsupportedFileType
        }

        public enum AdditionalOutputCode
        {
            None,
            AdditionalErrorInfo,
            FileAlreadyConvertedSuccessfully,
            SuccessfullyConvertedOriginalCopiedToNewLocation,
            Info,
            NoChangeRequired,
            NoConversionRequired
        }

        public string CurrentAction { get; set; }

        public string Output { get; set; }

        public Exception DocManagerException { get; set; }

        public ExceptionCode DocManagerExceptionCode { get; set; }

        public string DocManagerAdditionalOutput { get; set; }

        public AdditionalOutputCode DocManagerAdditionalOutputCode { get; set; }
    }
}
