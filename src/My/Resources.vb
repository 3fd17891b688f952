Namespace My.Resources

    ''' <summary>
    ''' The project's resources, read from the files embedded from Resources\.
    ''' </summary>
    Friend Module Resources

        Friend ReadOnly Property Outlook_32_32b() As System.Drawing.Icon
            Get
                Return New System.Drawing.Icon(GetType(OutlookMailSender), "Outlook_32_32b.ico")
            End Get
        End Property

    End Module

End Namespace
