Imports System.IO
Imports System.Reflection
Imports System.Security.AccessControl
Imports System.Security.Principal

Namespace EspressoLib

    Public Class Utilities

        Public Class ArgumentParser
            Public Delegate Sub ParsedCallback()

            ''' <summary>
            ''' Fills the public fields of target from "/name value", "-name value", "/name:value" or
            ''' "/name=value" options (element 0, the executable, is skipped). A Boolean option without
            ''' a value is set True. An unknown name or a bad value returns False.
            ''' </summary>
            Public Shared Function Parse(ByVal args As String(), ByVal target As Object, Optional ByVal callback As ParsedCallback = Nothing) As Boolean
                Dim i As Integer = 1
                While i < args.Length
                    Dim arg As String = args(i)
                    If arg.Length < 2 OrElse (arg(0) <> "/"c AndAlso arg(0) <> "-"c) Then Return False
                    Dim name As String = arg.Substring(1).TrimStart("-"c)
                    Dim value As String = Nothing
                    Dim sep As Integer = name.IndexOfAny(New Char() {":"c, "="c})
                    If sep > 0 Then
                        value = name.Substring(sep + 1)
                        name = name.Substring(0, sep)
                    End If
                    Dim field As FieldInfo = target.GetType().GetField(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                    If field Is Nothing Then Return False
                    If value Is Nothing Then
                        If field.FieldType Is GetType(Boolean) AndAlso (i + 1 >= args.Length OrElse Not Boolean.TryParse(args(i + 1), Nothing)) Then
                            value = "True"
                        ElseIf i + 1 < args.Length Then
                            i += 1
                            value = args(i)
                        Else
                            Return False
                        End If
                    End If
                    Try
                        field.SetValue(target, Convert.ChangeType(value, field.FieldType, Globalization.CultureInfo.InvariantCulture))
                    Catch ex As Exception
                        Return False
                    End Try
                    i += 1
                End While
                If callback IsNot Nothing Then callback()
                Return True
            End Function
        End Class

        ''' <summary>Throws FileNotFoundException when an assembly the program references is missing.</summary>
        Public Shared Sub CheckForFiles()
            For Each name As AssemblyName In Assembly.GetExecutingAssembly().GetReferencedAssemblies()
                Assembly.Load(name)
            Next
        End Sub

        ''' <summary>Loads the menu library the main window is built with; throws when it is missing.</summary>
        Public Shared Sub EnsureMagicActiveXControlIsRegistered()
            Assembly.Load(GetType(Crownwood.Magic.Menus.MenuCommand).Assembly.GetName())
        End Sub
    End Class

    Public Class isi
        Public Shared IsExiting As Boolean

        Public Shared Sub ExitApplication(ByVal exitNow As Boolean)
            IsExiting = exitNow
            If exitNow Then Application.Exit()
        End Sub
    End Class

    ''' <summary>The current user's read and write rights on a file, from its access rules.</summary>
    Public Class UserFileAccessRights
        Public ReadOnly Path As String
        Public ReadOnly CanRead As Boolean
        Public ReadOnly CanWrite As Boolean

        Public Sub New(ByVal path As String)
            Me.Path = path
            Dim info As New FileInfo(path)
            Try
                Dim rules As AuthorizationRuleCollection = info.GetAccessControl().GetAccessRules(True, True, GetType(SecurityIdentifier))
                Dim user As WindowsIdentity = WindowsIdentity.GetCurrent()
                Dim allowRead, allowWrite, denyRead, denyWrite As Boolean
                For Each rule As FileSystemAccessRule In rules
                    If Not user.User.Equals(rule.IdentityReference) AndAlso Not user.Groups.Contains(rule.IdentityReference) Then Continue For
                    Dim read As Boolean = (rule.FileSystemRights And FileSystemRights.ReadData) <> 0
                    Dim write As Boolean = (rule.FileSystemRights And FileSystemRights.WriteData) <> 0
                    If rule.AccessControlType = AccessControlType.Deny Then
                        denyRead = denyRead Or read : denyWrite = denyWrite Or write
                    Else
                        allowRead = allowRead Or read : allowWrite = allowWrite Or write
                    End If
                Next
                CanRead = allowRead AndAlso Not denyRead
                CanWrite = allowWrite AndAlso Not denyWrite
            Catch ex As Exception
                CanRead = TryOpen(info, FileAccess.Read)
                CanWrite = Not info.IsReadOnly AndAlso TryOpen(info, FileAccess.Write)
            End Try
        End Sub

        Private Shared Function TryOpen(ByVal info As FileInfo, ByVal access As FileAccess) As Boolean
            Try
                info.Open(FileMode.Open, access, FileShare.ReadWrite).Dispose()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0}: read={1}, write={2}", Path, CanRead, CanWrite)
        End Function
    End Class

End Namespace
