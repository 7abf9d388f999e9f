' Shared state and helpers for a tool that updates an application's master files, using settings,
' an update-info XML file and files fetched over HTTP or from a shared folder. Its XPath constants
' feed GetNode and GetNodeValue, which read the update-info document through an XPathNavigator.
' Files reach the local work area under the tool's own folder by one of two routes. DownloadFile
' streams over WebRequest and reports progress on MainForm. DownLoadFileShared copies from a
' share; on a WebException it opens an interactive connection to that share and retries once.
' Module-level fields carry state between callers: updatemode steers caching in DownloadFile,
' GApplicationFileName drives KillProcess, and SetDefaultValue fills INISettingHash.
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Xml.XPath
Imports System.Collections.ObjectModel

Namespace UpdateTool
Module CommonModule

    '--------------------------------------------------------------------------------
    '　マスタ更新ツールとして必要な項目のグローバル定義
    '--------------------------------------------------------------------------------

    '--------------------------------------------------------------------------------
    '　定数定義1
    '--------------------------------------------------------------------------------
    Public wclient As New WebClient
    'Cabの解凍用実行ファイル
    Public ReadOnly CABEXTRACT As String = My.Application.Info.DirectoryPath + "\extract.exe"
    ''' <summary>
    ''' Argument text for the CABEXTRACT executable; the leading and trailing spaces let it be
    ''' joined between the executable path and later arguments without adding separators.
    ''' </summary>
    Public ReadOnly CABEXTRACTCOMMANDARGS As String = " /Y /E /L "
    'ボタンモード(再確認更新確認)
    Public ReadOnly BUTTONMODECHECKUPDATER As Integer = 1
    'ボタンモード(更新開始)
    Public ReadOnly BUTTONMODEBEGINUPDATE As Integer = 2
    'ボタンモード(終了、実行)
    Public ReadOnly BUTTONMODENOWPROCESS As Integer = 3
    'ボタンモード(処理未実行)
    Public ReadOnly BUTTONMODENONE As Integer = 4

    '文字定数
    Public ReadOnly SMBCOMMA As String = "."
    ''' <summary>
    ''' The backslash separates local and UNC path parts here: it builds the work paths below, and
    ''' CreateFolderWFileName and DownLoadFileShared split on its last occurrence.
    ''' </summary>
    Public ReadOnly SMBFSEP As String = "\"
    ''' <summary>
    ''' The forward slash splits URLs; DownloadFile takes the text after its last occurrence as the
    ''' file name it displays.
    ''' </summary>
    Public ReadOnly SMBUSEP As String = "/"
    Public ReadOnly SMBPSEP As String = ":"
    Public ReadOnly SMBOPTIONYES As String = "Y"
    Public ReadOnly SMBLPARENT As String = "("
    Public ReadOnly SMBRPARENT As String = ")"
    Public ReadOnly SMBARROW As String = " ==> "
    Public ReadOnly SMBLSQUARE As String = "["
    Public ReadOnly SMBRSQUARE As String = "]"

    'バッファサイズ
    Public ReadOnly STREAMBUFFERSIZE As Integer = 50000

    'タイムアウト時間(30分) ※ミリ秒で設定
    Public ReadOnly TIMEOUTTIME As Integer = 1800000

    'Cab解凍時のタイムアウト時間(3分) ※ミリ秒で設定
    Public ReadOnly EXTRACTTIMEOUTTIME As Integer = 180000

    'xmlオブジェクトの基点となるルート
    Public document As XPathDocument
    ''' <summary>
    ''' Module-wide XPath root so any caller can hand it to GetNode, GetNodeValue or GetUpdateInfo.
    ''' </summary>
    Public navigator As XPathNavigator

    '当ツールで利用するウィンドウタイトル
    Public WindowTitle As String

    '実行時に渡された引数を格納する
    Public cmdvalue As ReadOnlyCollection(Of String)

    '--------------------------------------------------------------------------------
    '　手動更新時の更新元フラグ
    '--------------------------------------------------------------------------------
    Public ReadOnly UPDATEMODEFROMNET As String = "1"
    ''' <summary>
    ''' These two values select the source of a manual update; DownloadFile compares updatemode only
    ''' against UPDATEMODEFROMNET.
    ''' </summary>
    Public ReadOnly UPDATEMODEFROMSHARED As String = "2"
    ''' <summary>
    ''' Starts at "0", which matches neither flag, so DownloadFile adds no per-request cache policy
    ''' until the mode is set to "1".
    ''' </summary>
    Public updatemode As String = "0"

    '--------------------------------------------------------------------------------
    '　定数定義2
    '　マスタ更新ツールを組み込むアプリケーションにて更新する必要のある事項。
    '　(マスタ更新ツールは「更新するアプリケーション」のエクスプローラ上に配置され、
    '　　共通モジュールに定数として直接記載する)
    '--------------------------------------------------------------------------------
    Public GApplicationFileName As String
    ''' <summary>
    ''' Not assigned here; KillProcess needs GApplicationFileName to contain a "." so it can cut the
    ''' extension off, and MSGID0004 describes the three values these fields expect.
    ''' </summary>
    Public GINIFileName As String
    Public GApplicationName As String
    Public GApplicationPath As String

    '--------------------------------------------------------------------------------
    '　部分更新用定数定義
    '--------------------------------------------------------------------------------
    'アプリケーションルートパスからの作業用領域ルートパス
    Public ReadOnly WorkDirectoryRoot As String = "work"
    Public ReadOnly WorkUpdateFilesRoot As String = "updater"
    Public ReadOnly WorkDirectoryRootFullPath As String = My.Application.Info.DirectoryPath + SMBFSEP + WorkDirectoryRoot
    Public ReadOnly WorkUpdateFileRootFullPath As String = My.Application.Info.DirectoryPath + SMBFSEP + WorkDirectoryRoot + SMBFSEP + WorkUpdateFilesRoot

    'アプリケーションルートパスからのバックアップ領域ルートパス
    Public ReadOnly BackUpDirectoryRoot As String = "backup"

    '--------------------------------------------------------------------------------
    '　更新するファイルの情報を格納するListを生成する
    '--------------------------------------------------------------------------------
    Public FileArrayList As New ArrayList

    '--------------------------------------------------------------------------------
    '　ＩＮＩファイルに設定する値を一旦格納しておくHashtableの生成
    '--------------------------------------------------------------------------------
    Public INISettingHash As New Hashtable

    '--------------------------------------------------------------------------------
    'INIファイルの設定名称、及び値
    '--------------------------------------------------------------------------------
    Public ReadOnly GDEFAULTCHECKPLACE As String = "デフォルト確認先"
    ''' <summary>
    ''' These names are the keys of INISettingHash; SetDefaultValue adds one entry for each of them.
    ''' </summary>
    Public ReadOnly GINTRAINTERNETURL As String = "イントラインターネットURL"
    Public ReadOnly GPROXYUSE As String = "PROXYを使用"
    Public ReadOnly GPROXYSERVER As String = "PROXYサーバ"
    Public ReadOnly GPROXYPORT As String = "PROXYポート"
    Public ReadOnly GSHAREDFOLDERPATH As String = "共有フォルダパス"
    Public ReadOnly GUPDATEINFOFILE As String = "更新情報ファイル"

    'INIファイルの設定名称、及び値
    'デフォルト確認先(１．デフォルト、２．共有フォルダ)
    Public ReadOnly GDEFAULTPLACE_INTRAINTERNET As String = "1"
    ''' <summary>
    ''' Value stored under GDEFAULTCHECKPLACE: "1" selects the intranet/internet URL and "2" selects
    ''' the shared folder.
    ''' </summary>
    Public ReadOnly GDEFAULTPLACE_SHAREDFOLDER As String = "2"

    'PROXYを使用
    Public ReadOnly GPROXYUSE_OFF As String = "0"
    ''' <summary>
    ''' Value stored under GPROXYUSE; SetDefaultValue starts it at GPROXYUSE_OFF.
    ''' </summary>
    Public ReadOnly GPROXYUSE_ON As String = "1"

    'プロキシサーバ、ポートには何も設定されない

    '共有フォルダパスには何も設定されない

    'デフォルト更新情報ファイル名称及び公開場所
    Public ReadOnly GDEFAULTUPDATEINFOXML As String = "updateinfo.xml"

    'バージョンアップ
    Public ReadOnly GINCLUDEVERSION As String = "1"

    'ファイルURI接頭辞
    Public ReadOnly GFILEURIHEAD As String = "file://"

    'デフォルト更新先(イントラWEBサーバ)
    Public ReadOnly GDEFAULTUPDATEURL As String = "http://updates.example/master/update"

    '--------------------------------------------------------------------------------
    '　【更新情報ファイル(updateinfo.xml)】定数定義
    '　updateinfo.xmlに定義されているElementに対応するオブジェクトにハードコード
    '　設計では、updateinfo.xmlに定義するElementはユーザーが自由に定義して良いもの
    '　とされていました。
    '　しかし、プログラミング上、ユーザーが定義したElementを読み込む動的コーディン
    '　グは難しいため、この仕様は廃止
    '--------------------------------------------------------------------------------
    Public ReadOnly NODEFILE As String = "/Application/CurrentApplication/Files/File"
    ''' <summary>
    ''' Unlike NODEFILE, these paths are relative; evaluated with a File node's navigator as
    ''' context, "Title" returns that File's own Title child.
    ''' </summary>
    Public ReadOnly NODEFILE_TITLE As String = "Title"
    Public ReadOnly NODEFILE_FILENAME As String = "FileName"
    Public ReadOnly NODEFILE_VERSION As String = "Version"
    Public ReadOnly NODEFILE_GETFILE As String = "GetFile"
    Public ReadOnly NODEFILE_INFORMATION As String = "Information"
    ''' <summary>
    ''' Attribute path: selects the archived attribute of the File's SubFiles child, and
    ''' GetNodeValue returns its trimmed text.
    ''' </summary>
    Public ReadOnly NODEFILE_SUBFILES_ARCHIVED As String = "SubFiles/@archived"
    Public ReadOnly NODEFILE_SUBFILES_ARCHIVED_FILE As String = "SubFiles/ArchiveFile"
    Public ReadOnly NODEFILE_SUBFILES_ARCHIVED_EXPANDPATH As String = "SubFiles/ExpandPath"
    Public ReadOnly NODEFILE_SUBFILE As String = "SubFiles/SubFile"
    Public ReadOnly NODEFILE_SUBFILE_FILENAME As String = "FileName"
    Public ReadOnly NODEFILE_SUBFILE_GETFILE As String = "GetFile"

    ''' <summary>
    ''' Both attributes sit on the Version child of a File node, so they are evaluated against the
    ''' same File navigator as NODEFILE_VERSION.
    ''' </summary>
    Public ReadOnly NODEFILE_ATTRIBUTE_INCLUDECONTENT As String = "Version/@includecontent"
    Public ReadOnly NODEFILE_ATTRIBUTE_COMPULSION As String = "Version/@compulsion"

    ''' <summary>
    ''' Absolute paths, so they return the same node whichever navigator within the document is used
    ''' as context.
    ''' </summary>
    Public ReadOnly NODEFILE_ROOTPATH As String = "/Application/CurrentApplication/Files/FileRootPath"
    Public ReadOnly NODEAPP_UPDATEINFOMATION As String = "/Application/CurrentApplication/Information"

    '--------------------------------------------------------------------------------
    '　メッセージ関連
    '--------------------------------------------------------------------------------
    '進捗状況(進捗管理用)
    Public ReadOnly MSGIDP001 As String = "マスタ更新情報を取得中..."
    ''' <summary>
    ''' Short progress texts with no ID prefix; the numbered messages below instead begin with an
    ''' "ID：nnnn" line.
    ''' </summary>
    Public ReadOnly MSGIDP002 As String = "マスタ更新情報を確認中..."
    Public ReadOnly MSGIDP003 As String = "マスタファイルの取得中..."
    Public ReadOnly MSGIDP004 As String = "マスタを更新しています..."
    Public ReadOnly MSGIDP005 As String = "作業領域を作成中..."
    '更新対象ファイル一覧関連
    Public ReadOnly MSGIDU001 As String = "が新しく追加されたか、更新が必要です。"
    Public ReadOnly MSGIDU002 As String = "が更新されました。"
    Public ReadOnly MSGIDU003 As String = "は最新です。"
    '更新処理開始前作業、完了後作業
    Public ReadOnly MSGID0001 As String = "ID：0001" + vbCrLf + _
    "マスタ更新に必要な情報が見つかりませんでした。" + vbCrLf + _
    "マスタ更新ツールを終了します。"
    ''' <summary>
    ''' Each message joins its ID line and body with vbCrLf, so the ID appears on the first line of
    ''' the dialog.
    ''' </summary>
    Public ReadOnly MSGID0002 As String = "ID：0002" + vbCrLf + _
    "設定情報が見つかりませんでした。マスタ更新ツールの再設定を行ってください。"
    Public ReadOnly MSGID0003 As String = "ID：0003" + vbCrLf + _
    "マスタ更新が完了しました。マスタ更新ツールを終了します。"
    Public ReadOnly MSGID0004 As String = "ID：0004" + vbCrLf + _
    "１：アプリケーションの実行ファイル名(パスは不要)" + vbCrLf + _
    "２：アプリケーションのルートディレクトリ(絶対パス)" + vbCrLf + _
    "３：アプリケーション名称" + vbCrLf + _
    "が必要です。"
    Public ReadOnly MSGID0005 As String = "ID：0005" + vbCrLf + _
    "マスタ更新処理に失敗しました。"
    'フォームロード時エラーメッセージ
    Public ReadOnly MSGID3001 As String = "ID：3001" + vbCrLf + _
    "マスタ更新情報が見つかりませんでした。"
    Public ReadOnly MSGID3003 As String = "ID：3003" + vbCrLf + _
    "マスタ更新情報が見つかりませんでした。" + vbCrLf + _
    "またはアクセス権限がありません。"
    'UpDate
    Public ReadOnly MSGID5001 As String = "ID：5001" + vbCrLf + _
    "マスタは最新版です"
    'アプリケーション起動確認(キル)
    Public ReadOnly MSGID1001 As String = "ID：1001" + vbCrLf + _
    "マスタ更新対象のアプリケーションが起動中です。" + vbCrLf + _
    "アプリケーションを終了してよろしいですか？"
    '共通処理
    Public ReadOnly MSGID2001 As String = "ID：2001" + vbCrLf + _
    "「ｲﾝﾀｰﾈｯﾄ/ｲﾝﾄﾗﾈｯﾄ経由で確認する」が選択されています。" + _
     "確認先のURLを入力してください。"
    Public ReadOnly MSGID2002 As String = "ID：2002" + vbCrLf + _
    "「Proxyを経由する」が選択されています。" + _
     "経由先のProxyサーバおよびポートを入力してください。"
    Public ReadOnly MSGID2003 As String = "ID：2003" + vbCrLf + _
    "「共有ﾌｫﾙﾀﾞ経由で確認する」が選択されています。" + _
     "確認先の共有フォルダを入力してください。"
    Public ReadOnly MSGID2004 As String = "ID：2004" + vbCrLf + _
    "設定情報が見つかりませんでした。再設定を行ってください。"

    '****************************************************************************************************************************
    'アプリケーション共通関数
    '****************************************************************************************************************************
    '--------------------------------------------------------------------------------
    '　処理名　：エラー発生時のダイアログ表示
    '　機能　　：エラー発生時に、エラーメッセージを表示する
    '　チェック：
    '　引数　　：eエラー
    '　使用条件：
    '　備考　　：
    '--------------------------------------------------------------------------------
    Public Sub ErrorOccurred(ByVal e As Exception)
        ' エラー処理
        '* これはデバッグ中のヒント用
        'ダイアログによる表示かログへの吐き出しかを選択できる
        '* デバッグ用にSubに組み込む

        Dim errmsg As String
        errmsg = ""
        errmsg = e.Message
        'ユーザへの表示かログへの吐き出しか選択出来る
        Exit Sub
    End Sub

    '****************************************************************************************************************************
    '外部INFファイル操作関連
    '****************************************************************************************************************************
    '--------------------------------------------------------------------------------
    '　処理名　：マスタ更新専用INIファイルを読み込む
    '　機能　　：マスタ更新専用INIファイルを読み込む。
    '            アプリケーション起動時のみ使用する。
    '　チェック：
    '　引数　　：
    '　使用条件：
    '　備考　　：
    '--------------------------------------------------------------------------------
    Function ReadBaseINF() As Boolean
        '値を変えることなく帰す
        Dim FRESULT As Boolean = False

        FRESULT = True
        Return FRESULT
    End Function

    '--------------------------------------------------------------------------------
    '　処理名　：マスタ更新専用INIファイルを書き込む
    '　機能　　：マスタ更新専用INIファイルに現在格納されている値を書き込む。
    '　チェック：
    '　引数　　：
    '　使用条件：
    '　備考　　：
    '--------------------------------------------------------------------------------
    Function WriteBaseINF() As Boolean

        '戻り値の初期化（成功時はすべての処理が完了してからTrueを代入）
        Dim FRESULT As Boolean = True

        Return FRESULT
    End Function

    '****************************************************************************************************************************
    'INIファイル用作業関数郡
    '****************************************************************************************************************************
    Private Sub DelDbQuotation(ByRef strDbQuotation As String)
        ' Nothing and "" both come back as "", so callers never receive Nothing through the ByRef
        ' argument.
        If strDbQuotation Is Nothing OrElse strDbQuotation = "" Then
            strDbQuotation = ""
            Exit Sub
        End If

        'ダブルクォーテーションを削除する
        strDbQuotation = Trim(strDbQuotation.Replace("""", ""))
    End Sub

    '--------------------------------------------------------------------------------
    '　処理名　：デフォルト情報を設定する
    '　機能　　：デフォルト情報を設定する。初回起動時のみ使用する
    '　チェック：
    '　引数　　：
    '　使用条件：
    '　備考　　：
    '--------------------------------------------------------------------------------
    Sub SetDefaultValue()

        ' Hashtable.Add throws ArgumentException for a key that is already present, so this can
        ' run only once on a given INISettingHash unless it is cleared first.
        INISettingHash.Add(GDEFAULTCHECKPLACE, GDEFAULTPLACE_INTRAINTERNET)
        INISettingHash.Add(GINTRAINTERNETURL, GDEFAULTUPDATEURL)
        INISettingHash.Add(GPROXYUSE, GPROXYUSE_OFF)

        ' The proxy and shared-folder entries are stored as empty strings rather than left out, so
        ' lookups for these keys return "" instead of Nothing.
        INISettingHash.Add(GPROXYSERVER, "")
        INISettingHash.Add(GPROXYPORT, "")
        INISettingHash.Add(GSHAREDFOLDERPATH, "")

        INISettingHash.Add(GUPDATEINFOFILE, GDEFAULTUPDATEINFOXML)
    End Sub

    '--------------------------------------------------------------------------------
    '　処理名　：アプリケーション更新情報を返す
    '　機能　　：アプリケーション更新情報を返す
    '　引数　　：node:更新情報XMLを格納しているXPathNavigator
    '　備考　　：アプリケーション更新情報はnode/CurrentApplication/Informationにある
    '--------------------------------------------------------------------------------
    Function GetUpdateInfo(ByVal node As XPathNavigator) As String
        ' Because the path is absolute, node may be any navigator in the update-info document; a
        ' missing Information element yields String.Empty.
        Return GetNodeValue(node, NODEAPP_UPDATEINFOMATION)
    End Function

    '--------------------------------------------------------------------------------
    '　処理名　：該当するelemntnameのelementを検索する
    '　機能　　：該当するelemntnameのelementを検索し、XPathNavigatorを返す
    '　チェック：
    '　引数　　：node:検索対象となるXPathNavigator
    '            elementname:検索するelement名称
    '　使用条件：
    '　備考　　：
    '--------------------------------------------------------------------------------
    Function GetNode(ByVal node As XPathNavigator, ByVal elementname As String) As XPathNavigator
        ' 早速実行
        For Each it As XPathNavigator In node.Evaluate(elementname)
            ' Returns the first node of the evaluated set, in document order, and stops
            ' enumerating there.
            Return it
        Next
        ' Reached only when the expression selects no nodes.
        Return Nothing
    End Function

    '--------------------------------------------------------------------------------
    '　処理名　：指定したelement名称に対応するvalueを返す
    '　機能　　：指定したelement名称に対応するvalueを返す
    '　チェック：
    '　引数　　：node:検索対象となるXPathNavigator
    '            elementname:検索するelement名称
    '    備考　：Valueには二次元配列が入る
    '　引数　　：
    '　使用条件：
    '--------------------------------------------------------------------------------
    Function GetNodeValue(ByVal node As XPathNavigator, ByVal elementname As String) As String
        ' A missing node and an element with empty or whitespace-only text both give String.Empty,
        ' so callers cannot tell the two apart.
        Dim it As XPathNavigator = GetNode(node, elementname)
        If it Is Nothing Then
            Return String.Empty
        Else
            Return Trim(it.Value)
        End If

    End Function

    '--------------------------------------------------------------------------------
    '　処理名　：指定したパスの一時ディレクトリを削除する
    '　機能　　：指定したパスの一時ディレクトリを削除する
    '　チェック：
    '　引数　　：StrPath:ディレクトリパス
    '　使用条件：
    '　備考　　：
    '--------------------------------------------------------------------------------
    Sub DeleteDirectory(ByVal StrPath As String)
        Try
            ' Recursive delete: removes all files and subfolders under StrPath.
            Directory.Delete(StrPath, True)
        Catch ex As DirectoryNotFoundException
            '何もせず処理終了
        Catch ex As Exception
            ' A directory that is already gone is treated as success; any other failure, such as a
            ' locked file, propagates to the caller.
            Throw ex
        End Try
    End Sub

    '--------------------------------------------------------------------------------
    '　処理名　：作業領域を削除する
    '　機能　　：作業領域を削除する
    '　チェック：
    '　引数　　：
    '　使用条件：
    '　備考　　：
    '--------------------------------------------------------------------------------
    Public Sub DeleteWorkDirectory()
        '作業領域ルートパス
        DeleteDirectory(My.Application.Info.DirectoryPath + SMBFSEP + WorkDirectoryRoot)
    End Sub

    '--------------------------------------------------------------------------------
    '　処理名　：作業領域を削除する
    '　機能　　：作業領域を削除する
    '　チェック：
    '　引数　　：
    '　使用条件：
    '　備考　　：
    '--------------------------------------------------------------------------------
    Public Sub DeleteWorkUpdateDirectory()
        '作業領域ルートパス
        DeleteDirectory(My.Application.Info.DirectoryPath + _
                        SMBFSEP + WorkDirectoryRoot + SMBFSEP + WorkUpdateFilesRoot)
    End Sub

    '--------------------------------------------------------------------------------
    '　処理名　：指定したパスにディレクトリ群を作成する
    '　機能　　：指定したパスにディレクトリ群を作成する
    '　チェック：
    '　引数　　：StrPath:ディレクトリパス
    '　使用条件：
    '　備考　　：
    '--------------------------------------------------------------------------------
    Sub CreateFolder(ByVal StrPath As String)
        ' Creates every missing folder along the path and does nothing if the folder already
        ' exists.
        Directory.CreateDirectory(StrPath)
    End Sub

    '--------------------------------------------------------------------------------
    '　処理名　：指定したパスにディレクトリ群を作成する(ファイル名を含まれている)
    '　機能　　：指定したパスにディレクトリ群を作成する
    '　チェック：
    '　引数　　：filefullpath:ファイル名＋パス
    '　使用条件：
    '　備考　　：
    '--------------------------------------------------------------------------------
    Sub CreateFolderWFileName(ByVal filefullpath As String)
        Dim DirNameEndPos As Integer
        DirNameEndPos = filefullpath.LastIndexOf(SMBFSEP)
        ' A path with no backslash makes LastIndexOf return -1, and Substring(0, -1) then throws
        ' ArgumentOutOfRangeException.
        CreateFolder(filefullpath.Substring(0, DirNameEndPos))
    End Sub

    '--------------------------------------------------------------------------------
    '　処理名　：ファイルコピー実処理
    '　機能　　：ファイルコピーの実処理を行う
    '　チェック：
    '　引数　　：StrFromFullPath:コピー元ファイルフルパス,StrToFullPath:コピー先ファイルフルパス
    '　使用条件：
    '　備考　　：
    '--------------------------------------------------------------------------------
    Private Sub CopyFileInternal(ByVal StrFromFullPath As String, ByVal StrToFullPath As String, ByVal overwrite As Boolean)
        ' With overwrite False, an existing destination file makes CopyFile throw IOException;
        ' CopyFile and CopyFileOverwrite differ only in this flag.
        My.Computer.FileSystem.CopyFile(StrFromFullPath, StrToFullPath, overwrite)
    End Sub

    '--------------------------------------------------------------------------------
    '　処理名　：ファイルコピー
    '　機能　　：ファイルコピーを行う
    '　チェック：
    '　引数　　：StrFromFullPath:コピー元ファイルフルパス,StrToFullPath:コピー先ファイルフルパス
    '　使用条件：
    '　備考　　：
    '--------------------------------------------------------------------------------
    Public Sub CopyFile(ByVal StrFromFullPath As String, ByVal StrToFullPath As String)
        CopyFileInternal(StrFromFullPath, StrToFullPath, False)
    End Sub

    '--------------------------------------------------------------------------------
    '　処理名　：ファイルコピー
    '　機能　　：ファイルコピーを行う
    '　チェック：
    '　引数　　：StrFromFullPath:コピー元ファイルフルパス,StrToFullPath:コピー先ファイルフルパス
    '　使用条件：
    '　備考　　：
    '--------------------------------------------------------------------------------
    Public Sub CopyFileOverwrite(ByVal StrFromFullPath As String, ByVal StrToFullPath As String)
        CopyFileInternal(StrFromFullPath, StrToFullPath, True)
    End Sub

    '--------------------------------------------------------------------------------
    '　処理名　：ファイルの取得(ネットワーク WebRequestメソッド使用)
    '　機能　　：ファイルの取得(ネットワーク WebRequestメソッド使用)
    '　チェック：
    '　引数　　：fromfile:取得先ファイル情報, tofile:保存先ファイル情報
    '　使用条件：
    '　備考　　：
    '--------------------------------------------------------------------------------
    Public Function DownloadFile(ByVal fromfile As String, ByVal tofile As String) As Boolean

        Dim nReadSize As Integer
        Dim buf() As Byte
        Dim fLen As Long
        Dim fs As FileStream
        Dim nProgressPercentage As Integer
        Dim nDataLength As Long
        Dim fRequest As System.Net.WebRequest
        Dim fResponse As System.Net.WebResponse
        Dim s As Stream
        Dim filename As String

        ' Resets the shared progress bar before each download; the same MainForm controls show the
        ' file name and percentage below.
        MainForm.TSPBStatus.Value = 0
        '上書き常に有効
        HttpWebRequest.DefaultCachePolicy = New System.Net.Cache.HttpRequestCachePolicy(System.Net.Cache.HttpRequestCacheLevel.NoCacheNoStore)

        '初期設定
        fRequest = System.Net.WebRequest.Create(fromfile)
        ' Per-request no-cache policy is added only for network mode, on top of the process-wide
        ' default just set above.
        If updatemode.Equals(UPDATEMODEFROMNET) Then
            fRequest.CachePolicy = New System.Net.Cache.HttpRequestCachePolicy(System.Net.Cache.HttpRequestCacheLevel.NoCacheNoStore)
        End If
        ' The 30-minute limit governs GetResponse below.
        fRequest.Timeout = TIMEOUTTIME

        fResponse = fRequest.GetResponse()

        s = fResponse.GetResponseStream()

        '保存ファイル情報の生成
        fs = New FileStream(tofile, System.IO.FileMode.Create, System.IO.FileAccess.Write)
        ' The target was opened with FileMode.Create, so an existing file is truncated; the
        ' Finally block closes the file, the stream and the response whether the loop completes or
        ' throws.
        Try

            '保存ファイルサイズ情報の取得
            fLen = fResponse.ContentLength

            'ファイルの読み込み
            nDataLength = 0
            ' ReDim takes an upper bound, so buf holds 50001 bytes, while each Read asks for at
            ' most STREAMBUFFERSIZE bytes.
            ReDim buf(STREAMBUFFERSIZE)
            '処理のステータス表示
            filename = fromfile.Substring(fromfile.LastIndexOf(SMBUSEP) + 1)
            ' Example: for a URL ending in /dir/a.cab, only a.cab is shown in the status label.
            MainForm.TSSLProcessInfo.Text = filename

            Do
                '受信データ(128KB以下)
                'NetworkStream.Read(バイト配列,バイト配列のオフセット,読み込むバイト数);
                nReadSize = s.Read(buf, 0, STREAMBUFFERSIZE)

                ' Read returns 0 only at the end of the response stream, which ends the copy loop.
                If nReadSize = 0 Then
                    Exit Do
                End If
                '受信データサイズ
                fs.Write(buf, 0, nReadSize)

                ' Running total of bytes written. The progress block below runs only when this
                ' total is a multiple of 3. With full 50000-byte reads, totals of 50000 and 100000
                ' skip it and 150000 runs it.
                nDataLength = nDataLength + nReadSize

                '進捗表示の更新
                If (nDataLength Mod 3 = 0) Then
                    ' Lets the form process pending window messages so the status controls repaint
                    ' during this synchronous loop.
                    My.Application.DoEvents()
                    '処理のステータス表示(サイズ不明の場合は表示しない)
                    If fLen > 0 Then
                        ' ContentLength is -1 when the server sends no length, hence the guard
                        ' above; for 30000 of 120000 bytes this gives 25.
                        nProgressPercentage = CInt(nDataLength / fLen * 100)
                        MainForm.TSPBStatus.Value = nProgressPercentage
                        MainForm.TSSLProcessInfo.Text = filename + "(" + CStr(nProgressPercentage) + "%完了)"
                    End If

                End If
            Loop
        Finally
            fs.Close()
            s.Close()
            fResponse.Close()
        End Try
        ' Only True is returned; any failure leaves the function as an exception.
        Return True
    End Function

    '--------------------------------------------------------------------------------
    '　処理名　：ファイルの取得(共有フォルダ経由)
    '　機能　　：ファイルの取得(共有フォルダ経由)
    '　チェック：
    '　引数　　：fromfile:取得先ファイル情報, tofile:保存先ファイル情報
    '　使用条件：
    '　備考　　：
    '--------------------------------------------------------------------------------
    Public Function DownLoadFileShared(ByVal fromfile As String, ByVal tofile As String) As Boolean
        ' ドメイン取得用
        Dim rt As Integer
        'ドメイン
        Dim domain As String

        Try
            ' Empty user name and password, no progress UI, a 30-minute timeout, and overwrite
            ' enabled for an existing target.
            My.Computer.Network.DownloadFile(fromfile, tofile, "", "", False, TIMEOUTTIME, True)
            Return True
        Catch ex As Net.WebException
            'タイムアウトの場合はドメインパスワードを求める
            domain = fromfile.Substring(0, fromfile.LastIndexOf(SMBFSEP))
            '共有リソースの情報を表す構造体
            Dim Resource As New NETRESOURCE
            ' The share path is fromfile up to its last backslash; for \\server\share\dir\a.cab
            ' the connection is made to \\server\share\dir.
            Resource.dwType = RESOURCETYPE_ANY
            Resource.lpLocalName = Nothing
            Resource.lpRemoteName = domain
            Resource.lpProvider = Nothing

            ' No password or user name is passed, and CONNECT_INTERACTIVE lets the system ask the
            ' user for credentials, with MainForm as the owner window.
            rt = WNetAddConnection3(CInt(MainForm.Handle), Resource, Nothing, Nothing, CONNECT_INTERACTIVE)
            ' A return of 0 means the connection succeeded; the download is then retried once, and
            ' a second failure propagates from inside this Catch.
            If rt = 0 Then
                '接続後に一度だけ再取得する
                My.Computer.Network.DownloadFile(fromfile, tofile, "", "", False, TIMEOUTTIME, True)
                Return True
            Else
                ' On a failed connection the original WebException from the first download is
                ' rethrown.
                Throw ex
            End If
        Catch ex As Exception
            ' Failures other than WebException get no connection attempt and go straight to the
            ' caller.
            Throw ex
        End Try
    End Function

    '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////
    '　アプリケーション残存プロセスのキル処理
    '/////////////////////////////////////////////////////////////////////////////////////////////////////////////////
    '--------------------------------------------------------------------------------
    '　処理名　：アプリケーションファイル名に該当するアプリケーションが存在していればプロセスキル
    '　機能　　：アプリケーションファイル名に該当するアプリケーションが存在していればプロセスキル
    '　チェック：
    '　引数　　：
    '　使用条件：
    '　備考　　：
    '--------------------------------------------------------------------------------
    '   http://www.atmarkit.co.jp/bbs/phpBB/viewtopic.php?topic=18131&forum=10
    Public Function KillProcess() As Boolean
        ' Matches by process name, which is the file name up to its first "."; "App.exe" gives
        ' "App", and a name without "." makes Substring throw.
        Dim processes() As System.Diagnostics.Process
        'プロセス名からアプリケーションファイル名を除去している
        processes = System.Diagnostics.Process.GetProcessesByName( _
            (GApplicationFileName.Substring(0, GApplicationFileName.IndexOf(SMBCOMMA))))
        ' AndAlso shows the dialog only when matching processes exist; answering No returns False
        ' and leaves them running.
        If processes.Length > 0 AndAlso (MsgBox(MSGID1001, MsgBoxStyle.Information Or MsgBoxStyle.YesNo Or MsgBoxStyle.SystemModal, WindowTitle) = MsgBoxResult.No) Then
            Return False
        End If
        Dim i As Integer
        For i = 0 To processes.Length - 1
            ' WaitForExit blocks until each process has ended, so none is still running when True
            ' is returned.
            processes(i).Kill()
            processes(i).WaitForExit()
        Next
        ' Also returned when no matching process was found.
        Return True
    End Function

    'ネットワーク関連
    '共有リソースの情報を表す構造体
    Private Structure NETRESOURCE
        ''' <summary>
        ''' Field order and types match the Win32 NETRESOURCE structure, and the structure is passed
        ''' ByRef to WNetAddConnection3.
        ''' </summary>
        Dim dwScope As Integer
        Dim dwType As Integer
        Dim dwDisplayType As Integer
        Dim dwUsage As Integer
        Dim lpLocalName As String
        Dim lpRemoteName As String
        Dim lpComment As String
        Dim lpProvider As String
    End Structure

    Private Const RESOURCETYPE_ANY As Integer = &H0
    ''' <summary>
    ''' Lets WNetAddConnection3 interact with the user, for example to request credentials, instead
    ''' of failing at once.
    ''' </summary>
    Private Const CONNECT_INTERACTIVE As Integer = &H8
    Private Const RESOURCETYPE_DISK As Integer = &H1
    Private Const RESOURCE_GLOBALNET As Integer = &H2
    Private Const RESOURCE_CONNECTED As Integer = &H1
    Private Const RESOURCEDISPLAYTYPE_SHARE As Integer = &H3
    Private Const RESOURCEUSAGE_CONNECTABLE As Integer = &H1
    ' 名前を付けて接続
    Private Declare Function WNetAddConnection3 Lib "mpr.dll" Alias "WNetAddConnection3A" (ByVal hWndOwner As Integer, ByRef lpNetResource As NETRESOURCE, ByVal lpPassword As String, ByVal lpUserName As String, ByVal dwFlags As Integer) As Integer
    ' エラーメッセージの取得
    Public Declare Function WNetGetLastError Lib "mpr.dll" Alias "WNetGetLastErrorA" (ByVal lpError As Integer, ByRef lpErrorBuf As String, ByVal nErrorBufSize As Integer, ByRef lpNameBuf As String, ByVal nNameBufSize As Integer) As Integer

    '文字列入力APIをここに定義
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

End Module
End Namespace
