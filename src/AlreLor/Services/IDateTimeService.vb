' Contract that supplies the current date and the time separately.
Namespace Services
Public Interface IDateTimeService
    Function GetDate() As Date
    Function GetTime() As Date
End Interface
End Namespace
