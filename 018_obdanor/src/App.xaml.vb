''' <summary>
''' Supplies the WPF application object, adding nothing to the inherited System.Windows.Application
''' behavior.
''' </summary>
Class Application
    Inherits System.Windows.Application

End Class
