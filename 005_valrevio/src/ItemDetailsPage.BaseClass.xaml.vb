Partial Public Class ItemDetailsPage
    Inherits System.Windows.Controls.Page

End Class
