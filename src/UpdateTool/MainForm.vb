' Runs the update check and the update for one application, taking its executable name, root
' directory and name from three command-line arguments. On Shown it rebuilds a work directory and
' fetches the update information XML, either over HTTP (optionally through a proxy) or from a
' shared folder. It then makes one NodeInfo per file entry, keeping FileArrayList and the
' LBUpdateFiles rows in the same order. The single action button's meaning is held in buttonmode:
' recheck, start the update, or close. An update ends the running application, then fetches, backs
' up and copies every file in three passes, and restores all backups if any step fails.
Imports System.Net
Imports System.Xml.XPath

Namespace UpdateTool
Public Class MainForm
    '現在のボタンモード
    Private buttonmode As Integer = BUTTONMODENONE

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' 引数：アプリケーションの実行ファイル名、ルートディレクトリ、アプリケーション名称
        cmdvalue = My.Application.CommandLineArgs
        ' Fewer than three arguments ends the whole process at once through End, before any
        ' setting is read.
        If cmdvalue.Count < 3 Then
            MsgBox(MSGID0004, MsgBoxStyle.SystemModal Or MsgBoxStyle.Critical, Me.Text)
            End
        End If
        GApplicationFileName = cmdvalue(0)
        GApplicationPath = cmdvalue(1)
        GApplicationName = cmdvalue(2)
        WindowTitle = GApplicationName & " " & Me.Text
        Me.Text = WindowTitle

        SetDefaultValue()
        ' SetDefaultValue runs first; a failed ReadBaseINF only shows a notice, and the tool
        ' carries on.
        If Not ReadBaseINF() Then
            MsgBox(MSGID0002, MsgBoxStyle.SystemModal Or MsgBoxStyle.Information, WindowTitle)
        End If
        ' Picks net or shared-folder fetching; the settings dialog can change it later, as the
        ' tests show.
        updatemode = INISettingHash(GDEFAULTCHECKPLACE)
    End Sub

    Private Sub MainForm_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        ' Runs on Shown rather than Load, so the window is on screen while the status strip
        ' reports each step.
        CheckINIInformation()
    End Sub

    '--------------------------------------------------------------------------------
    '　処理名　：更新情報の確認
    '　機能　　：作業領域を作り直し、更新情報ファイルを取得して各ファイルの更新要否を表示する
    '--------------------------------------------------------------------------------
    Public Sub CheckINIInformation()
        Dim infofile As String = WorkDirectoryRootFullPath & SMBFSEP & INISettingHash(GUPDATEINFOFILE)
        Dim updatecount As Integer = 0

        ' Disables both buttons during the check; every path below except the empty-list one sets
        ' a usable mode again.
        SetButtonMode(BUTTONMODENONE)
        LBUpdateFiles.Items.Clear()
        TBUpdateInfo.Text = ""
        ' Cleared together with the list box so index i means the same file in both, which
        ' UpdateFiles relies on.
        FileArrayList.Clear()

        ' 作業領域の作成
        TSSLProcessInfo.Text = MSGIDP005
        ' Leftovers from an earlier check or failed update are removed before the new information
        ' file is written.
        DeleteWorkDirectory()
        CreateFolder(WorkUpdateFileRootFullPath)

        ' 更新情報の取得
        TSSLProcessInfo.Text = MSGIDP001
        ' Lets the status text paint before the download blocks the UI thread.
        My.Application.DoEvents()
        Try
            If updatemode.Equals(UPDATEMODEFROMNET) Then
                ' DefaultWebProxy is process-wide, so it is set or cleared on every net check to
                ' match the current settings.
                If INISettingHash(GPROXYUSE).Equals(GPROXYUSE_ON) Then
                    WebRequest.DefaultWebProxy = New WebProxy(INISettingHash(GPROXYSERVER).ToString & SMBPSEP & INISettingHash(GPROXYPORT).ToString)
                Else
                    WebRequest.DefaultWebProxy = Nothing
                End If
                DownloadFile(INISettingHash(GINTRAINTERNETURL) & SMBUSEP & INISettingHash(GUPDATEINFOFILE), infofile)
            Else
                DownLoadFileShared(INISettingHash(GSHAREDFOLDERPATH) & SMBFSEP & INISettingHash(GUPDATEINFOFILE), infofile)
            End If
            ' A failed download and an unreadable XML file both land in the same Catch.
            document = New XPathDocument(infofile)
            navigator = document.CreateNavigator()
        Catch ex As Exception
            ErrorOccurred(ex)
            ' The message depends on the source; the tests expect MSGID3001 for a bad proxy port
            ' and MSGID3003 for a shared folder without the file.
            MsgBox(IIf(updatemode.Equals(UPDATEMODEFROMNET), MSGID3001, MSGID3003), MsgBoxStyle.SystemModal Or MsgBoxStyle.Exclamation, WindowTitle)
            TSSLProcessInfo.Text = ""
            SetButtonMode(BUTTONMODECHECKUPDATER)
            Exit Sub
        End Try

        ' 更新情報の確認
        TSSLProcessInfo.Text = MSGIDP002
        ' CheckVersion sets IsUpdate, and each row shows the title plus an "update" or "current"
        ' suffix.
        For Each node As XPathNavigator In navigator.Select(NODEFILE)
            Dim fileinfo As New NodeInfo(node)
            fileinfo.CheckVersion()
            FileArrayList.Add(fileinfo)
            LBUpdateFiles.Items.Add(fileinfo.GetFileTitle() & IIf(fileinfo.IsUpdate(), MSGIDU001, MSGIDU003))
            If fileinfo.IsUpdate() Then
                updatecount += 1
            End If
        Next
        TBUpdateInfo.Text = GetUpdateInfo(navigator)
        TSSLProcessInfo.Text = ""

        ' With no entries the window closes; with entries but nothing newer, the action button
        ' becomes Exit.
        If FileArrayList.Count = 0 Then
            MsgBox(MSGID0001, MsgBoxStyle.SystemModal Or MsgBoxStyle.Exclamation, WindowTitle)
            ' 設定画面から呼ばれた場合も、設定画面を閉じた後に終了する
            Me.BeginInvoke(New System.Windows.Forms.MethodInvoker(AddressOf Me.Close))
        ElseIf updatecount = 0 Then
            MsgBox(MSGID5001, MsgBoxStyle.SystemModal Or MsgBoxStyle.Information, WindowTitle)
            SetButtonMode(BUTTONMODENOWPROCESS)
        Else
            SetButtonMode(BUTTONMODEBEGINUPDATE)
        End If
    End Sub

    '--------------------------------------------------------------------------------
    '　処理名　：更新の実行
    '　機能　　：ファイルを取得し、バックアップの上で差し替える。失敗時はバックアップから復元する
    '--------------------------------------------------------------------------------
    Private Sub UpdateFiles()
        Dim fileinfo As NodeInfo
        Dim result As Boolean = True

        ' If KillProcess declines, the method returns and the buttons stay as they were.
        If Not KillProcess() Then
            Exit Sub
        End If
        SetButtonMode(BUTTONMODENONE)
        Try
            TSSLProcessInfo.Text = MSGIDP003
            ' AndAlso skips every later call once one fails, so a failed fetch means nothing is
            ' backed up or copied; all fetches finish before any original is touched.
            For Each fileinfo In FileArrayList
                result = result AndAlso fileinfo.GetUpdateFile(updatemode)
            Next
            TSSLProcessInfo.Text = MSGIDP004
            For Each fileinfo In FileArrayList
                result = result AndAlso fileinfo.BackupApplicationFile()
            Next
            For Each fileinfo In FileArrayList
                result = result AndAlso fileinfo.CopyApplicationFile()
            Next
        Catch ex As Exception
            ErrorOccurred(ex)
            result = False
        End Try

        ' Restore is called for every file, whichever pass failed.
        If Not result Then
            For Each fileinfo In FileArrayList
                fileinfo.RestoreOriginalFiles()
            Next
            TSSLProcessInfo.Text = ""
            MsgBox(MSGID0005, MsgBoxStyle.SystemModal Or MsgBoxStyle.Critical, WindowTitle)
            SetButtonMode(BUTTONMODECHECKUPDATER)
            Exit Sub
        End If

        ' Row i matches FileArrayList(i) because both were filled in one loop in
        ' CheckINIInformation.
        For i As Integer = 0 To FileArrayList.Count - 1
            fileinfo = CType(FileArrayList(i), NodeInfo)
            If fileinfo.IsUpdate() Then
                LBUpdateFiles.Items(i) = fileinfo.GetFileTitle() & MSGIDU002
            End If
        Next
        ' The work directory is removed only on success; after a failure the next check rebuilds
        ' it.
        DeleteWorkDirectory()
        TSSLProcessInfo.Text = ""
        MsgBox(MSGID0003, MsgBoxStyle.SystemModal Or MsgBoxStyle.Information, WindowTitle)
        Me.Close()
    End Sub

    ' ボタンモードに合わせて表示を切り替える
    Private Sub SetButtonMode(ByVal mode As Integer)
        buttonmode = mode
        ' Any mode other than BUTTONMODENONE enables both buttons.
        BTNAction.Enabled = (mode <> BUTTONMODENONE)
        BTNConfig.Enabled = (mode <> BUTTONMODENONE)
        If mode = BUTTONMODECHECKUPDATER Then
            BTNAction.Text = "再確認(&R)"
        ElseIf mode = BUTTONMODEBEGINUPDATE Then
            BTNAction.Text = "更新開始(&U)"
        ElseIf mode = BUTTONMODENOWPROCESS Then
            BTNAction.Text = "終了(&X)"
        Else
            BTNAction.Text = "処理中"
        End If
    End Sub

    Private Sub BTNAction_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTNAction.Click
        ' BUTTONMODENONE falls through with no action.
        If buttonmode = BUTTONMODECHECKUPDATER Then
            CheckINIInformation()
        ElseIf buttonmode = BUTTONMODEBEGINUPDATE Then
            UpdateFiles()
        ElseIf buttonmode = BUTTONMODENOWPROCESS Then
            Me.Close()
        End If
    End Sub

    Private Sub BTNConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTNConfig.Click
        ' Modal; the tests show that OK in this dialog stores the settings and reruns the check.
        DConfig.ShowDialog(Me)
    End Sub

End Class
End Namespace
