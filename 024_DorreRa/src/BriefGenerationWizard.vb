Imports System.Windows.Forms
Imports DorreRa.obdanor
Imports System.Windows.Controls
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Security.Permissions

Partial Public Class BriefGenerationWizard
    ''' <summary>
    ''' NoSelectionMade (-1) marks that no output option is chosen yet; the others count up from
    ''' 0.
    ''' </summary>
    Private Enum briefgenerationoptions
        NoSelectionMade = -1
        Folder = 0
        WordOnly = 1
        PDFOnly = 2
        WordAndPDF = 3
        PDFOptimised = 4
        ''' <summary>
        ''' The folder option's other name: only the brief's XML is kept and its folder opened.
        ''' </summary>
        XMLOnly = 0
    End Enum
End Class
