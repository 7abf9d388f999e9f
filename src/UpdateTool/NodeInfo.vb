' Represents one file entry of an XML update manifest, read through an XPathNavigator, and carries
' that file through the update. CheckVersion compares the installed copy with the manifest and
' sets the update flag. GetUpdateFile then fetches the file into the work folder,
' BackupApplicationFile saves the installed copy, CopyApplicationFile installs the fetched copy
' and RestoreOriginalFiles puts the backup back. CheckVersion must run first, because the other
' operations read the flag and subfile state it leaves, and each of them returns True without
' doing anything when the flag is False. Subfile entries become child NodeInfo objects that
' inherit the parent's flag; since children never run CheckVersion, only one level of subfiles is
' processed.
Imports System.IO
Imports System.Xml.XPath

Namespace UpdateTool
Public Class NodeInfo
    ''' <summary>
    ''' Manifest element for this file; every value is read from it through GetNodeValue.
    ''' </summary>
    Private node As XPathNavigator = Nothing
    ''' <summary>
    ''' Set by CheckVersion or, for a subfile, copied from its parent through SetUpdateFlag; gates
    ''' every fetch, backup, copy and restore step.
    ''' </summary>
    Private updateflag As Boolean = False
    ''' <summary>
    ''' Receives the ERRORID code that CheckVersion stores just before it returns False.
    ''' </summary>
    Private errordata As Integer = 0
    ''' <summary>
    ''' Set only inside CheckVersion, so it stays False on child objects.
    ''' </summary>
    Private hassubfile As Boolean = False
    ''' <summary>
    ''' True only when subfiles exist and the manifest marks them as archived; then one archive is
    ''' extracted instead of fetching each subfile.
    ''' </summary>
    Private subfilesarchived As Boolean = False
    ''' <summary>
    ''' Stays empty when the installed file has no file version.
    ''' </summary>
    Private currentver As String = ""
    ''' <summary>
    ''' One child NodeInfo per subfile entry, in manifest order.
    ''' </summary>
    Private FileArrayList As New ArrayList
    Private ERRORID001 As Integer = 1 ' ファイル名が未定義
    Private ERRORID002 As Integer = 2 ' 最新バージョンが未定義
    Private ERRORID003 As Integer = 3
    Private ERRORID004 As Integer = 4
    Private ERRORID005 As Integer = 5
    
    ''' <summary>
    ''' Only stores the navigator; nothing is read or checked until CheckVersion runs.
    ''' </summary>
    Public Sub New(ByVal nodeNavigator As XPathNavigator)
        node = nodeNavigator
    End Sub
    'サブファイルの存在を返す
    Public Function IsHasSubFile() As Boolean
        Return hassubfile
    End Function
    'アップデートが必要かどうかを返す
    Public Function IsUpdate() As Boolean
        Return updateflag
    End Function
    '配布するファイルの表示名を返す
    Public Function GetFileTitle() As String
        Return GetNodeValue(node, NODEFILE_TITLE)
    End Function
    '配布するファイル名を返す
    Public Function GetFileName() As String
        Return GetNodeValue(node, NODEFILE_FILENAME)
    End Function
    '最新のバージョンを返す
    Public Function GetFileNewFileVersion() As String
        Return GetNodeValue(node, NODEFILE_VERSION)
    End Function
    '現在のバージョンを返す
    Public Function GetFileCurrentFileVersion() As String
        Return currentver
    End Function
    '強制的にアップデートする時のフラグを設定する
    Public Sub SetUpdateFlag(ByVal flag As Boolean)
        ' CheckVersion uses this to pass its result down to each child; a call after CheckVersion
        ' overrides the computed result.
        updateflag = flag
    End Sub
    'バージョンのチェック
    Public Function CheckVersion() As Boolean
        ' The manifest stores names in SMBUSEP form, and they are converted to SMBFSEP form to
        ' build the local path under GApplicationPath.
        Dim filename As String = Replace(GetNodeValue(node, NODEFILE_FILENAME), SMBUSEP, SMBFSEP)
        Dim newfileversion As String = GetNodeValue(node, NODEFILE_VERSION)
        Dim includecontent As String = GetNodeValue(node, NODEFILE_ATTRIBUTE_INCLUDECONTENT)
        Dim compulsion As String = GetNodeValue(node, NODEFILE_ATTRIBUTE_COMPULSION)
        Dim subfiles_archived As String = GetNodeValue(node, NODEFILE_SUBFILES_ARCHIVED)
        Dim streamre As StreamReader
        Dim versioninfo As System.Diagnostics.FileVersionInfo
        ' 更新するファイル名のチェック
        If String.IsNullOrEmpty(filename) Then
            errordata = ERRORID001
            Return False
        End If
        ' 最新のバージョンのチェック
        If newfileversion.Equals(String.Empty) Then
            errordata = ERRORID002
            Return False
        End If
        ' すでにファイル存在するかどうかのチェック
        If Not File.Exists(GApplicationPath & SMBFSEP & filename) Then
            ' A file that is not installed yet always needs updating; returning here also skips
            ' the subfile loop, so hassubfile stays False for it.
            updateflag = True
            Return True
        End If
        ' バージョンのチェック
        If includecontent.Equals(GINCLUDEVERSION) Then
            ' ファイルの内容からバージョンをチェックする場合
            streamre = New StreamReader(GApplicationPath & SMBFSEP & filename)
            ' With the include-content option, the installed version is the first line of the file
            ' itself, with surrounding spaces trimmed.
            currentver = Trim(streamre.ReadLine())
            streamre.Close()
        Else
            ' ファイル情報からバージョンをチェックする場合
            versioninfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(GApplicationPath & SMBFSEP & filename)
            ' With no version resource, currentver stays empty, which never equals the non-empty
            ' newest version, so the file is flagged for update.
            If Not versioninfo.FileVersion Is Nothing Then
                currentver = versioninfo.FileVersion
            End If
        End If
        ' Because the value is upper-cased first, any casing of SMBOPTIONYES forces the update
        ' whatever the versions are.
        If (compulsion.ToUpper.Equals(SMBOPTIONYES)) Then
            ' 強制更新の場合
            updateflag = True
        Else
            If Not currentver Is Nothing Then
                ' バージョンが異なればアップデート
                updateflag = Not currentver.Equals(newfileversion)
            End If
        End If
        ' このノードのサブファイルに対してもアップデートフラグの
        ' チェックをかける
        For Each nodeNavigator As XPathNavigator In node.Evaluate(NODEFILE_SUBFILE)
            Dim subnodeinfo As NodeInfo
            subnodeinfo = New NodeInfo(nodeNavigator)
            ' 親ファイルのアップデートフラグを引き継ぐ
            subnodeinfo.SetUpdateFlag(updateflag)
            FileArrayList.Add(subnodeinfo)
            ' サブファイルが存在する
            hassubfile = True
        Next
        ' サブファイルの処理
        If (hassubfile And subfiles_archived.ToUpper.Equals(SMBOPTIONYES)) Then
            subfilesarchived = True
        End If
        ' Returns True even when no update is due; only a missing file name or a missing newest
        ' version returns False.
        Return True
    End Function
    ' ファイルの取得
    Public Function GetUpdateFile(ByVal upmode As String) As Boolean
        ' A mode that matches neither branch falls through, and the function returns its default
        ' value, False.
        If upmode.Equals(UPDATEMODEFROMNET) Then
            Return GetUpdateFileFromNet(upmode)
        ElseIf upmode.Equals(UPDATEMODEFROMSHARED) Then
            Return GetUpdateFileFromShared(upmode)
        End If
    End Function
    'NETLOADアップデートの時は、取得するファイル名にURLが配置されているので
    'マウントする必要はなく、直接コピーすればよい
    Private Function GetUpdateFileFromNet(ByVal upmode As String) As Boolean
        Dim getfilename As String
        Dim copyfilename As String
        ' Source is the GINTRAINTERNETURL setting, then the root path from navigator, then this
        ' entry's get-file value, converted to SMBUSEP form.
        getfilename = Replace(INISettingHash.Item(GINTRAINTERNETURL).ToString & GetNodeValue(navigator, NODEFILE_ROOTPATH) & GetNodeValue(node, NODEFILE_GETFILE), SMBFSEP, SMBUSEP)
        copyfilename = Replace(WorkUpdateFileRootFullPath & GetNodeValue(node, NODEFILE_FILENAME), SMBUSEP, SMBFSEP)
        If (Not updateflag) Then
            Return True
        End If
        ' Rejects a file name that resolves outside the work folder, for example through ..
        ' segments, before any folder is created or file written.
        If Not IsPathInFolder(WorkUpdateFileRootFullPath, copyfilename) Then
            Return False
        End If
        CreateFolderWFileName(copyfilename)
        ' The main file is always fetched first; subfiles then come either from the archive or
        ' from one download per child, never both.
        DownloadFile(getfilename, copyfilename)
        ' サブファイルの取得
        If (subfilesarchived) Then
            If Not GetAndExpandFile(upmode) Then
                Return False
            End If
        Else
            If hassubfile Then
                ' サブファイルが存在する場合
                If Not GetSubFile(upmode) Then
                    Return False
                End If
            End If
        End If
        Return True
    End Function
    'フォルダ共有するアップデートの時は、共有フォルダのパスから
    'ファイルURIを作成して取得する
    Private Function GetUpdateFileFromShared(ByVal upmode As String) As Boolean
        Dim getfilename As String
        Dim copyfilename As String
        ' The shared-folder source is first built in SMBFSEP form, the reverse of the web case.
        getfilename = Replace(INISettingHash.Item(GSHAREDFOLDERPATH).ToString & GetNodeValue(navigator, NODEFILE_ROOTPATH) & GetNodeValue(node, NODEFILE_GETFILE), SMBUSEP, SMBFSEP)
        copyfilename = Replace(WorkUpdateFileRootFullPath & GetNodeValue(node, NODEFILE_FILENAME), SMBUSEP, SMBFSEP)
        If Not updateflag Then
            Return True
        End If
        If Not IsPathInFolder(WorkUpdateFileRootFullPath, copyfilename) Then
            Return False
        End If
        CreateFolderWFileName(copyfilename)
        ' Prefixing GFILEURIHEAD and switching back to SMBUSEP gives a file URI, so DownloadFile
        ' fetches the shared copy the same way as a web one.
        getfilename = GFILEURIHEAD & Replace(getfilename, SMBFSEP, SMBUSEP)
        DownloadFile(getfilename, copyfilename)
        If subfilesarchived Then
            If Not GetAndExpandFile(upmode) Then
                Return False
            End If
        Else
            If hassubfile Then
                ' サブファイルが存在する場合
                If Not GetSubFile(upmode) Then
                    Return False
                End If
            End If
        End If
        Return True
    End Function
    Private Function GetSubFile(ByVal upmode As String) As Boolean
        Dim i As Integer
        ' ファイルの取得
        For i = 0 To FileArrayList.Count - 1
            Dim subnodeinfo As NodeInfo = CType(FileArrayList.Item(i), NodeInfo)
            If Not subnodeinfo.GetUpdateFile(upmode) Then
                Return False
            End If
        Next
        Return True
    End Function
    Private Function GetAndExpandFile(ByVal upmode As String) As Boolean
        Dim sourcefilename As String
        Dim copyfilename As String
        Dim sourcerootpath As String = ""
        Dim target_expand_path As String
        ' Uses the same mode choice as GetUpdateFile; an unknown mode leaves the source root
        ' empty.
        If upmode.Equals(UPDATEMODEFROMNET) Then
            sourcerootpath = INISettingHash.Item(GINTRAINTERNETURL).ToString
        ElseIf upmode.Equals(UPDATEMODEFROMSHARED) Then
            sourcerootpath = INISettingHash.Item(GSHAREDFOLDERPATH).ToString
        End If
        sourcefilename = Replace(sourcerootpath & GetNodeValue(navigator, NODEFILE_ROOTPATH) & GetNodeValue(node, NODEFILE_SUBFILES_ARCHIVED_FILE), SMBFSEP, SMBUSEP)
        copyfilename = Replace(WorkUpdateFileRootFullPath & GetNodeValue(node, NODEFILE_SUBFILES_ARCHIVED_FILE), SMBUSEP, SMBFSEP)
        target_expand_path = Replace(WorkUpdateFileRootFullPath & GetNodeValue(node, NODEFILE_SUBFILES_ARCHIVED_EXPANDPATH), SMBUSEP, SMBFSEP)
        ' Both the downloaded archive and the extraction target must resolve inside the work
        ' folder.
        If Not IsPathInFolder(WorkUpdateFileRootFullPath, copyfilename) OrElse Not IsPathInFolder(WorkUpdateFileRootFullPath, target_expand_path) Then
            Return False
        End If
        DownloadFile(sourcefilename, copyfilename)
        ' ファイルの解凍をここで行う
        Dim processName As String = CABEXTRACT
        ' Arguments are CABEXTRACTCOMMANDARGS, then the quoted target folder, then the quoted
        ' archive path; the quotes keep paths with spaces intact.
        Dim extractprocess As Process = System.Diagnostics.Process.Start(processName, CABEXTRACTCOMMANDARGS & """" & target_expand_path & """ """ & copyfilename & """")
        ' WaitForExit takes milliseconds, and OrElse reads ExitCode only once the process has
        ' exited; a timeout or a nonzero exit both count as failure.
        If Not extractprocess.WaitForExit(EXTRACTTIMEOUTTIME) OrElse extractprocess.ExitCode <> 0 Then
            Return False
        End If
        Return True
    End Function
    ' アプリケーションの保存
    Public Function BackupApplicationFile() As Boolean
        Dim applifilename As String
        Dim copyfilename As String
        ' バックアップ元  ex. C:\DS\TEST.EXE
        applifilename = Replace(GApplicationPath & SMBFSEP & GetNodeValue(node, NODEFILE_FILENAME), SMBUSEP, SMBFSEP)
        ' バックアップ先  ex. C:\DS\Backupdir\TEST.EXE
        copyfilename = Replace(GApplicationPath & SMBFSEP & BackUpDirectoryRoot & SMBFSEP & GetNodeValue(node, NODEFILE_FILENAME), SMBUSEP, SMBFSEP)
        If Not updateflag Then
            Return True
        End If
        ' The source must resolve under the application folder and the copy under its backup
        ' subfolder.
        If Not IsPathInFolder(GApplicationPath & SMBFSEP, applifilename) OrElse Not IsPathInFolder(GApplicationPath & SMBFSEP & BackUpDirectoryRoot & SMBFSEP, copyfilename) Then
            Return False
        End If
        CreateFolderWFileName(copyfilename)
        ' 別ディレクトリにファイルの作成
        If My.Computer.FileSystem.FileExists(applifilename) Then
            ' Overwrites any earlier backup; unlike the copies in CopyApplicationFile, an
            ' exception here is not caught.
            My.Computer.FileSystem.CopyFile(applifilename, copyfilename, True)
        End If
        If hassubfile Then
            Dim i As Integer
            For i = 0 To FileArrayList.Count - 1
                Dim subnodeinfo As NodeInfo = CType(FileArrayList.Item(i), NodeInfo)
                ' サブファイルのバックアップ
                If Not subnodeinfo.BackupApplicationFile() Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function
    ' ファイルのコピー
    Public Function CopyApplicationFile() As Boolean
        Dim copyfilename As String
        Dim originalfilename As String
        ' ファイルシステムからコピー  ex. C:\DS\config\work\Update\TEST.EXE
        copyfilename = Replace(WorkUpdateFileRootFullPath & SMBFSEP & GetNodeValue(node, NODEFILE_FILENAME), SMBUSEP, SMBFSEP)
        ' ファイルシステムにコピー  ex. C:\DS\TEST.EXE
        originalfilename = Replace(GApplicationPath & SMBFSEP & GetNodeValue(node, NODEFILE_FILENAME), SMBUSEP, SMBFSEP)
        If Not updateflag Then
            Return True
        End If
        ' The work copy must resolve under the work folder and the destination under the
        ' application folder.
        If Not IsPathInFolder(WorkUpdateFileRootFullPath, copyfilename) OrElse Not IsPathInFolder(GApplicationPath & SMBFSEP, originalfilename) Then
            Return False
        End If
        ' Missing folders are created, so an entry can add a file in a new subfolder.
        CreateFolderWFileName(originalfilename)
        Try
            My.Computer.FileSystem.CopyFile(copyfilename, originalfilename, True)
        Catch ex As System.Exception
            ' A copy failure is reported through ErrorOccurred and returned as False instead of an
            ' exception.
            ErrorOccurred(ex)
            Return False
        End Try
        If hassubfile Then
            Dim i As Integer
            For i = 0 To FileArrayList.Count - 1
                Dim subnodeinfo As NodeInfo = CType(FileArrayList.Item(i), NodeInfo)
                ' サブファイルのコピー
                If Not subnodeinfo.CopyApplicationFile() Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function
    '  アップデート後に ROLLBACK する場合 アップデートされたファイルをバックアップされたものにすり替える
    Public Function RestoreOriginalFiles() As Boolean
        Dim originalfilename As String
        Dim rollbackfilename As String
        ' バックアップ元  ex. C:\DS\Backupdir\TEST.EXE
        rollbackfilename = Replace(GApplicationPath & SMBFSEP & BackUpDirectoryRoot & SMBFSEP & GetNodeValue(node, NODEFILE_FILENAME), SMBUSEP, SMBFSEP)
        ' 復元先  ex. C:\DS\TEST.EXE
        originalfilename = Replace(GApplicationPath & SMBFSEP & GetNodeValue(node, NODEFILE_FILENAME), SMBUSEP, SMBFSEP)
        If Not updateflag Then
            Return True
        End If
        If Not IsPathInFolder(GApplicationPath & SMBFSEP, originalfilename) OrElse Not IsPathInFolder(GApplicationPath & SMBFSEP & BackUpDirectoryRoot & SMBFSEP, rollbackfilename) Then
            Return False
        End If
        ' 別ディレクトリにコピーされたバックアップファイルを戻す
        If My.Computer.FileSystem.FileExists(rollbackfilename) Then
            Try
                My.Computer.FileSystem.CopyFile(rollbackfilename, originalfilename, True)
            Catch ex As System.Exception
                ErrorOccurred(ex)
                Return False
            End Try
        End If
        If hassubfile Then
            Dim i As Integer
            For i = 0 To FileArrayList.Count - 1
                Dim subnodeinfo As NodeInfo = CType(FileArrayList.Item(i), NodeInfo)
                ' サブファイルの復元
                If Not subnodeinfo.RestoreOriginalFiles() Then
                    Return False
                End If
            Next
        End If
        Return True
    End Function
    ' パスが指定フォルダの配下にあるかどうかを返す
    Private Function IsPathInFolder(ByVal basefolder As String, ByVal targetpath As String) As Boolean
        ' An empty base folder stands for the current directory.
        Dim basefull As String = "."
        If Not String.IsNullOrEmpty(basefolder) Then
            basefull = Replace(basefolder, SMBUSEP, SMBFSEP)
        End If
        basefull = Path.GetFullPath(basefull)
        ' The trailing separator keeps sibling names from matching: base C:\DS becomes C:\DS\, so
        ' C:\DS2\A.EXE fails while C:\DS\A.EXE passes.
        If Not basefull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            basefull &= Path.DirectorySeparatorChar
        End If
        ' GetFullPath resolves . and .. first, so C:\DS\work\..\TEST.EXE becomes C:\DS\TEST.EXE
        ' and fails for base C:\DS\work; case is ignored.
        Return Path.GetFullPath(targetpath).StartsWith(basefull, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
End Namespace
