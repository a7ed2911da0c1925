Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' Reads the update feed (&lt;item&gt;&lt;version&gt;1.2.0.0&lt;/version&gt;&lt;url&gt;…&lt;/url&gt;&lt;/item&gt;) in the
''' background. UpdateAvailable is raised when the feed names a version newer than this program's.
''' UpdateProgressCompleted follows every check, also when the feed cannot be read, so the start goes on.
''' </summary>
Public Class AutoUpdater

    Public Shared Event UpdateAvailable()
    Public Shared Event UpdateProgressCompleted()

    Public Shared RootNameSpace As String = ""

    ''' <summary>
    ''' Address of the newer version named by the feed.
    ''' </summary>
    Public Shared Property DownloadURL As String = ""

    ''' <summary>
    ''' True when DownloadURL is a page to open rather than an installer (.exe/.msi) to download.
    ''' </summary>
    Public Shared ReadOnly Property OpenDownloadPage As Boolean
        Get
            Dim extension As String = Path.GetExtension(New Uri(DownloadURL).AbsolutePath).ToLower
            Return extension <> ".exe" AndAlso extension <> ".msi"
        End Get
    End Property

    Private Shared _downloadPath As String = ""

    ''' <summary>
    ''' Checks the feed at url in the background. downloadPath is the folder DownloadUpdate saves the
    ''' installer to; empty means the temp folder.
    ''' </summary>
    Public Shared Sub Start(ByVal url As String, ByVal downloadPath As String)
        _downloadPath = downloadPath
        Task.Factory.StartNew(Sub() checkForUpdate(url))
    End Sub

    Private Shared Sub checkForUpdate(ByVal url As String)
        Dim isNewer As Boolean = False
        Try
            Dim item As XElement = XDocument.Load(url).Descendants("item").First
            Dim feedVersion As New Version(item.Element("version").Value.Trim)
            DownloadURL = item.Element("url").Value.Trim
            isNewer = feedVersion > GetType(AutoUpdater).Assembly.GetName.Version
        Catch ex As Exception
            LogManager.logDebug("Update feed " & url & " could not be read: " & ex.Message, True, Nothing)
        End Try
        If isNewer Then
            RaiseEvent UpdateAvailable()
        End If
        RaiseEvent UpdateProgressCompleted()
    End Sub

    ''' <summary>
    ''' Downloads the installer named by the feed, starts it and ends this program so that it can be
    ''' replaced.
    ''' </summary>
    Public Shared Sub DownloadUpdate()
        Dim folder As String = If(String.IsNullOrEmpty(_downloadPath), Path.Combine(Path.GetTempPath(), RootNameSpace), _downloadPath)
        Directory.CreateDirectory(folder)
        Dim installerFile As String = Path.Combine(folder, Path.GetFileName(New Uri(DownloadURL).AbsolutePath))
        Using client As New Net.Http.HttpClient
            File.WriteAllBytes(installerFile, client.GetByteArrayAsync(DownloadURL).Result)
        End Using
        Process.Start(New ProcessStartInfo(installerFile) With {.UseShellExecute = True})
        Environment.Exit(0)
    End Sub

End Class
