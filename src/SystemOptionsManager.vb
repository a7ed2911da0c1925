' Keeps application settings in two shared caches that load on first use: option records (SysOpt),
' keyed by description, and UNC path records, keyed by UNCDescription. Typed shared properties
' call InitializeData and look up their record case-insensitively. They fall back to a fixed
' default when the record is missing, cannot be parsed or the read throws. Setters go through
' findOrCreateSysopt, which updates or appends a record in memory and raises
' StaticPropertyChanged; nothing is stored until saveSystemOptions hands the whole option list to
' BaseClassData.SaveObjects. reloadSystemOptions and beginEditSystemOptions then pass every
' writable, unindexed property back through its own setter by reflection.
Option Explicit On

Imports System.ComponentModel

''' <summary>
''' All state is shared; the one instance created here, snapshot, carries INotifyPropertyChanged and
''' serves as the reflection target.
''' </summary>
Public NotInheritable Class SystemOptionsManager
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Set only after both lists loaded without an exception, so a failed load is retried on the
    ''' next access; an empty result still counts as loaded.
    ''' </summary>
    Private Shared _isDataInitialized As Boolean = False

    Private Shared snapshot As New SystemOptionsManager

    ''' <summary>
    ''' Option records, found by description with a current-culture, case-insensitive compare; each
    ''' property uses its own description string.
    ''' </summary>
    Private Shared _sysOptionsList As List(Of SysOpt)
    ''' <summary>
    ''' UNC path records, found by UNCDescription or filtered by UNCType for the printer and report
    ''' lists.
    ''' </summary>
    Private Shared _UNCPathList As List(Of UNCPath)

    ''' <summary>
    ''' Updates the first record whose description matches, otherwise appends a new one. The value
    ''' is stored as value.ToString, so a Boolean becomes True or False and an Integer becomes its
    ''' digits. The change stays in memory until saveSystemOptions.
    ''' </summary>
    Private Shared Sub findOrCreateSysopt(description As String, value As Object)
        Dim leSysopt As SysOpt = _sysOptionsList.Find(Function(x) String.Equals(x.description, description, StringComparison.CurrentCultureIgnoreCase))
        If Not IsNothing(leSysopt) Then
            leSysopt.value = value.ToString
        Else
            leSysopt = New SysOpt(True) With {.description = description}
            ' A new record enters edit mode before its value is assigned, so the assignment
            ' happens inside an edit on that record.
            leSysopt.BeginEdit(leSysopt)
            leSysopt.value = value.ToString
            _sysOptionsList.Add(leSysopt)
        End If
        ' Raised under the option description, which matches the property name for every setter in
        ' this class.
        NotifyStaticPropertyChanged(description)

    End Sub

    ''' <summary>
    ''' Loads both lists at most once unless forceReload is set. A list is fetched again only when
    ''' it is Nothing, empty or a reload is forced. A fetch that yields nothing is replaced by an
    ''' empty list, so Find can run on it.
    ''' </summary>
    Private Shared Sub InitializeData(Optional forceReload As Boolean = False)

        Try

            If _isDataInitialized And Not forceReload Then
                Return
            End If

            'SysoptionList
            If IsNothing(_sysOptionsList) OrElse _sysOptionsList.Count = 0 OrElse forceReload Then
                _sysOptionsList = ObjectCreationManager.getObjectList(GetType(SysOpt), String.Empty, False, False, False).Cast(Of SysOpt).ToList
                If IsNothing(_sysOptionsList) OrElse _sysOptionsList.Count = 0 Then
                    _sysOptionsList = New List(Of SysOpt)
                Else
                    ' Each freshly fetched record gets CancelEdit before any property hands it
                    ' out.
                    For Each leSysOpt In _sysOptionsList
                        leSysOpt.CancelEdit(leSysOpt)
                    Next
                End If
            End If

            'UNCPathList
            If IsNothing(_UNCPathList) OrElse _UNCPathList.Count = 0 OrElse forceReload Then
                _UNCPathList = ObjectCreationManager.getObjectList(GetType(UNCPath), String.Empty, False, False, True).Cast(Of UNCPath).ToList
                If IsNothing(_UNCPathList) OrElse _UNCPathList.Count = 0 Then
                    _UNCPathList = New List(Of UNCPath)
                Else
                    For Each leUncPath In _UNCPathList
                        leUncPath.CancelEdit(leUncPath)
                    Next
                End If
            End If

            ' Empty lists are only logged; the flag below is still set, so an empty store is not
            ' re-read until a forced reload.
            If (IsNothing(_UNCPathList) OrElse _UNCPathList.Count = 0) Then
                LogManager.logDebug("UNCPathList is empty. Read error or database empty?", True, Nothing)
            End If

            If (IsNothing(_sysOptionsList) OrElse _sysOptionsList.Count = 0) Then
                LogManager.logDebug("SysOptionsList is empty. Read error or database empty?", True, Nothing)
            End If
            _isDataInitialized = True
        Catch ex As Exception
            ' On failure _isDataInitialized stays False, so the next property access tries the
            ' load again.
            LogManager.logError(ex, "Could not initialize systemOptions. ", True, False)
        End Try

    End Sub

    ''' <summary>
    ''' Refetches both lists and drops the cached module list so ModulesEnabled parses it again,
    ''' then walks the public properties. Returns False only if an exception escapes.
    ''' </summary>
    Public Shared Function reloadSystemOptions() As Boolean
        Try
            InitializeData(forceReload:=True)
            _modulesEnabled = Nothing

            ' Indexed properties such as GetDefaultReport and read-only ones are skipped. Every
            ' other property is read and written back through its shared setter, because the
            ' snapshot target is ignored for shared members. The setters raise
            ' StaticPropertyChanged. A setter without an empty check creates a missing record from
            ' its getter's default, e.g. PreprintedPaper stores True.
            For Each info As Reflection.PropertyInfo In snapshot.GetType.GetProperties
                Dim typeInfo = GetType(SystemOptionsManager).GetProperty(info.Name)
                If Not IsNothing(typeInfo) AndAlso
                   typeInfo.GetIndexParameters.Count = 0 AndAlso
                   typeInfo.CanWrite Then
                    typeInfo.SetValue(snapshot, info.GetValue(GetType(SystemOptionsManager)))
                End If
            Next

            Return True
        Catch ex As Exception
            LogManager.logError(ex, "Failed reloading SystemOptions", True, False)
        End Try
        Return False
    End Function


    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged


    Public Shared Function beginEditSystemOptions() As Boolean
        ' Loads the list if no option has been read yet. It stops at the first option whose nested
        ' edit fails and returns False; options before it stay in edit.
        InitializeData()
        For Each leSysOpt In _sysOptionsList
            Dim succeeded = leSysOpt.BeginNestedEdit(leSysOpt, False, False)
            If Not succeeded Then
                Return False
            End If
        Next
        ' Runs only after every record entered a nested edit; the properties then pass through
        ' their setters the same way as in reloadSystemOptions.
        For Each info As Reflection.PropertyInfo In GetType(SystemOptionsManager).GetProperties
            Dim typeInfo = snapshot.GetType.GetProperty(info.Name)
            If Not IsNothing(typeInfo) AndAlso
               typeInfo.GetIndexParameters.Count = 0 AndAlso
               typeInfo.CanWrite Then
                typeInfo.SetValue(snapshot, info.GetValue(GetType(SystemOptionsManager)))
            End If
        Next
        Return True
    End Function

    'Speichern
    Public Shared Function saveSystemOptions()
        ' Saves every option record, including ones appended by findOrCreateSysopt, and returns
        ' what SaveObjects returns; UNC paths are not saved here.
        Return BaseClassData.SaveObjects(_sysOptionsList.Cast(Of BaseClassData).ToList, False)
    End Function

    ''' <summary>
    ''' Shared counterpart of PropertyChanged; the sender is Nothing because
    ''' NotifyStaticPropertyChanged raises it from shared code.
    ''' </summary>
    Public Shared Event StaticPropertyChanged As EventHandler(Of PropertyChangedEventArgs)

    ''' <summary>
    ''' Returns Nothing when the option is missing or negative, and 0 for text that fails to parse,
    ''' because TryParse leaves 0 on failure. E.g. "12" gives 12, "abc" gives 0 and "-5" gives
    ''' Nothing.
    ''' </summary>
    Private Shared Function getInteger(sysOptName As String) As Integer?
        InitializeData()

        Dim leSystemOpt As SysOpt = _sysOptionsList.Find(Function(x) String.Equals(x.description, sysOptName, StringComparison.CurrentCultureIgnoreCase))
        If Not IsNothing(leSystemOpt) Then
            Dim value As Integer
            Integer.TryParse(leSystemOpt.value, value)
            If value >= 0 Then
                Return value
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Text that fails to parse comes back as DateTime.MinValue, since TryParse writes MinValue on
    ''' failure. Callers must filter it, as LastArticleImportDate does with its 1900 floor. A
    ''' missing option gives Nothing.
    ''' </summary>
    Private Shared Function getDateTime(sysOptName As String) As DateTime?
        InitializeData()

        Dim leSystemOpt As SysOpt = _sysOptionsList.Find(Function(x) String.Equals(x.description, sysOptName, StringComparison.CurrentCultureIgnoreCase))
        If Not IsNothing(leSystemOpt) Then
            Dim value As DateTime = New DateTime
            DateTime.TryParse(leSystemOpt.value, value)
            If Not IsNothing(value) Then
                Return value
            End If
        End If
        Return Nothing
    End Function

    Private Shared Sub NotifyStaticPropertyChanged(propertyName As String)
        RaiseEvent StaticPropertyChanged(Nothing, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' A missing record or any exception reads as an empty string; the setter stores whatever it is
    ''' given.
    ''' </summary>
    Public Shared Property LicenseKey As String
        Get
            Try
                InitializeData()
                Dim leSysOpt = _sysOptionsList.Find(Function(x) String.Equals(x.description, "LicenseKey", StringComparison.CurrentCultureIgnoreCase))
                If Not IsNothing(leSysOpt) Then
                    Return leSysOpt.value
                End If
                Return String.Empty
            Catch ex As Exception
                Return String.Empty
            End Try

        End Get
        Set(value As String)
            findOrCreateSysopt("LicenseKey", value)
        End Set
    End Property

    ''' <summary>
    ''' Falls back to a fixed path when the record is missing or the lookup throws. The setter
    ''' ignores null or empty input, so the option cannot be cleared through it.
    ''' </summary>
    Public Shared Property ArticleImportPath As String
        Get
            Try
                InitializeData()
                Dim leSysOpt = _sysOptionsList.Find(Function(x) String.Equals(x.description, "ArticleImportPath", StringComparison.CurrentCultureIgnoreCase))
                If Not IsNothing(leSysOpt) Then
                    Return leSysOpt.value
                End If
            Catch ex As Exception

            End Try

            Return "\\fileserver.example\Freigaben$\Verpackung\Dispo\Artikelliste.xls"
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                findOrCreateSysopt("ArticleImportPath", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fixed sheet name, not read from the option list.
    ''' </summary>
    Public Shared ReadOnly Property ArticleImportExcelSheetName As String = "Artikel"

    ''' <summary>
    ''' Same pattern as ArticleImportPath, with a fixed drive folder as fallback.
    ''' </summary>
    Public Shared Property CSVExportPath As String
        Get
            Try
                InitializeData()
                Dim leSysOpt = _sysOptionsList.Find(Function(x) String.Equals(x.description, "CSVExportPath", StringComparison.CurrentCultureIgnoreCase))
                If Not IsNothing(leSysOpt) Then
                    Return leSysOpt.value
                End If
            Catch ex As Exception
            End Try

            Return "Z:\Zielordner\"

        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                findOrCreateSysopt("CSVExportPath", value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Dates on or before 1 Jan 1900, including the MinValue from a failed parse, read as 1 Jan
    ''' 1900. The setter also refuses them, so that date stands for no valid date.
    ''' </summary>
    Public Shared Property LastArticleImportDate As DateTime
        Get

            Try
                Dim leDate As DateTime? = getDateTime("LastArticleImportDate")
                If Not IsNothing(leDate) AndAlso leDate.HasValue Then
                    If leDate > New DateTime(1900, 1, 1) Then
                        Return leDate.Value
                    End If
                End If

            Catch ex As Exception
                LogManager.logError(ex, "Error Reading Systemoptionsmanager.LastArticleImportDate", True, False)

            End Try
            Return New DateTime(1900, 1, 1)

        End Get
        Set(value As DateTime)
            If Not IsNothing(value) AndAlso
                value > New DateTime(1900, 1, 1) Then
                ' Stored through DateTime.ToString and read back by DateTime.TryParse, both under
                ' the current culture.
                findOrCreateSysopt("LastArticleImportDate", value)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Reads as an empty string when missing. The setter ignores empty input and upper-cases the
    ''' rest, e.g. "a,b" is stored as "A,B".
    ''' </summary>
    Public Shared Property LotNumberYearCode As String
        Get
            Try
                InitializeData()
                Dim leSysOpt = _sysOptionsList.Find(Function(x) String.Equals(x.description, "LotNumberYearCode", StringComparison.CurrentCultureIgnoreCase))
                If Not IsNothing(leSysOpt) Then
                    Return leSysOpt.value
                End If
            Catch ex As Exception

            End Try

            Return ""
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then
                findOrCreateSysopt("LotNumberYearCode", value.ToUpper())
            End If
        End Set
    End Property

    ''' <summary>
    ''' A stored 0, text that fails to parse and negative values all read as 30, because only a
    ''' positive parsed value is returned. The setter accepts 0, which therefore reads back as 30.
    ''' </summary>
    Public Shared Property ExpirationDateThreshold As Integer
        Get
            Try
                Dim days As Integer? = getInteger("ExpirationDateThreshold")
                If days.HasValue AndAlso
                    days > 0 Then
                    Return days.Value
                End If

            Catch ex As Exception
                LogManager.logError(ex, "Error Reading Systemoptionsmanager.ExpirationDateThreshold", True, False)
            End Try

            Return 30

        End Get
        Set(value As Integer)
            If (value >= 0) Then
                findOrCreateSysopt("ExpirationDateThreshold", value)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Same rules as ExpirationDateThreshold, with a default of 20.
    ''' </summary>
    Public Shared Property IncomingDateThreshold As Integer
        Get
            Try
                Dim days As Integer? = getInteger("IncomingDateThreshold")
                If days.HasValue AndAlso
                    days > 0 Then
                    Return days.Value
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Error Reading Systemoptionsmanager.IncomingDateThreshold", True, False)
            End Try

            Return 20

        End Get
        Set(value As Integer)
            If (value >= 0) Then
                findOrCreateSysopt("IncomingDateThreshold", value)
            End If
        End Set
    End Property

    Public Shared ReadOnly Property LotNumberYearCodeArray As String()
        Get
            ' The setter ignores empty input, so this assignment stores nothing. An empty code
            ' splits into a one-element array holding an empty string, while "A,B" gives
            ' {"A","B"}.
            If String.IsNullOrEmpty(LotNumberYearCode) Then
                LotNumberYearCode = ""
            End If
            Return LotNumberYearCode.Split(",")
        End Get

    End Property

    ''' <summary>
    ''' Members are stored in the ModulesEnabled option as a comma-separated list of their names, so
    ''' renaming a member stops it from matching stored text.
    ''' </summary>
    Public Enum DranolorNGModule
        MedicalManagement
        DeviceManagement
        Depot
        CoMedSync
        WortmannSync
        KVGSync
        OpenItem
        OfflineMode
    End Enum

    ''' <summary>
    ''' Parsed cache of the ModulesEnabled option; Nothing means not yet parsed, and
    ''' reloadSystemOptions resets it to force a new parse.
    ''' </summary>
    Private Shared Property _modulesEnabled As List(Of DranolorNGModule) = Nothing

    Public Shared Property DranoLorModuleEnabled As Boolean
        Get
            Return False
        End Get
        Set(value As Boolean)
            enableDisableModule(DranolorNGModule.MedicalManagement, value)
            NotifyStaticPropertyChanged("DranoLorModuleEnabled")
        End Set
    End Property

    Public Shared Property CoMedModuleEnabled As Boolean
        Get
            ' True only when both CoMedSync and MedicalManagement are enabled; the setter changes
            ' CoMedSync alone.
            Return ModulesEnabled.Contains(DranolorNGModule.CoMedSync) AndAlso ModulesEnabled.Contains(DranolorNGModule.MedicalManagement)
        End Get
        Set(value As Boolean)
            enableDisableModule(DranolorNGModule.CoMedSync, value)
            NotifyStaticPropertyChanged("CoMedModuleEnabled")
        End Set
    End Property

    Public Shared Property OfflineModeEnabled As Boolean
        Get
            Return ModulesEnabled.Contains(DranolorNGModule.OfflineMode)
        End Get
        Set(value As Boolean)
            enableDisableModule(DranolorNGModule.OfflineMode, value)
            NotifyStaticPropertyChanged("OfflineModeEnabled")
        End Set
    End Property


    ''' <summary>
    ''' Changes the cached list in place and assigns it back to ModulesEnabled, whose setter stores
    ''' the joined names. Adding a module already present, or removing one that is absent, skips
    ''' that setter, but StaticPropertyChanged for ModulesEnabled is raised either way.
    ''' </summary>
    Private Shared Sub enableDisableModule(leModule As DranolorNGModule, enable As Boolean)
        If enable AndAlso
                        Not ModulesEnabled.Contains(leModule) Then
            Dim tmpModules = ModulesEnabled
            tmpModules.Add(leModule)
            ModulesEnabled = tmpModules
        Else
            If Not enable AndAlso ModulesEnabled.Contains(leModule) Then
                Dim tmpModules = ModulesEnabled
                tmpModules.Remove(leModule)
                ModulesEnabled = tmpModules
            End If
        End If
        NotifyStaticPropertyChanged("ModulesEnabled")

    End Sub

    Public Shared Property ModulesEnabled As List(Of DranolorNGModule)
        Get
            Try
                ' Parsed once per cache lifetime: each comma-separated token is compared
                ' upper-cased with every enum name. E.g. "depot,OfflineMode" gives [Depot,
                ' OfflineMode]; unknown tokens are dropped and a repeated token is added twice. A
                ' missing or empty option, or an exception, leaves an empty list.
                If IsNothing(_modulesEnabled) Then
                    InitializeData()
                    _modulesEnabled = New List(Of DranolorNGModule)
                    Dim leSysOpt As SysOpt = _sysOptionsList.Find(Function(x) String.Equals(x.description, "ModulesEnabled", StringComparison.CurrentCultureIgnoreCase))
                    If Not IsNothing(leSysOpt) AndAlso Not String.IsNullOrEmpty(leSysOpt.value) Then
                        For Each foundModule In leSysOpt.value.Split(",")
                            For Each leModule As DranolorNGModule In [Enum].GetValues(GetType(DranolorNGModule))
                                If Object.Equals(foundModule.ToUpper, leModule.ToString.ToUpper) Then
                                    _modulesEnabled.Add(leModule)
                                End If
                            Next
                        Next
                        NotifyStaticPropertyChanged("ModulesEnabled")
                    End If

                End If

            Catch ex As Exception
                LogManager.logError(ex, "Failed to read Systemoptionsmanager.ModulesEnabled", True, False)
            End Try
            If IsNothing(_modulesEnabled) Then
                _modulesEnabled = New List(Of DranolorNGModule)
            End If
            ' The cached list itself is returned, so a caller's change to it alters the cache but
            ' reaches the option record only when ModulesEnabled is assigned.
            Return _modulesEnabled
        End Get
        Set(value As List(Of DranolorNGModule))
            If Not IsNothing(value) Then
                _modulesEnabled = value
                ' String.Join over the enum list writes member names, e.g. "Depot,OfflineMode",
                ' the same form the getter parses; Nothing is ignored.
                findOrCreateSysopt("ModulesEnabled", String.Join(",", value))
                NotifyStaticPropertyChanged("ModulesEnabled")
                NotifyStaticPropertyChanged("DranoLorModuleEnabled")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Held in memory only; no option record backs it and saveSystemOptions does not store it.
    ''' </summary>
    Public Shared Property ComedTransmissionPath As String = Nothing

    ''' <summary>
    ''' Reads the DefaultPDFFolder UNC record and adds a trailing backslash if none is there, e.g.
    ''' D:\Out becomes D:\Out\. A missing record or an exception falls back to a fixed
    ''' SelsaRen.ReportName value.
    ''' </summary>
    Public Shared ReadOnly Property DefaultPDFFolder As String
        Get
            Try
                InitializeData()
                Dim leUncPath = _UNCPathList.Find(Function(x) String.Equals(x.UNCDescription, "DefaultPDFFolder", StringComparison.CurrentCultureIgnoreCase))
                If Not IsNothing(leUncPath) Then
                    If leUncPath.UNCPath.EndsWith("\") Then
                        Return leUncPath.UNCPath
                    Else
                        Return leUncPath.UNCPath & "\"
                    End If
                End If
            Catch ex As Exception
            End Try

            Return SelsaRen.ReportName.BestellungRemedi
        End Get
    End Property

    ''' <summary>
    ''' Reads as an empty string when no DefaultPDFPrinter record exists or the lookup fails.
    ''' </summary>
    Public Shared ReadOnly Property DefaultPDFPrinter As String
        Get
            Try
                InitializeData()
                Dim leUncPath = _UNCPathList.Find(Function(x) String.Equals(x.UNCDescription, "DefaultPDFPrinter", StringComparison.CurrentCultureIgnoreCase))
                If Not IsNothing(leUncPath) Then
                    Return leUncPath.UNCPath
                End If
            Catch ex As Exception
            End Try
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' A missing record or an exception reads as True. A record whose text Boolean.TryParse rejects
    ''' reads as False, because TryParse overwrites b with False on failure.
    ''' </summary>
    Public Shared Property PreprintedPaper As Boolean
        Get
            Try

                InitializeData()
                Dim leSysOpt = _sysOptionsList.Find(Function(x) String.Equals(x.description, "PreprintedPaper", StringComparison.CurrentCultureIgnoreCase))
                If Not IsNothing(leSysOpt) Then
                    Dim b As Boolean = True
                    Boolean.TryParse(leSysOpt.value, b)
                    Return b
                End If
                Return True
            Catch ex As Exception
                Return True
            End Try
        End Get
        Set(value As Boolean)
            findOrCreateSysopt("PreprintedPaper", value)
        End Set
    End Property

    ''' <summary>
    ''' Returns a new list sorted by ID, so adding or removing entries in it leaves the cache
    ''' unchanged; the records themselves are shared.
    ''' </summary>
    Public Shared Property UNCPathList As List(Of UNCPath)
        Get
            InitializeData()
            If Not IsNothing(_UNCPathList) Then
                Return _UNCPathList.AsEnumerable.OrderBy(Function(x) x.ID).ToList
            Else
                Return New List(Of UNCPath)
            End If
        End Get
        Set(value As List(Of UNCPath))
            _UNCPathList = value.ToList
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when the UNC list is empty, when no UNCDescription matches documentName or
    ''' when the lookup throws; only the empty list and exceptions are logged.
    ''' </summary>
    Public Shared ReadOnly Property GetDefaultReport(documentName As SelsaRen.ReportName) As String
        Get
            Try
                InitializeData()
                If IsNothing(_UNCPathList) OrElse
                        _UNCPathList.Count = 0 Then
                    LogManager.logDebug("UNCPathList is empty. Read error or database empty?", True, Nothing)
                    Return Nothing
                End If
                Dim leUNCPath = _UNCPathList.Find(Function(x) String.Equals(x.UNCDescription, documentName, StringComparison.CurrentCultureIgnoreCase))
                If Not IsNothing(leUNCPath) Then
                    Return leUNCPath.UNCPath
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Error retrieving Default Report.", True, False)
            End Try
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Same lookup as GetDefaultReport, for callers that hold a plain string name.
    ''' </summary>
    Public Shared ReadOnly Property GetDefaultReportByString(documentName As String) As String
        Get
            Try
                InitializeData()
                If IsNothing(_UNCPathList) OrElse
                        _UNCPathList.Count = 0 Then
                    LogManager.logDebug("UNCPathList is empty. Read error or database empty?", True, Nothing)
                    Return Nothing
                End If
                Dim leUNCPath = _UNCPathList.Find(Function(x) String.Equals(x.UNCDescription, documentName, StringComparison.CurrentCultureIgnoreCase))
                If Not IsNothing(leUNCPath) Then
                    Return leUNCPath.UNCPath
                End If
            Catch ex As Exception
                LogManager.logError(ex, "Error retrieving Default Report.", True, False)
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Keeps records whose UNCType equals the printer code from ObjectType.getUNCType, sorted by
    ''' description; any failure gives an empty list.
    ''' </summary>
    Public Shared ReadOnly Property PrinterList As List(Of UNCPath)
        Get
            Try
                InitializeData()
                Dim leUNCList = _UNCPathList.FindAll(Function(x) ObjectType.getUNCType(ObjectType.UNCTypes.Printer).Equals(x.UNCType)).OrderBy(Function(x) x.UNCDescription).ToList
                Return leUNCList
            Catch ex As Exception
                LogManager.logError(ex, "UNCPaths for Printer not found.", True, False)
            End Try
            Return New List(Of UNCPath)
        End Get
    End Property


    ''' <summary>
    ''' Same as PrinterList, using the report type code.
    ''' </summary>
    Public Shared ReadOnly Property ReportList As List(Of UNCPath)
        Get
            Try
                InitializeData()
                Dim leUNCList = _UNCPathList.FindAll(Function(x) ObjectType.getUNCType(ObjectType.UNCTypes.Report).Equals(x.UNCType)).OrderBy(Function(x) x.UNCDescription).ToList
                Return leUNCList
            Catch ex As Exception
                LogManager.logError(ex, "UNCPaths for Report not found.", True, False)
            End Try
            Return New List(Of UNCPath)
        End Get
    End Property

End Class
