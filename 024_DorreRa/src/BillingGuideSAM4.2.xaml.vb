Partial Public Class BillingGuideWindow

  Inherits System.Windows.Window
  Implements DorreRa.IDialog
  Implements System.ComponentModel.INotifyPropertyChanged

#Region "Properties & Variables"

#End Region

End Class
