' Shows an administrator the user list in a data grid, alongside the system options, and lets them
' edit both. The user list is loaded lazily on first access and bound to the grid when the control
' loads. The Edit button checks the current user's rights, puts every user and the system options
' into edit mode, and shows the edit panel. Save checks each user's Error text before saving the
' list and the system options. Cancel rolls back the edits and reloads the system options, and
' both Save and Cancel return to the read-only panel through toggleEditMode.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports BrisaTec.Configs

Public Class UCDorberaConfSystem
    Inherits BaseConfigUserControl

    ''' <summary>
    ''' Namespace of the entry assembly's entry-point type, passed to the user lookup and assigned
    ''' to every user created by Add New.
    ''' </summary>
    Private RootNameSpace As String = Reflection.Assembly.GetEntryAssembly.EntryPoint.DeclaringType.Namespace
    Private _userList As List(Of Users) = Nothing

    Public Property userList As List(Of Users)
        Get
            ' The first Get queries ACLManager, and a Nothing result becomes an empty list, so
            ' callers can loop without null checks. Later Gets return the cached list until the
            ' setter replaces it.
            If IsNothing(_userList) Then
                _userList = ACLManager.userList(RootNameSpace, False)
                If IsNothing(_userList) Then
                    _userList = New List(Of Users)
                End If
            End If
            Return _userList
        End Get
        Set(value As List(Of Users))
            _userList = value
        End Set
    End Property

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        Me.panelEditMode.Visibility = Visibility.Collapsed
    End Sub

    Private Sub Me_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Only an active administrator opens the system options for editing when the control
        ' loads.
        If Not IsNothing(currentUser) AndAlso Not currentUser.isInactive AndAlso currentUser.isAdministrator Then
            Call BrisaTec.SystemOptionsManager.beginEditSystemOptions
        End If

        ' Loaded can fire more than once in WPF, so the list is bound and read-only mode forced
        ' only while the grid has no source yet.
        If IsNothing(dgItems.ItemsSource) Then
            dgItems.ItemsSource = (userList)
            Me.toggleEditMode(False)
            Me.panelEditMode.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Speichert Config
    ''' </summary>
    ''' <returns>Sind alle Daten korrekt </returns>
    Overrides Function saveConfig() As Boolean

        ' Same rights rule as the Edit button: an existing, active administrator.
        If Not IsNothing(currentUser) AndAlso currentUser.isAdministrator AndAlso Not currentUser.isInactive Then

            ' Takes the list back from the grid, so rows added through Add New on that same list
            ' instance are saved too.
            userList = dgItems.ItemsSource

            ' Stops at the first user whose Error text is not empty and saves nothing. Returning
            ' False keeps the edit panel open, because btnSave_Click leaves edit mode only on
            ' True.
            For Each usr As Users In userList
                If Not String.IsNullOrEmpty(usr.Error) Then
                    MsgBox($"Speichern nicht möglich, Benutzer '{usr.name}' enthält Fehler: {Environment.NewLine}{usr.Error}")
                    Return False
                End If
            Next

            ' Users are saved first, and the result of the function is only the outcome of saving
            ' the system options.
            BaseClassData.SaveObjects(userList.Cast(Of BaseClassData).ToList, False)

            Return BrisaTec.SystemOptionsManager.saveSystemOptions
        Else
            LogManager.logInfo("Nur Administratoren dürfen die Benutzerliste bearbeiten.", True, False)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Läd die Config neu
    ''' </summary>
    ''' <returns></returns>
    Overrides Function reloadConfig() As Boolean

        ' Only users still in edit mode are cancelled, and then the system options are reloaded.
        For Each user In userList
            If user.editMode Then
                user.CancelEdit(user)
            End If
        Next

        Return BrisaTec.SystemOptionsManager.reloadSystemOptions
    End Function

    Private ReadOnly Property currentUser As Users
        Get
            ' Looks the user up by BrisaTecConfig.RootNameSpace rather than the field above, and
            ' returns Nothing when the lookup does. Every caller tests for Nothing before reading
            ' the user's rights.
            If Not IsNothing(BrisaTec.ACLManager.getCurrentUser(BrisaTecConfig.RootNameSpace)) Then
                Return BrisaTec.ACLManager.getCurrentUser(BrisaTecConfig.RootNameSpace)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sets all Config Valued to EditMode
    ''' </summary>
    Public Overrides Sub beginEditConfig()

        SystemOptionsManager.beginEditSystemOptions

        ' Users already editing are skipped, so a repeated call does not begin their edit a second
        ' time.
        For Each user In userList
            If Not user.editMode Then
                user.BeginNestedEdit(user, False, True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The two panels always have opposite visibility, and both group boxes follow the enabled flag
    ''' together.
    ''' </summary>
    Public Overrides Sub toggleEditMode(enabled As Boolean)
        If enabled Then
            Me.panelEditMode.Visibility = Visibility.Visible
            Me.panelNonEditMode.Visibility = Visibility.Collapsed
        Else
            Me.panelEditMode.Visibility = Visibility.Collapsed
            Me.panelNonEditMode.Visibility = Visibility.Visible
        End If

        Me.GrpUsersEditMode.IsEnabled = enabled
        Me.GrpSystemEditMode.IsEnabled = enabled

    End Sub

    Private Sub btnEdit_Click(sender As Object, e As RoutedEventArgs) Handles btnEdit.Click

        ' Three outcomes: an active administrator enters edit mode, an inactive user gets the
        ' deactivation message, and anyone else, including no logged-in user, gets the
        ' administrators-only message.
        If Not IsNothing(currentUser) AndAlso currentUser.isAdministrator AndAlso Not currentUser.isInactive Then
            beginEditConfig()
            toggleEditMode(True)
        ElseIf Not IsNothing(currentUser) AndAlso currentUser.isInactive Then
            MsgBox("Der aktuelle Benutzer ist deaktiviert. Nur Administratoren dürfen die Benutzerliste bearbeiten.")
            LogManager.logInfo("Der aktuelle Benutzer ist deaktiviert. Nur Administratoren dürfen die Benutzerliste bearbeiten.", True, False)
        Else
            MsgBox("Nur Administratoren dürfen Berechtigungen verwalten und Systemeinstellungen verändern.")
            LogManager.logInfo("Nur Administratoren dürfen Berechtigungen verwalten und Systemeinstellungen verändern.", True, False)
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        If Me.saveConfig Then
            Me.toggleEditMode(False)
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        reloadConfig()
        toggleEditMode(False)
    End Sub

    Private Sub btnAddNew_Click(sender As Object, e As RoutedEventArgs) Handles btnAddNew.Click

        ' The new user is put into edit mode before it is added, and the Contains guard keeps it
        ' from being listed twice.
        Dim p As Users = Activator.CreateInstance(GetType(Users))
        p.BeginEdit(p)
        p.RootNameSpace = RootNameSpace
        Dim list As List(Of Users) = userList
        If Not list.Contains(p) Then
            list.Add(p)
        End If
        ' List(Of T) raises no change notifications, so the source is reassigned, the new row
        ' selected and the binding refreshed to make the grid show it.
        dgItems.ItemsSource = list
        dgItems.SelectedItem = p
        refreshBinding()

    End Sub

    ''' <summary>
    ''' Refresh Bindings on DataGrid, the refresh on Items View  did not call property Changed Values. So I Force the target to Update directly
    ''' </summary>
    Protected Overridable Sub refreshBinding()
        ' Refreshes the item view and then forces the ItemsSource binding target to update, when
        ' the grid has such a binding.
        If Not IsNothing(dgItems) AndAlso Not IsNothing(dgItems.Items) Then
            dgItems.Items.Refresh()
            Dim be As BindingExpression = dgItems.GetBindingExpression(ItemsControl.ItemsSourceProperty)
            If Not IsNothing(be) Then
                be.UpdateTarget()
            End If
        End If
    End Sub

End Class
