' Declares an empty control class and brings the DevExpress WPF grid namespace into scope.
Imports DevExpress.Xpf.Grid
Public Class MyLookupSelectGrid

End Class
