Imports System.Runtime.InteropServices

''' <summary>
''' Domain membership of this machine, from netapi32.dll.
''' </summary>
Public Module Win32

    ''' <summary>
    ''' Numbered 0 to 3 as Win32's NETSETUP_JOIN_STATUS.
    ''' </summary>
    Public Enum NetJoinStatus
        NetSetupUnknownStatus = 0
        NetSetupUnjoined
        NetSetupWorkgroupName
        NetSetupDomainName
    End Enum

    ''' <summary>
    ''' Returns 0 on success and points domain at a buffer the system allocates, which must then be
    ''' passed to NetApiBufferFree.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function NetGetJoinInformation(server As String, ByRef domain As IntPtr, ByRef status As NetJoinStatus) As Integer
    End Function

    <DllImport("netapi32.dll", SetLastError:=True)>
    Public Function NetApiBufferFree(buffer As IntPtr) As Integer
    End Function

End Module
