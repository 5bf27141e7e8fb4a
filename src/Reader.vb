' The hidden window whose Handle receives the reader's plug and unplug notices.
Public Class Reader
    Inherits System.Windows.Forms.Form
End Class
