' Stand-in for the members of System.IO.FileInfo that Module1 calls, built when not on Windows:
' Mono has no file ACLs, so an Allow FullControl rule is set as read and write for every user (mode 666).
Imports System.Security.AccessControl

Public Class FileInfo
    Private ReadOnly file_path As String

    Private Declare Function chmod Lib "libc" (path As String, mode As Integer) As Integer

    Public Sub New(path As String)
        file_path = path
    End Sub

    Public WriteOnly Property Attributes As IO.FileAttributes
        Set(value As IO.FileAttributes)
            IO.File.SetAttributes(file_path, value)
        End Set
    End Property

    Public Function GetAccessControl() As FileSecurity
        Return New FileSecurity()
    End Function

    Public Sub SetAccessControl(security As FileSecurity)
        For Each rule As FileSystemAccessRule In security.GetAccessRules(True, False, GetType(Security.Principal.SecurityIdentifier))
            If rule.AccessControlType = AccessControlType.Allow AndAlso rule.FileSystemRights = FileSystemRights.FullControl Then
                If chmod(file_path.Replace("\", "/"), &O666) <> 0 Then Throw New IO.IOException("chmod " & file_path)
            End If
        Next
    End Sub
End Class
