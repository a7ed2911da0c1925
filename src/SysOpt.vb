''' <summary>
''' Holds one system option record: a description and a string value keyed by sysOptID. The DataRow
''' constructor hands the row to the base constructor, then fills the fields directly, skipping the
''' setters and their events, and accepts the changes. The property setters raise PropertyChanged
''' only when a value actually changes. Error requires a non-empty description, and Save passes the
''' instance to the base Save.
''' </summary>
<Serializable()> _
Public Class SysOpt
    Inherits BaseClassData

#Region "Properties"


#End Region ' Properties

#Region "Constructors"

    ''' <summary>
    ''' Constructor that will create a new GUI Object.
    ''' </summary>
    ''' <param name="createNewGuiObject">True = create new GUI Object.</param>
    Public Sub New(ByVal createNewGuiObject As Boolean)
        ' An exception from the reset is logged and swallowed, so the object is still constructed.
        If createNewGuiObject Then
            Try
                Me.CreateNewGUIObject()
            Catch ex As Exception
                'Logging could cause a stack overflow.
                LogManager.logError(ex, "Error creating new GUI object. ", True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="sysOptRow">DataRow for the system option</param>
    Public Sub New(ByVal sysOptRow As DataRow)
        ' The base constructor receives the row first; the fields below are filled afterwards.
        MyBase.New(sysOptRow)

        Try
            With sysOptRow
                _sysOptID = If(IsDBNull(.Item("SysOptID")), Nothing, .Item("SysOptID"))

                _description = If(IsDBNull(.Item("Description")), String.Empty, .Item("Description"))
                ' DBNull text columns become String.Empty, so description and value are never
                ' Nothing after a load.
                _value = If(IsDBNull(.Item("Value")), String.Empty, .Item("Value"))

                'Success. Accept changes to object
                AcceptChanges()
            End With
        Catch ex As Exception
            'Logging could cause a stack overflow.
            LogManager.logError(ex, "Error creating SysOptObject. ", True)
        End Try

    End Sub

#End Region ' Constructors

#Region "Methods"

    Public Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        ' sysOptID goes through its setter, so clearing an existing ID raises PropertyChanged.
        _isModified = True
        sysOptID = Nothing
        createTime = Date.Now
        modifyTime = Date.Now
    End Sub

#End Region ' Methods

#Region "Table Property"

    Public Overrides ReadOnly Property tableName() As String
        Get
            Return DBs.BrisaTecDB.TAB.Sysopt
        End Get
    End Property

#End Region

#Region "Generalization Properties"

    Public Overrides ReadOnly Property [Error] As String
        Get
            Dim msg As String = ""
            ' Both Nothing and String.Empty fail. Reading Error then raises PropertyChanged for
            ' description and returns one line ending in a newline; otherwise it returns "".
            If String.IsNullOrEmpty(description) Then
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("description"))
                msg &= "description cannot be empty." & Environment.NewLine
            End If

            Return msg
        End Get
    End Property

#End Region ' Generalization Properties

#Region "Specialization Properties"

#Region "General Properties"

    Private _sysOptID As Integer?
    Public Property sysOptID() As Integer?
        Get
            Return _sysOptID
        End Get
        Set(ByVal value As Integer?)
            ' Object.Equals compares the boxed values, so assigning an equal ID raises no event.
            If Not Object.Equals(_sysOptID, value) Then
                _sysOptID = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("sysOptID"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The base class sees this record's key through ID.
    ''' </summary>
    Public Overrides ReadOnly Property ID() As Integer?
        Get
            Return _sysOptID
        End Get
    End Property

#End Region ' General Properties


#Region "Plain Properties"

    Private _description As String = String.Empty
    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_description, value) Then
                _description = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("description"))
            End If
        End Set
    End Property

    Private _value As String = String.Empty
    Public Property value() As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            ' Inside this setter, value names the parameter rather than the property, so the
            ' parameter is compared with and stored into _value.
            If Not Object.Equals(_value, value) Then
                _value = value
                OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("value"))
            End If
        End Set
    End Property

#End Region ' Plain Properties

#End Region ' Specialization Properties

End Class
