' Logging contract in which one Write overload takes an explicit severity and the named overloads
' fix the level, each accepting a message with an optional exception or an exception alone.
Namespace Services
Public Interface ILogger
    ''' <summary>
    ''' Levels rise from ReportProgress 1 to Fatal 6; Information reuses Info's value 3, so the two
    ''' cannot be told apart, and Alert 7 and None 8 sit above Fatal.
    ''' </summary>
    Enum MessageType
        ReportProgress = 1
        Debug = 2
        Info = 3
        Warning = 4
        [Error] = 5
        Fatal = 6
        Information = Info
        Alert = 7
        None = 8
    End Enum

    Overloads Sub Write(ByVal type As MessageType,
                       ByVal Message As String,
                       Optional ByVal Exception As Exception = Nothing)


    ''' <summary>
    ''' This Write has no type argument, so the level is left to the implementation.
    ''' </summary>
    Overloads Sub Write(ByVal Message As String,
                       Optional ByVal Exception As Exception = Nothing)

    Overloads Sub ReportProgress(ByVal Message As String,
                               Optional ByVal Exception As Exception = Nothing)


    Overloads Sub ReportProgress(ByVal Exception As Exception)


    Overloads Sub Debug(ByVal Message As String,
                       Optional ByVal Exception As Exception = Nothing)

    Overloads Sub Debug(ByVal Exception As Exception)
    Overloads Sub Info(ByVal Message As String,
                       Optional ByVal Exception As Exception = Nothing)

    Overloads Sub Info(ByVal Exception As Exception)
    Overloads Sub Warning(ByVal Message As String,
                       Optional ByVal Exception As Exception = Nothing)

    Overloads Sub Warning(ByVal Exception As Exception)
    Overloads Sub [Error](ByVal Message As String,
                       Optional ByVal Exception As Exception = Nothing)

    Overloads Sub [Error](ByVal Exception As Exception)
    Overloads Sub Fatal(ByVal Message As String,
                       Optional ByVal Exception As Exception = Nothing)

    Overloads Sub Fatal(ByVal Exception As Exception)
End Interface
End Namespace
