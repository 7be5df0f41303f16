Namespace Global.AmosExtensions

    ''' <summary>
    ''' User code that the program compiles, and the languages it can be written in.
    ''' </summary>
    Public Class CustomCode
        Public Enum Languages
            VisualBasic
        End Enum
    End Class

End Namespace
