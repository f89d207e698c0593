Partial Public Class MainPanel
    Inherits System.Windows.Forms.Form


End Class
