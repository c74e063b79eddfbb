Partial Public Class RolesPage
    Inherits GridPage
End Class
