Imports System.IO
Imports System.Environment
Imports System.Diagnostics.FileVersionInfo
Imports IXVINOR_ClassLib

''' <summary>
''' The VersionFilesLib class employs a simple architecture to handle version management for files and the package.
''' The package version is saved in a file within each shared directory. The shared version file has the same name as the application name with the extension ".ver" (e.g., the app name "MyTestApp" corresponds to the version file "MyTestApp.ver").
''' Special Note: This architecture of verion management is designed specifically for Small or Medium local networks.
''' </summary>
''' <remarks></remarks>
Public Class VersionFilesLib

#Region "Version File Methods"

    ''' <summary>
    ''' Read a version in text file
    ''' </summary>
    ''' <param name="pFileVersion"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function ReadVersion(ByVal pFileVersion As String) As String
        Dim FileVersion As String = "0"
        Try
            FileVersion = Objets.FileRead(pFileVersion, False, True, Nothing, True)
        Catch ex As Exception
            ' An unreadable or missing version file counts as version "0".
            FileVersion = "0"
        End Try
        Return FileVersion
    End Function

    ''' <summary>
    ''' The default name comes from the product name, for example "MyTestApp" gives
    ''' SharedDirectory\MyTestApp.ver.
    ''' </summary>
    Private Shared Function GetFileVerName(ByVal SharedDirectory As String, Optional ByVal AppName As String = Nothing) As String
        Dim FileVersName As String
        Try
            If Not AppName Is Nothing Then
                FileVersName = SharedDirectory & "\" & AppName & ".ver"
            Else
                FileVersName = SharedDirectory & "\" & Application.ProductName & ".ver"
            End If
        Catch ex As Exception
            FileVersName = SharedDirectory & "\" & Application.ProductName & ".ver"
        End Try
        Return FileVersName
    End Function

#End Region

