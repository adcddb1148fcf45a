Imports Microsoft.Win32
Imports System.IO
Imports System.Windows.Forms
Module Module1

    Sub Main()
        ' The fixed folder under the machine-wide application-data directory that receives the
        ' first copy of the licence; it is not created here, so the copy fails if the folder does
        ' not exist.
        Dim location = Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\Drabera d.o.o.\DrabeRauriranje"

        Dim licence_location As String

        ' The second target folder is read from the Path value under the native registry key, then
        ' under the 32-bit view. The empty exception, like any registry error, sends control to
        ' the fallback below.
        Try
            Dim location_values As Object = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Drabera\Fakturiranje\Path", "Path", Nothing)
            If (Not location_values Is Nothing) Then
                licence_location = location_values.ToString
            Else
                location_values = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Drabera\Fakturiranje\Path", "Path", Nothing)
                If (Not location_values Is Nothing) Then
                    licence_location = location_values.ToString
                Else
                    Throw New Exception("")
                End If
            End If
        Catch ex As Exception
            Dim assembly_path As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)
            Dim index As Integer = assembly_path.IndexOf(":"c)
            licence_location = assembly_path.Substring(index + 2)
        Finally

        End Try

        Dim file_dialog As New OpenFileDialog
        With file_dialog
            .Title = "Molimo odaberite licencu"
            .Filter = "Licenca |*.license"
            ' Cancelling the dialog ends the program without copying anything.
            If (.ShowDialog = Windows.Forms.DialogResult.OK) Then
                Try
                    Dim fInfo As FileInfo
                    Dim fSecurity As System.Security.AccessControl.FileSecurity
                    Dim fIdentity As System.Security.Principal.IdentityReference = New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinUsersSid, Nothing)

                    ' Existing copies are overwritten. Attributes are reset to Normal, and the
                    ' built-in Users group is granted full control so that ordinary accounts can
                    ' later replace the file.
                    File.Copy(.FileName, location + "\Licenca.license", True)
                    fInfo = New FileInfo(location + "\Licenca.license")
                    fInfo.Attributes = FileAttributes.Normal
                    fSecurity = fInfo.GetAccessControl

                    fSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(fIdentity, System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.AccessControlType.Allow))

                    fInfo.SetAccessControl(fSecurity)

                    fInfo = Nothing

                    ' The same steps repeat for the second folder; if the first copy throws, this
                    ' one never runs.
                    File.Copy(.FileName, licence_location + "\Licenca.license", True)
                    fInfo = New FileInfo(licence_location + "\Licenca.license")
                    fInfo.Attributes = FileAttributes.Normal
                    fSecurity = fInfo.GetAccessControl


                    fSecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(fIdentity, System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.AccessControlType.Allow))

                    fInfo.SetAccessControl(fSecurity)

                    fInfo = Nothing

                Catch ex As Exception
                    ' Any copy or permission failure is shown with the exception message and not
                    ' retried.
                    MsgBox("Kopiranje licence nije uspjelo !!!" & vbNewLine & _
                           "Opis greške : " & ex.Message, MsgBoxStyle.OkOnly, "Greška")
                End Try

            Else
                Exit Sub
            End If
        End With


    End Sub

End Module
