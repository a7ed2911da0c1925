''' <summary>
''' A user's print setting for one report: which report file (reportPath, found by its
''' UNCDescription) goes to which printer (printerPath), how many copies, and the subject of a mail
''' that sends it.
''' </summary>
<Serializable>
Public Class PrintRelation
    Inherits BaseClassData

    Public Overrides ReadOnly Property tableName As String
        Get
            Return "PrintRelation"
        End Get
    End Property

    ''' <summary>
    ''' ID reads the same field as printRelationID, so CreateNewGUIObject setting printRelationID to
    ''' Nothing also empties ID.
    ''' </summary>
    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _printRelationID
        End Get
    End Property

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' A failure while setting the defaults is logged, not thrown, so the object is still built.
    ''' </summary>
    Sub New(createNewGuiObject As Boolean)
        MyBase.New()
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject()
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ")
            End Try
        End If
    End Sub

    Sub New(printRelationRow As DataRow)
        MyBase.New(printRelationRow)
        Try
            With printRelationRow
                ' Fields are set directly, so no PropertyChanged events fire while loading. The
                ' two paths are loaded when they are first read.
                _printRelationID = If(IsDBNull(.Item("PrintRelationID")), Nothing, .Item("PrintRelationID"))
                ' Each column must exist in the row. A missing column throws, and the catch below
                ' logs it. Fields filled before that column keep their values, later ones keep
                ' their defaults, and AcceptChanges is not reached.
                _usersID = If(IsDBNull(.Item("UsersID")), Nothing, .Item("UsersID"))
                _reportPathID = If(IsDBNull(.Item("ReportPathID")), Nothing, .Item("ReportPathID"))
                _printerPathID = If(IsDBNull(.Item("PrinterPathID")), Nothing, .Item("PrinterPathID"))
                ' A missing number of copies prints one.
                _numberOfCopies = If(IsDBNull(.Item("NumberOfCopies")), 1, .Item("NumberOfCopies"))
                _eMailSubject = If(IsDBNull(.Item("EMailSubject")), String.Empty, .Item("EMailSubject"))

                ' This is reached only after every column was read.
                AcceptChanges()
            End With
        Catch ex As Exception
            LogManager.logError(ex, "Error creating PrintRelationObject. ")
        End Try
    End Sub

    ''' <summary>
    ''' Hands the object to the Save overload that takes it.
    ''' </summary>
    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    ''' <summary>
    ''' Unlike the row constructor, these assignments go through the setters, so PropertyChanged
    ''' fires for each property whose value changes.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        MyBase._isModified = True
        printRelationID = Nothing
        numberOfCopies = 1
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    ''' <summary>
    ''' Only the report is required; a printer may be left empty. An empty string means no error.
    ''' Reading reportPath here can load the path by its ID.
    ''' </summary>
    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim errorMessage As String = ""
            If IsNothing(reportPath) Then errorMessage = errorMessage & "Report nicht angegeben." & Environment.NewLine
            Return errorMessage
        End Get
    End Property

#Region "Properties"

    Private _printRelationID As Integer?
    Public Property printRelationID As Integer?
        Get
            Return _printRelationID
        End Get
        Set(value As Integer?)
            ' Object.Equals compares the nullable values by value, and Nothing equals Nothing.
            ' Setting the same value again therefore raises no event.
            If Not Object.Equals(_printRelationID, value) Then
                _printRelationID = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(printRelationID)))
            End If
        End Set
    End Property

    Private _usersID As Integer?
    Public Property usersID As Integer?
        Get
            Return _usersID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_usersID, value) Then
                _usersID = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(usersID)))
            End If
        End Set
    End Property

    Private _reportPathID As Integer?
    Public Property reportPathID As Integer?
        Get
            Return _reportPathID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_reportPathID, value) Then
                _reportPathID = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(reportPathID)))
                ' Raises a change for reportPath as well, so bindings to the object re-read it
                ' through its getter.
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(reportPath)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The report file. It is loaded by reportPathID on first read.
    ''' </summary>
    Private _reportPath As UNCPath
    Public Property reportPath As UNCPath
        Get
            ' Loads only when an ID is known and nothing usable is cached, that is, no object or
            ' one without an ID. For example, a row with ReportPathID 5 loads UNCPath 5 on the
            ' first read, and later reads return the cached object. A failed load is logged, and
            ' the getter returns whatever was cached, possibly Nothing.
            If (IsNothing(_reportPath) OrElse Not _reportPath.ID.HasValue) AndAlso _reportPathID.HasValue Then
                Try
                    _reportPath = ObjectCreationManager.getObjectByID(_reportPathID, GetType(UNCPath), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving reportPath using ID " & _reportPathID & ". ")
                End Try
            End If
            Return _reportPath
        End Get
        Set(value As UNCPath)
            If Not Object.Equals(_reportPath, value) Then
                _reportPath = value
                ' The ID follows the assigned object, so an unsaved path, whose ID is empty,
                ' leaves reportPathID empty too. Both properties are raised because both may have
                ' changed.
                _reportPathID = If(IsNothing(value), New Integer?, value.ID)
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(reportPathID)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(reportPath)))
            End If
        End Set
    End Property

    Private _printerPathID As Integer?
    Public Property printerPathID As Integer?
        Get
            Return _printerPathID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_printerPathID, value) Then
                _printerPathID = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(printerPathID)))
                ' As with reportPathID, a change also announces printerPath so that bindings
                ' re-read it.
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(printerPath)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The printer. It is loaded by printerPathID on first read.
    ''' </summary>
    Private _printerPath As UNCPath
    Public Property printerPath As UNCPath
        Get
            ' Same rule as reportPath: the path is loaded by printerPathID when no object with an
            ' ID is cached. A failed load is logged, and the cached value is returned.
            If (IsNothing(_printerPath) OrElse Not _printerPath.ID.HasValue) AndAlso _printerPathID.HasValue Then
                Try
                    _printerPath = ObjectCreationManager.getObjectByID(_printerPathID, GetType(UNCPath), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving printerPath using ID " & _printerPathID & ". ")
                End Try
            End If
            Return _printerPath
        End Get
        Set(value As UNCPath)
            If Not Object.Equals(_printerPath, value) Then
                _printerPath = value
                ' An unsaved printer path, whose ID is empty, leaves printerPathID empty.
                _printerPathID = If(IsNothing(value), New Integer?, value.ID)
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(printerPathID)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(printerPath)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The default of 1 matches what the row constructor uses for a NULL column and what
    ''' CreateNewGUIObject sets.
    ''' </summary>
    Private _numberOfCopies As Integer = 1
    Public Property numberOfCopies As Integer
        Get
            Return _numberOfCopies
        End Get
        Set(value As Integer)
            If Not Object.Equals(_numberOfCopies, value) Then
                _numberOfCopies = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(numberOfCopies)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The subject starts as an empty string, not Nothing. A new object and a row with a NULL
    ''' subject therefore both give "".
    ''' </summary>
    Private _eMailSubject As String = String.Empty
    Public Property eMailSubject As String
        Get
            Return _eMailSubject
        End Get
        Set(value As String)
            If Not Object.Equals(_eMailSubject, value) Then
                _eMailSubject = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(eMailSubject)))
            End If
        End Set
    End Property

#End Region

End Class
