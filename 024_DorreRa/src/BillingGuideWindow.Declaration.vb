Partial Public Class BillingGuideWindow

  Inherits System.Windows.Window
  Implements IDialog
  Implements System.ComponentModel.INotifyPropertyChanged

#Region "Properties & Variables"

#End Region

End Class
