' Empties the WinINet URL cache, which backs the WebBrowser control, through P/Invoke into
' wininet. INTERNET_CACHE_ENTRY_INFOA mirrors the native entry record so that entries read into an
' unmanaged buffer can be decoded. ClearCache works in two passes. First it enumerates cache
' groups and deletes each one with the flush flag. Then it enumerates individual entries, copying
' each into the buffer and deleting it by its source URL, and grows the buffer when the API asks
' for more room. Every loop decision reads Marshal.GetLastWin32Error, which depends on
' SetLastError:=True in each declaration.
Imports System.Runtime.InteropServices


Namespace Utilities.Web.WebBrowserHelper
    Public NotInheritable Class WebBrowserHelper
        ''' <summary>
        ''' Each IntPtr field takes 4 bytes and each FILETIME takes 8, so these offsets add up to
        ''' the declared total size of 80.
        ''' </summary>
        <StructLayout(LayoutKind.Explicit, Size:=80)> _
        Public Structure INTERNET_CACHE_ENTRY_INFOA
            <FieldOffset(0)> _
            Public dwStructSize As UInteger
            <FieldOffset(4)> _
            Public lpszSourceUrlName As IntPtr
            <FieldOffset(8)> _
            Public lpszLocalFileName As IntPtr
            <FieldOffset(12)> _
            Public CacheEntryType As UInteger
            <FieldOffset(16)> _
            Public dwUseCount As UInteger
            <FieldOffset(20)> _
            Public dwHitRate As UInteger
            <FieldOffset(24)> _
            Public dwSizeLow As UInteger
            <FieldOffset(28)> _
            Public dwSizeHigh As UInteger
            <FieldOffset(32)> _
            Public LastModifiedTime As ComTypes.FILETIME
            <FieldOffset(40)> _
            Public ExpireTime As ComTypes.FILETIME
            <FieldOffset(48)> _
            Public LastAccessTime As ComTypes.FILETIME
            <FieldOffset(56)> _
            Public LastSyncTime As ComTypes.FILETIME
            <FieldOffset(64)> _
            Public lpHeaderInfo As IntPtr
            <FieldOffset(68)> _
            Public dwHeaderInfoSize As UInteger
            <FieldOffset(72)> _
            Public lpszFileExtension As IntPtr
            <FieldOffset(76)> _
            Public dwReserved As UInteger
            ''' <summary>
            ''' dwReserved and dwExemptDelta share offset 76, overlaying the same four bytes as a
            ''' union.
            ''' </summary>
            <FieldOffset(76)> _
            Public dwExemptDelta As UInteger
        End Structure


        ''' <summary>
        ''' Returns a group enumeration handle and writes the first group ID into lpGroupId.
        ''' </summary>
        <DllImport("wininet", EntryPoint:="FindFirstUrlCacheGroup", SetLastError:=True, CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)> _
        Public Shared Function FindFirstUrlCacheGroup(dwFlags As Integer, dwFilter As Integer, lpSearchCondition As IntPtr, dwSearchCondition As Integer, ByRef lpGroupId As Long, lpReserved As IntPtr) As IntPtr
        End Function

        'BOOL FindNextUrlCacheGroup(   
        '  HANDLE hFind,
        '  LPGROUPID lpGroupId,
        ' LPVOID lpReserved
        '); 
        <DllImport("wininet", EntryPoint:="FindNextUrlCacheGroup", SetLastError:=True, CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)> _
        Public Shared Function FindNextUrlCacheGroup(hFind As IntPtr, ByRef lpGroupId As Long, lpReserved As IntPtr) As Boolean
        End Function

        '        BOOL DeleteUrlCacheGroup(   
        '  GROUPID GroupId,     
        '  DWORD dwFlags,
        '  LPVOID lpReserved
        '); 
        <DllImport("wininet", EntryPoint:="DeleteUrlCacheGroup", SetLastError:=True, CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)> _
        Public Shared Function DeleteUrlCacheGroup(GroupId As Long, dwFlags As Integer, lpReserved As IntPtr) As Boolean
        End Function

        '        HANDLE FindFirstUrlCacheEntry(
        '  LPCTSTR lpszUrlSearchPattern,  // optional search pattern
        ' LPINTERNET_CACHE_ENTRY_INFO lpFirstCacheEntryInfo,
        ' LPDWORD lpdwFirstCacheEntryInfoBufferSize
        '); 
        <DllImport("wininet", EntryPoint:="FindFirstUrlCacheEntryA", SetLastError:=True, CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)> _
        Public Shared Function FindFirstUrlCacheEntry(<MarshalAs(UnmanagedType.LPTStr)> lpszUrlSearchPattern As String, lpFirstCacheEntryInfo As IntPtr, ByRef lpdwFirstCacheEntryInfoBufferSize As Integer) As IntPtr
        End Function

        '        BOOL FindNextUrlCacheEntry(   
        '  HANDLE hFind,     
        '  LPINTERNET_CACHE_ENTRY_INFO lpNextCacheEntryInfo,
        ' LPDWORD lpdwNextCacheEntryInfoBufferSize
        '); 
        <DllImport("wininet", EntryPoint:="FindNextUrlCacheEntryA", SetLastError:=True, CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)> _
        Public Shared Function FindNextUrlCacheEntry(hFind As IntPtr, lpNextCacheEntryInfo As IntPtr, ByRef lpdwNextCacheEntryInfoBufferSize As Integer) As Boolean
        End Function

        '        BOOL DeleteUrlCacheEntry(   
        '  LPCTSTR lpszUrlName
        '); 
        <DllImport("wininet", EntryPoint:="DeleteUrlCacheEntryA", SetLastError:=True, CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)> _
        Public Shared Function DeleteUrlCacheEntry(lpszUrlName As IntPtr) As Boolean

        End Function

        ' Closes a search handle from FindFirstUrlCacheGroup or FindFirstUrlCacheEntry.
        <DllImport("wininet", EntryPoint:="FindCloseUrlCache", SetLastError:=True, CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)> _
        Public Shared Function FindCloseUrlCache(hEnumHandle As IntPtr) As Boolean

        End Function


        ''' <summary>
        ''' The private constructor prevents instances; all members are Shared.
        ''' </summary>
        Private Sub New()

        End Sub

        Public Shared Sub ClearCache()
            ' Any exception raised by a statement is ignored, and execution continues with the
            ' next statement.
            On Error Resume Next
            Const ERROR_FILE_NOT_FOUND As Integer = 2
            Const ERROR_NO_MORE_ITEMS As Integer = 259
            Const CACHEGROUP_FLAG_FLUSHURL_ONDELETE As Integer = 2
            Dim buffer As IntPtr = IntPtr.Zero
            Dim buffersize As Integer = 0
            Dim returnbuffer As IntPtr = IntPtr.Zero
            Dim retdwSize As Integer = 0
            Dim entry As INTERNET_CACHE_ENTRY_INFOA
            Dim hr As Boolean = False
            Dim GroupId As Long = 0

            ' Delete the groups first.
            ' Groups may not always exist on the system.
            ' For more information, visit the following Microsoft Web site:
            ' http://msdn.microsoft.com/workshop/networking/wininet/overview/cache.asp 
            ' By default, a URL does not belong to any group. Therefore, that cache may become
            ' empty even when the CacheGroup APIs are not used because the existing URL does not belong to any group. 
            returnbuffer = FindFirstUrlCacheGroup(0, 0, IntPtr.Zero, 0, GroupId, IntPtr.Zero)
            ' Returns early when a handle came back but the last error already reports that no
            ' items are left.
            If returnbuffer <> IntPtr.Zero AndAlso ERROR_NO_MORE_ITEMS = Marshal.GetLastWin32Error() Then Return
            While True
                ' The loop stops on the last recorded error code: 259 (no more items) or 2 (file
                ' not found).
                If ERROR_NO_MORE_ITEMS = Marshal.GetLastWin32Error() OrElse ERROR_FILE_NOT_FOUND = Marshal.GetLastWin32Error() Then
                    ' Cache not created yet.
                    Exit While
                Else
                    ' Flag value 2 also removes the group's cached URLs when the group is deleted.
                    hr = DeleteUrlCacheGroup(GroupId, CACHEGROUP_FLAG_FLUSHURL_ONDELETE, IntPtr.Zero)
                    ' The enumeration advances to the next group ID only after a delete fails with
                    ' "file not found".
                    If False = hr AndAlso ERROR_FILE_NOT_FOUND = Marshal.GetLastWin32Error() Then
                        hr = FindNextUrlCacheGroup(returnbuffer, GroupId, IntPtr.Zero)
                    End If
                    If False = hr AndAlso (ERROR_NO_MORE_ITEMS = Marshal.GetLastWin32Error() OrElse ERROR_FILE_NOT_FOUND = Marshal.GetLastWin32Error()) Then
                        Exit While
                    End If
                End If
            End While
            ' The group search handle is released before the entry pass opens its own handle.
            FindCloseUrlCache(returnbuffer)

            ' Start to delete URLs that do not belong to any group.
            returnbuffer = FindFirstUrlCacheEntry(Nothing, IntPtr.Zero, buffersize)
            If returnbuffer <> IntPtr.Zero AndAlso ERROR_NO_MORE_ITEMS = Marshal.GetLastWin32Error() Then Return
            ' retdwSize records how many bytes are currently allocated for buffer.
            retdwSize = buffersize
            buffer = Marshal.AllocHGlobal(retdwSize)
            ' The second call fills the newly allocated buffer with the first entry.
            returnbuffer = FindFirstUrlCacheEntry(Nothing, buffer, buffersize)
            While True
                ' lpszSourceUrlName points inside buffer, so buffer must stay allocated until the
                ' delete call below has run.
                entry = DirectCast(Marshal.PtrToStructure(buffer, GetType(INTERNET_CACHE_ENTRY_INFOA)), INTERNET_CACHE_ENTRY_INFOA)
                If ERROR_NO_MORE_ITEMS = Marshal.GetLastWin32Error() Then
                    Exit While
                Else
                    ' buffersize is both input and output for FindNextUrlCacheEntry, so it is
                    ' reset to the allocated capacity before each call.
                    buffersize = retdwSize
                    hr = DeleteUrlCacheEntry(entry.lpszSourceUrlName)
                    If False = hr Then
                        ' FindNextUrlCacheEntry is called here only when DeleteUrlCacheEntry
                        ' returned False.
                        hr = FindNextUrlCacheEntry(returnbuffer, buffer, buffersize)
                    End If
                    If False = hr AndAlso ERROR_NO_MORE_ITEMS = Marshal.GetLastWin32Error() Then
                        Exit While
                    End If
                    ' If the next entry needs more room, the buffer grows and the call is retried.
                    ' For example, with 512 bytes allocated and a reported need of 700, buffersize
                    ' > retdwSize holds, so the buffer is reallocated to 700 bytes before the
                    ' retry.
                    If False = hr AndAlso buffersize > retdwSize Then
                        retdwSize = buffersize
                        buffer = Marshal.ReAllocHGlobal(buffer, CType(retdwSize, IntPtr))
                        hr = FindNextUrlCacheEntry(returnbuffer, buffer, buffersize)
                    End If
                End If
            End While
            ' The search handle is closed first, and the buffer used by every entry read is freed
            ' last.
            FindCloseUrlCache(returnbuffer)
            Marshal.FreeHGlobal(buffer)
        End Sub

    End Class
End Namespace
