''' <summary>
''' The wizard's pages, in the order acNext walks them.
''' </summary>
Public Enum enPages
    WelcomePage
    LicencePage
    PasswordPage
    FilesPage
End Enum
