' Builds HTML mail for Outlook and adds signatures from the user's signature files.
' GetSignatureNames lists the .htm* files in the profile's Application Data\Microsoft\Signatures
' folder. SignatureBody matches a name to its path by position across two calls of that method,
' reads the file and cuts out its body with ExtractHTMLBody. InsertSignature puts that text before
' the message's last closing body tag, and AppendSignature wraps it and traces failures. Send
' fills a late-bound mail item from a MailMessage, attaches each listed path and shows the item.
#Region " Imports "

Imports System.Runtime.InteropServices
Imports MinoTia.DocumentManagement.Utilities

#End Region

#Region " No inheritance "

'//*********************************************************************
'/// <remarks>Uses late-binding... oops, if you have the disire and time, please convert this class to use early binding.</remarks>
'//*********************************************************************
''' <summary>
''' Sends mail through late-bound Outlook automation, so Outlook must be installed on the machine at
''' run time.
''' </summary>
Public Class OutlookMailSender
    Implements MinoTia.DocumentManagement.IMailSender
#Region " Declarations "

    ''' <summary>
    ''' START_TAG has no closing "&gt;", so a body tag with attributes such as &lt;BODY lang=en&gt;
    ''' still matches; TAG_ENDER later finds where that tag really ends.
    ''' </summary>
    Private Const START_TAG As String = "<BODY"
    Private Const END_TAG As String = "</BODY>"

    'NOT_FOUND always equals -1
    Private Const NOT_FOUND As Integer = -1
    Private Const TAG_ENDER As String = ">"
    Private Const NEW_LINE As String = "<BR>"

#End Region


    'This can be called with a raw html string, or an HTML mail message, whatever
    Private Function ExtractHTMLBody(ByVal HTMLDoc As String) As String
        Dim bodyStart As Integer
        Dim bodyEnd As Integer
        ' Both tags are searched in an upper-cased copy so case does not matter, and the positions
        ' found are then used on the original string.
        bodyStart = HTMLDoc.ToUpper.IndexOf(START_TAG)
        bodyEnd = HTMLDoc.ToUpper.IndexOf(END_TAG)

        'Check/Catch error
        If (bodyStart > bodyEnd - START_TAG.Length Or bodyStart = NOT_FOUND Or bodyEnd = NOT_FOUND) Then
            Return Nothing
        End If

        'Declare body start and length
        Dim html_start As Integer
        Dim html_length As Integer

        'First find start and end tag of html body
        html_start = HTMLDoc.IndexOf(TAG_ENDER, bodyStart) + 1
        html_length = bodyEnd - html_start

        'Return HTML body
        Return HTMLDoc.Substring(html_start, html_length)
    End Function

    ''' <summary>
    ''' Returns full paths when fullPath is True, otherwise bare names in the same GetFiles order; a
    ''' missing folder or any exception gives Nothing, and exceptions are traced.
    ''' </summary>
    Public Overridable Function GetSignatureNames(ByVal fullPath As Boolean) As String() Implements MinoTia.DocumentManagement.IMailSender.GetSignatureNames
        Try
            'Get delimiter
            Dim delimiter As Char = System.IO.Path.DirectorySeparatorChar
            Dim signatureDir As String = System.Environment.GetEnvironmentVariable("USERPROFILE") & delimiter & _
                "Application Data" & delimiter & _
                "Microsoft" & delimiter & _
                "Signatures"

            Dim allSigns() As String
            If System.IO.Directory.Exists(signatureDir) = True Then
                ' The pattern "*.htm*" picks up both .htm and .html signature files.
                allSigns = System.IO.Directory.GetFiles(signatureDir, "*.htm*")
            Else
                Return Nothing
            End If

            ' With no files, the upper bound is -1, so this is an empty array and the loop below
            ' does nothing.
            Dim results(allSigns.Length - 1) As String

            If fullPath = True Then
                Return allSigns
            Else
                Dim i As Integer
                For i = 0 To allSigns.Length - 1
                    results(i) = System.IO.Path.GetFileNameWithoutExtension(allSigns(i))
                Next

                Return results
            End If
        Catch ex As Exception
            Call TraceUtil.Write(ToString, ex)
            Return Nothing
        End Try
    End Function

    Private Function SignatureBody(ByVal signatureName As String)
        Dim signLine As String
        Dim contents As System.Text.StringBuilder
        Dim mySR As System.IO.StreamReader
        Dim signIndex As Integer = NOT_FOUND
        Dim allFileNames
        Dim allFilesFullPath
        Dim i As Integer

        Try
            ' The two lists must share one order, because an index found in the names is used to
            ' look up the path; this holds only if the folder does not change between the two
            ' calls.
            allFileNames = GetSignatureNames(False)
            allFilesFullPath = GetSignatureNames(True)

            If allFileNames Is Nothing Or allFilesFullPath Is Nothing Then
                Return Nothing
            End If

            'Get index of signaure by name
            For i = 0 To allFileNames.Length - 1
                ' The first matching name wins, and its position becomes the index into the path
                ' list.
                If allFileNames(i) = signatureName Then
                    signIndex = i
                    Exit For
                End If
            Next

            'Return -1 if file is bad
            If signIndex = NOT_FOUND OrElse Not System.IO.File.Exists(allFilesFullPath(signIndex)) Then
                Return Nothing
            End If

            mySR = System.IO.File.OpenText(allFilesFullPath(signIndex))
            contents = New System.Text.StringBuilder
            ' ReadLine drops line breaks, so each line is appended with one, keeping text that is
            ' split across lines apart.
            signLine = mySR.ReadLine()
            Do Until (signLine Is Nothing)
                contents.AppendLine(signLine)
                signLine = mySR.ReadLine()
            Loop
            mySR.Close()

            'Insert lines, unless the file has no body to insert
            Dim signBody As String = ExtractHTMLBody(contents.ToString())
            If signBody Is Nothing Then Return Nothing
            ' The "<BR>" prefix makes the signature start on its own line after the message text.
            Return NEW_LINE & signBody
        Catch ex As Exception
            Call TraceUtil.Write(ToString, ex)
            Return Nothing
        End Try
    End Function

    Private Function InsertSignature(ByVal HTMLMessage As String, ByVal signatureName As String) As String
        Dim signBody As String
        Dim msgBodyEnd As Integer


        'Check error
        If HTMLMessage Is Nothing Or signatureName Is Nothing Then Return Nothing

        'Find end of current message body
        msgBodyEnd = HTMLMessage.ToUpper.LastIndexOf(END_TAG)
        If msgBodyEnd < 0 Then
            Return Nothing
        End If

        signBody = SignatureBody(signatureName)
        If signBody Is Nothing Then
            Return Nothing
        End If

        'Insert signature
        Return HTMLMessage.Insert(msgBodyEnd, signBody)
    End Function

