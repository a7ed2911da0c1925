' Tracks, per root namespace, whether the access control list has been loaded, and serves user
' lookups over a shared user list. Once a namespace's database is ready, InitializeACL loads the
' users. It marks the namespace initialized only when at least one user comes back, then raises
' ACLInitialized. Every user-list load passes the current initialization state to the loader, so
' each load depends on what InitializeACL last recorded. All state lives in one shared dictionary
' keyed by root namespace, which isACLInitialized also fills lazily.
Imports BrisaTec.DBs
Imports BrisaTec.Configs

Public Class ACLManager

#Region "Members"

    ''' <summary>
    ''' Maps root namespace to its initialization flag; created on first use by isACLInitialized or
    ''' InitializeACL, and entries are added but never removed.
    ''' </summary>
    Private Shared _isACLInitialized As Dictionary(Of String, Boolean)

    Private Shared flagEventHandlerSet As Boolean = False

#End Region

#Region "Delegates"

    Private Delegate Sub initializeACLDelegate(RootNameSpace As String)

#End Region

#Region "Events"

    Public Shared Event ACLInitialized(RootNameSpace As String)

#End Region

#Region "Methods"


#Region "Properties"
#Region "static derived"

    ''' <summary>
    ''' Uses defaultRootNameSpace and returns only active users, unlike the parameterized overload's
    ''' default.
    ''' </summary>
    Public Shared ReadOnly Property userList As List(Of Users)
        Get
            Return userList(defaultRootNameSpace, True)
        End Get
    End Property

    Public Shared ReadOnly Property userList(RootNameSpace As String, Optional activeUsersOnly As Boolean = False) As List(Of Users)
        Get
            Try
                ' Reading isACLInitialized here registers an unseen namespace as False, so the
                ' final argument stays True until InitializeACL records a success for this
                ' namespace.
                Dim retVal As List(Of Users) = getObjectList(GetType(Users), RootNameSpace, False, False, Not isACLInitialized(RootNameSpace)).Cast(Of Users).ToList
                If activeUsersOnly Then
                    retVal = retVal.FindAll(
                    Function(x)
                        Return Not x.isInactive
                    End Function)
                End If
                ' Sorting by surName ascending happens after filtering, so only the users actually
                ' returned are ordered.
                retVal.Sort(New GenericSorter(Of Users)("surName ASC"))
                If IsNothing(retVal) Then
                    Throw New Exception("Userliste wurde nicht initialisiert.")
                Else
                    Return retVal
                End If
            Catch ex As Exception
                ' Any failure is logged and the getter falls through to an empty list, so callers
                ' receive a list rather than Nothing.
                logError(ex, "Loading of " & GetType(Users).ToString & "-list.", True, False)
            End Try
            Return New List(Of Users)
        End Get
    End Property

    Public Shared ReadOnly Property getUserObjectByWindowsUsername(RootNameSpace As String, windowsUserName As String) As Users
        Get
            Try
                ' Only active users are searched; no match, or an exception such as a user whose
                ' windowsUserName is Nothing, yields Nothing.
                Return ACLManager.userList(RootNameSpace, True).Find(
                Function(x)
                    Return x.windowsUserName.Equals(windowsUserName, StringComparison.CurrentCultureIgnoreCase)
                End Function)
            Catch ex As Exception
                logError(ex, "Error finding User based on WindowsUserName. ", True, False)
                Return Nothing
            End Try
        End Get
    End Property

    Public Shared ReadOnly Property getUserObject(RootNameSpace As String, UsersID As Nullable(Of Integer)) As Users
        Get
            Try
                If UsersID.HasValue Then
                    ' Uses the default activeUsersOnly of False, so inactive users are found too;
                    ' an empty UsersID skips the search and returns Nothing.
                    Return ACLManager.userList(RootNameSpace).Find(Function(x) x.usersID = UsersID)
                End If
            Catch ex As Exception
                logError(ex, "Error finding User based on usersID " & UsersID & " in Rootnamespace " & RootNameSpace, True, False)
            End Try
            Return Nothing
        End Get
    End Property

    Public Shared ReadOnly Property getCurrentUser(RootNameSpace As String) As Users
        Get
            Try
                ' Searches only the active users of the given root namespace, matching
                ' case-insensitively with the current culture.
                Dim retVal As Users = userList(RootNameSpace, True).Find(Function(x) x.windowsUserName.Equals(Environment.UserName, StringComparison.CurrentCultureIgnoreCase))
                If Not IsNothing(retVal) Then
                    Return retVal
                Else
                    ' Unmatched accounts get a fresh guest object on every call; it is never added
                    ' to the user list, so lookups by ID or Windows name will not find it.
                    Dim guestUser As Users = New Users(True)
                    guestUser.windowsUserName = "Guest"
                    guestUser.isInactive = False
                    guestUser.name = ""
                    guestUser.surName = "Gast"
                    guestUser.RootNameSpace = RootNameSpace
                    Return guestUser
                End If
            Catch ex As Exception
                logError(ex, "Error finding currentUser. ", True, False)
                Return Nothing
            End Try
        End Get
    End Property

    Public Shared ReadOnly Property isACLInitialized(RootNameSpace As String) As Boolean
        Get
            ' Null or empty names return False without being added to the dictionary.
            If String.IsNullOrEmpty(RootNameSpace) Then
                logDebug("Cannot check if ACL is initialized, no rootnamespace given, returning false", True, Nothing)
                Return False
            End If
            If Not IsNothing(_isACLInitialized) AndAlso _isACLInitialized.ContainsKey(RootNameSpace) Then
                Return _isACLInitialized(RootNameSpace)
            Else
                ' An unseen namespace is stored as False, so this getter has the side effect of
                ' registering it.
                If IsNothing(_isACLInitialized) Then
                    _isACLInitialized = New Dictionary(Of String, Boolean)
                    _isACLInitialized.Add(RootNameSpace, False)
                Else
                    If Not _isACLInitialized.ContainsKey(RootNameSpace) Then
                        _isACLInitialized.Add(RootNameSpace, False)
                    End If
                End If
                Return _isACLInitialized(RootNameSpace)
            End If
        End Get
    End Property

