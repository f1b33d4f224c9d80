''' <summary>
''' Operation codes of the grey image calls. WelteLio inherits this class, so it reaches the
''' ZalleFenAPI functions and structures unqualified.
''' </summary>
Public Class ZalleFenEnums
    Inherits ZalleFenAPI

    Public Enum ampProcess
        ampRemoveGrayscale = 1
    End Enum

    Public Enum ampGrayFlags
        ampGrayConvertEnhancedThreshold = 7
    End Enum

End Class
