' A WPF window signs in to an OAuth2 page without showing it and returns the authorization code
' from the final redirect. A WebBrowser is created at zero size and sent to the given URL. Each
' page load is handled by whichever LoadCompleted handler is attached at that moment. The handlers
' run in a fixed order: fill the "email" and "password" fields and submit the first form, then
' call "allow", then read a code from the query. Each handler attaches the next one before it
' starts the navigation that needs it. If any step fails, ShowBrowser reveals the page so the user
' can finish by hand, and the Closing handler ends the WinINet browser session.
Imports System.ComponentModel
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Runtime.InteropServices

Public Class FileSharingOAUTH2Logon
    Inherits Window

    ''' <summary>
    ''' Both fields sit at offset 0, so the same four bytes can be read under either name, as in the
    ''' native union they mirror.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Public Structure ExemptDeltaOrReserverd
        <FieldOffset(0)> _
        Public dwReserved As UInteger

        <FieldOffset(0)> _
        Public dwExemptDelta As UInteger
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure INTERNET_CACHE_ENTRY_INFOA
        Public dwStructSize As UInteger
        Public lpszSourceUrlName As IntPtr
        Public lpszLocalFileName As IntPtr
        Public CacheEntryType As UInteger
        Public dwUseCount As UInteger
        Public dwHitRate As UInteger
        Public dwSizeLow As UInteger
        Public dwSizeHigh As UInteger
        Public LastModifiedTime As ComTypes.FILETIME
        Public ExpireTime As ComTypes.FILETIME
        Public LastAccessTime As ComTypes.FILETIME
        Public LastSyncTime As ComTypes.FILETIME
        Public lpHeaderInfo As IntPtr
        Public dwHeaderInfoSize As UInteger
        Public lpszFileExtension As IntPtr
        Public dwExemptDeltaOrReserved As ExemptDeltaOrReserverd
    End Structure

    Const INTERNET_OPTION_END_BROWSER_SESSION As Integer = 42
    Const INTERNET_OPTION_SUPPRESS_BEHAVIOR As Integer = 81
    Const INTERNET_SUPPRESS_COOKIE_PERSIST As Integer = 3
    <DllImport("wininet.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Private Shared Function InternetSetOption(
             ByVal hInternet As IntPtr, ByVal dwOption As Integer, ByVal lpBuffer As IntPtr, ByVal lpdwBufferLength As Integer) As Boolean
    End Function
    <DllImport("wininet", CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function FindFirstUrlCacheGroup(ByVal dwFlags As Integer, ByVal dwFilter As Integer, _
    ByVal lpSearchCondition As IntPtr, ByVal dwSearchCondition As Integer, ByRef lpGroupId As Int64, ByVal lpReserved As IntPtr) As IntPtr
    End Function
    <DllImportAttribute("wininet", CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function FindNextUrlCacheGroup(ByVal hFind As IntPtr, ByRef lpGroupId As Int64, ByVal lpReserved As IntPtr) As Boolean
    End Function

    <DllImport("wininet", CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function DeleteUrlCacheGroup(ByVal GroupId As Int64, ByVal dwFlags As Integer, ByVal lpReserved As IntPtr) As Boolean
    End Function
    <DllImport("wininet", EntryPoint:="FindFirstUrlCacheEntryA", CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function FindFirstUrlCacheEntry(<MarshalAs(UnmanagedType.LPTStr)> ByVal lpszUrlSearchPattern As String, ByVal lpFirstCacheEntryInfo As IntPtr, ByRef lpdwFirstCacheEntryInfoBufferSize As Integer) As IntPtr
    End Function

    <DllImport("wininet", EntryPoint:="FindNextUrlCacheEntryA", CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function FindNextUrlCacheEntry(ByVal hFind As IntPtr, ByVal lpNextCacheEntryInfo As IntPtr, ByRef lpdwNextCacheEntryInfoBufferSize As Integer) As Boolean
    End Function

    <DllImport("wininet", EntryPoint:="DeleteUrlCacheEntryA", CharSet:=CharSet.Auto, SetLastError:=True, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function DeleteUrlCacheEntry(ByVal lpszUrlName As IntPtr) As Boolean
    End Function

    ' No SetLastError here, so closing the probe handle keeps the error code that ClearCache reads.
    <DllImport("wininet", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function FindCloseUrlCache(ByVal hEnumHandle As IntPtr) As Boolean
    End Function


    ''' <summary>
    ''' The control is built in code rather than XAML, and its handlers are attached and removed
    ''' with AddHandler and RemoveHandler, not Handles clauses.
    ''' </summary>
    Private WithEvents wbLogin As WebBrowser

    Private msUserName As String = String.Empty
    Private msPassword As String = String.Empty
    ''' <summary>
    ''' This stays empty unless wbLogin_AllowCompleted finds a code, so an empty Code after the
    ''' window closes means no code was obtained.
    ''' </summary>
    Private msCode As String = String.Empty

    Public ReadOnly Property Code As String
        Get
            Return msCode
        End Get
    End Property

    Public Sub New(ByVal sURL As String, ByVal sUserName As String, ByVal sPassword As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.msUserName = sUserName
        Me.msPassword = sPassword

        Dim myItem As IntPtr
        Dim myValue As Integer = INTERNET_SUPPRESS_COOKIE_PERSIST
        Dim mySize As Integer = 0
        ' Len of an Integer is 4, so the buffer holds exactly one 32-bit option value.
        mySize = Len(mySize)
        myItem = Marshal.AllocCoTaskMem(mySize)
        Marshal.WriteInt32(myItem, myValue)

        ' A zero handle applies the option to the whole process rather than to one connection, so
        ' cookies from this sign-in are not written to disk.
        InternetSetOption(IntPtr.Zero, INTERNET_OPTION_SUPPRESS_BEHAVIOR, myItem, mySize)
        Marshal.FreeCoTaskMem(myItem)


        Me.wbLogin = New WebBrowser
        ' At zero size the page stays hidden while the automated steps run; ShowBrowser restores
        ' normal sizing.
        Me.wbLogin.Height = 0
        Me.wbLogin.Width = 0
        Me.wbLogin.HorizontalAlignment = Windows.HorizontalAlignment.Left
        Me.wbLogin.VerticalAlignment = Windows.VerticalAlignment.Top

        Me.gLogin.Children.Add(Me.wbLogin)

        ' This is the first stage; each stage removes its own handler so that a page load is never
        ' handled by a stage that has already run.
        AddHandler Me.wbLogin.LoadCompleted, AddressOf Me.wbLogin_LoadCompleted
        Me.wbLogin.Navigate(sURL)

    End Sub

    ''' <summary>
    ''' Ending the browser session on close discards session cookies, so the next logon window
    ''' starts without the previous sign-in.
    ''' </summary>
    Private Sub FileSharingOAUTH2Logon_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        RemoveHandler Me.wbLogin.LoadCompleted, AddressOf Me.wbLogin_LoadCompleted


        InternetSetOption(IntPtr.Zero, INTERNET_OPTION_END_BROWSER_SESSION, IntPtr.Zero, 0)

    End Sub


    ''' <summary>
    ''' This shared routine makes two passes: it deletes every cache group, then walks and deletes
    ''' every cache entry.
    ''' </summary>
    Public Shared Sub ClearCache()

        Dim entry As INTERNET_CACHE_ENTRY_INFOA
        Dim k As Int64 = 0

        ' k receives the first group id. The do-while deletes the current group before asking for
        ' the next, so the first group is handled too.
        Dim pEnum As IntPtr = FindFirstUrlCacheGroup(0, 0, IntPtr.Zero, 0, k, IntPtr.Zero)
        If pEnum <> IntPtr.Zero Then
            Do
                DeleteUrlCacheGroup(k, 2, IntPtr.Zero)
            Loop While (FindNextUrlCacheGroup(pEnum, k, IntPtr.Zero))
            FindCloseUrlCache(pEnum)
        End If

        Dim bufferSize As Integer = 0
        ' This first call passes no buffer, only to learn the size the first entry needs. Its
        ' handle, if any, is closed before the call below replaces it.
        Dim hCacheDir As IntPtr = FindFirstUrlCacheEntry(Nothing, IntPtr.Zero, bufferSize)
        If hCacheDir <> IntPtr.Zero Then FindCloseUrlCache(hCacheDir)

        ' Only a too-small-buffer error means an entry exists that needs the size reported in
        ' bufferSize; any other error skips the entry pass.
        If Marshal.GetLastWin32Error = 122 Then '(ERROR_INSUFFICIENT_BUFFER)

            ' allocatedSize records the real capacity of p, because each call overwrites
            ' bufferSize with the size the entry needs.
            Dim allocatedSize As Integer = bufferSize
            Dim p As IntPtr = Marshal.AllocHGlobal(allocatedSize)

            hCacheDir = FindFirstUrlCacheEntry(Nothing, p, bufferSize)

            If hCacheDir <> IntPtr.Zero Then

                Dim flag As Boolean
                Do
                    entry = DirectCast(Marshal.PtrToStructure(p, GetType(INTERNET_CACHE_ENTRY_INFOA)), INTERNET_CACHE_ENTRY_INFOA)

                    ' The previous call left the size of that entry in bufferSize, so the true
                    ' capacity is restored before the next call.
                    bufferSize = allocatedSize
                    ' The entry is deleted before advancing, because the next call overwrites p,
                    ' and the URL pointer lives in p.
                    DeleteUrlCacheEntry(entry.lpszSourceUrlName)

                    flag = FindNextUrlCacheEntry(hCacheDir, p, bufferSize)

                    ' A larger entry makes the buffer grow to the reported size and the same call
                    ' is retried once; any other failure, including the end of the entries, ends
                    ' the loop.
                    If Not flag AndAlso Marshal.GetLastWin32Error = 122 Then

                        allocatedSize = bufferSize
                        p = Marshal.ReAllocHGlobal(p, CType(allocatedSize, IntPtr))
                        flag = FindNextUrlCacheEntry(hCacheDir, p, bufferSize)

                    End If

                Loop While (flag)
                FindCloseUrlCache(hCacheDir)

            End If
            ' The buffer is freed even when the second FindFirst call returns no handle.
            Marshal.FreeHGlobal(p)

        End If

    End Sub

    ''' <summary>
    ''' Stage one fills the credentials and submits. With no document, or any field or credential
    ''' missing, the page is shown for manual entry.
    ''' </summary>
    Private Sub wbLogin_LoadCompleted(sender As Object, e As NavigationEventArgs)

        Dim bContinue As Boolean = False

        If wbLogin Is Nothing Then
            Exit Sub
        End If
        If wbLogin.Document Is Nothing Then
            Me.ShowBrowser()
            Exit Sub
        End If


        Dim oUserNameField As Object = Nothing
        Dim oPasswordField As Object = Nothing

        ' Lookups are late bound, and a missing element or a failed call is swallowed. A second
        ' spelling is tried, and a field that is not found stays Nothing.
        Try
            oUserNameField = wbLogin.Document.getElementsByName("email").item(0)
        Catch
        End Try
        If oUserNameField Is Nothing Then
            Try
                oUserNameField = wbLogin.Document.getelementsbyname("email").item(0)
            Catch
            End Try
        End If


        Try
            oPasswordField = wbLogin.Document.getElementsByName("password").item(0)
        Catch
        End Try
        If oPasswordField Is Nothing Then
            Try
                oPasswordField = wbLogin.Document.getelementsbyname("password").item(0)
            Catch
            End Try
        End If


        Try

            ' bContinue stays True only when both fields exist and both credentials are non-empty.
            ' The user name may already be filled even when the password step then fails.
            bContinue = True

            If oUserNameField Is Nothing Then
                bContinue = False
            ElseIf String.IsNullOrEmpty(msUserName) Then
                bContinue = False
            Else
                oUserNameField.value = msUserName
            End If

            If bContinue Then
                If oPasswordField Is Nothing Then
                    bContinue = False
                ElseIf String.IsNullOrEmpty(msPassword) Then
                    bContinue = False
                Else
                    oPasswordField.value = msPassword
                End If
            End If

        Catch ex As Exception
            bContinue = False
        End Try

        ' This handler is detached on both paths before any submit, so the load caused by
        ' submitting does not run it again.
        RemoveHandler Me.wbLogin.LoadCompleted, AddressOf Me.wbLogin_LoadCompleted

        If Not bContinue Then
            Me.ShowBrowser()
            Exit Sub
        End If

        Dim htForm As Object = Nothing

        Try
            If wbLogin.Document IsNot Nothing Then
                If wbLogin.Document.Forms IsNot Nothing Then
                    ' Forms is skipped when late binding resolves it to an Integer rather than a
                    ' collection.
                    If TypeName(wbLogin.Document.Forms) <> "Integer" Then
                        If wbLogin.Document.Forms.length > 0 Then
                            htForm = wbLogin.Document.Forms.item(0)
                        End If
                    End If
                End If
            End If
        Catch
        End Try

        If htForm Is Nothing Then
            Try
                If wbLogin.Document IsNot Nothing Then
                    If wbLogin.Document.forms IsNot Nothing Then
                        If wbLogin.Document.forms.length > 0 Then
                            htForm = wbLogin.Document.forms.item(0)
                        End If
                    End If
                End If
            Catch
            End Try
        End If

        If htForm IsNot Nothing Then
            ' The next stage is attached before the submit so the load it causes reaches it; if
            ' every submit spelling throws, it is detached again and the page is shown.
            AddHandler Me.wbLogin.LoadCompleted, AddressOf wbLogin_AuthenticationCompleted
            Try
                htForm.Submit()
            Catch
                Try
                    htForm.submit()
                Catch
                    Try
                        htForm.InvokeMember("submit")
                    Catch
                        Try
                            htForm.InvokeMember("Submit")
                        Catch
                            Try
                                htForm.invokemember("submit")
                            Catch
                                Try
                                    htForm.invokemember("Submit")
                                Catch
                                    Me.ShowBrowser()
                                    RemoveHandler Me.wbLogin.LoadCompleted, AddressOf Me.wbLogin_AuthenticationCompleted
                                End Try
                            End Try
                        End Try
                    End Try
                End Try
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Stage two tries three ways to run an "allow" script; the first one that does not throw ends
    ''' this stage and waits for the next load.
    ''' </summary>
    Private Sub wbLogin_AuthenticationCompleted(sender As Object, e As NavigationEventArgs)

        RemoveHandler Me.wbLogin.LoadCompleted, AddressOf Me.wbLogin_AuthenticationCompleted

        ' AllowCompleted is attached first so that any navigation started by the allow call below
        ' reaches it.
        AddHandler Me.wbLogin.LoadCompleted, AddressOf Me.wbLogin_AllowCompleted

        Dim bContinue As Boolean = True

        Try
            wbLogin.InvokeScript("allow")
        Catch
            bContinue = False
        End Try

        If bContinue Then Exit Sub

        bContinue = True

        Try
            wbLogin.Document.InvokeScript("allow")
        Catch
            bContinue = False
        End Try

        If bContinue Then Exit Sub

        bContinue = True

        Try
            wbLogin.Document.invokescript("allow")
        Catch
            bContinue = False
        End Try

        If bContinue Then Exit Sub

        ' If no script call succeeds, the first form's allow member is tried instead.
        Dim htFORM As Object = Nothing

        Try
            If wbLogin.Document IsNot Nothing Then
                If wbLogin.Document.Forms IsNot Nothing Then
                    If wbLogin.Document.Forms.length > 0 Then
                        htFORM = wbLogin.Document.Forms.item(0)
                    End If
                End If
            End If
        Catch
        End Try

        If htFORM Is Nothing Then
            Try
                If wbLogin.Document IsNot Nothing Then
                    If wbLogin.Document.forms IsNot Nothing Then
                        If wbLogin.Document.forms.length > 0 Then
                            htFORM = wbLogin.Document.forms.item(0)
                        End If
                    End If
                End If
            Catch
            End Try
        End If

        ' With no form found nothing else happens here, and AllowCompleted stays attached for the
        ' next load.
        If htFORM IsNot Nothing Then
            Try
                htFORM.allow()
            Catch
                Try
                    htFORM.InvokeMember("allow")
                Catch
                    Me.ShowBrowser()
                    RemoveHandler Me.wbLogin.LoadCompleted, AddressOf Me.wbLogin_AllowCompleted
                End Try
            End Try
        End If


    End Sub

    ''' <summary>
    ''' Stage three is never detached, so it runs on every later load, including pages the user
    ''' reaches by hand after ShowBrowser, until a code is found.
    ''' </summary>
    Private Sub wbLogin_AllowCompleted(sender As Object, e As NavigationEventArgs)

        Dim sQuery As String = String.Empty

        Try
            ' A missing Source throws here and leaves sQuery empty, which leads to ShowBrowser.
            sQuery = wbLogin.Source.Query
        Catch
        End Try

        If Not String.IsNullOrEmpty(sQuery) Then
            If sQuery.IndexOf("?code=") > -1 Then
                ' The value after "?code=" or "&code=" is kept, up to the next "&". For example,
                ' "?code=abc123&state=x" gives "abc123"; 6 is the length of "?code=". A query
                ' with no code parameter, such as an error reply, gives no code.
                sQuery = sQuery.Substring(sQuery.IndexOf("?code=") + 6)
            ElseIf sQuery.IndexOf("&code=") > -1 Then
                ' The "&code=" case covers a code that is not the first parameter, e.g.
                ' "?state=x&code=abc" gives "abc".
                sQuery = sQuery.Substring(sQuery.IndexOf("&code=") + 6)
            Else
                sQuery = String.Empty
            End If

        End If
        If Not String.IsNullOrEmpty(sQuery) Then
            If sQuery.IndexOf("&") > -1 Then
                sQuery = sQuery.Substring(0, sQuery.IndexOf("&"))
            End If
        End If


        ' Closing the window is how the result is returned; the caller then reads Code.
        If Not String.IsNullOrEmpty(sQuery) Then
            msCode = sQuery
            Me.Close()
            Exit Sub
        End If

        Me.ShowBrowser()

    End Sub


    ''' <summary>
    ''' NaN width and height make WPF size the control automatically, and Stretch fills the grid.
    ''' Calling this more than once has the same effect as calling it once.
    ''' </summary>
    Private Sub ShowBrowser()

        Me.wbLogin.Width = Double.NaN
        Me.wbLogin.Height = Double.NaN
        Me.wbLogin.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        Me.wbLogin.VerticalAlignment = Windows.VerticalAlignment.Stretch

        ' Both progress panels are collapsed so that only the browser remains visible.
        gInProgress1.Visibility = Windows.Visibility.Collapsed
        gInProgress2.Visibility = Windows.Visibility.Collapsed

    End Sub

End Class