#End Region
#End Region

    ''' <summary>
    ''' Liest die Benutzer-Tabelle aus und merkt sich, ob die ACL für den Rootnamespace initialisiert ist.
    ''' </summary>
    Public Shared Sub InitializeACL(RootNameSpace As String)
        If DataBaseManager.isDBInitialised(RootNameSpace) Then
            logAccessDebug("InitializeACL requested for RNS " & RootNameSpace & ". DB is initialized.", True, Nothing)
            Dim _isACLInitializedLocal As Boolean = False
            ' Any returned user, active or inactive, counts. Example: on a first call the flag
            ' reads False, so the loader's last argument is True; if three users come back, the
            ' namespace is set to True.
            If userList(RootNameSpace).Count > 0 Then
                _isACLInitializedLocal = True
            ElseIf defaultRootNameSpace = BrisaTecConfig.RootNameSpace AndAlso BrisaTecConfig.RootNameSpace = RootNameSpace AndAlso userList(RootNameSpace).Count > 0 Then
                _isACLInitializedLocal = True
            End If
            ' Every branch leaves the dictionary holding the namespace with the newly computed
            ' flag, overwriting an earlier True if this load came back empty.
            If Not IsNothing(_isACLInitialized) AndAlso _isACLInitialized.ContainsKey(RootNameSpace) Then
                _isACLInitialized(RootNameSpace) = _isACLInitializedLocal
            Else
                If IsNothing(_isACLInitialized) Then
                    _isACLInitialized = New Dictionary(Of String, Boolean)
                    _isACLInitialized.Add(RootNameSpace, _isACLInitializedLocal)
                Else
                    If Not _isACLInitialized.ContainsKey(RootNameSpace) Then
                        _isACLInitialized.Add(RootNameSpace, _isACLInitializedLocal)
                    End If
                End If
            End If
            ' Raised whenever the database is ready, whether or not any users were found, so
            ' handlers should read isACLInitialized themselves.
            RaiseEvent ACLInitialized(RootNameSpace)
        Else
            ' Nothing is recorded and no event is raised here, so a later call is needed to
            ' initialize this namespace.
            logAccessDebug("InitializeACL requested for RNS " & RootNameSpace & ". DB is NOT initialized.", True, Nothing)
        End If
    End Sub

#End Region

End Class
