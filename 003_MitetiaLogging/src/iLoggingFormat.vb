''' <summary>
''' Interface for Log Format Behaviours
''' </summary>
Public Interface ILoggingFormat

    ''' <summary>
    ''' Each implementing format writes the given logging object's content out as formatted text.
    ''' </summary>
    Sub WriteFmt2String(ByVal vbfLogging As bfLogging)

End Interface
