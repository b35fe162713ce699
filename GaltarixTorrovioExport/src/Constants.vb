''' <summary>
''' Indexes of the setup dialog's tab pages.
''' </summary>
Public Class Constants
    Public Enum TabPageIndex
        GeneralTab = 0
        DocumentTab = 1
    End Enum
End Class
