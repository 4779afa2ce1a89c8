Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Reflection
Imports System.Resources
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft

''' <summary>
''' Every member is Shared, so the caches below are process-wide and shared by all callers.
''' </summary>
Public Class Globals
    Private Const WS_MAXIMIZEBOX = &H10000   'Windows Style Maximize Button
    Private Const WS_MINIMIZEBOX = &H20000   'Windows Style Minimize Button
    ''' <summary>
    ''' Style bit for the title-bar system menu; DisableSysMenu clears it.
    ''' </summary>
    Private Const WS_SYSMENU = &H80000

    Private Const GWL_Style = (-16)     'Windows's Function SetWindowLong's Index

    Public Shared CanAddClientContact As Boolean

    ''' <summary>
    ''' Raised only through DoAskToLog; handlers receive the source name, message and exception
    ''' exactly as passed.
    ''' </summary>
    Public Shared Event AskToLog(sSource As String, sMessage As String, ex As Exception)

    ''' <summary>
    ''' ANSI user32 entry points for reading and writing the window style word; the Disable methods
    ''' call them only with GWL_Style.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetWindowLongA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function GetWindowLong(prmlngWindowHandle As Integer, prmlngIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowLongA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Private Shared Function SetWindowLong(ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    End Function

    ''' <summary>
    ''' Tri-state cache for IsAdobeProtectedModeEnabled, using the codes listed in that property.
    ''' </summary>
    Private Shared mnIsAdobeProtectedModeEnabled As Integer = 0
    ''' <summary>
    ''' Session id cache for MySessionID; zero means not yet read.
    ''' </summary>
    Private Shared mnMySession As Integer = 0
    ''' <summary>
    ''' Viewer name cache for GetAdobeViewer; an empty string means the registry has not been read
    ''' yet.
    ''' </summary>
    Private Shared msAdobeViewer As String = String.Empty

    ''' <summary>
    ''' Lazily filled fields behind the icon properties; Nothing means not loaded yet or not found.
    ''' </summary>
    Private Shared moUnknownIcon As BitmapImage = Nothing
    Private Shared moWordIcon As BitmapImage = Nothing
    Private Shared moImageIcon As BitmapImage = Nothing
    Private Shared moAudioIcon As BitmapImage = Nothing
    Private Shared moExcelIcon As BitmapImage = Nothing
    Private Shared moWebPageIcon As BitmapImage = Nothing
    Private Shared moMailIcon As BitmapImage = Nothing
    Private Shared moMovieIcon As BitmapImage = Nothing
    Private Shared moPDFIcon As BitmapImage = Nothing
    Private Shared moPowerpointIcon As BitmapImage = Nothing

    ''' <summary>
    ''' Per-identifier cache for GetPNGBitmapImage; failed lookups are stored as Nothing so they are
    ''' not retried.
    ''' </summary>
    Private Shared colPNGBitmapImages As New Dictionary(Of String, BitmapImage)

    ''' <summary>
    ''' When nothing has subscribed to AskToLog, RaiseEvent does nothing, so callers can report
    ''' without checking for a logger.
    ''' </summary>
    Public Shared Sub DoAskToLog(ByVal sSource As String, ByVal sMessage As String, ByVal ex As System.Exception)
        RaiseEvent AskToLog(sSource, sMessage, ex)
    End Sub


    ''' <summary>
    ''' Returns the preview viewer name from the UseAdobeForPreview value under the framework key.
    ''' The registry is read only until a non-empty result has been cached, and later calls return
    ''' the cached string.
    ''' </summary>
    Friend Shared Function GetAdobeViewer() As String
        If Not String.IsNullOrEmpty(msAdobeViewer) Then Return msAdobeViewer

        Dim oFWReg As Microsoft.Win32.RegistryKey = GetFrameworkRegistryKey()
        ' A missing value defaults to "Adobe"; values other than the four listed below pass
        ' through unchanged and are cached as they are.
        Dim sType As String = CType(oFWReg.GetValue("UseAdobeForPreview", "Adobe"), String)
        Select Case sType
            Case "DevExpress", "GhostScript"
                'Keep as desgnated
            Case "False"
                oFWReg.SetValue("UseAdobeForPreview", "Moon")
                sType = "Moon"
            Case "True"
                oFWReg.SetValue("UseAdobeForPreview", "Adobe")
                sType = "Adobe"
        End Select

        ' The key was opened read-write by GetFrameworkRegistryKey and is owned here, so it is
        ' closed before the value is cached.
        oFWReg.Close()
        msAdobeViewer = sType
        Return msAdobeViewer
    End Function

    ''' <summary>
    ''' Opens HKCU\Software\Evlavel\KHFramework for read and write, creating any missing level.
    ''' Returns Nothing when any level can be neither opened nor created.
    ''' </summary>
    Private Shared Function GetFrameworkRegistryKey() As Microsoft.Win32.RegistryKey
        ' Each level below follows the same pattern: try to open it read-write and swallow any
        ' error, then try to create it. A create that throws or yields Nothing ends the chain with
        ' Nothing.
        Dim sSubKey As String = "KHFramework"
        Dim oSoftware As Microsoft.Win32.RegistryKey = Nothing
        Dim oEvlavel As Microsoft.Win32.RegistryKey = Nothing
        Dim oRegKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            oSoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oSoftware Is Nothing Then
            Try
                oSoftware = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If oSoftware Is Nothing Then
            Return Nothing
        End If

        Try
            oEvlavel = oSoftware.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oEvlavel Is Nothing Then
            Try
                oEvlavel = oSoftware.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If oEvlavel Is Nothing Then
            Return Nothing
        End If

        Try
            oRegKey = oEvlavel.OpenSubKey(sSubKey, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oRegKey Is Nothing Then
            Try
                oRegKey = oEvlavel.CreateSubKey(sSubKey, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If oRegKey Is Nothing Then
            Return Nothing
        End If
        ' The intermediate keys are closed once the leaf is open. The returned leaf stays open and
        ' the caller must Close it, as GetAdobeViewer does.
        oEvlavel.Close()
        oSoftware.Close()
        Return oRegKey
    End Function

    Public Shared Sub DummySub()
        Dim i As Integer = 0
    End Sub

    ''' <summary>
    ''' Kills every AcroRd32 process in this session whose id is not a key of oPreviouslyLoaded, and
    ''' never touches processes in other sessions. A dictionary from MyCurrentAdobeProcesses taken
    ''' earlier spares the readers that were already running at that time.
    ''' </summary>
    Public Shared Sub KillAdobeProcesses(oPreviouslyLoaded As Dictionary(Of Integer, Process))
        Dim oProcesses() As Process
        Dim oProcess As Process
        oProcesses = Process.GetProcessesByName("AcroRd32")
        For Each oProcess In oProcesses
            ' MySessionID is cached, so this comparison costs no extra process lookup after the
            ' first call.
            If oProcess.SessionId = MySessionID Then
                ' A process can exit or refuse termination between listing and Kill, so errors are
                ' ignored per process and the loop goes on. If oPreviouslyLoaded is Nothing,
                ' ContainsKey throws inside this Try and no process is killed.
                Try
                    If oPreviouslyLoaded.ContainsKey(oProcess.Id) = False Then
                        oProcess.Kill()
                    End If
                Catch
                End Try
            End If
        Next oProcess
    End Sub

    ''' <summary>
    ''' Maps a document path to the Uri to display for it. Converted previews live in a sidecar file
    ''' named newDoc &amp; ".html", and an existing sidecar is reused without regeneration. The
    ''' result is the original's Uri for PDF/HTM/HTML and the sidecar Uri otherwise. Failure paths
    ''' give about:blank, or Nothing if even that Uri cannot be built.
    ''' </summary>
    Public Shared Function GetPreviewDoc(ByVal newDoc As String,
                                         ByVal originalDocLocation As String, ByVal originalDocUNCLocation As String,
                                         ByVal CurrentUri As Uri) As Uri
        'The CurrentUri is used to identify if the document is already loaded so that we don't ask to reload it - unnecessary.
        Dim blnIsAlreadyLoaded As Boolean
        ' The literal "about:blank" skips all file work and is returned as a Uri.
        If Not newDoc = "about:blank" Then
            blnIsAlreadyLoaded = False
            Try
                If CurrentUri Is Nothing Then CurrentUri = New Uri("about:blank")
                blnIsAlreadyLoaded = (New Uri(newDoc & ".html").ToString = CurrentUri.ToString)
            Catch ex As Exception
            End Try

            If Not blnIsAlreadyLoaded Then
                ' An existing sidecar is treated as a finished preview: every branch below is
                ' skipped and the sidecar Uri is returned at the end.
                If KHNetworkSecurity.NetworkSecurity.FileExists(newDoc & ".html") = False Then
                    'The HTML file doesn't exist. Does the original file exist
                    'Sometimes the file might not exist because it has been removed or is on a drive that's not mapped
                    Dim blnIsOriginalFileValid As Boolean = False
                    Try
                        blnIsOriginalFileValid = KHNetworkSecurity.NetworkSecurity.FileExists(newDoc)
                    Catch ex As Exception
                    End Try
                    ' The not-found page names originalDocLocation rather than newDoc. If that
                    ' string cannot be parsed as an absolute Uri, New Uri throws and about:blank
                    ' is returned without writing a page.
                    If Not blnIsOriginalFileValid Then
                        Dim sHTML As String
                        Try
                            sHTML = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                            sHTML = sHTML & vbNewLine & "<html>"
                            sHTML = sHTML & vbNewLine & "  <head>"
                            sHTML = sHTML & vbNewLine & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                            sHTML = sHTML & vbNewLine & "    <title>Evlavel Software &amp; Services for your Firm</title>"
                            sHTML = sHTML & vbNewLine & "  </head>"
                            sHTML = sHTML & vbNewLine & ""
                            sHTML = sHTML & vbNewLine & "  <body>"
                            sHTML = sHTML & vbNewLine & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                            sHTML = sHTML & vbNewLine & "" &
                                "<span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>" &
                                "File: " & New Uri(originalDocLocation).AbsoluteUri.ToString & " cannot be previewed.<br><br>" &
                                "The file could not be found."
                            sHTML = sHTML & vbNewLine & "    </div>"
                            sHTML = sHTML & vbNewLine & "  </body>"
                            sHTML = sHTML & vbNewLine & "</html>"
                            ' The notice is written to the sidecar, so the next call finds it in
                            ' the existence check and serves it without looking for the original
                            ' again.
                            KHNetworkSecurity.NetworkSecurity.FileWriteAllText(newDoc & ".html", sHTML, System.Text.Encoding.UTF8)

                        Catch ex As Exception
                            Try
                                Return New Uri("about:blank")
                            Catch
                                Return Nothing
                            End Try
                        End Try
                    Else
                        ' The extension is the text after the last dot, upper-cased. Example:
                        ' "C:\d\Report.v2.docx" gives "DOCX". Without a dot, LastIndexOf gives -1,
                        ' so the whole path, upper-cased, becomes the extension.
                        Dim sExtension As String = ""
                        Try
                            sExtension = newDoc.Substring(newDoc.LastIndexOf(".") + 1).ToUpper
                        Catch
                        End Try
                        Select Case sExtension
                            ' These formats are shown straight from the original file. No sidecar
                            ' is written, so every call for them repeats the existence checks.
                            Case "PDF", "HTM", "HTML"
                                Try
                                    Return New Uri(newDoc)
                                Catch
                                    Try
                                        Return New Uri("about:blank")
                                    Catch
                                        Return Nothing
                                    End Try
                                End Try
                            ' For .msg files the HTMLBody loaded by MsgReader, with the header
                            ' included, becomes the sidecar. A load or write failure returns
                            ' about:blank.
                            Case "MSG"
                                Try
                                    Dim oMSG As New MsgReader.MsgReader
                                    oMSG.IncludeHeader = True
                                    oMSG.NoLDAP(True)
                                    oMSG.LoadFile(newDoc)
                                    KHNetworkSecurity.NetworkSecurity.FileWriteAllText(newDoc & ".html", oMSG.HTMLBody, System.Text.Encoding.UTF8)
                                Catch ex As Exception
                                    Try
                                        Return New Uri("about:blank")
                                    Catch
                                        Return Nothing
                                    End Try
                                End Try
                            ' These formats go through the KHDTSearch converter, which writes
                            ' straight to the sidecar because OutputToString is False. The run is
                            ' limited by TimeoutSeconds and MaxSize, and the values given here are
                            ' passed as they are.
                            Case "DOC", "DOCX", "RTF",
                                 "PPT", "PPTX",
                                 "XLS", "XLSX",
                                 "INI", "TXT"
                                Try
                                    Dim oConv As New KHDTSearch.Converter
                                    oConv.BeforeHit = "<a HREF=#Hit%%PrevHit%%>&lt;&lt;</a><a NAME=Hit%%ThisHit%%><Font Color=red><b>"
                                    oConv.AfterHit = "</b></Font></a><a HREF=#Hit%%NextHit%%>&gt;&gt;</a>"
                                    oConv.InputFile = newDoc
                                    oConv.InputFields = ""
                                    oConv.Hits = ""
                                    oConv.AlphabetLocation = ""
                                    oConv.OutputToString = False
                                    oConv.OutputFile = newDoc & ".html"
                                    oConv.OutputFormat = 226
                                    oConv.TimeoutSeconds = 1
                                    oConv.MaxSize = 500000
                                    oConv.Execute()
                                    ' If the converter reports errors and its error text lacks "13
                                    ' ", the sidecar is overwritten with a cannot-preview notice.
                                    ' If the text contains "13 ", about:blank is returned and no
                                    ' notice is written, so the next call converts again unless a
                                    ' sidecar exists by then. With no errors, the sidecar Uri is
                                    ' returned without checking that the file was produced.
                                    If oConv.ErrorCount > 0 Then
                                        Dim sErr As String = oConv.Errors
                                        If sErr.IndexOf("13 ") < 0 Then
                                            'The Subject Doc Converter generates a log file whenever it has trouble with the native doc file.
                                            'Sometimes, even though it could not preview the doc, it may still be ok
                                            Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                            sHTML = sHTML & vbNewLine & "<html>"
                                            sHTML = sHTML & vbNewLine & "  <head>"
                                            sHTML = sHTML & vbNewLine & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                            sHTML = sHTML & vbNewLine & "    <title>Evlavel Software &amp; Services for your Firm</title>"
                                            sHTML = sHTML & vbNewLine & "  </head>"
                                            sHTML = sHTML & vbNewLine & ""
                                            sHTML = sHTML & vbNewLine & "  <body>"
                                            sHTML = sHTML & vbNewLine & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                                            sHTML = sHTML & vbNewLine & "       <span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>" &
                                                "This file cannot be previewed. It may be too large or it may be encrypted."
                                            sHTML = sHTML & vbNewLine & "    </div>"
                                            sHTML = sHTML & vbNewLine & "  </body>"
                                            sHTML = sHTML & vbNewLine & "</html>"
                                            KHNetworkSecurity.NetworkSecurity.FileWriteAllText(newDoc & ".html", sHTML, System.Text.Encoding.UTF8)
                                        Else
                                            Return New Uri("about:blank")
                                        End If
                                    End If
                                    oConv = Nothing
                                Catch ex As Exception
                                    Try
                                        Return New Uri("about:blank")
                                    Catch
                                        Return Nothing
                                    End Try
                                End Try
                            ' Images get a wrapper page whose img points at the original file's
                            ' absolute Uri, scaled to full width, so the image bytes are never
                            ' copied.
                            Case "JPG", "JPEG", "GIF", "BMP", "PNG", "G3N"
                                Try
                                    Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                    sHTML = sHTML & vbNewLine & "<html>"
                                    sHTML = sHTML & vbNewLine & "  <head>"
                                    sHTML = sHTML & vbNewLine & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                    sHTML = sHTML & vbNewLine & "    <title>Evlavel Software &amp; Services for your Firm</title>"
                                    sHTML = sHTML & vbNewLine & "  </head>"
                                    sHTML = sHTML & vbNewLine & ""
                                    sHTML = sHTML & vbNewLine & "  <body>"
                                    sHTML = sHTML & vbNewLine & "    <div style=""position: relative; left: 0px; width: 100%; margin: 0px; overflow-y: visible;""><img id=""timg"" src=""" & New Uri(newDoc).AbsoluteUri.ToString & """ alt=""Page"" style=""width: 100%; height: auto;""></div>"
                                    sHTML = sHTML & vbNewLine & "    </div>"
                                    sHTML = sHTML & vbNewLine & "  </body>"
                                    sHTML = sHTML & vbNewLine & "</html>"
                                    KHNetworkSecurity.NetworkSecurity.FileWriteAllText(newDoc & ".html", sHTML, System.Text.Encoding.UTF8)
                                Catch ex As Exception
                                    Try
                                        Return New Uri("about:blank")
                                    Catch
                                        Return Nothing
                                    End Try
                                End Try
                            ' Any other extension gets a notice naming it as unsupported. That
                            ' includes the whole upper-cased path when the name has no dot. The
                            ' notice is also kept in the sidecar and reused.
                            Case Else
                                Try
                                    Dim sHTML As String = "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN"" ""http://www.w3.org/TR/html4/strict.dtd"">"
                                    sHTML = sHTML & vbNewLine & "<html>"
                                    sHTML = sHTML & vbNewLine & "  <head>"
                                    sHTML = sHTML & vbNewLine & "    <meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"">"
                                    sHTML = sHTML & vbNewLine & "    <title>Evlavel Software &amp; Services for your Firm</title>"
                                    sHTML = sHTML & vbNewLine & "  </head>"
                                    sHTML = sHTML & vbNewLine & ""
                                    sHTML = sHTML & vbNewLine & "  <body>"
                                    sHTML = sHTML & vbNewLine & "    <div style=""position: absolute; width: 300px; left: 50%; margin-left: -150px; height: 200px; top: 50%; margin-top: -100px; border: solid; border-color: #404080; padding: 10px;"">"
                                    sHTML = sHTML & vbNewLine & "" &
                                        "<span style=""font-weight: strong; font-size: 2em; word-wrap: break-word"">Please Note:</span><br><br>" &
                                        "File: " & New Uri(newDoc).AbsoluteUri.ToString & " cannot be previewed.<br><br>" &
                                        """" & sExtension & """ files are not supported by the Previewer."
                                    sHTML = sHTML & vbNewLine & "    </div>"
                                    sHTML = sHTML & vbNewLine & "  </body>"
                                    sHTML = sHTML & vbNewLine & "</html>"
                                    KHNetworkSecurity.NetworkSecurity.FileWriteAllText(newDoc & ".html", sHTML, System.Text.Encoding.UTF8)
                                Catch ex As Exception
                                    Try
                                        Return New Uri("about:blank")
                                    Catch
                                        Return Nothing
                                    End Try
                                End Try
                        End Select
                    End If
                End If
                ' Reached after a branch above wrote the sidecar, or when the sidecar already
                ' existed.
                Try
                    Return New Uri(newDoc & ".html")
                Catch
                    Try
                        Return New Uri("about:blank")
                    Catch
                        Return Nothing
                    End Try
                End Try
            Else
                'This one is already loaded
                Return CurrentUri
            End If
        Else
            Try
                Return New Uri("about:blank")
            Catch ex As Exception
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Same open-or-create chain as GetFrameworkRegistryKey, ending at
    ''' HKCU\Software\Evlavel\KHOUTL.
    ''' </summary>
    Public Shared Function GetKHOUTLRegistryKey() As Microsoft.Win32.RegistryKey
        ' Uses the same open-then-create fallback per level as GetFrameworkRegistryKey. The first
        ' create that fails or yields Nothing returns Nothing, so callers must test the result
        ' before use.
        Const sSubKey As String = "KHOUTL"
        Dim oSoftware As Microsoft.Win32.RegistryKey = Nothing
        Dim oEvlavel As Microsoft.Win32.RegistryKey = Nothing
        Dim oRegKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            oSoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oSoftware Is Nothing Then
            Try
                oSoftware = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If oSoftware Is Nothing Then
            Return Nothing
        End If

        Try
            oEvlavel = oSoftware.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oEvlavel Is Nothing Then
            Try
                oEvlavel = oSoftware.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If oEvlavel Is Nothing Then
            Return Nothing
        End If

        Try
            oRegKey = oEvlavel.OpenSubKey(sSubKey, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oRegKey Is Nothing Then
            Try
                oRegKey = oEvlavel.CreateSubKey(sSubKey, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If oRegKey Is Nothing Then
            Return Nothing
        End If
        ' The returned leaf key is open read-write and the caller is responsible for closing it.
        Return oRegKey
    End Function


    ''' <summary>
    ''' Builds a fresh snapshot on every read: the AcroRd32 processes in this session, keyed by
    ''' process id. Live process ids are distinct, so Add does not collide. The Process objects are
    ''' returned undisposed, and KillAdobeProcesses takes this dictionary to decide which readers to
    ''' spare.
    ''' </summary>
    Public Shared ReadOnly Property MyCurrentAdobeProcesses() As Dictionary(Of Integer, Process)
        Get
            Dim oProcesses() As Process
            Dim oProcess As Process
            oProcesses = Process.GetProcessesByName("AcroRd32")

            Dim ocolProcesses As New Dictionary(Of Integer, Process)

            For Each oProcess In oProcesses
                If oProcess.SessionId = MySessionID Then
                    ocolProcesses.Add(oProcess.Id, oProcess)
                End If
            Next oProcess

            Return ocolProcesses
        End Get
    End Property


    Public Shared ReadOnly Property MySessionID() As Integer
        Get
            ' The Integer cache is tested as a Boolean, so only a non-zero id counts as cached. In
            ' session 0 the current process is queried on every read, and the value returned is
            ' the same either way.
            If mnMySession Then Return mnMySession

            Dim oProcess As Process = Process.GetCurrentProcess
            mnMySession = oProcess.SessionId
            ' Only the SessionId is needed, so the Process object is disposed right away.
            oProcess.Dispose()
            oProcess = Nothing
            Return mnMySession
        End Get
    End Property

    ''' <summary>
    ''' Checks the registry for the setting
    ''' </summary>
    ''' <returns>True or False</returns>
    Public Shared ReadOnly Property IsAdobeProtectedModeEnabled() As Boolean
        Get
            'Value stored if this was previously tested
            '0 = Not yet tested
            '1 = True
            '2 = False
            If mnIsAdobeProtectedModeEnabled = 2 Then Return False
            If mnIsAdobeProtectedModeEnabled = 1 Then Return True

            ' Walks HKCU\Software\Adobe\Acrobat Reader\DC\Privileged one level at a time, closing
            ' each parent once the child is open. Any exception or missing level records 2 and
            ' returns False. Only Software is opened read-write and created if absent; the Adobe
            ' chain below it is opened read-only.
            Dim objSoftware As Microsoft.Win32.RegistryKey
            Dim objAdobe As Microsoft.Win32.RegistryKey
            Dim objParent As Microsoft.Win32.RegistryKey
            objSoftware = Nothing
            Try
                objSoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End Try

            If objSoftware Is Nothing Then
                Try
                    objSoftware = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch ex As Exception
                    mnIsAdobeProtectedModeEnabled = 2
                    Return False
                End Try
            End If

            If objSoftware Is Nothing Then
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End If

            objAdobe = Nothing
            Try
                objAdobe = objSoftware.OpenSubKey("Adobe", False)
                objSoftware.Close()
            Catch ex As Exception
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End Try

            If objAdobe Is Nothing Then
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End If

            Try
                objParent = objAdobe
                objAdobe = objAdobe.OpenSubKey("Acrobat Reader", False)
                objParent.Close()
            Catch ex As Exception
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End Try

            If objAdobe Is Nothing Then
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End If

            Try
                objParent = objAdobe
                objAdobe = objAdobe.OpenSubKey("DC", False)
                objParent.Close()
            Catch ex As Exception
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End Try

            If objAdobe Is Nothing Then
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End If

            Try
                objParent = objAdobe
                objAdobe = objAdobe.OpenSubKey("Privileged", False)
                objParent.Close()
            Catch ex As Exception
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End Try

            If objAdobe Is Nothing Then
                mnIsAdobeProtectedModeEnabled = 2
                Return False
            End If

            Try
                ' A missing bProtectedMode value defaults to 1, so Protected Mode counts as
                ' enabled unless the value is present and differs from 1. Example: a stored 0
                ' gives False, cached as 2. The comparison is late-bound on an Object, so a value
                ' that cannot be compared throws, is caught, and ends in False. Finally closes the
                ' Privileged key on every path, including Return True.
                If objAdobe.GetValue("bProtectedMode", 1) = 1 Then
                    mnIsAdobeProtectedModeEnabled = 1
                    Return True
                End If
            Catch ex As Exception
            Finally
                objAdobe.Close()
            End Try

            mnIsAdobeProtectedModeEnabled = 2
            Return False

        End Get
    End Property

    ''' <summary>
    ''' Clears WS_MINIMIZEBOX in the window's style through user32. The Or forces the bit on, so the
    ''' subtraction removes exactly that bit and cannot borrow from others. Example: &amp;H30000 Or
    ''' &amp;H20000 stays &amp;H30000, minus &amp;H20000 gives &amp;H10000. A style of &amp;H10000
    ''' becomes &amp;H30000, then &amp;H10000. WindowInteropHelper gives a zero handle until the
    ''' native window exists, so this only takes effect once the window has been created.
    ''' </summary>
    Public Shared Sub DisableMinimizeButton(ByVal oWin As Window)
        Dim hwnd As IntPtr
        Dim currentStyle As Integer 'Keep Windows Style

        Dim interopWindow As New System.Windows.Interop.WindowInteropHelper(oWin)
        hwnd = interopWindow.Handle
        interopWindow = Nothing
        currentStyle = GetWindowLong(hwnd, GWL_Style)
        currentStyle = currentStyle Or WS_MINIMIZEBOX
        currentStyle = currentStyle - WS_MINIMIZEBOX
        SetWindowLong(hwnd, GWL_Style, currentStyle)
    End Sub

    ''' <summary>
    ''' Same Or-then-subtract clearing as DisableMinimizeButton, applied to the maximize button bit,
    ''' with the same need for an existing native handle.
    ''' </summary>
    Public Shared Sub DisableMaximizeButton(ByVal oWin As Window)
        Dim hwnd As IntPtr
        Dim currentStyle As Integer 'Keep Windows Style

        Dim interopWindow As New System.Windows.Interop.WindowInteropHelper(oWin)
        hwnd = interopWindow.Handle
        interopWindow = Nothing
        currentStyle = GetWindowLong(hwnd, GWL_Style)
        currentStyle = currentStyle Or WS_MAXIMIZEBOX
        currentStyle = currentStyle - WS_MAXIMIZEBOX
        SetWindowLong(hwnd, GWL_Style, currentStyle)
    End Sub

    ''' <summary>
    ''' Clearing WS_SYSMENU removes the title-bar system menu, and Windows then also stops drawing
    ''' the caption buttons, including close.
    ''' </summary>
    Public Shared Sub DisableSysMenu(ByVal oWin As Window)
        Dim hwnd As IntPtr
        Dim currentStyle As Integer 'Keep Windows Style

        Dim interopWindow As New System.Windows.Interop.WindowInteropHelper(oWin)
        hwnd = interopWindow.Handle
        interopWindow = Nothing
        currentStyle = GetWindowLong(hwnd, GWL_Style)
        currentStyle = currentStyle Or WS_SYSMENU
        currentStyle = currentStyle - WS_SYSMENU
        SetWindowLong(hwnd, GWL_Style, currentStyle)
    End Sub
    ''' <summary>
    ''' Returns obj.ToString, or "" when obj is Nothing, its text is empty, or ToString throws. For
    ''' non-empty values ToString is called twice.
    ''' </summary>
    Public Shared Function CheckString(obj As Object) As String
        Try
            If obj Is Nothing OrElse obj.ToString = "" Then
                Return ""
            Else
                Return obj.ToString
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Each icon loads lazily by resource name on first read. After a failed load the field stays
    ''' Nothing, so each later read calls GetPNGBitmapImage again, which answers at once from its
    ''' cached Nothing.
    ''' </summary>
    Public Shared ReadOnly Property PowerpointIcon As BitmapImage
        Get
            If moPowerpointIcon Is Nothing Then
                moPowerpointIcon = GetPNGBitmapImage("LISTICONPowerpoint")
            End If
            Return moPowerpointIcon
        End Get
    End Property

    Public Shared ReadOnly Property PDFIcon As BitmapImage
        Get
            If moPDFIcon Is Nothing Then
                moPDFIcon = GetPNGBitmapImage("LISTICONPDF")
            End If
            Return moPDFIcon
        End Get
    End Property

    Public Shared ReadOnly Property MailIcon As BitmapImage
        Get
            If moMailIcon Is Nothing Then
                moMailIcon = GetPNGBitmapImage("LISTICONMail")
            End If
            Return moMailIcon
        End Get
    End Property

    Public Shared ReadOnly Property ExcelIcon As BitmapImage
        Get
            If moExcelIcon Is Nothing Then
                moExcelIcon = GetPNGBitmapImage("LISTICONExcel")
            End If
            Return moExcelIcon
        End Get
    End Property

    Public Shared ReadOnly Property WebPageIcon As BitmapImage
        Get
            If moWebPageIcon Is Nothing Then
                moWebPageIcon = GetPNGBitmapImage("LISTICONHTML")
            End If
            Return moWebPageIcon
        End Get
    End Property

    Public Shared ReadOnly Property AudioIcon As BitmapImage
        Get
            If moAudioIcon Is Nothing Then
                moAudioIcon = GetPNGBitmapImage("LISTICONAudio")
            End If
            Return moAudioIcon
        End Get
    End Property

    Public Shared ReadOnly Property MovieIcon As BitmapImage
        Get
            If moMovieIcon Is Nothing Then
                moMovieIcon = GetPNGBitmapImage("LISTICONMovie")
            End If
            Return moMovieIcon
        End Get
    End Property

    Public Shared ReadOnly Property ImageIcon As BitmapImage
        Get
            If moImageIcon Is Nothing Then
                moImageIcon = GetPNGBitmapImage("LISTICONImage")
            End If
            Return moImageIcon
        End Get
    End Property

    Public Shared ReadOnly Property WordIcon As BitmapImage
        Get
            If moWordIcon Is Nothing Then
                moWordIcon = GetPNGBitmapImage("LISTICONWord")
            End If
            Return moWordIcon
        End Get
    End Property

    Public Shared ReadOnly Property UnknownIcon As BitmapImage
        Get
            If moUnknownIcon Is Nothing Then
                moUnknownIcon = GetPNGBitmapImage("LISTICONUnknown")
            End If
            Return moUnknownIcon
        End Get
    End Property

    ''' <summary>
    ''' Loads a named System.Drawing Bitmap from the executing assembly's embedded resources and
    ''' turns it into a WPF BitmapImage. The lookup first tries "&lt;simple name&gt;.ListImages",
    ''' then "&lt;simple name&gt;.en-IE" if that lookup throws. Every outcome after the assembly
    ''' name is known is stored in colPNGBitmapImages, including Nothing.
    ''' </summary>
    Friend Shared Function GetPNGBitmapImage(ByVal sIdentifier As String) As BitmapImage

        Dim oBitmap As Drawing.Bitmap = Nothing
        Dim csBaseName As String = "ListImages"
        Dim oRM As System.Resources.ResourceManager
        Dim sAssemblyName As String

        ' Null or empty identifiers return Nothing without touching the cache.
        If String.IsNullOrEmpty(sIdentifier) Then Return Nothing
        If colPNGBitmapImages.ContainsKey(sIdentifier) Then Return colPNGBitmapImages.Item(sIdentifier)

        sAssemblyName = ""
        Try
            sAssemblyName = Assembly.GetExecutingAssembly.GetName.ToString
            ' The full assembly name has the form "Name, Version=..., Culture=...,
            ' PublicKeyToken=...", so the simple name is everything before the first comma.
            ' Example: "App, Version=..." gives "App".
            sAssemblyName = sAssemblyName.Substring(0, sAssemblyName.IndexOf(","))
        Catch ex As System.Exception

        End Try

        ' Without an assembly name no resource base can be formed; Nothing is returned without
        ' caching.
        If String.IsNullOrEmpty(sAssemblyName) Then Return Nothing
        Try
            oRM = New ResourceManager(sAssemblyName & "." & csBaseName, Assembly.GetExecutingAssembly)
        Catch ex As Exception
            oRM = Nothing
        End Try

        ' If the ResourceManager could not be built, oRM is Nothing and GetObject throws here,
        ' which also leads to the fallback set. A name that is simply absent from an existing
        ' resource set yields Nothing without throwing. In that case the fallback is skipped and
        ' Nothing is cached at the end.
        Try
            oBitmap = CType(oRM.GetObject(sIdentifier), Drawing.Bitmap)
        Catch ex As Exception
            Try
                oRM = New ResourceManager(sAssemblyName & ".en-IE", Assembly.GetExecutingAssembly)
            Catch ex2 As Exception
                colPNGBitmapImages.Add(sIdentifier, Nothing)
                Return Nothing
            End Try
            Try
                oBitmap = CType(oRM.GetObject(sIdentifier), Drawing.Bitmap)
            Catch ex2 As Exception
                colPNGBitmapImages.Add(sIdentifier, Nothing)
                Return Nothing
            End Try
        End Try

        ' The Drawing bitmap is saved as PNG into memory so WPF can decode it. The bitmap is then
        ' disposed because only the bytes are kept.
        If oBitmap IsNot Nothing Then
            Dim oStream As MemoryStream = Nothing
            Try
                oStream = New MemoryStream
                oBitmap.Save(oStream, Drawing.Imaging.ImageFormat.Png)
            Catch ex As Exception
                Try
                    oStream.Dispose()
                Catch ex2 As Exception
                End Try
                Try
                    oStream = Nothing
                Catch ex2 As Exception
                End Try
            End Try
            oBitmap.Dispose()
            oBitmap = Nothing
            If oStream IsNot Nothing Then
                Dim oImage As BitmapImage = Nothing
                Try
                    oImage = New BitmapImage
                    oImage.BeginInit()
                    ' The PNG bytes are copied into a separate MemoryStream for the image so the
                    ' encoding stream can be disposed. The copy given to StreamSource is not
                    ' disposed here.
                    oImage.StreamSource = New MemoryStream(oStream.ToArray())
                    oImage.EndInit()
                    Try
                        oStream.Dispose()
                    Catch ex2 As Exception
                    End Try
                    oStream = Nothing
                Catch ex As Exception
                    If oStream IsNot Nothing Then
                        Try
                            oStream.Dispose()
                        Catch ex2 As Exception
                        End Try
                        oStream = Nothing
                    End If
                    If oImage IsNot Nothing Then
                        Try
                            oImage.EndInit()
                        Catch ex2 As Exception
                        End Try
                        Try
                            oImage = Nothing
                        Catch ex2 As Exception
                            colPNGBitmapImages.Add(sIdentifier, Nothing)
                            Return Nothing
                        End Try
                    End If
                End Try
                colPNGBitmapImages.Add(sIdentifier, oImage)
                Return oImage
            End If
        End If
        ' Reached when no bitmap was found or PNG encoding failed; the Nothing result is cached so
        ' the lookup is not repeated.
        colPNGBitmapImages.Add(sIdentifier, Nothing)
        Return Nothing
    End Function

End Class
