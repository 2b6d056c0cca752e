''' <summary>
''' The Azure blob storage and previewer settings moved down from Globals to KHCommonControls.Globals
''' (so that TelleVia reaches them); inheriting it keeps Globals.UseAzureBlobStorage and the rest
''' working where the system configuration (SystemConfigurationDialog) and the case plan set-up
''' (CaseWorkflowSetupDialog) read and write them.
''' </summary>
Partial Public Class Globals
    Inherits KHCommonControls.Globals

    ''' <summary>
    ''' True while the program runs under the debugger: the control manager's script generation
    ''' (KeyhouseControlManagerDialog) and the control groups' script generation
    ''' (EvlavelControlGroupsWindow) work only then; LoadScreen reads it too.
    ''' </summary>
    Public Shared ReadOnly Property InIDE As Boolean
        Get
            Return System.Diagnostics.Debugger.IsAttached
        End Get
    End Property

End Class
