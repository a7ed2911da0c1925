Imports BrisaTec.DBs

''' <summary>
''' A named network path: a printer, a report file, a folder and so on. UNCDescription is the name
''' the program looks the path up by (for example "DefaultPDFFolder" or a report name), UNCType
''' the kind of path (an ObjectType of the UNCPath group).
''' </summary>
<Serializable>
Public Class UNCPath
    Inherits BaseClassData

    Public Overrides ReadOnly Property tableName As String
        Get
            Return BrisaTecDB.TAB.UNCPath
        End Get
    End Property

    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _UNCPathID
        End Get
    End Property

    Sub New()
        MyBase.New()
    End Sub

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

    Sub New(uncPathRow As DataRow)
        MyBase.New(uncPathRow)
        Try
            With uncPathRow
                ' Fields are set directly, so no PropertyChanged events fire while loading. The
                ' type is loaded when it is first read.
                _UNCPathID = If(IsDBNull(.Item("UNCPathID")), Nothing, .Item("UNCPathID"))
                ' Empty strings replace DBNull for both text fields, so Error treats a NULL column
                ' the same as an empty one.
                _UNCPath = If(IsDBNull(.Item("UNCPath")), String.Empty, .Item("UNCPath"))
                _UNCDescription = If(IsDBNull(.Item("UNCDescription")), String.Empty, .Item("UNCDescription"))
                _UNCTypeID = If(IsDBNull(.Item("UNCTypeID")), Nothing, .Item("UNCTypeID"))

                AcceptChanges()
            End With
        Catch ex As Exception
            ' A failure while mapping, such as a missing column, is logged and not rethrown.
            ' Fields assigned before it keep their values, and the rest keep their defaults.
            LogManager.logError(ex, "Error creating UNCPathObject. ")
        End Try
    End Sub

    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        ' The flag is set on the base field directly. Assigning UNCPathID through the property
        ' raises PropertyChanged only if an ID was set before.
        MyBase._isModified = True
        UNCPathID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

    Public Overrides ReadOnly Property [Error] As String
        Get
            ' An empty result means valid. Each failed rule adds one line, so if both fields are
            ' empty the result is two lines ending in NewLine. Null also fails, but
            ' whitespace-only text passes.
            Dim errorMessage As String = ""
            If String.IsNullOrEmpty(UNCDescription) Then errorMessage = errorMessage & "Bezeichnung darf nicht leer sein." & Environment.NewLine
            If String.IsNullOrEmpty(UNCPath) Then errorMessage = errorMessage & "Pfad darf nicht leer sein." & Environment.NewLine
            Return errorMessage
        End Get
    End Property

#Region "Properties"

    Private _UNCPathID As Integer?
    Public Property UNCPathID As Integer?
        Get
            Return _UNCPathID
        End Get
        Set(value As Integer?)
            ' Object.Equals compares the boxed nullables, so assigning the current value,
            ' including Nothing to Nothing, raises no event.
            If Not Object.Equals(_UNCPathID, value) Then
                _UNCPathID = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(UNCPathID)))
            End If
        End Set
    End Property

    Private _UNCPath As String = String.Empty
    Public Property UNCPath As String
        Get
            Return _UNCPath
        End Get
        Set(value As String)
            If Not Object.Equals(_UNCPath, value) Then
                _UNCPath = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(UNCPath)))
                ' ro reads and writes this same field, so bindings to ro are told to refresh as
                ' well.
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(ro)))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The path under the name the print code uses: reading or setting it reads or sets UNCPath.
    ''' </summary>
    Public Property ro As String
        Get
            Return UNCPath
        End Get
        Set(value As String)
            ' The write goes through the UNCPath setter, so both change notifications fire from
            ' there.
            UNCPath = value
        End Set
    End Property

    Private _UNCDescription As String = String.Empty
    Public Property UNCDescription As String
        Get
            Return _UNCDescription
        End Get
        Set(value As String)
            If Not Object.Equals(_UNCDescription, value) Then
                _UNCDescription = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(UNCDescription)))
            End If
        End Set
    End Property

    Private _UNCTypeID As Integer?
    Public Property UNCTypeID As Integer?
        Get
            Return _UNCTypeID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(_UNCTypeID, value) Then
                _UNCTypeID = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(UNCTypeID)))
                ' UNCType's getter depends on this ID, so bindings to UNCType re-read it.
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(UNCType)))
            End If
        End Set
    End Property

    Private _UNCType As ObjectType
    Public Property UNCType As ObjectType
        Get
            ' Loads when there is no cached type, or it has no ID, while an UNCTypeID is set.
            If (IsNothing(_UNCType) OrElse Not _UNCType.ID.HasValue) AndAlso _UNCTypeID.HasValue Then
                Try
                    ' If the lookup throws, the error is logged and the getter returns whatever
                    ' was cached: Nothing, or the type without an ID.
                    _UNCType = ObjectCreationManager.getObjectByID(_UNCTypeID, GetType(ObjectType), RootNameSpace, ObjectCreationManager.LoadSource.All, IsolationLevel.ReadCommitted)
                Catch ex As Exception
                    LogManager.logError(ex, "Error retrieving ObjectType using ID " & _UNCTypeID & ". ")
                End Try
            End If
            Return _UNCType
        End Get
        Set(value As ObjectType)
            If Not Object.Equals(_UNCType, value) Then
                _UNCType = value
                ' The ID follows the assigned type. Nothing clears it, and a type whose ID is
                ' still empty clears it too. With no UNCTypeID the getter then never loads, so it
                ' returns the assigned object as it is.
                _UNCTypeID = If(IsNothing(value), New Integer?, value.ID)
                ' Both notifications are raised even when the ID itself did not change, for
                ' example when swapping two objects that carry the same ID.
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(UNCTypeID)))
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(NameOf(UNCType)))
            End If
        End Set
    End Property

#End Region

End Class
