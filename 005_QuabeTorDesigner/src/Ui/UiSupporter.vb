' Holds shared theme settings and helpers used across the designer UI. GetBaseControl walks up a
' control's parent chain to find the enclosing BaseControl. LayoutContextMenu parks and restores
' menu item captions according to each item's availability. PerformSyntaxValidation builds a
' syntax check request, sends it to the server under the data lock and a processing status
' context, and then either confirms success or opens a result dialog listing the errors.
Imports QuabeTor.Interop

Namespace Ui
    Friend Class UiSupporter
        Friend Shared Property Theme As Theme = Nothing
        Friend Shared Property ThemeIcon As Icon = Nothing
        Friend Shared Property ThemeImage As Image = Nothing
        Friend Shared Property ThemeSplashFormBackgroundColor As Color = Color.Empty
        Friend Shared Property ThemeSplashFormTextColor As Color = Color.Empty
        Friend Shared Property ThemeAreaBackgroundColor As Color = Color.Empty
        Friend Shared Property ThemeAreaTextColor As Color = Color.Empty

        ''' <summary>
        ''' Returns the control itself if it is already a BaseControl; if no ancestor is a
        ''' BaseControl, the loop runs off the top of the chain and Nothing is returned.
        ''' </summary>
        Friend Shared Function GetBaseControl(ByVal pControl As Control) As BaseControl
            While pControl IsNot Nothing AndAlso Not TypeOf pControl Is BaseControl
                pControl = pControl.Parent
            End While
            Return CType(pControl, BaseControl)
        End Function

        Friend Shared Sub LayoutContextMenu(ByVal pMenu As ContextMenuStrip, ByVal pContext As DpiContext)
            ' Each item is iterated as a ToolStripMenuItem. The caption of a hidden item is moved
            ' into Tag and its Text cleared; once the item is available again, a still-empty Text
            ' is restored from Tag. Items whose Tag is Nothing keep whatever Text they have.
            For Each aMenuItem As ToolStripMenuItem In pMenu.Items
                If aMenuItem.Available = False Then
                    If aMenuItem.Text <> String.Empty Then
                        aMenuItem.Tag = aMenuItem.Text
                        aMenuItem.Text = String.Empty
                    End If
                Else
                    If aMenuItem.Text = String.Empty AndAlso aMenuItem.Tag IsNot Nothing Then
                        aMenuItem.Text = aMenuItem.Tag.ToString
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' A Nothing expression means the modules themselves are checked. That choice only affects
        ''' which success message is shown.
        ''' </summary>
        Friend Shared Sub PerformSyntaxValidation(ByVal pExpression As ExpressionStructure, ByVal pOverrideGlobalModuleId As Guid, ByVal pOverridenGlobalModuleName As String, ByVal pOverridenGlobalModuleCode As String)
            Dim aResponse As ExpressionSyntaxValidationResponse = Nothing
            Dim aRequest As New ExpressionSyntaxValidationRequest
            Dim aLocalModules As New Dictionary(Of Guid, LocalModuleStructure)

            Using New UiProcessingStatusContext
                Using Data.DataContext.CreateLock
                    aRequest.Expression = pExpression
                    ' Open editor copies are indexed by Id so they take the place of the stored
                    ' report modules below; two open modules with the same Id would make
                    ' Dictionary.Add throw.
                    For Each aLocalModule As LocalModuleStructure In Runtime.RuntimeContext.MainForm.ContentEditorHst.GetOpenLocalModules()
                        aLocalModules.Add(aLocalModule.Id, aLocalModule)
                    Next
                    For Each aLocalModule As LocalModuleStructure In Data.DataContext.Report.Modules
                        If aLocalModules.ContainsKey(aLocalModule.Id) Then
                            aRequest.LocalModules.Add(aLocalModules(aLocalModule.Id))
                        Else
                            aRequest.LocalModules.Add(aLocalModule)
                        End If
                    Next
                    ' Guid.Empty means no override. Any other Id adds one global module built from
                    ' the given name and code.
                    If pOverrideGlobalModuleId <> Guid.Empty Then
                        aRequest.GlobalModules.Add(New GlobalModuleStructure)
                        Dim aGlobalModule As GlobalModuleStructure = aRequest.GlobalModules.Last
                        aGlobalModule.Id = pOverrideGlobalModuleId
                        aGlobalModule.Name = pOverridenGlobalModuleName
                        aGlobalModule.Code = pOverridenGlobalModuleCode
                    End If
                    aResponse = Runtime.RuntimeContext.ServerConnector.PerformExpressionSyntaxValidation(aRequest)
                End Using
            End Using

            ' The response is evaluated after both Using blocks have ended, so the message box or
            ' dialog is shown without the data lock held.
            With aResponse
                If .Success Then
                    If pExpression Is Nothing Then
                        MessageBox.Show(Runtime.RuntimeContext.Localize("[@Designer.Phrase.Message.ModuleSyntaxCheckSuccessful.Message@]"), Runtime.RuntimeContext.Localize("[@Designer.Phrase.Message.ModuleSyntaxCheckSuccessful.Title@]"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        MessageBox.Show(Runtime.RuntimeContext.Localize("[@Designer.Phrase.Message.ExpressionSyntaxCheckSuccessful.Message@]"), Runtime.RuntimeContext.Localize("[@Designer.Phrase.Message.ExpressionSyntaxCheckSuccessful.Title@]"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                Else
                    Using aForm As New SyntaxValidationResultForm(.ModulesCode, .ErrorMessages, .ErrorMessageLineNumbers)

                        aForm.ShowDialog()
                    End Using
                End If
            End With
        End Sub
    End Class
End Namespace
