''' <summary>
''' One Reporting Services instance found in the registry, with the files in its folder that the
''' install changes.
''' </summary>
Public Class ReportingServiceInfo
    Public Property Instance As String
    Public Property Version As String
    Public Property Path As String
    Public ReadOnly Property DLLPath As String
        Get
            Return Path & "\ReportServer\bin\ConnectCodeBarcodeFontsLibrary.dll"
        End Get
    End Property
    Public ReadOnly Property ConfigFile As String
        Get
            Return Path & "\ReportServer\rssrvpolicy.config"
        End Get
    End Property
End Class
