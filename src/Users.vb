Imports BrisaTec.DBs.BrisaTecDB

''' <summary>
''' Persistable user record derived from BaseClassData. It holds name and contact fields, a Windows
''' user name and a set of Boolean module permissions, and raises PropertyChanged from each setter
''' so bound views stay in sync.
''' </summary>
<Serializable()>
Public Class Users

    Inherits BaseClassData

    ''' <summary>
    ''' Backing store for the RootNameSpace override; it is not set anywhere in this class.
    ''' </summary>
    Private _RNS As String

    Public Overrides Property RootNameSpace As String
        Get
            Return _RNS
        End Get
        Set(value As String)
            _RNS = value
        End Set
    End Property

    ''' <summary>
    ''' The table this record maps to comes from the shared TAB.Users value rather than a literal,
    ''' so the name is kept in one place.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property tableName As String
        Get
            Return TAB.Users
        End Get
    End Property

    ''' <summary>
    ''' The base-class identity is the nullable user key. It stays Nothing for a record that has not
    ''' been loaded from a row or saved, and the Error check below depends on that.
    ''' </summary>
    Public Overrides ReadOnly Property ID As Integer?
        Get
            Return _usersID
        End Get
    End Property

    ''' <summary>
    ''' No base constructor is named here, so VB calls the parameterless base constructor implicitly
    ''' before this body runs.
    ''' </summary>
    Sub New(createGuiObject As Boolean)

        If createGuiObject = True Then
            Try
                ' Any exception from initialisation is logged and swallowed. The caller still gets
                ' an object, but its defaults may not have been applied.
                CreateNewGUIObject(True)
            Catch ex As Exception
                LogManager.logError(ex, "Error creating new GUI object. ", True, False)
            End Try
        End If

    End Sub

    Public Sub New()

        MyBase.New()

    End Sub

    ''' <summary>
    ''' Builds a record from an existing database row. The base constructor sees the row first, and
    ''' then each column is copied straight into the backing fields.
    ''' </summary>
    Public Sub New(usersRow As DataRow)

        MyBase.New(usersRow)

        'MAPPING
        Try
            ' Fields are written directly, not through the properties. As a result no
            ' PropertyChanged events fire, and the administrator check in the isAdministrator
            ' setter is bypassed during loading.
            With usersRow
                ' DBNull maps to Nothing (a null key), to String.Empty for text columns, and to
                ' False for flag columns. Text properties are therefore never Nothing after
                ' loading, unless an exception stops the mapping partway.
                _usersID = If(IsDBNull(.Item("UsersID")), Nothing, .Item("UsersID"))
                _name = If(IsDBNull(.Item("Name")), String.Empty, .Item("Name"))
                _surName = If(IsDBNull(.Item("SurName")), String.Empty, .Item("SurName"))
                _position = If(IsDBNull(.Item("Position")), String.Empty, .Item("Position"))
                _eMail = If(IsDBNull(.Item("EMail")), String.Empty, .Item("EMail"))
                _isInactive = If(IsDBNull(.Item("IsInactive")), False, .Item("IsInactive"))

                _productionModule = If(IsDBNull(.Item("ProductionModule")), False, .Item("ProductionModule"))
                _incomingStockModule = If(IsDBNull(.Item("IncomingStockModule")), False, .Item("IncomingStockModule"))
                _stockModule = If(IsDBNull(.Item("StockModule")), False, .Item("StockModule"))
                _stockTakingModule = If(IsDBNull(.Item("StockTakingModule")), False, .Item("StockTakingModule"))
                ' These columns may be missing from the row's table, so each is read only if
                ' present. A missing column leaves the flag at its Boolean default of False.
                If usersRow.Table.Columns.Contains("InventoryListModule") Then
                    _inventoryListModule = If(IsDBNull(.Item("InventoryListModule")), False, .Item("InventoryListModule"))
                End If
                If usersRow.Table.Columns.Contains("GoodsArrivalModule") Then
                    _goodsArrivalModule = If(IsDBNull(.Item("GoodsArrivalModule")), False, .Item("GoodsArrivalModule"))
                End If
                If usersRow.Table.Columns.Contains("GoodsReleaseModule") Then
                    _goodsReleaseModule = If(IsDBNull(.Item("GoodsReleaseModule")), False, .Item("GoodsReleaseModule"))
                End If
                If usersRow.Table.Columns.Contains("isAdministrator") Then
                    _isAdministrator = If(IsDBNull(.Item("isAdministrator")), False, .Item("isAdministrator"))
                End If
                ' StatisticsModule is the exception to that rule. When the column is absent the
                ' flag becomes True, so statistics stays enabled for tables that lack the column,
                ' while the other optional modules stay disabled.
                If usersRow.Table.Columns.Contains("StatisticsModule") Then
                    _statisticsModule = If(IsDBNull(.Item("StatisticsModule")), False, .Item("StatisticsModule"))
                Else
                    _statisticsModule = True
                End If
                ' WindowsUserName is read unconditionally. If the column is missing, DataRow.Item
                ' throws, the Catch below logs it, and AcceptChanges is skipped.
                _windowsUserName = If(IsDBNull(.Item("WindowsUserName")), String.Empty, .Item("WindowsUserName"))
            End With
            ' Runs only after every field has been mapped. A failure anywhere above leaves this
            ' call out.
            AcceptChanges()
        Catch ex As Exception
            LogManager.logError(ex, "Error creating UsersObject. ", True, False)
        End Try

    End Sub

    ''' <summary>
    ''' Delegates to the Save overload that takes the record itself, and returns its nullable
    ''' result.
    ''' </summary>
    Public Overloads Overrides Function Save() As Integer?
        Return Save(Me)
    End Function

    ''' <summary>
    ''' Prepares a blank record for data entry by marking it modified and setting its key, inactive
    ''' flag and timestamps. The resetAll argument is not consulted here.
    ''' </summary>
    Public Overrides Sub CreateNewGUIObject(Optional resetAll As Boolean = True)
        Try
            _isModified = True
            ' Goes through the properties rather than the fields, so PropertyChanged is raised for
            ' any value that actually changes.
            Me.usersID = Nothing
            Me.isInactive = False
            Me.createTime = Date.Now
            Me.modifyTime = Date.Now

        Catch ex As Exception
            LogManager.logError(ex, "Could not initialise GUI Fields." & Environment.NewLine, True, False)
        End Try
    End Sub

    'VALIDATION
    Public Overrides ReadOnly Property [Error] As String
        Get
            ' An empty string means the record is valid. Messages are appended with no separator.
            ' For example, a new record with both fields blank returns the Windows-user-name
            ' message followed directly by the surname message.
            Dim errMessage As String = ""

            ' The Windows user name is required only while ID has no value, that is for records
            ' not yet stored. Existing records may keep it blank.
            If Not ID.HasValue AndAlso String.IsNullOrEmpty(windowsUserName) Then
                errMessage &= "Der Windows-Benutzername muss angegeben werden."
            End If

            If String.IsNullOrEmpty(surName) Then
                errMessage &= "Der Nachname muss angegeben werden."
            End If

            Return errMessage
        End Get
    End Property

    Private _isInactive As Boolean
    Public Property isInactive As Boolean
        Get
            Return _isInactive
        End Get
        Set(ByVal value As Boolean)
            ' Every setter returns early when the value is unchanged, so assigning the same value
            ' raises no PropertyChanged. The other setters below follow the same pattern.
            If Object.Equals(_isInactive, value) Then
                Return
            End If

            _isInactive = value
            OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("isInactive"))
        End Set
    End Property

    Private _name As String
    Public Property name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            If Object.Equals(_name, value) Then
                Return
            End If

            _name = value

            OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("name"))
        End Set
    End Property

    ''' <summary>
    ''' A new list is built on each read, in a fixed order: Stock, IncomingStock, Production,
    ''' StockTaking, InventoryList, GoodsArrival, GoodsRelease, Statistics. Each entry is the string
    ''' form of the matching SoftwareModule value. For example, with only stockModule and
    ''' statisticsModule True, the list has two entries in that order. Callers cannot change
    ''' permissions by editing the returned list.
    ''' </summary>
    Public ReadOnly Property modulesEnabled As List(Of String)
        Get
            Dim enabled As New List(Of String)
            If stockModule Then
                enabled.Add(SoftwareModule.Stock.ToString)
            End If
            If incomingStockModule Then
                enabled.Add(SoftwareModule.IncomingStock.ToString)
            End If
            If productionModule Then
                enabled.Add(SoftwareModule.Production.ToString)
            End If
            If stockTakingModule Then
                enabled.Add(SoftwareModule.StockTaking.ToString)
            End If
            If inventoryListModule Then
                enabled.Add(SoftwareModule.InventoryList.ToString)
            End If
            If goodsArrivalModule Then
                enabled.Add(SoftwareModule.GoodsArrival.ToString)
            End If
            If goodsReleaseModule Then
                enabled.Add(SoftwareModule.GoodsRelease.ToString)
            End If
            If statisticsModule Then
                enabled.Add(SoftwareModule.Statistics.ToString)
            End If
            Return enabled

        End Get
    End Property
    Private _stockModule As Boolean
    Public Property stockModule As Boolean
        Get
            Return _stockModule
        End Get
        Set(ByVal value As Boolean)
            If Object.Equals(_stockModule, value) Then
                Return
            End If

            _stockModule = value

            OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stockModule"))
        End Set
    End Property

    Private _incomingStockModule As Boolean
    Public Property incomingStockModule As Boolean
        Get
            Return _incomingStockModule
        End Get
        Set(ByVal value As Boolean)
            If Object.Equals(_incomingStockModule, value) Then
                Return
            End If

            _incomingStockModule = value

            OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("incomingStockModule"))
        End Set
    End Property

    Private _productionModule As Boolean
    Public Property productionModule As Boolean
        Get
            Return _productionModule
        End Get
        Set(ByVal value As Boolean)
            If Object.Equals(_productionModule, value) Then
                Return
            End If

            _productionModule = value

            OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("productionModule"))
        End Set
    End Property

    ''' <summary>
    ''' Backs both usersID and the ID override. Object.Equals treats two Nothing values as equal, so
    ''' clearing an already-null key raises no event.
    ''' </summary>
    Private _usersID As Integer?
    Public Property usersID As Integer?
        Get
            Return _usersID
        End Get
        Set(ByVal value As Integer?)
            If Object.Equals(_usersID, value) Then
                Return
            End If
            _usersID = value
            OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("usersID"))
        End Set
    End Property

    Private _stockTakingModule As Boolean
    Public Property stockTakingModule As Boolean
        Get
            Return _stockTakingModule
        End Get
        Set(ByVal value As Boolean)
            If Object.Equals(_stockTakingModule, value) Then
                Return
            End If

            _stockTakingModule = value

            OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("stockTakingModule"))
        End Set
    End Property

    Private _inventoryListModule As Boolean
    Public Property inventoryListModule As Boolean
        Get
            Return _inventoryListModule
        End Get
        Set(ByVal value As Boolean)
            If Object.Equals(_inventoryListModule, value) Then
                Return
            End If

            _inventoryListModule = value

            OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("inventoryListModule"))
        End Set
    End Property

    Private _goodsArrivalModule As Boolean
    Public Property goodsArrivalModule As Boolean
        Get
            Return _goodsArrivalModule
        End Get
        Set(ByVal value As Boolean)
            If Object.Equals(_goodsArrivalModule, value) Then
                Return
            End If

            _goodsArrivalModule = value

            OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("goodsArrivalModule"))
        End Set
    End Property

    Private _goodsReleaseModule As Boolean
    Public Property goodsReleaseModule As Boolean
        Get
            Return _goodsReleaseModule
        End Get
        Set(ByVal value As Boolean)
            If Object.Equals(_goodsReleaseModule, value) Then
                Return
            End If

            _goodsReleaseModule = value

            OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("goodsReleaseModule"))
        End Set
    End Property

    Private _statisticsModule As Boolean
    Public Property statisticsModule As Boolean
        Get
            Return _statisticsModule
        End Get
        Set(ByVal value As Boolean)
            If Object.Equals(_statisticsModule, value) Then
                Return
            End If

            _statisticsModule = value

            OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("statisticsModule"))
        End Set
    End Property

    Private _isAdministrator As Boolean
    Public Property isAdministrator As Boolean
        Get
            Return _isAdministrator
        End Get
        Set(ByVal value As Boolean)
            If Object.Equals(_isAdministrator, value) Then
                Return
            End If
            ' The flag changes only when the current user, looked up through ACLManager on each
            ' change, is an administrator. Otherwise a message box is shown and the stored value
            ' stays the same.
            If ACLManager.getCurrentUser(Configs.BrisaTecConfig.RootNameSpace).isAdministrator Then
                _isAdministrator = value
            Else
                MsgBox("Nur Administratoren können Administrator-Berechtigungen setzen/ändern.")
            End If
            ' Raised even when the change was refused, so bound controls read the property again
            ' and show the unchanged value.
            OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("isAdministrator"))
        End Set
    End Property

    Private _surName As String
    Public Property surName As String
        Get
            Return _surName
        End Get
        Set(ByVal value As String)
            If Object.Equals(_surName, value) Then
                Return
            End If

            _surName = value

            OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("surName"))
        End Set
    End Property

    Private _position As String
    Public Property position As String
        Get
            Return _position
        End Get
        Set(ByVal value As String)
            If Object.Equals(_position, value) Then
                Return
            End If

            _position = value

            OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("position"))
        End Set
    End Property

    Private _eMail As String
    Public Property eMail As String
        Get
            Return _eMail
        End Get
        Set(ByVal value As String)
            If Object.Equals(_eMail, value) Then
                Return
            End If

            _eMail = value

            OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("eMail"))
        End Set
    End Property

    Private _windowsUserName As String
    Public Property windowsUserName As String
        Get
            Return _windowsUserName
        End Get
        Set(ByVal value As String)
            If Object.Equals(_windowsUserName, value) Then
                Return
            End If

            _windowsUserName = value

            OnPropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("windowsUserName"))
        End Set
    End Property

    Public ReadOnly Property fullName As String
        Get
            ' Uses non-short-circuit And, which is harmless here because IsNullOrWhiteSpace
            ' accepts Nothing. Blank or whitespace-only parts are left out, and so is the
            ' separator. For example, surName "Doe" with name "John" gives "Doe, John"; only name
            ' "John" gives "John"; both blank gives "".
            If (Not String.IsNullOrWhiteSpace(_surName) And Not String.IsNullOrWhiteSpace(_name)) Then
                Return _surName & ", " & _name
            ElseIf String.IsNullOrWhiteSpace(_surName) And Not String.IsNullOrWhiteSpace(_name) Then
                Return _name
            ElseIf String.IsNullOrWhiteSpace(_name) And Not String.IsNullOrWhiteSpace(_surName) Then
                Return _surName
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same case selection as fullName, but when both parts are present the first name is cut to
    ''' its first character plus a period. For example, "Doe" and "John" give "Doe, J.".
    ''' </summary>
    Public ReadOnly Property abbreviatedName As String
        Get
            If (Not String.IsNullOrWhiteSpace(_surName) And Not String.IsNullOrWhiteSpace(_name)) Then
                ' Substring(0, 1) cannot fail here, because this branch is reached only when _name
                ' is not null or whitespace, so it has at least one character.
                Return _surName & ", " & _name.Substring(0, 1) & "."
            ElseIf String.IsNullOrWhiteSpace(_surName) And Not String.IsNullOrWhiteSpace(_name) Then
                Return _name
            ElseIf String.IsNullOrWhiteSpace(_name) And Not String.IsNullOrWhiteSpace(_surName) Then
                Return _surName
            Else
                Return ""
            End If
        End Get
    End Property
End Class
