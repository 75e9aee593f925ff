''' <summary>
''' Declares integer enums for paging, back/next placement and display, page-number display and
''' results placement, plus an interface through which pages receive a new language LCID.
''' </summary>
Public Enum PagingModeType As Integer
    PostBack
    QueryString
End Enum

Public Enum BackNextLocationType As Integer
    Right
    Left
    Split
    None
End Enum

Public Enum BackNextDisplayType As Integer
    Buttons
    HyperLinks
End Enum

Public Enum PageNumbersDisplayType As Integer
    Numbers
    Results
End Enum

Public Enum ResultsLocationType As Integer
    Top
    Bottom
    None
End Enum

Namespace Pages
    Public Interface IPageNotify
        Sub LanguageChanged(LCID As Integer)
    End Interface
End Namespace
