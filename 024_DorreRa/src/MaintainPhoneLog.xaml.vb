' Declares the window class with an empty body, adding no members here.
Imports System.Windows
Public Class MaintainPhoneLogWindow

End Class
