Imports System.IO
Imports System.Net
Imports System.Reflection

''' <summary>
''' Holds the prompt texts, the path of a locally cached update list and the user's documents
''' folder, and uses them to check for, download, unpack and start newer builds of an application
''' named by its node in that list.
''' </summary>
Public Class File

#Region "Variables"

    Public strNotFound As String = "Não foi encontrada uma versão mais recente da aplicação."
    Public strFound As String = "Está disponível uma nova versão desta aplicação. Deseja fazer o download agora?"
    Public strPlaced As String = "Se clicar em 'Sim' o pacote de instalação será colocado em '"
    Public strInstall As String = "Deseja instalar a aplicação agora?"
    Private _Library As New Library
    ''' <summary>
    ''' Filenames are appended straight onto this path throughout the class, so it is expected to
    ''' end with a directory separator.
    ''' </summary>
    Private Personal As String = _Library.AddDirSep(System.Environment.GetFolderPath(Environment.SpecialFolder.Personal))
    ''' <summary>
    ''' Local copy of the update list, which is read through GetXMLValue under "apps\&lt;node&gt;"
    ''' for the keys build, url, start and title.
    ''' </summary>
    Public XMLFile As String = _Library.GetUserSettingsPath() & "Mru.IO.xml"

#End Region

#Region "Auto-Update"

    ''' <summary>
    ''' Compares dotted versions part by part and returns True only when Source is strictly greater.
    ''' For example, "1.2.10" against "1.2.9" ties on 1 and 2, then 10 &gt; 9 gives True; equal
    ''' versions give False.
    ''' </summary>
    Private Function IsNewerVer(ByVal Source As String, ByVal Dest As String) As Boolean

        ' Any runtime error is skipped and execution goes on with the next statement instead of
        ' raising.
        On Error Resume Next

        Dim strSource As String()
        Dim strDest As String()
        Dim y As Integer

        strDest = Split(Dest, ".")
        strSource = Split(Source, ".")
        ' The shorter version is padded with zero parts, so that 1.1 is compared as 1.1.0.0.
        If UBound(strSource) < UBound(strDest) Then ReDim Preserve strSource(UBound(strDest))
        If UBound(strDest) < UBound(strSource) Then ReDim Preserve strDest(UBound(strSource))
        ' The first part that differs decides the result. Later parts are never looked at.
        For y = LBound(strDest) To UBound(strDest)
            ' Val reads a missing or non-numeric part as 0, where CInt would throw.
            If Val(strSource(y)) > Val(strDest(y)) Then
                IsNewerVer = True
                Exit Function
            ElseIf Val(strSource(y)) < Val(strDest(y)) Then
                IsNewerVer = False
                Exit Function
            End If
        Next

        ' Reached only when every part is equal after padding, so equal versions count as not
        ' newer.
        IsNewerVer = False

    End Function

    Public Function IsUpdateAvailable(ByVal appNode As String) As Boolean

        DownloadAvailableUpdates()

        ' The remote build is compared with the file version of the assembly that called this
        ' method. CheckForUpdate uses the entry assembly instead, so the two can disagree when
        ' called from a library.
        Return IsNewerVer(_Library.GetXMLValue("apps\" & appNode, "build", "", XMLFile, False), _Library.GetFileVersion(Assembly.GetCallingAssembly.Location))

    End Function

#End Region

#Region "Procedures"

    ''' <summary>
    ''' Streams entries in archive order straight to disk. strDestDir is concatenated with entry
    ''' names, so it must end with a separator.
    ''' </summary>
    Public Sub UnZipFile(ByVal strFileName As String, ByVal strDestDir As String)

        Dim zipIn As ICSharpCode.SharpZipLib.Zip.ZipInputStream
        Dim zipEn As ICSharpCode.SharpZipLib.Zip.ZipEntry
        Dim strFolder As String
        Dim strFile As String
        Dim intSize As Integer
        ' A VB array bound is the upper index, so this buffer holds 2049 bytes.
        Dim bytData(2048) As Byte
        Dim flsOut As System.IO.FileStream

        zipIn = New ICSharpCode.SharpZipLib.Zip.ZipInputStream(System.IO.File.OpenRead(strFileName))
        Try
            zipEn = zipIn.GetNextEntry

            While Not zipEn Is Nothing
                ' An entry whose name climbs out of strDestDir, such as ../file, is refused.
                If Not Path.GetFullPath(strDestDir & zipEn.Name).StartsWith(Path.GetFullPath(strDestDir)) Then
                    Throw New IOException("A entrada '" & zipEn.Name & "' sai da pasta '" & strDestDir & "'.")
                End If
                strFolder = Path.GetDirectoryName(zipEn.Name)
                strFile = Path.GetFileName(zipEn.Name)
                ' Entry folders are created before the file is written, because File.Create fails
                ' if the directory is missing.
                If strFolder <> "" Then
                    Directory.CreateDirectory(strDestDir & strFolder)
                End If
                ' An entry with no file name is a directory entry, so only its folder is created.
                If strFile <> "" Then
                    flsOut = System.IO.File.Create(strDestDir & zipEn.Name)
                    Try
                        Do
                            ' Read returns 0 at the end of the current entry, not of the whole
                            ' archive. That ends this file's copy loop only.
                            intSize = zipIn.Read(bytData, 0, bytData.Length)
                            If intSize > 0 Then
                                flsOut.Write(bytData, 0, intSize)
                            Else
                                Exit Do
                            End If
                        Loop
                    Finally
                        flsOut.Close()
                    End Try
                End If
                zipEn = zipIn.GetNextEntry
            End While
        Finally
            zipIn.Close()
        End Try

    End Sub

    Public Sub RepairInstalation(ByVal ProductCode As String)

        Dim rp As New frmRepair

        rp.ProductCode = ProductCode
        ' Show is non-modal, so this returns at once while the form stays open.
        rp.Show()

    End Sub

    Public Function GetUpdateUrl(ByVal AppNode As String) As String

        DownloadAvailableUpdates()

        Dim updURL As String

        updURL = _Library.GetXMLValue("apps\" & AppNode, "url", "", XMLFile, False)
        ' Falls back to the start value when no package URL is listed.
        If updURL = "" Then updURL = _Library.GetXMLValue("apps\" & AppNode, "start", "", XMLFile, False)

        Return updURL

    End Function

    Private Sub DownloadAvailableUpdates()

        ' Downloads only when no cached copy exists. Since the constructor deletes that copy, each
        ' instance fetches the list at most once.
        If Not System.IO.File.Exists(XMLFile) Then
            Download("http://downloads.example/updates/" & Path.GetFileName(XMLFile), XMLFile)
        End If

    End Sub

    Public Sub CheckForUpdate(ByVal AppNode As String)

        DownloadAvailableUpdates()

        Dim currentVersion As String
        Dim updURL As String

        currentVersion = _Library.GetFileVersion(Assembly.GetEntryAssembly.Location)
        updURL = _Library.GetXMLValue("apps\" & AppNode, "url", "", XMLFile, False)

        ' A Yes answer leads to one of two paths. Without a url, the start value is launched
        ' directly. With a url, the package is saved into Personal, unzipped there, and start is
        ' run relative to Personal.
        If IsNewerVer(_Library.GetXMLValue("apps\" & AppNode, "build", "", XMLFile, False), currentVersion) Then
            If updURL = "" Then
                If MsgBox(strFound, MsgBoxStyle.YesNo + MsgBoxStyle.Question, _Library.GetXMLValue("apps\" & AppNode, "build", "", XMLFile, False)) = MsgBoxResult.Yes Then
                    Process.Start(_Library.GetXMLValue("apps\" & AppNode, "start", "", XMLFile, False))
                End If
            Else
                If MsgBox(strFound & Chr(10) & Chr(10) & strPlaced & Personal & Path.GetFileName(updURL) & "'.", MsgBoxStyle.YesNo + MsgBoxStyle.Question, _Library.GetXMLValue("apps\" & AppNode, "build", "", XMLFile, False)) = MsgBoxResult.Yes Then
                    Download(updURL, Personal & Path.GetFileName(updURL))
                    ' Installing is offered only if the downloaded file actually exists.
                    If System.IO.File.Exists(Personal & Path.GetFileName(updURL)) Then
                        If MsgBox(strInstall, MsgBoxStyle.YesNo + MsgBoxStyle.Question, _Library.GetXMLValue("apps\" & AppNode, "title", "", XMLFile, False)) = MsgBoxResult.Yes Then
                            UnZipFile(Personal & Path.GetFileName(updURL), Personal)
                            Process.Start(Personal & _Library.GetXMLValue("apps\" & AppNode, "start", "", XMLFile, False))
                            ' Only the archive is deleted. The extracted files stay in Personal.
                            Kill(Personal & Path.GetFileName(updURL))
                        End If
                    End If
                End If
            End If
        Else
            ' The caption shows the running version.
            MsgBox(strNotFound, MsgBoxStyle.Information, currentVersion)
        End If

    End Sub

    ''' <summary>
    ''' Writes the resource at URL into Ficheiro. Download errors propagate to the caller, and
    ''' Finally still disposes the client.
    ''' </summary>
    Public Sub Download(ByVal URL As String, ByVal Ficheiro As String)

        Dim wc As New WebClient
        Try
            wc.DownloadFile(URL, Ficheiro)
        Finally
            wc.Dispose()
        End Try
        wc = Nothing

    End Sub

#End Region

#Region "Constructor"

    Public Sub New()

        ' Removing any cached list forces the first update call on this instance to download a
        ' current one.
        If System.IO.File.Exists(XMLFile) Then Kill(XMLFile)

    End Sub

#End Region

End Class
