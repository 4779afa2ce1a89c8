' Stand-in for Outlook and its interop assembly (Microsoft.Office.Interop.Outlook). Outlook is a
' host program that is not rebuilt here: this plain one opens a saved item and saves it as an RTF
' file that names it. CreateObject("Outlook.Application") finds it by its ProgId.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlSaveAsType
        olRTF = 1
    End Enum

    Public Enum OlInspectorClose
        olDiscard = 1
    End Enum

    <ProgId("Outlook.Application")>
    Public Class Application
        Public ReadOnly Property Session As New [NameSpace]
    End Class

    Public Class [NameSpace]
        ''' <summary>
        ''' Throws, as Outlook does, when the file is not there.
        ''' </summary>
        Public Function OpenSharedItem(ByVal Path As String) As Object
            If Not File.Exists(Path) Then Throw New FileNotFoundException("Outlook cannot open " & Path, Path)
            Return New MailItem(Path)
        End Function
    End Class

    Public Class MailItem
        Private ReadOnly msPath As String

        Friend Sub New(ByVal sPath As String)
            msPath = sPath
        End Sub

        Public Sub SaveAs(ByVal Path As String, Optional ByVal Type As Object = Nothing)
            Dim sName As String = IO.Path.GetFileName(msPath).Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")
            File.WriteAllText(Path, "{\rtf1\ansi\deff0{\fonttbl{\f0 Arial;}}\f0 Mail item " & sName & "\par}")
        End Sub

        Public Sub Close(ByVal SaveMode As OlInspectorClose)
        End Sub
    End Class

End Namespace
