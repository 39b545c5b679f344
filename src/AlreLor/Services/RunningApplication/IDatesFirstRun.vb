Namespace Services.RunningApplication
''' <summary>
''' Tracks first runs at three levels. With 2.3.4 running, DateFirstRun covers any version,
''' DateFirstRunLastMajorVersion any 2.x and DateFirstRunLastVersion only 2.3.4; each IsFirstRun
''' flag matches one level.
''' </summary>
Public Interface IDatesFirstRun

    ''' <summary>
    ''' Get Date of the first Application run
    ''' </summary>
    ReadOnly Property DateFirstRun As DateTime


    ''' <summary>
    ''' Date of the first run of the App for the latest major version (i.e. 1.0, 2.0 or 3.0) when 2.3.4 is running
    ''' </summary>
    ReadOnly Property DateFirstRunLastMajorVersion As DateTime


    ''' <summary>
    ''' Get Date of the first Application run of current version (i.e 1.4.5)
    ''' </summary>
    ReadOnly Property DateFirstRunLastVersion As DateTime

    ''' <summary>
    ''' Indicates if this is a first Application run
    ''' </summary>
    ReadOnly Property IsFirstRun As Boolean

    ''' <summary>
    ''' Indicates if this is a first run of latest version (i.e. if latest version is 2.3.4 first run of 2.3.4 return true)
    ''' </summary>
    ReadOnly Property IsFirstRunLatestVersion As Boolean

    ''' <summary>
    ''' Indicates if this is a first run of major version (i.e. if latest version is 2.3.4 first run of 2.x return true)
    ''' </summary>
    ReadOnly Property IsFirstRunMajorVersion As Boolean

End Interface
End Namespace
