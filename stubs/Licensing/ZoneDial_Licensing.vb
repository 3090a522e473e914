' STAND-IN for the maker's licence component (Licensing_DLL.ZoneDial_Licensing), which can't be
' had here. It always refuses: no key, setting or date makes it pass.
Namespace Global.Licensing_DLL
    Public Class ZoneDial_Licensing
        Public Enum AppName
            Web_Override_Request
        End Enum

        Public ReadOnly Property CustomerName As String
            Get
                Return ""
            End Get
        End Property

        Public Function isLicenseValid(ByVal theApp As AppName, ByRef sAppName As String, ByRef bIsMultiUser As Boolean, _
                                       ByRef sStatusDetail As String, ByRef bIsNewVersion As Boolean) As Boolean
            sStatusDetail = "No valid licence was found"
            Return False
        End Function

        Public Function checkLicense(ByVal bShowMessages As Boolean, ByVal iProduct As Integer, ByRef Message As String, _
                                     ByRef LicenseType As String, ByRef isDemo As Boolean, ByRef warning As String, _
                                     ByRef ReportsIncluded As Boolean) As Boolean
            Message = "No valid licence was found for this site."
            Return False
        End Function

        Public Function getToken(ByVal sReset As String) As String
            Return "invalid"
        End Function
    End Class
End Namespace
