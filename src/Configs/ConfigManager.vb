Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq

Namespace Configs

    ''' <summary>
    ''' Per-user configuration: the Shared read/write properties of a config class (&lt;RootNameSpace&gt;.Configs.&lt;RootNameSpace&gt;Config)
    ''' are kept as &lt;RootNameSpace&gt;_config.xml in UserConfigPath. The folders lie under the user's
    ''' application data folder and are created when asked for.
    ''' </summary>
    Public Class ConfigManager

        Public Shared confIsInitialized As New Dictionary(Of String, Boolean)

        Public Shared Event configInitialized(ByVal rns As String)
        Public Shared Event configChanged()

        Public Shared ReadOnly Property UserConfigPath As String
            Get
                Return userFolder("Config")
            End Get
        End Property

        Public Shared ReadOnly Property UserLogPath As String
            Get
                Return userFolder("Logs")
            End Get
        End Property

        Public Shared ReadOnly Property UserTempPath As String
            Get
                Return userFolder("Temp")
            End Get
        End Property

        Private Shared Function userFolder(ByVal folderName As String) As String
            Return Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Contoso Software", folderName)).FullName
        End Function

        Public Shared Function getConfigFile(ByVal rns As String) As String
            Return Path.Combine(UserConfigPath, rns & "_config.xml")
        End Function

        Private Shared Function getConfigType(ByVal rns As String) As Type
            Return GetType(ConfigManager).Assembly.GetType(rns & ".Configs." & rns & "Config")
        End Function

        ''' <summary>
        ''' An instance of the namespace's config class (its members forward the Shared values), or
        ''' Nothing for an unknown namespace.
        ''' </summary>
        Public Shared Function getConfig(ByVal rns As String) As IConfig
            Dim configType As Type = getConfigType(rns)
            If IsNothing(configType) Then
                Return Nothing
            End If
            Return CType(Activator.CreateInstance(configType), IConfig)
        End Function

        ''' <summary>
        ''' Reads the user's config file into the config class. Without reload, a namespace that is
        ''' already loaded is left as it is. A missing file keeps the defaults (isDefaultConfig stays
        ''' True) and leaves the namespace not loaded, so that the first start opens the settings; a
        ''' file that was read clears isDefaultConfig and marks it loaded. Raises configInitialized on
        ''' the first load and configChanged on a reload. Returns True when a file was read.
        ''' </summary>
        Public Shared Function loadConfig(ByVal rns As String, ByVal reload As Boolean) As Boolean
            If Not reload AndAlso confIsInitialized.ContainsKey(rns) AndAlso confIsInitialized(rns) Then
                Return True
            End If
            Dim fileRead As Boolean = False
            Try
                Dim configType As Type = getConfigType(rns)
                If File.Exists(getConfigFile(rns)) Then
                    For Each element In XDocument.Load(getConfigFile(rns)).Root.Elements
                        Dim configProperty As PropertyInfo = configType.GetProperty(element.Name.LocalName, BindingFlags.Public Or BindingFlags.Static)
                        If Not IsNothing(configProperty) AndAlso configProperty.CanWrite Then
                            configProperty.SetValue(Nothing, Convert.ChangeType(element.Value, configProperty.PropertyType, CultureInfo.InvariantCulture))
                        End If
                    Next
                    configType.GetProperty("isDefaultConfig", BindingFlags.Public Or BindingFlags.Static).SetValue(Nothing, False)
                    fileRead = True
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Die Konfiguration " & getConfigFile(rns) & " konnte nicht gelesen werden.", True, False)
            End Try
            confIsInitialized(rns) = fileRead
            If reload Then
                RaiseEvent configChanged()
            Else
                RaiseEvent configInitialized(rns)
            End If
            Return fileRead
        End Function

        ''' <summary>
        ''' Writes every Shared read/write property of the config class to its user config file.
        ''' </summary>
        Public Shared Function saveConfig(ByVal configType As Type) As Boolean
            Try
                Dim rns As String = CType(Activator.CreateInstance(configType), IConfig).IRootNameSpace
                Dim configElement As New XElement(configType.Name)
                For Each configProperty In configType.GetProperties(BindingFlags.Public Or BindingFlags.Static)
                    If configProperty.CanRead AndAlso configProperty.CanWrite Then
                        configElement.Add(New XElement(configProperty.Name, Convert.ToString(configProperty.GetValue(Nothing), CultureInfo.InvariantCulture)))
                    End If
                Next
                configElement.Save(getConfigFile(rns))
                RaiseEvent configChanged()
                Return True
            Catch ex As Exception
                LogManager.logError(ex, "Die Konfiguration " & configType.Name & " konnte nicht gespeichert werden.", True, False)
                Return False
            End Try
        End Function

    End Class

End Namespace
