Partial Public Class SystemSettingsWindow
    Inherits System.Windows.Window

End Class
