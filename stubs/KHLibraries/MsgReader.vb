' Stand-in for the maker's MsgReader wrapper (not available here). It hands the reading of the
' .msg file on to the MsgReader package.

Namespace MsgReader

    Public Class MsgReader

        ''' <summary>
        ''' When set, HTMLBody starts with the From, To, Subject and Sent lines.
        ''' </summary>
        Public Property IncludeHeader As Boolean
        Public ReadOnly Property HTMLBody As String = ""

        ''' <summary>
        ''' Addresses are shown as stored, without directory look-ups; the package never makes
        ''' any, so there is nothing to switch off.
        ''' </summary>
        Public Sub NoLDAP(ByVal bNoLDAP As Boolean)
        End Sub

        Public Sub LoadFile(ByVal sPath As String)
            Using oMessage As New Global.MsgReader.Outlook.Storage.Message(sPath)
                Dim sBody As String = oMessage.BodyHtml
                If String.IsNullOrEmpty(sBody) Then
                    sBody = "<pre>" & Net.WebUtility.HtmlEncode(If(oMessage.BodyText, "")) & "</pre>"
                End If
                If IncludeHeader Then
                    Dim sFrom As String = ""
                    If oMessage.Sender IsNot Nothing Then sFrom = oMessage.Sender.DisplayName & " <" & oMessage.Sender.Email & ">"
                    sBody = "<p><b>From:</b> " & Net.WebUtility.HtmlEncode(sFrom) & "<br>" &
                            "<b>To:</b> " & Net.WebUtility.HtmlEncode(oMessage.GetEmailRecipients(Global.MsgReader.Outlook.RecipientType.To, False, False)) & "<br>" &
                            "<b>Subject:</b> " & Net.WebUtility.HtmlEncode(If(oMessage.Subject, "")) & "<br>" &
                            "<b>Sent:</b> " & If(oMessage.SentOn.HasValue, oMessage.SentOn.Value.ToString("g"), "") & "</p><hr>" & sBody
                End If
                _HTMLBody = sBody
            End Using
        End Sub

    End Class

End Namespace
