Imports cyteTra.DocumentManagement.Outlook
Imports MinoTia.DocumentManagement

' Does the part of the document management program that loads the plug-in: shows the plug-in and
' the user's signatures, then signs a message and opens it as an Outlook draft.
Module Program

    Function Main(ByVal args() As String) As Integer
        Trace.Listeners.Add(New ConsoleTraceListener(True))
        Dim sender As IMailSender = New OutlookMailSender()
        Console.WriteLine("Plug-in: " & sender.DisplayName & " (" & sender.PluginName & "), icon " &
            sender.Icon.Width & "x" & sender.Icon.Height)

        Dim names() As String = sender.GetSignatureNames(False)
        Dim paths() As String = sender.GetSignatureNames(True)
        If names Is Nothing OrElse names.Length = 0 Then
            Console.WriteLine("No signatures")
        Else
            For i As Integer = 0 To names.Length - 1
                Console.WriteLine("Signature: " & names(i) & " = " & paths(i))
            Next
        End If

        If args.Length < 5 Then
            Console.WriteLine("Usage: example TO CC BCC SUBJECT BODYFILE [SIGNATURE [ATTACHMENTS]]")
            Return 1
        End If
        Dim body As String = IO.File.ReadAllText(args(4))
        If args.Length > 5 Then
            ' Where no signature can be appended, the message goes unsigned; the trace says so.
            body = If(sender.AppendSignature(args(5), body), body)
        End If
        sender.Send(New MailMessage With {.To = args(0), .CC = args(1), .BCC = args(2), .Subject = args(3),
            .Message = body, .Attachments = If(args.Length > 6, args(6), "")})
        Return 0
    End Function

End Module
