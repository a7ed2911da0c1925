' Stand-in for the Outlook interop assembly (Microsoft.Office.Interop.Outlook), with the members
' HelperClasses.MailAndFaxHelper.CreateMail uses, only so that it compiles: nothing calls
' CreateMail. Outlook is not installed here, so starting it fails the way COM does when its class
' is not registered.
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlItemType
        olMailItem = 0
    End Enum

    Public Class Application
        Private Const REGDB_E_CLASSNOTREG As Integer = &H80040154

        Public Sub New()
            Throw New COMException("Outlook is not installed: class not registered.", REGDB_E_CLASSNOTREG)
        End Sub

        Public Function CreateItem(itemType As OlItemType) As Object
            Throw New COMException("Outlook is not installed: class not registered.", REGDB_E_CLASSNOTREG)
        End Function
    End Class

    Public Interface Attachments
        Function Add(source As Object) As Object
    End Interface

    Public Interface _MailItem
        Property [To] As String
        Property BCC As String
        Property Subject As String
        Property HTMLBody As String
        ReadOnly Property Attachments As Attachments
        Sub Display()
    End Interface

    Public Interface MailItem
        Inherits _MailItem
    End Interface

End Namespace
