' Supplies one setup-wizard step that collects a text value: saving checks it, and only on success
' stores it and moves on, while going back returns to the first tile. The overrides tell the host
' form which navigation buttons to show and what title to display.
Option Explicit On
Option Strict On

Partial Class TextInputForm

    Friend Overrides Sub LoadSettings()
    End Sub

    Friend Overrides Sub SaveSettings()
        Dim isValid As Boolean = False
        ' Any exception from loading or checking counts as invalid, so bad input shows the message
        ' instead of escaping the handler.
        Try
            isValid = LicenseInfo.TryLoad(InputBox.Text).IsValid()
        Catch ex As Exception
            isValid = False
        End Try
        If isValid = False Then
            MessageBox.Show("请按以下提示输入合法的密码。" + vbNewLine + vbNewLine +
                            "密码只能由半角大小写字母和数字组成，长度需大于等于一位，且小于等于二十位，" +
                            "其中包含的大写字母、小写字母、数字种类需要大于等于两种。" + vbNewLine + vbNewLine +
                            "例如：""Abc123"" 和 ""Abc""是合法密码，而 ""ABC"" 和""123456"" 不合法。",
                            "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        '输入合法，更新安装信息
        SetupState.ValidationTarget = InputBox.Text
        RaiseCompleted(SetupForm.Instance.MenuTileSix)
    End Sub

    Friend Overrides Sub GoBack()
        RaiseCompleted(SetupForm.Instance.MenuTileOne)
    End Sub

    Friend Overrides Function ShowsBackButton() As Boolean

        '设置是否显示“上一步”按钮

        Return True
    End Function

    Friend Overrides Function ShowsSaveButton() As Boolean

        '设置是否显示“下一步”按钮

        Return True
    End Function

    Friend Overrides Function GetFormTitle() As String
        Return "输入密码400"
    End Function

End Class
