''' <summary>
''' Contract with a single operation, Close, for a help screen.
''' </summary>
Public Interface IHelpScreen
    Sub Close()
End Interface
