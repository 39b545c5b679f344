Imports System.Diagnostics.CodeAnalysis

Namespace Services.RunningApplication
''' <summary>
''' RegisterApplication reports its outcome as a Boolean. CompanyName is not optional, so callers
''' pass String.Empty when there is none.
''' </summary>
Public Interface ILicenseHelpersService

    ''' <summary>
    ''' Values start at 1, so an unset LicenseTypeEnum variable holds 0, which matches no member and
    ''' is not NotLicensed.
    ''' </summary>
    Enum LicenseTypeEnum
        NotLicensed = 1
        Standard = 2
        Professional = 3
        Free = 4
        FreeForEducationalOrGovUse = 5
        FreeForPersonalUse = 6
        Trial = 7
        StandardTrial = 8
        Full = 9
        Ls = 10
        LicensePersonal = 11
        BetaTester = 12
        USB = 13
    End Enum

    ''' <summary>
    ''' Edition Name
    ''' </summary>
    ReadOnly Property EditionName As String

    ''' <summary>
    ''' Licensed User Name
    ''' </summary>
    Property LicensedUserFullName As String

    ''' <summary>
    ''' Gets current edition for registered license
    ''' </summary>
    ReadOnly Property LicenseType As LicenseTypeEnum

    ''' <summary>
    ''' Registration Order ID
    ''' </summary>
    ReadOnly Property OrderID As String

    ''' <summary>
    ''' Registration Code
    ''' </summary>
    ReadOnly Property RegistrationCode As String

    ''' <summary>
    ''' Registration Date in app local culture
    ''' </summary>
    ReadOnly Property RegistrationDate As DateTime


    ''' <summary>
    ''' Registers Application
    ''' </summary>
    ''' <param name="OrderID">OrderID</param>
    ''' <param name="regCode">RegCode</param>
    ''' <param name="UserName">UserName</param>
    ''' <param name="CompanyName">Company name, if empty STRING.EMPTY will be passed in</param>
    ''' <returns></returns>
    Function RegisterApplication(
                                  ByVal OrderID As String,
                                  ByVal regCode As String,
                                  ByVal UserName As String,
                                  CompanyName As String
                                ) As Boolean

    ''' <summary>
    ''' Indicates if running product is registered
    ''' </summary>
    ReadOnly Property IsRegisteredProduct As Boolean

    ''' <summary>
    ''' Indicates if code is older 
    ''' </summary>
    ''' <param name="regCode">Code to test</param>
    ''' <returns>True if code is old one, False if new one</returns>
    Function IsOlderCode(ByVal regCode As String) As Boolean


    ''' <summary>
    ''' Indicates if such version is availible at all :)
    ''' </summary>
    ReadOnly Property IsStandardEditionAvailible As Boolean

End Interface
End Namespace
