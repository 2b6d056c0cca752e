#Region "Imports"
Imports EvlavelCOM
Imports KHCommonControls.Global_Items
Imports DorreRa.FrameworkStructure
Imports System.ServiceModel
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

#End Region

Partial Public Class RibbonBarHome
    Inherits UserControl
    Implements IRibbonBar

#Region "Controls"
#End Region

#Region "Intialise"

#End Region

#Region "Documents"

#End Region

#Region "Bricks Timers"

#End Region

#Region "Set Errors/Meeting"

#End Region

#Region "Fee Invoice"

#End Region

#Region "Month End Rotations"


#End Region

End Class
