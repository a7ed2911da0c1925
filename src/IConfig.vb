' Declares read-only configuration: root namespace, table name, a default flag, two connection
' strings and debug logging switches.
Imports System.ComponentModel

Public Interface IConfig
    ReadOnly Property IRootNameSpace As String
    ReadOnly Property ITableName As String
    ReadOnly Property IisDefaultConfig As Boolean
    ReadOnly Property IConnectionString As String
    ReadOnly Property IWiWaConnectionString As String
    ReadOnly Property ILogDebug As Boolean
    ReadOnly Property ILogACLDebug As Boolean

End Interface
