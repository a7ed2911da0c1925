' Declares the contract for writing and deleting BaseClassData objects, alone or as a list, and
' for translating table names under a root namespace. WriteObject returns a nullable Integer, so
' callers must handle Nothing.
Imports System.ComponentModel
Namespace DBs
Interface IObjectDataBase
    ReadOnly Property RootNameSpace As String

    Function translateTableName(ByRef tabName As String) As String

    Function WriteObjects(ByVal savObjList As List(Of BaseClassData), Optional ByVal allInOneTransaction As Boolean = True) As Boolean

    Function WriteObject(ByVal savObject As BaseClassData, Optional useCurrentConn As Boolean = False) As Integer?

    Function DeleteObject(ByVal delObj As BaseClassData, Optional useCurrentConn As Boolean = False) As Boolean
End Interface
End Namespace
