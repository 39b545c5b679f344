''' <summary>
''' DevExpress splash screen that fills its title, version line, license banner and slogan on Load,
''' reading them from application-wide services. An exception anywhere in that setup goes to the
''' debug exception handler. The screen then still shows with whatever had been set before the
''' failure.
''' </summary>
Public Class frmSplashScreen
	Inherits DevExpress.XtraSplashScreen.SplashScreen

	Public Sub New()
		Me.InitializeComponent()
	End Sub

	Public Enum SplashScreenCommand
		SomeCommandId
	End Enum

	''' <summary>
	''' Commands are only passed to the base class, so SplashScreenCommand values get no handling of
	''' their own here.
	''' </summary>
	Public Overrides Sub ProcessCommand(ByVal cmd As [Enum], ByVal arg As Object)
		MyBase.ProcessCommand(cmd, arg)
	End Sub


	Private Sub frmSplashScreen_Load(sender As Object, e As EventArgs) Handles Me.Load
		Try
			Me.Text = CommonServiceProviders.AppContext.ApplicationName
			Me.labelVersionInfo.Text = CommonServiceProviders.AppContext.ApplicationName + " " + CommonServiceProviders.AppContext.ApplicationVersion + ". Copyright (C) 2024"

			Dim manager As Resources.ResourceManager = New Resources.ResourceManager(Me.GetType())

			' A registered product shows the licensed banner and the user name with the license
			' type in general format. Otherwise it shows the free banner and "(none)".
			If CommonServiceProviders.AppContext.Extensions.License.IsRegisteredProduct Then
				' set licensed customer
				Me.pictureEdit2.Image = My.Resources.LPLLicensed
				Me.lblLicensedUser.Text = "Licensed user: " + CommonServiceProviders.AppContext.Extensions.License.LicensedUserFullName + " (" + CommonServiceProviders.AppContext.Extensions.License.LicenseType.ToString("G") + ")"
			Else
				Me.pictureEdit2.Image = My.Resources.LPLBanerFree
				Me.lblLicensedUser.Text = "Licensed user: " + "(none)"
			End If

			Me.lblSlogan.Text = GlobalAppProperties.MarketingHelpers.GetText(Services.RunningApplication.IMarketingHelperService.MarketingHelperType.Slogan)
		Catch ex As Exception
			CommonServiceProviders.ExceptionHandler.HandleDebugException(ex)
		End Try
	End Sub
End Class
