' Holds application-wide settings as shared properties with compiled-in defaults, and exposes a
' subset through instance members implementing IConfig for code that works against that interface.
' The IConfig getters only forward to the shared values, so a change to a shared property is seen
' through every instance at once. Font size is held within a range with 22 as fallback, and a row
' height is derived from it once and then cached.
Imports System.Linq
Imports Microsoft.Win32
Imports RB_Common
Imports RB_Debitor
Imports RB_Group
Imports RB_Message
Imports RB_MessagesCollector
Imports RB_SQL

Namespace Configs


Public Class BrisaTecConfig
	Implements IConfig

#Region "Main Config properties"
	Public Shared Property WiWaConnectionString As String = ""
    Public Shared Property ConnectionString As String = "Data Source=dbserver.example\APPINSTANCE;Initial Catalog=BrisaTec;Integrated Security=True"
    Public Shared Property forceOnlineMode As Boolean = True

	Public Shared Property logDebug As Boolean = True
    Public Shared ReadOnly Property LogConnectionLocks As Boolean = False

	Public Shared Property ServerTimeDifferenceThreshold As Integer = 60
	Public Shared Property DatabaseCheckInterval As Integer = 100

    Public Shared Property LicenseDecryptionKey As String = ""
#End Region

#Region "special flags to indicate default config"

    Public Shared Property isDefaultConfig As Boolean = True

#End Region

#Region "special variables"
	Public Shared Property SearchWhileTyping As Boolean = False
#End Region

    Public Shared Property LineID As Integer = 1

#Region "Global Font Size"
	Private Shared _fontSize As Integer = 22
	''' <summary>
	''' Zero means the height has not been computed yet; ResultingHeight fills it on first read.
	''' </summary>
	Private Shared _resultingHeight As Integer = 0
	Public Shared ReadOnly Property ResultingFontSize() As Integer
		Get
			' Narrows FontSize's 1–49 range to 9–49. For example, a stored size of 8 yields 22
			' here, while 30 passes through.
			If FontSize > 8 And _fontSize < 50 Then
				Return FontSize
			End If

			Return 22
		End Get
	End Property
	Public Shared ReadOnly Property ResultingHeight() As Integer
		Get
			' Computed once, so a later FontSize change does not alter the height. Size 22 gives
			' 22 × 1.9 = 41.8, rounded to 42; size 9 gives 17.1, raised to the 20 minimum.
			If _resultingHeight <= 0 Then
				_resultingHeight = CInt(Math.Round(Math.Max(20, ResultingFontSize * 1.9), 0))
			End If

			Return _resultingHeight
		End Get

	End Property

	Public Shared Property FontSize() As Integer
		Get
			' Re-checks the range on read, so an out-of-range backing value still yields 22.
			If _fontSize > 0 And _fontSize < 50 Then
				Return _fontSize
			End If

			Return 22
		End Get
		Set(ByVal value As Integer)
			' Values of 0 or less, or 50 and up, reset the size to 22 rather than keeping the
			' previous size.
			If value > 0 And value < 50 Then
				_fontSize = value
			Else
				_fontSize = 22
			End If
		End Set
	End Property
#End Region

#Region "language"
	Public Shared Property LanguageCode As String = "de-DE"
#End Region

#Region "Play Sound"
	Public Shared Property PlaySound As Boolean = True
#End Region

#Region "Config properties for RB_Edit-Config - IConfig"
	Public Shared ReadOnly Property TableName As String
		Get
			Return "BrisaTecSettings"
		End Get
	End Property

	Public Shared ReadOnly Property RootNameSpace As String
		Get
			Return "BrisaTec"
		End Get
	End Property
#End Region

#Region "IConfig-Impelementations for RB_Edit-Config"
	Public ReadOnly Property IRootNameSpace As String Implements IConfig.IRootNameSpace
		Get
			Return RootNameSpace
		End Get
	End Property
	Public ReadOnly Property ITableName As String Implements IConfig.ITableName
		Get
			Return TableName
		End Get
	End Property

    Public ReadOnly Property IisDefaultConfig As Boolean Implements IConfig.IisDefaultConfig
        Get
            Return isDefaultConfig
        End Get
    End Property
    Public ReadOnly Property IConnectionString As String Implements IConfig.IConnectionString
        Get
            Return ConnectionString
        End Get
    End Property
    Public ReadOnly Property IWiWaConnectionString As String Implements IConfig.IWiWaConnectionString
        Get
            Return WiWaConnectionString
        End Get
    End Property
    Public ReadOnly Property ILogDebug As Boolean Implements IConfig.ILogDebug
        Get
            Return logDebug
        End Get
    End Property
    ''' <summary>
    ''' Shares the general debug flag, so ACL logging cannot be switched separately.
    ''' </summary>
    Public ReadOnly Property ILogACLDebug As Boolean Implements IConfig.ILogACLDebug
        Get
            Return logDebug
        End Get
    End Property
#End Region

End Class

End Namespace
