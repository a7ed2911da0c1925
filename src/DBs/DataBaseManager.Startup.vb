' Loads foreign-key metadata for a root namespace and turns it into DataSet relations, and runs
' the startup pass over its special queries and table list. SetDBRelation fetches constraint rows
' via getConstraints from up to two connection strings, merges them into the namespace's dsData
' once, then adds relations that touch the table just loaded. A relation is only created once both
' its tables and columns already exist in dsData, so it must be called again as each table is
' loaded.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports BrisaTec.DBs.DataBaseManager.Cache

Namespace DBs
Partial Public Class DataBaseManager

    ''' <summary>
    ''' Builds the constraint table once per namespace, then wires up any relations involving
    ''' loadedQueryStruct.tableName whose endpoints are already present.
    ''' </summary>
    Private Shared Sub SetDBRelation(ByVal RootNameSpace As String, ByVal loadedQueryStruct As queryStruct)
        Try
            ' Constraint fetching is skipped once a ConstraintList table exists, so later calls
            ' reuse the cached metadata.
            If Not DBDictionary(RootNameSpace).dsData.Tables.Contains("ConstraintList") Then
                Dim t_onCnstr As New DataTable
                Dim t_WwCnstr As New DataTable
                Try
                    Dim onString As String = DBDictionary(RootNameSpace).Config.ConnectionString
                    Dim WiWaString As String = DBDictionary(RootNameSpace).Config.WiWaConnectionString
                    ' An empty connection string leaves that side as a new, empty, unnamed
                    ' DataTable rather than Nothing.
                    If Not String.IsNullOrEmpty(onString) Then t_onCnstr = getConstraints(onString)
                    If Not String.IsNullOrEmpty(WiWaString) Then t_WwCnstr = getConstraints(WiWaString)
                Catch ex As Exception
                    ' A fetch failure is logged and the merge below still runs with whatever
                    ' tables were obtained.
                    LogManager.logError(ex, "Error trying to set relations '" & RootNameSpace & "'. ", True, False)
                End Try

                Try
                    If Not IsNothing(t_onCnstr) And Not IsNothing(t_WwCnstr) Then
                        t_WwCnstr.Merge(t_onCnstr)
                        ' When the WiWa side was never fetched, its table has no name, so it takes
                        ' the name of the other result before being stored.
                        If t_WwCnstr.TableName = "" Then t_WwCnstr.TableName = t_onCnstr.TableName
                        ' The merged table is copied into dsData the first time and merged into
                        ' the existing table on later passes.
                        If Not DBDictionary(RootNameSpace).dsData.Tables.Contains(t_WwCnstr.TableName) Then
                            DBDictionary(RootNameSpace).dsData.Tables.Add(t_WwCnstr.Copy)
                        Else
                            DBDictionary(RootNameSpace).dsData.Tables(t_WwCnstr.TableName).Merge(t_WwCnstr)
                        End If

                    ElseIf IsNothing(t_onCnstr) And Not IsNothing(t_WwCnstr) Then
                        If Not DBDictionary(RootNameSpace).dsData.Tables.Contains(t_WwCnstr.TableName) Then
                            DBDictionary(RootNameSpace).dsData.Tables.Add(t_WwCnstr.Copy)
                        Else
                            DBDictionary(RootNameSpace).dsData.Tables(t_WwCnstr.TableName).Merge(t_WwCnstr)
                        End If
                    ElseIf Not IsNothing(t_onCnstr) And IsNothing(t_WwCnstr) Then
                        If Not DBDictionary(RootNameSpace).dsData.Tables.Contains(t_onCnstr.TableName) Then
                            DBDictionary(RootNameSpace).dsData.Tables.Add(t_onCnstr.Copy)
                        Else
                            DBDictionary(RootNameSpace).dsData.Tables(t_onCnstr.TableName).Merge(t_onCnstr)
                        End If
                    End If
                Catch ex As Exception
                    LogManager.logError(ex, "Error while merging constraint tables to dsData Object. ", True, False)
                End Try
            End If

            If DBDictionary(RootNameSpace).dsData.Tables.Contains("ConstraintList") Then
                Try
                    ' Picks every constraint where the loaded table is the parent or the child
                    ' side.
                    For Each constraintRow As DataRow In DBDictionary(RootNameSpace).dsData.Tables("ConstraintList").Select("FK_TABLE_NAME = '" & loadedQueryStruct.tableName & "' OR PK_TABLE_NAME = '" & loadedQueryStruct.tableName & "'")
                        ' Skips relations already registered under the constraint name and
                        ' relations whose parent or child table or column is not loaded yet; a
                        ' later call for the other table adds them.
                        If Not DBDictionary(RootNameSpace).dsData.Relations.Contains(constraintRow("FK_CONSTRAINT_NAME")) AndAlso
                        DBDictionary(RootNameSpace).dsData.Tables.Contains(constraintRow("PK_TABLE_NAME")) AndAlso
                        DBDictionary(RootNameSpace).dsData.Tables.Contains(constraintRow("FK_TABLE_NAME")) AndAlso
                        (DBDictionary(RootNameSpace).dsData.Tables(constraintRow("PK_TABLE_NAME")).Columns.Contains(constraintRow("PK_COLUMN_NAME")) And
                        DBDictionary(RootNameSpace).dsData.Tables(constraintRow("FK_TABLE_NAME")).Columns.Contains(constraintRow("FK_COLUMN_NAME"))) Then
                            ' A failure adding one relation is ignored so the remaining constraint
                            ' rows are still processed.
                            Try
                                DBDictionary(RootNameSpace).dsData.Relations.Add(constraintRow("FK_CONSTRAINT_NAME"),
                                                                                  DBDictionary(RootNameSpace).dsData.Tables(constraintRow("PK_TABLE_NAME")).Columns(constraintRow("PK_COLUMN_NAME")),
                                                                                  DBDictionary(RootNameSpace).dsData.Tables(constraintRow("FK_TABLE_NAME")).Columns(constraintRow("FK_COLUMN_NAME")))
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                Catch ex As Exception
                    LogManager.logError(ex, "Relations could not be set. ", True, False)
                End Try
            End If

        Catch ex As Exception
            LogManager.logError(ex, "Relations could not be set. ", True, False)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the namespace's stored special queries through DoSpecialQueries, passing createLocal on
    ''' and fixed values for the other arguments.
    ''' </summary>
    Private Shared Sub DoSpecialQueriesAtStartup(ByVal RootNameSpace As String, Optional ByVal createLocal As Boolean = False)
        DoSpecialQueries(RootNameSpace, DBDictionary(RootNameSpace).specialQueries, createLocal, Nothing, False, False)
    End Sub

    ''' <summary>
    ''' Does the same for the namespace's table list through DoTableList.
    ''' </summary>
    Private Shared Sub DoTableListAtStartup(ByVal RootNameSpace As String, Optional ByVal createLocal As Boolean = False)
        DoTableList(RootNameSpace, DBDictionary(RootNameSpace).tableList, createLocal, Nothing, False, False)
    End Sub


End Class
End Namespace
