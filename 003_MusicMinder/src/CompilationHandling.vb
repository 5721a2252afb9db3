''' <summary>
''' Three choices for compilations: detect per album, or treat none or all as one.
''' </summary>
Public Enum CompilationHandling
    Detect
    NoneAreCompilations
    AllAreCompilations
End Enum
