Friend NotInheritable Class PersonnelRecordTabs
    Inherits WorkforceTabs

    Public Sub New()
        Multiline = True
        SizeMode = TabSizeMode.Normal
        Padding = New Point(16, 8)
        ItemSize = New Size(120, 42)
    End Sub
End Class
