' Win32 declarations and helpers for ordering windows, killing a process by its window title,
' checking whether the browser form is showing, trimming memory and emptying the Internet cache
' folder. The helpers use On Error Resume Next, so a failing step is skipped instead of raising an
' error. Callers get no sign that a step failed.
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports System.IO
Imports Microsoft.Win32
Imports System.Management

Module WindowsObjects

#Region " ShowWindow"
    Public Const SW_SHOWNOACTIVATE As Integer = 4
    Public Declare Function ShowWindow Lib "user32" (ByVal lHwnd As System.IntPtr, ByVal lCmdShow As Int32) As Integer
#End Region

#Region " SetActiveWindow"
    Public Declare Function SetActiveWindow Lib "user32" (ByVal hwnd As IntPtr) As System.Int64
#End Region
#Region "Setwindosize function"
    Public Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As System.IntPtr) As System.Int64
    ''' <summary>
    ''' Insert-after handles for SetWindowPos; the SWP_ values below are its flag bits and can be
    ''' combined with Or.
    ''' </summary>
    Private ReadOnly HWND_BOTTOM As System.IntPtr = CType(1, IntPtr)
    Private ReadOnly HWND_NOTOPMOST As System.IntPtr = CType(-2, IntPtr)
    Private ReadOnly HWND_TOP As System.IntPtr = CType(0, IntPtr)
    Public ReadOnly HWND_TOPMOST As System.IntPtr = CType(-1, IntPtr)
    Private ReadOnly SWP_NOSIZE As UInt32 = &H1
    Private ReadOnly SWP_NOMOVE As UInt32 = &H2
    Private ReadOnly SWP_NOZORDER As UInt32 = &H4
    Private ReadOnly SWP_NOREDRAW As UInt32 = &H8
    Public ReadOnly SWP_NOACTIVATE As UInt32 = &H10
    Private ReadOnly SWP_FRAMECHANGED As UInt32 = &H20
    Private ReadOnly SWP_SHOWWINDOW As UInt32 = &H40
    Private ReadOnly SWP_HIDEWINDOW As UInt32 = &H80
    Private ReadOnly SWP_NOCOPYBITS As UInt32 = &H100
    Private ReadOnly SWP_NOOWNERZORDER As UInt32 = &H200
    Private ReadOnly SWP_NOSENDCHANGING As UInt32 = &H400
    ''' <summary>
    ''' All parameters are declared as Integer, so callers pass handles and flags converted to
    ''' Integer.
    ''' </summary>
    Public Declare Function SetWindowPos Lib "user32" (ByVal handleW1 As Integer, ByVal handleW1InsertWhere As Integer, ByVal w As Integer, ByVal x As Integer, ByVal Y As Integer, ByVal z As Integer, ByVal wFlags As Integer) As Integer
#End Region

#Region "Terminate Process"
    Public Sub Terminate(ByVal sTargetTitle As String)
        On Error Resume Next
        Dim aProcess As System.Diagnostics.Process
        For Each aProcess In System.Diagnostics.Process.GetProcesses()
            ' With a wildcard on each side, any title containing sTargetTitle matches. Characters
            ' such as ?, # or [ in it act as Like pattern symbols.
            If aProcess.MainWindowTitle Like "*" & sTargetTitle & "*" Then
                Call aProcess.Kill()
                ' Only the first matching process is killed.
                Exit Sub
            End If
        Next
    End Sub
#End Region

#Region "IsLHNWEBOpen"
    Public Function IsLHNWEBOpen(ByVal sTargetTitle As String, ByVal bSetFocus As Boolean, ByVal bTerminate As Boolean) As Boolean
        On Error Resume Next
        ' The result depends only on frmWebBrowser. It is True when the form exists, is visible
        ' and is not minimized.
        If Not frmWebBrowser Is Nothing Then
            If frmWebBrowser.Visible = True Then
                If (frmWebBrowser.WindowState = FormWindowState.Maximized) Or (frmWebBrowser.WindowState = FormWindowState.Normal) Then
                    IsLHNWEBOpen = True
                    Exit Function
                End If
            End If
        End If
        IsLHNWEBOpen = False
    End Function
#End Region

#Region "Garbage Collection"
    Private Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal process As IntPtr, ByVal minimumWorkingSetSize As Integer, ByVal maximumWorkingSetSize As Integer) As Integer

    Public Sub FlushMemory()
        On Error Resume Next
        ' Finalizers are awaited after collecting so that objects they release can be reclaimed.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            ' Passing -1 for both sizes asks Windows to trim the process working set. This is done
            ' only on NT-family platforms.
            SetProcessWorkingSetSize(System.Diagnostics.Process.GetCurrentProcess.Handle, -1, -1)
        End If
    End Sub
#End Region

#Region "DelIECache"
    Public Sub DelIECache()
        Dim scFolder As String
        Dim SourceDirInfo As DirectoryInfo
        Dim aFileInfo As FileInfo
        ' A missing cache folder, or a file that cannot be changed or deleted, is skipped.
        On Error Resume Next
        scFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.InternetCache)
        SourceDirInfo = New DirectoryInfo(scFolder)
        ' Only files directly in the cache folder are deleted; subfolders and their files are left
        ' in place.
        If SourceDirInfo.Exists Then   'make sure we have the temp dir
            'remove the attributes, some times cause leaving the readonly will cause an err
            File.SetAttributes(Environment.GetFolderPath(Environment.SpecialFolder.InternetCache).ToString(), FileAttributes.Normal)
            For Each aFileInfo In SourceDirInfo.GetFiles()
                File.SetAttributes(aFileInfo.FullName, FileAttributes.Normal)
                aFileInfo.Delete()
            Next
        End If
    End Sub
#End Region

End Module
