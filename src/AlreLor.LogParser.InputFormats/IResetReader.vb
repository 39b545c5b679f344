' Declares one Reset method with no parameters and no result.
Option Infer Off
Option Strict On
Public Interface IResetReader
    Sub Reset()
End Interface