#Region " IMailSender Members "

    ''' <summary>
    ''' A Nothing or empty name returns Nothing without tracing; any other failure (no body tag,
    ''' unknown signature, unreadable file) is traced with the signature name before Nothing is
    ''' returned.
    ''' </summary>
    Public Overridable Function AppendSignature(ByVal signatureName As String, ByVal bodyOfMessage As String) As String _
    Implements MinoTia.DocumentManagement.IMailSender.AppendSignature
        Dim msg As String

        'Check error
        If signatureName Is Nothing Or signatureName = "" Then
            Return Nothing
        End If

        msg = InsertSignature(bodyOfMessage, signatureName)
        If Not msg Is Nothing Then
            Return msg
        End If

        Call TraceUtil.Write(ToString, New System.Exception("(signature '" & signatureName & "') : Signature insertion failed. " &
                "You will have to insert a signature yourself"))
        Return Nothing
    End Function

    Public Sub Send(ByVal message As MinoTia.DocumentManagement.MailMessage) Implements MinoTia.DocumentManagement.IMailSender.Send
        Dim Outlook As Object
        Dim olMailItem As Object
        Dim attachments() As String
        Dim singleItem As String

        Outlook = CreateObject("Outlook.Application")

        ' Item type 0 is Outlook's mail item.
        olMailItem = Outlook.CreateItem(0)
        With olMailItem
            .To = message.To
            .CC = message.CC
            .BCC = message.BCC
            .Subject = message.Subject
            .HTMLBody = message.Message
            ' The list is split on both the null character and ";", and empty pieces are skipped,
            ' so "a.pdf;;b.pdf" adds two attachments.
            attachments = message.Attachments.Split(New Char() {Nothing, ";"})
            For Each singleItem In attachments
                If singleItem <> "" Then
                    .Attachments.Add(singleItem)
                End If
            Next
        End With

        ' Display opens the finished item in Outlook for the user, so nothing is sent until they
        ' send it.
        Call olMailItem.Display()
    End Sub


#End Region

#Region " IPlugin "

    ''' <summary>
    ''' DisplayName and PluginName both return "Outlook".
    ''' </summary>
    ReadOnly Property DisplayName() As String Implements MinoTia.DocumentManagement.IPlugin.DisplayName
            Get
                Return "Outlook"
            End Get
        End Property


        ReadOnly Property PluginName() As String Implements MinoTia.DocumentManagement.IPlugin.PluginName
            Get
                Return "Outlook"
            End Get
        End Property

    ReadOnly Property Icon() As System.Drawing.Icon Implements MinoTia.DocumentManagement.IPlugin.Icon
        Get
            ' The plugin icon comes from the project's embedded resources.
            Return My.Resources.Outlook_32_32b
        End Get
    End Property

#End Region

End Class

#End Region
