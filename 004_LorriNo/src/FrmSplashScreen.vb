''' <summary>
''' Splash Screen
''' </summary>
Public NotInheritable Class FrmSplashScreen
End Class
