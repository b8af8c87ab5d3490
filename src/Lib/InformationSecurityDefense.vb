Namespace Global.InformationSecurityDefense

    Public Module Defense_XSS
        ''' <summary>
        ''' Gives the text HTML-encoded.
        ''' </summary>
        Public Function XSSHtmlEncode(ByVal strText As String) As String
            ' HtmlEncode escapes <, >, & and double quotes, so the text displays literally rather
            ' than as markup.
            Return HttpUtility.HtmlEncode(strText)
        End Function
    End Module

End Namespace
