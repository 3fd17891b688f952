' Stand-in for Outlook's automation object, which can't be had here: CreateObject("Outlook.Application")
' finds this class by its ProgId. Only the members that OutlookMailSender.Send calls are here, and
' Display writes the draft to standard output, as the opened draft would show it.

Imports System.Runtime.InteropServices

<ProgId("Outlook.Application")>
Public Class Application

    Public Function CreateItem(ByVal itemType As Integer) As MailItem
        Return New MailItem
    End Function

End Class

Public Class MailItem

    Public Property [To] As String
    Public Property CC As String
    Public Property BCC As String
    Public Property Subject As String
    Public Property HTMLBody As String
    Public ReadOnly Property Attachments As New Attachments

    Public Sub Display()
        Console.WriteLine("To: " & [To])
        Console.WriteLine("CC: " & CC)
        Console.WriteLine("BCC: " & BCC)
        Console.WriteLine("Subject: " & Subject)
        For Each path As String In Attachments.Paths
            Console.WriteLine("Attachment: " & path)
        Next
        Console.WriteLine(HTMLBody)
    End Sub

End Class

Public Class Attachments

    Friend ReadOnly Paths As New List(Of String)

    Public Sub Add(ByVal path As String)
        Paths.Add(path)
    End Sub

End Class
