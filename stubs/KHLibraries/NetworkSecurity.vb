' Stand-in for the maker's KHNetworkSecurity assembly (not available here). The real library
' reaches files and the case document store over the firm's network; this one works on the local
' file system, with the document store kept in a folder.
Imports System.IO

Namespace KHNetworkSecurity

    Public Class NetworkSecurity

        ''' <summary>
        ''' The document store: each document under &lt;StoreFolder&gt;\&lt;track reference&gt;\, the
        ''' current version (0) directly in that folder and version n in its subfolder n.
        ''' </summary>
        Public Shared Property StoreFolder As String = Path.Combine(Path.GetTempPath(), "KHDocumentStore")

        Public Shared Function FileExists(ByVal sPath As String) As Boolean
            Return File.Exists(sPath)
        End Function

        Public Shared Sub FileWriteAllText(ByVal sPath As String, ByVal sText As String, ByVal oEncoding As Text.Encoding)
            File.WriteAllText(sPath, sText, oEncoding)
        End Sub

        Public Shared Sub FileCopy(ByVal sSource As String, ByVal sTarget As String, ByVal bOverwrite As Boolean)
            File.Copy(sSource, sTarget, bOverwrite)
        End Sub

        ''' <summary>
        ''' Copies the stored version into sTempPath and returns the copy's path. Throws when the
        ''' store holds no such document or version.
        ''' </summary>
        Public Shared Function FileGetForOpen(ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal sTempPath As String) As String
            Dim sFolder As String = Path.Combine(StoreFolder, nTrackReference.ToString)
            If nVersion <> 0 Then sFolder = Path.Combine(sFolder, nVersion.ToString)
            Dim sFiles() As String = If(Directory.Exists(sFolder), Directory.GetFiles(sFolder), New String() {})
            If sFiles.Length = 0 Then
                Throw New FileNotFoundException("Document " & nTrackReference & " version " & nVersion & " is not in the store.")
            End If
            Dim sCopy As String = Path.Combine(sTempPath, Path.GetFileName(sFiles(0)))
            Directory.CreateDirectory(sTempPath)
            File.Copy(sFiles(0), sCopy, True)
            Return sCopy
        End Function

    End Class

End Namespace