#Region "Update local and Shared Directory"
    ''' <summary>
    ''' Update the Shared Directory files from the files of the Apllication version with Sub-Directory
    ''' We just have to call this methods on the localhost, and all the apps will be updated on the localhost and local server 
    ''' in the next launch of the application.
    ''' </summary>
    ''' <param name="SharedDirectory"></param>
    ''' <param name="VersionNumber"></param>
    ''' <param name="AppName"></param>
    ''' <remarks></remarks>
    Public Shared Sub UpdateSharedDirectory(ByVal SharedDirectory As String, ByVal FilesList As Collection, ByVal VersionNumber As String, _
                                            Optional ByVal AppName As String = Nothing, Optional ByVal pSharedVersionFile As String = Nothing, _
                                            Optional ByVal pForceUpdate As Boolean = False)
        Dim FileVersName As String
        Try
            If pSharedVersionFile Is Nothing Then
                FileVersName = GetFileVerName(SharedDirectory, AppName)
            Else
                FileVersName = SharedDirectory & "\" & pSharedVersionFile
            End If

            Dim lForce As Boolean = False
            ' AndAlso binds tighter than OrElse, so this reads ((pForceUpdate OrElse user is
            ' MANAGER) AndAlso IsUpperVersion(shared, new)) OrElse lForce. lForce is False, so the
            ' version test always applies.
            If (pForceUpdate OrElse SBOTools.SBOcomp.UserName.ToUpper = "MANAGER") AndAlso _
            Objets.IsUpperVersion(ReadVersion(FileVersName), VersionNumber) OrElse lForce Then

                Dim D As String() = Directory.GetDirectories(SharedDirectory)
                Dim f As String() = Directory.GetFiles(SharedDirectory)
                ' The backup folder is named from the version, for example "2.1.0" becomes
                ' "Save_2_1_0".
                Directory.CreateDirectory(SharedDirectory & "\Save_" & VersionNumber.Replace(".", "_") & "\")

                For i As Integer = 0 To D.Length - 1
                    Dim CurDir As String = D(i).Replace("/", "\")
                    ' This skips earlier backups, including a Save_ folder for this same version
                    ' if one already exists. Otherwise they would be nested inside the new backup.
                    If Not CurDir.Contains("\Save_") Then
                        Dim FSourceName As String = D(i)
                        Dim FNewName As String = SharedDirectory & "\Save_" & VersionNumber.Replace(".", "_") & "\" & _
                            CurDir.Substring(CurDir.LastIndexOf("\") + 1)
                        If File.Exists(FNewName) Then
                            File.Delete(FNewName)
                        End If
                        ' Subdirectories are moved, not copied. Afterwards the shared folder holds
                        ' no subdirectories except the Save_ ones.
                        Directory.Move(FSourceName, FNewName)
                    End If
                Next

                For i As Integer = 0 To f.Length - 1
                    Dim CurFile As String = f(i).Replace("/", "\")
                    Dim FSourceName As String = f(i)
                    Dim FNewName As String = SharedDirectory & "\Save_" & VersionNumber.Replace(".", "_") & "\" & _
                        CurFile.Substring(CurFile.LastIndexOf("\") + 1)
                    If File.Exists(FNewName) Then
                        File.Delete(FNewName)
                    End If
                    ' The version file is moved rather than copied, so the old number leaves the
                    ' shared folder. Every other file is copied and stays usable until it is
                    ' overwritten.
                    If f(i) = FileVersName Then
                        File.Move(FSourceName, FNewName)
                    Else
                        File.Copy(FSourceName, FNewName)
                    End If
                Next

                'update file from lastest version
                For Each FileNameTemp As String In FilesList
                    Dim CurFile As String = FileNameTemp.Replace("/", "\")
                    CurFile = CurFile.Substring(CurFile.LastIndexOf("\") + 1)
                    ' Files that already exist need confirmation unless pForceUpdate is set. New
                    ' files are copied without asking.
                    If File.Exists(SharedDirectory & "\" & CurFile) Then
                        If SBOTools.SBOapp Is Nothing Then
                            If pForceUpdate OrElse MsgBox("Le fichier """ & CurFile & """ n'est pas à jour. Souhaitez vous le mettre à jour ? ", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                                File.Copy(FileNameTemp, SharedDirectory & "\" & CurFile, True)
                            End If
                        Else
                            ' Button 1 is "Oui", so a return of 1 means the user accepted.
                            If pForceUpdate OrElse SBOTools.SBOapp.MessageBox("Le fichier """ & CurFile & """ n'est pas à jour. Souhaitez vous le mettre à jour ? ", 1, "Oui", "Non", "") = 1 Then
                                File.Copy(FileNameTemp, SharedDirectory & "\" & CurFile, True)
                            End If
                        End If
                    Else
                        File.Copy(FileNameTemp, SharedDirectory & "\" & CurFile, True)
                    End If
                Next
                ' The new version is written only after every copy succeeds. If an earlier step
                ' throws, the shared folder keeps no new version number, and the next call runs
                ' the publish again.
                Objets.FileWrite(FileVersName, VersionNumber, False, False, Nothing)
            End If
        Catch ex As Exception
            ' Errors are only shown to the user, so the caller cannot tell whether the publish
            ' failed.
            MsgBox(ex.Message)
        End Try
    End Sub

    Public Shared Sub UpdateLocalDirectory(ByVal SharedDirectory As String, Optional ByVal LocalDirectory As String = Nothing, Optional ByVal SearchPatern As String = Nothing)
        If LocalDirectory Is Nothing Then
            LocalDirectory = My.Application.Info.DirectoryPath
        End If
        Dim f As String()
        If SearchPatern Is Nothing Then
            f = Directory.GetFiles(SharedDirectory)
        Else
            f = Directory.GetFiles(SharedDirectory, SearchPatern)
        End If

        For Each filename As String In f
            Dim CurFile As String = filename.Replace("/", "\")
            CurFile = CurFile.Substring(CurFile.LastIndexOf("\") + 1)
            ' This test is case-sensitive and matches any name ending in "ver", so shared version
            ' files are never copied locally.
            If Not CurFile.EndsWith("ver") Then
                ' A file is copied when it is missing or its UTC write time differs in either
                ' direction, not only when it is newer.
                If (Not File.Exists(LocalDirectory & "\" & CurFile)) OrElse _
                        (File.GetLastWriteTimeUtc(filename) <> _
                         File.GetLastWriteTimeUtc(LocalDirectory & "\" & CurFile)) Then
                    File.Copy(filename, LocalDirectory & "\" & CurFile, True)
                End If
            End If
        Next
    End Sub

#End Region

End Class
