' Dialog for editing update-source settings held in the shared INISettingHash. On load it copies
' the hash into the controls; OK validates the chosen source, writes every field back, sets
' updatemode and asks MainForm to recheck the settings. Cancel closes without writing anything.
Namespace UpdateTool
Public Class DConfig
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        ' Each source is checked only for its own required fields, and a failed check exits before
        ' any hash entry is changed.
        If RBDefaultInternet.Checked Then
            If Trim(TBInterIntraURL.Text).Length = 0 Then
                MsgBox(MSGID2001, MsgBoxStyle.SystemModal Or MsgBoxStyle.Information, WindowTitle)
                Exit Sub
            Else
                If CBInternetProxy.Checked Then
                    ' Or evaluates both sides, so a blank server or a blank port alone blocks
                    ' saving.
                    If Trim(TBProxyServer.Text).Length = 0 Or Trim(TBProxyPort.Text).Length = 0 Then
                        MsgBox(MSGID2002, MsgBoxStyle.SystemModal Or MsgBoxStyle.Information, WindowTitle)
                        Exit Sub
                    End If
                End If
            End If
        ElseIf RBDefaultSharedFolder.Checked Then
            If Trim(TBSharedFolder.Text).Length = 0 Then
                MsgBox(MSGID2003, MsgBoxStyle.SystemModal Or MsgBoxStyle.Information, WindowTitle)
                Exit Sub
            End If
        End If

        ' If neither radio button is checked the place becomes an empty string. Fields of the
        ' unselected source are saved too.
        INISettingHash(GDEFAULTCHECKPLACE) = IIf(RBDefaultInternet.Checked, GDEFAULTPLACE_INTRAINTERNET, IIf(RBDefaultSharedFolder.Checked, GDEFAULTPLACE_SHAREDFOLDER, ""))
        INISettingHash(GINTRAINTERNETURL) = TBInterIntraURL.Text
        INISettingHash(GPROXYUSE) = IIf(CBInternetProxy.Checked, GPROXYUSE_ON, GPROXYUSE_OFF)
        INISettingHash(GPROXYSERVER) = TBProxyServer.Text
        INISettingHash(GPROXYPORT) = TBProxyPort.Text
        INISettingHash(GSHAREDFOLDERPATH) = TBSharedFolder.Text

        ' updatemode is read after the hash is written, so CheckINIInformation sees the new
        ' choice.
        updatemode = INISettingHash(GDEFAULTCHECKPLACE)

        MainForm.CheckINIInformation()

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub DConfig_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = WindowTitle

        ' Any stored value other than the intranet/internet constant, including empty, selects the
        ' shared folder.
        If INISettingHash(GDEFAULTCHECKPLACE).ToString.Equals(GDEFAULTPLACE_INTRAINTERNET) Then
            RBDefaultInternet.Checked = True
        Else
            RBDefaultSharedFolder.Checked = True
        End If

        TBInterIntraURL.Text = INISettingHash(GINTRAINTERNETURL).ToString
        ' The checkbox is only ever set here, never cleared.
        If INISettingHash(GPROXYUSE).ToString.Equals(GPROXYUSE_ON) Then
            CBInternetProxy.Checked = True
        End If
        TBProxyServer.Text = INISettingHash(GPROXYSERVER).ToString
        TBProxyPort.Text = INISettingHash(GPROXYPORT).ToString
        TBSharedFolder.Text = INISettingHash(GSHAREDFOLDERPATH).ToString

    End Sub

End Class
End Namespace
