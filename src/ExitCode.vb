''' <summary> Constants providing the FLARENET program exit codes. </summary>
Friend Enum ExitCode
    ''' <summary> Flarenet ended gracefully. </summary>
    Normal = 0
    ''' <summary> License issue </summary>
    LicenseFailure = 1
    ''' <summary> An unexpected (but handled) error occurred. </summary>
    UnexpectedException = 2
    ''' <summary> A fatal (unhandled) error occured. </summary>
    FatalException = 3
End Enum
