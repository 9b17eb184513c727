' Declares native Windows security functions and structures, and uses them to give the current
' user read rights on one file or folder. SetFileAccess calls them in a fixed order.
' GetNamedSecurityInfo reads the object's DACL into a descriptor buffer (pSD).
' BuildExplicitAccessWithName describes the new entry, SetEntriesInAcl merges it into a newly
' allocated DACL, and SetNamedSecurityInfo writes that DACL back. pDacl points inside pSD, so pSD
' must stay allocated until the merge is done. Both buffers are then released with LocalFree.
Imports System.Runtime.InteropServices

Public Class SecurityUtilities

    ''' <summary>
    ''' These functions return a Win32 error code directly, so zero means success without a
    ''' GetLastError call.
    ''' </summary>
    Friend Const ERROR_SUCCESS As Long = 0
    ''' <summary>
    ''' The access modes follow the native numbering: grant is 1, set is 2 and revoke is 4.
    ''' </summary>
    Friend Const GRANT_ACCESS As Long = 1
    Friend Const REVOKE_ACCESS As Long = 4
    Friend Const SET_ACCESS As Long = 2
    Friend Const SYNCHRONIZE As Integer = &H100000
    Friend Const READ_CONTROL As Integer = &H20000
    Friend Const WRITE_DAC As Integer = &H40000
    Friend Const WRITE_OWNER As Integer = &H80000
    Friend Const STANDARD_RIGHTS_READ As Integer = &H20000
    Friend Const STANDARD_RIGHTS_WRITE As Integer = &H20000
    Friend Const _DELETE As Integer = &H10000
    Friend Const GENERIC_ALL As Integer = &H10000000
    Friend Const GENERIC_EXECUTE As Integer = &H20000000
    ''' <summary>
    ''' As an Integer this literal is negative (-2147483648), but its bit pattern is the top bit
    ''' that the native mask expects.
    ''' </summary>
    Friend Const GENERIC_READ As Integer = &H80000000
    Friend Const GENERIC_WRITE As Integer = &H40000000
    ''' <summary>
    ''' The two flags are ORed together to give 3 when passed to BuildExplicitAccessWithName.
    ''' </summary>
    Friend Const SUB_CONTAINERS_ONLY_INHERIT As Integer = 2
    Friend Const SUB_OBJECTS_ONLY_INHERIT As Integer = 1

    ''' <summary>
    ''' Fills the EXPLICIT_ACCESS passed ByRef in place, including its TRUSTEE, from the given name,
    ''' rights, mode and inheritance.
    ''' </summary>
    <DllImport("advapi32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Public Shared Sub BuildExplicitAccessWithName(ByRef pExplicitAccess As EXPLICIT_ACCESS, ByVal pTrusteeName As String, ByVal AccessPermissions As Integer, ByVal AccessMode As Integer, ByVal Inheritance As Integer)
    End Sub
    ''' <summary>
    ''' Passing the structure ByRef hands over a pointer to one entry, so the count passed with it
    ''' must be 1.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="SetEntriesInAclW", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function SetEntriesInAcl(ByVal cCountOfExplicitEntries As Integer, ByRef pListOfExplicitEntries As EXPLICIT_ACCESS, ByVal OldAcl As IntPtr, ByRef NewAcl As IntPtr) As Integer

    End Function

    ''' <summary>
    ''' Each output pointer refers into the single descriptor returned in pSecurityDescriptor, and
    ''' only that descriptor is freed.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="GetNamedSecurityInfoW", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function GetNamedSecurityInfo(ByVal pObjectName As String, ByVal ObjectType As SE_OBJECT_TYPE, ByVal SecurityInfo As SECURITY_INFORMATION, ByRef pSidOwner As IntPtr, ByRef pSidGroup As IntPtr, ByRef pDacl As IntPtr, ByRef pSacl As IntPtr, ByRef pSecurityDescriptor As IntPtr) As Int32
    End Function

    ''' <summary>
    ''' Only the parts named in SecurityInfo are applied, so with the DACL flag alone the owner and
    ''' group arguments are not used.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="SetNamedSecurityInfoW", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function SetNamedSecurityInfo(ByVal pObjectName As String, ByVal ObjectType As SE_OBJECT_TYPE, ByVal SecurityInfo As SECURITY_INFORMATION, ByVal psidOwner As IntPtr, ByVal psidGroup As IntPtr, ByVal pDacl As IntPtr, ByVal pSacl As IntPtr) As Int32
    End Function

    <DllImport("kernel32", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function LocalFree(ByVal hMem As IntPtr) As Int32
    End Function

    ''' <summary>
    ''' Field order and types must match the native layout, because the structure is passed by
    ''' reference to native code.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure TRUSTEE
        Public pMultipleTrustee As System.IntPtr
        Public MultipleTrusteeOperation As Integer
        Public TrusteeForm As Integer
        Public TrusteeType As Integer
        Public ptstrName As String
    End Structure

    ''' <summary>
    ''' TRUSTEE is embedded inline, so this structure's size and offsets depend on TRUSTEE's layout.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure EXPLICIT_ACCESS
        Public grfAccessPermissions As Integer
        Public grfAccessMode As Integer
        Public grfInheritance As Integer
        Public pTRUSTEE As TRUSTEE
    End Structure


    ''' <summary>
    ''' Members count up from 0, so SE_FILE_OBJECT is 1.
    ''' </summary>
    Public Enum SE_OBJECT_TYPE As Integer
        SE_UNKNOWN_OBJECT_TYPE = 0
        SE_FILE_OBJECT
        SE_SERVICE
        SE_PRINTER
        SE_REGISTRY_KEY
        SE_LMSHARE
        SE_KERNEL_OBJECT
        SE_WINDOW_OBJECT
        SE_DS_OBJECT
        SE_DS_OBJECT_ALL
        SE_PROVIDER_DEFINED_OBJECT
        SE_WMIGUID_OBJECT
        SE_REGISTRY_WOW64_32KEY
    End Enum

    <Flags()> _
    Public Enum SECURITY_INFORMATION As Integer
        OWNER_SECURITY_INFORMATION = 1
        GROUP_SECURITY_INFORMATION = 2
        DACL_SECURITY_INFORMATION = 4
        SACL_SECURITY_INFORMATION = 8
        UNPROTECTED_SACL_SECURITY_INFORMATION = 268435456          '  0x10000000L
        UNPROTECTED_DACL_SECURITY_INFORMATION = 536870912          '  0x20000000L
        PROTECTED_SACL_SECURITY_INFORMATION = 1073741824           '  0x40000000L
        ''' <summary>
        ''' The top bit does not fit a positive Integer, so it is written as the negative value with
        ''' the same bits.
        ''' </summary>
        PROTECTED_DACL_SECURITY_INFORMATION = -2147483648          '  0x80000000L
    End Enum


    ' Grant read access on a file or folder by adding an entry to its access control list.
    Private Function SetFileAccess(ByVal strObjectName As String) As Boolean
        Dim RetVal As Int32
        Dim EA As EXPLICIT_ACCESS
        Dim pSD As IntPtr
        Dim pOwner As IntPtr
        Dim pGroup As IntPtr
        Dim pDacl As IntPtr
        Dim pSacl As IntPtr
        Dim pNewDacl As IntPtr


        ' Get current security info of the object
        RetVal = GetNamedSecurityInfo(strObjectName, SE_OBJECT_TYPE.SE_FILE_OBJECT, SECURITY_INFORMATION.DACL_SECURITY_INFORMATION, pOwner, pGroup, pDacl, pSacl, pSD)
        If RetVal = ERROR_SUCCESS Then
            ' With both inheritance flags a folder passes the entry on to both files and
            ' subfolders. SET_ACCESS replaces any explicit rights the current user already holds
            ' in the list instead of adding to them.
            BuildExplicitAccessWithName(EA, Security.Principal.WindowsIdentity.GetCurrent.Name, GENERIC_READ, SET_ACCESS, SUB_OBJECTS_ONLY_INHERIT Or SUB_CONTAINERS_ONLY_INHERIT)

            ' pDacl is still valid here because pSD has not yet been freed.
            RetVal = SetEntriesInAcl(1, EA, pDacl, pNewDacl)
            If RetVal = ERROR_SUCCESS Then

                ' This message appears before the write, so it is shown even when
                ' SetNamedSecurityInfo then fails.
                MsgBox("Access control list modified")
                ' Set security info
                RetVal = SetNamedSecurityInfo(strObjectName, SE_OBJECT_TYPE.SE_FILE_OBJECT, SECURITY_INFORMATION.DACL_SECURITY_INFORMATION, pOwner, pGroup, pNewDacl, pSacl)

                If RetVal = ERROR_SUCCESS Then
                    MsgBox("ACLs changed")
                Else
                    MsgBox("Ooops, changes failed: " & RetVal)
                End If

                ' Both buffers are released whether or not the write succeeded, and only after
                ' SetNamedSecurityInfo has used pNewDacl.
                LocalFree(pNewDacl)
                LocalFree(pSD)
                ' True is returned only when SetNamedSecurityInfo succeeded.
                Return RetVal = ERROR_SUCCESS
            Else
                ' Only pSD is released on this path.
                LocalFree(pSD)
                MsgBox("failed to change ACL - code: " & RetVal)
                Return False
            End If
        Else
            MsgBox("failed to access ACL of object - code: " & RetVal)
            Return False
        End If
    End Function


End Class
