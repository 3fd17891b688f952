' Stand-in for the types of the document management program that loads the plug-in, which can't
' be had here: only the members that OutlookMailSender uses.

Public Interface IPlugin
    ReadOnly Property DisplayName() As String
    ReadOnly Property PluginName() As String
    ReadOnly Property Icon() As System.Drawing.Icon
End Interface

Public Interface IMailSender
    Inherits IPlugin
    Function GetSignatureNames(ByVal fullPath As Boolean) As String()
    Function AppendSignature(ByVal signatureName As String, ByVal bodyOfMessage As String) As String
    Sub Send(ByVal message As MailMessage)
End Interface

Public Class MailMessage
    Public Property [To] As String
    Public Property CC As String
    Public Property BCC As String
    Public Property Subject As String
    Public Property Message As String
    Public Property Attachments As String
End Class

Namespace Utilities

    Public NotInheritable Class TraceUtil
        Public Shared Sub Write(ByVal source As String, ByVal ex As Exception)
            Trace.WriteLine(source & ": " & ex.Message)
        End Sub
    End Class

End Namespace
