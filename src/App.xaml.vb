''' <summary>
''' WPF application object, adding nothing to System.Windows.Application's inherited behavior.
''' </summary>
Class Application
  Inherits System.Windows.Application
End Class
