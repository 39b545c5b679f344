' Decides whether this copy is registered from one string dictionary holding the registration
' service's accepted answer and the details sent with it. Registration loads that dictionary from
' IApplicationState once and caches it. Item reads it with an empty string for any missing key,
' and every licence property goes through those two. RegisterApplication builds a client with
' GetRegistrationWebService and calls CheckOrder. Only on an accepted answer does it replace the
' cached dictionary and write it back through Save under RegistrationStateKey.
Imports System.ServiceModel
Imports AlreLor.WebServices

Namespace Services.RunningApplication
''' <summary>
''' The copy's licence. A copy is registered only when the registration service accepts the
''' order (its answer starts with "OK"); the accepted registration is kept in the application
''' state. Until then the licence type is Trial. The service address is the configuration value
''' RegistrationServiceUrl (default http://127.0.0.1:8733/ProductRegistration.asmx).
''' </summary>
Public Class LicenseHelpersService
    Implements ILicenseHelpersService

    ''' <summary>
    ''' Registrations already stored are read back only under this exact key.
    ''' </summary>
    Public Const RegistrationStateKey As String = "License.Registration"
    Public Const DefaultRegistrationServiceUrl As String = "http://127.0.0.1:8733/ProductRegistration.asmx"

    Private ReadOnly m_RegisteredType As ILicenseHelpersService.LicenseTypeEnum
    ''' <summary>
    ''' Nothing until Registration first runs; RegisterApplication later replaces it as a whole.
    ''' </summary>
    Private m_Registration As Dictionary(Of String, String)

    ''' <param name="registeredLicenseType">The licence type a registered copy of this product has.</param>
    Public Sub New(registeredLicenseType As ILicenseHelpersService.LicenseTypeEnum)
        m_RegisteredType = registeredLicenseType
    End Sub

    Public Shared Function GetRegistrationServiceUrl() As String
        ' With no configuration service, or with a blank value, the built-in default address is
        ' used.
        Dim url = CStr(CommonServiceProviders.Configuration?.GetConfig("RegistrationServiceUrl", Nothing))
        Return If(String.IsNullOrWhiteSpace(url), DefaultRegistrationServiceUrl, url)
    End Function

    Public Shared Function GetRegistrationWebService() As ProductRegistrationSoapClient
        ' Opening and sending each give up after 30 seconds; the timeout then lands in
        ' RegisterApplication's outer Catch and makes it return False.
        Dim binding As New BasicHttpBinding() With {
            .SendTimeout = TimeSpan.FromSeconds(30),
            .OpenTimeout = TimeSpan.FromSeconds(30)
        }
        ' Each call builds a new client, which the caller has to Close or Abort.
        Return New ProductRegistrationSoapClient(binding, New EndpointAddress(GetRegistrationServiceUrl()))
    End Function

    Private Function Registration() As Dictionary(Of String, String)
        If m_Registration Is Nothing Then
            Dim state = ServiceProviders.Instance.GetProviderOrNull(Of IApplicationState)()
            ' No state provider, no stored value, or a value of another type all give an empty
            ' dictionary. That dictionary stays cached for this instance, so values stored later
            ' by others are not seen.
            Dim stored = TryCast(state?.GetValue(RegistrationStateKey), Dictionary(Of String, String))
            m_Registration = If(stored, New Dictionary(Of String, String))
        End If
        Return m_Registration
    End Function

    Private Function Item(key As String) As String
        Dim v As String = Nothing
        Registration().TryGetValue(key, v)
        ' Missing keys read as an empty string, never Nothing, so callers can call string methods
        ' on the result directly.
        Return If(v, "")
    End Function

    Public ReadOnly Property IsRegisteredProduct As Boolean Implements ILicenseHelpersService.IsRegisteredProduct
        Get
            ' A result of "ok, accepted" with code "A1" counts as registered, since the prefix
            ' check ignores case; "OK" with no stored code does not.
            Return Item("Result").StartsWith("OK", StringComparison.OrdinalIgnoreCase) AndAlso Item("RegistrationCode") <> ""
        End Get
    End Property

    Public ReadOnly Property LicenseType As ILicenseHelpersService.LicenseTypeEnum Implements ILicenseHelpersService.LicenseType
        Get
            Return If(IsRegisteredProduct, m_RegisteredType, ILicenseHelpersService.LicenseTypeEnum.Trial)
        End Get
    End Property

    Public ReadOnly Property EditionName As String Implements ILicenseHelpersService.EditionName
        Get
            ' The G format gives the enum member's name, so Standard shows as "Standard edition".
            Return If(IsRegisteredProduct, $"{m_RegisteredType:G} edition", "Trial version (unregistered)")
        End Get
    End Property

    Public Property LicensedUserFullName As String Implements ILicenseHelpersService.LicensedUserFullName
        Get
            Return Item("UserName")
        End Get
        Set(value As String)
            ' On an unregistered copy the new name is dropped; otherwise the whole registration is
            ' saved again.
            If IsRegisteredProduct Then
                Registration()("UserName") = value
                Save()
            End If
        End Set
    End Property

    Public ReadOnly Property OrderID As String Implements ILicenseHelpersService.OrderID
        Get
            Return Item("OrderID")
        End Get
    End Property

    Public ReadOnly Property RegistrationCode As String Implements ILicenseHelpersService.RegistrationCode
        Get
            Return Item("RegistrationCode")
        End Get
    End Property

    Public ReadOnly Property RegistrationDate As DateTime Implements ILicenseHelpersService.RegistrationDate
        Get
            Dim d As DateTime
            ' The date is stored in round-trip "o" form; if it is missing or can't be parsed, d
            ' keeps its default, DateTime.MinValue.
            DateTime.TryParse(Item("RegistrationDate"), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, d)
            Return d
        End Get
    End Property

    ''' <summary>
    ''' Asks the registration service; returns False when it refuses or can't be reached.
    ''' </summary>
    Public Function RegisterApplication(OrderID As String, regCode As String, UserName As String, CompanyName As String) As Boolean Implements ILicenseHelpersService.RegisterApplication
        Dim result As String
        Try
            Dim client = GetRegistrationWebService()
            Try
                ' With no application context, the code name and version are sent as Nothing.
                result = client.CheckOrder(CommonServiceProviders.AppContext?.ApplicationCodeName, CommonServiceProviders.AppContext?.ApplicationVersion, OrderID, regCode, UserName, CompanyName)
                client.Close()
            Catch
                ' A faulted channel can't be closed cleanly, so it is aborted and the exception
                ' rethrown. The outer handler turns any failure, including building the client,
                ' into False.
                client.Abort()
                Throw
            End Try
        Catch ex As Exception
            CommonServiceProviders.Logger.Warning("The registration service could not be reached.", ex)
            Return False
        End Try
        ' A refused or empty answer returns False and leaves any earlier registration as it was.
        If result Is Nothing OrElse Not result.StartsWith("OK", StringComparison.OrdinalIgnoreCase) Then
            CommonServiceProviders.Logger.Info("The registration was refused: " & result, Nothing)
            Return False
        End If
        ' The new dictionary replaces any earlier registration, with the local time stored in the
        ' "o" form that RegistrationDate parses back.
        m_Registration = New Dictionary(Of String, String) From {
            {"Result", result}, {"OrderID", OrderID}, {"RegistrationCode", regCode},
            {"UserName", UserName}, {"CompanyName", CompanyName},
            {"RegistrationDate", DateTime.Now.ToString("o", Globalization.CultureInfo.InvariantCulture)}}
        Save()
        Return True
    End Function

    Private Sub Save()
        ' Without an IApplicationState provider nothing is written, and the registration lasts
        ' only as long as this instance.
        ServiceProviders.Instance.GetProviderOrNull(Of IApplicationState)()?.SetValue(RegistrationStateKey, m_Registration)
    End Sub

    ''' <summary>
    ''' No code format of an older version is known, so no code counts as older.
    ''' </summary>
    Public Function IsOlderCode(regCode As String) As Boolean Implements ILicenseHelpersService.IsOlderCode
        Return False
    End Function

    Public ReadOnly Property IsStandardEditionAvailible As Boolean Implements ILicenseHelpersService.IsStandardEditionAvailible
        Get
            ' Depends only on the type given to the constructor, not on whether the copy is
            ' registered.
            Return m_RegisteredType = ILicenseHelpersService.LicenseTypeEnum.Standard
        End Get
    End Property
End Class
End Namespace
