Option Strict On
Option Explicit On


Namespace My

    ''' <summary>
    ''' The program's settings. The paths are kept for each user and saved when the program shuts down,
    ''' as My.Application.SaveMySettingsOnExit asks.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Synchronized(New MySettings()), MySettings)

        Shared Sub New()
            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
        End Sub

        Private Shared Sub AutoSaveSettings(sender As Object, e As EventArgs)
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property SourceFile() As String
            Get
                Return CType(Me("SourceFile"), String)
            End Get
            Set(value As String)
                Me("SourceFile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property DestinationFolder() As String
            Get
                Return CType(Me("DestinationFolder"), String)
            End Get
            Set(value As String)
                Me("DestinationFolder") = value
            End Set
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("VBA Extractor: extracts the VBA modules of an Office document into the files of a VB6 project")> _
        Public ReadOnly Property CopyrightText() As String
            Get
                Return CType(Me("CopyrightText"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.VbaExtractor.UI.My.MySettings
            Get
                Return Global.VbaExtractor.UI.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
