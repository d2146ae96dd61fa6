' Reads and writes appSettings entries in the running executable's configuration file, and changes
' a value in a configuration file at a given path. Each read or write opens the file from disk,
' and failures are swallowed, giving an empty string or False instead of an exception.
Imports System.Configuration
Imports System.IO


Namespace BConfigurations

#Region "CONSTANTS"

#End Region

#Region "ENUMERATIONS"

#End Region

#Region "CLASS"

    Public Class BConfigurationManager

        ''' <summary>
        ''' Reading returns the stored value or an empty string; writing saves it at once to the
        ''' executable's configuration file.
        ''' </summary>
        Public Shared Property BAppSettings(KeyName As String) As String
            Get
                Return BConfigurationManager.GetBAppSettings(KeyName)
            End Get
            Set(value As String)
                BConfigurationManager.SetBAppSettings(KeyName, value)
            End Set
        End Property

        Private Shared Sub SetBAppSettings(KeyName As String, Value As String)

            ' Any error here is swallowed, so a failed write leaves the old value and the caller
            ' is not told.
            Try
                ' Open the configuration file.

                Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)

                'Save the configuration file.
                ' Add appends to a key that already exists, so the old value is removed first.
                config.AppSettings.Settings.Remove(KeyName)
                config.AppSettings.Settings.Add(KeyName, Value)
                config.Save(ConfigurationSaveMode.Modified)

                'Force a reload of a changed section.
                ConfigurationManager.RefreshSection("appSettings")

            Catch ex As Exception
                'Errore configurazione non trovata
            End Try

        End Sub

        Private Shared Function GetBAppSettings(KeyName As String) As String
            Try

                Dim AppSettings As AppSettingsSection = CType(ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).GetSection("appSettings"), AppSettingsSection)
                ' A missing key gives Nothing, so .Value throws and the Catch returns an empty
                ' string, as an empty section does.
                If AppSettings.Settings.Count <> 0 Then Return AppSettings.Settings(KeyName).Value
                Return ""

            Catch ex As Exception
                Return ""
            End Try
        End Function

    End Class

#End Region

    Public Class BConfigSetting

        Private Function SetValue(PathFileConfig As String, Key As String, Value As String) As Boolean

            Dim ConfigPath As String = ""

            Try

                Dim configFile As New ExeConfigurationFileMap()
                ConfigPath = PathFileConfig
                configFile.ExeConfigFilename = ConfigPath
                ' All three names point to one path, so that file is opened at any user level.
                configFile.LocalUserConfigFilename = ConfigPath
                configFile.RoamingUserConfigFilename = ConfigPath

                Dim config As Configuration = ConfigurationManager.OpenMappedExeConfiguration(configFile, ConfigurationUserLevel.None)

                ' Only an existing key is changed: a missing key throws and the function returns
                ' False without adding it.
                config.AppSettings.Settings(Key).Value = Value
                config.Save()
                Return True

            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

End Namespace
