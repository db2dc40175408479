Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports QuabeTor.Server.Compilers
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Services
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Web

Namespace Ui

''' <summary>
''' Contains functionality to help building the user interface.
''' </summary>
Friend Class UiSupporter

  ''' <summary>
  ''' Creates a sheet of the specified type with the specified constructor parameters.
  ''' </summary>
  ''' <returns>The created sheet.</returns>
  Friend Shared Function CreateSheet(pType As Type, ParamArray pParameters() As Object) As Sheet
    ' Only non-public instance constructors are searched, so a sheet type with only public
    ' constructors fails with MissingMethodException. A type that is not a Sheet fails the
    ' DirectCast.
    Return DirectCast(Activator.CreateInstance(pType, System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance, Nothing, pParameters, Globalization.CultureInfo.CurrentCulture), Sheet)
  End Function

  ''' <summary>
  ''' Gets a list of all theme names.
  ''' </summary>
  ''' <returns>The list of theme names.</returns>
  Friend Shared Function GetThemeNames() As IEnumerable(Of String)
    Dim lUnsortedThemeNames As New List(Of String)
    Dim lThemeNames As New List(Of String)

    For Each lFile As String In Directory.GetFiles($"{RuntimeContext.DataDirectoryPath}\Ui\Themes", "*.xml")
      ' Default is left out here and inserted once at the front below, so it is never sorted among
      ' the other themes.
      If Not lFile.ToLower.EndsWith("\default.xml") Then
        lUnsortedThemeNames.Add(IoSupporter.GetFileNameWithoutExtension(lFile))
      End If
    Next

    ' Names are the file names without extension, which is exactly what GetTheme and
    ' GetThemeContent expect as pName.
    lThemeNames.AddRange(lUnsortedThemeNames.Select(Function(qThemeName As String) qThemeName).OrderBy(Function(qThemeName As String) qThemeName))
    ' "Default" is always first, even if Default.xml is missing from the folder.
    lThemeNames.Insert(0, "Default")
    Return lThemeNames
  End Function

  ''' <summary>
  ''' Gets a theme by its name.
  ''' </summary>
  ''' <param name="pName">The name of the theme to get.</param>
  ''' <returns>The instance of the theme with the specified name.</returns>
  Friend Shared Function GetTheme(pName As String) As Theme
    ' An unknown name falls back to Default.xml, so Default.xml has to exist for this fallback to
    ' work.
    If (File.Exists($"{RuntimeContext.DataDirectoryPath}\Ui\Themes\{pName}.xml")) Then
      Return New Theme($"{RuntimeContext.DataDirectoryPath}\Ui\Themes\{pName}.xml")
    Else
      Return New Theme($"{RuntimeContext.DataDirectoryPath}\Ui\Themes\Default.xml")
    End If
  End Function

  ''' <summary>
  ''' Gets the content of a theme by its name.
  ''' </summary>
  ''' <param name="pName">The name of the theme to get the content of.</param>
  ''' <returns>The theme content or the content of the Default theme</returns>
  Friend Shared Function GetThemeContent(pName As String) As String
    ' Uses the same fallback rule as GetTheme so the content and the loaded theme always agree.
    If (File.Exists($"{RuntimeContext.DataDirectoryPath}\Ui\Themes\{pName}.xml")) Then
      Return File.ReadAllText($"{RuntimeContext.DataDirectoryPath}\Ui\Themes\{pName}.xml")
    Else
      Return File.ReadAllText($"{RuntimeContext.DataDirectoryPath}\Ui\Themes\Default.xml")
    End If
  End Function

  ''' <summary>
  ''' Gets the CSS style properties for the specified width of a component.
  ''' </summary>
  ''' <param name="pWidth">The width property to get the CSS style properties for.</param>
  ''' <returns>The CSS style properties to apply to the component.</returns>
  Friend Shared Function GetComponentWidthCssStyleProperties(pComponent As Component, pWidth As ComponentLength) As CssStylePropertyCollection
    Dim lStyleProperties As New CssStylePropertyCollection
    Dim lParentStackDirection As ControlStackDirection = If(pComponent.Parent Is Nothing, ControlStackDirection.None, pComponent.Parent.GetBoxStackDirection())
    ' A component without a parent is treated as sitting in a non-stacked parent with a relative
    ' width, so a percentage becomes a plain CSS width.
    Dim lParentWidthType As ComponentLengthType = If(pComponent.Parent Is Nothing, ComponentLengthType.Relative, pComponent.Parent.GetBoxWidth.Type)

    ' In a vertical or unstacked parent, width is the cross axis and maps to CSS width. In a
    ' horizontal stack it is the main axis and maps to flex properties.
    Select Case lParentStackDirection
      Case ControlStackDirection.Vertical, ControlStackDirection.None
        Select Case pWidth.Type
          Case ComponentLengthType.Automatic
            lStyleProperties.Add(CssStyleWidthProperty.FromAuto)
          Case ComponentLengthType.Absolute
            lStyleProperties.Add(CssStyleWidthProperty.FromPixels(pWidth.Value))
          Case ComponentLengthType.Relative
            Select Case lParentWidthType
              Case ComponentLengthType.Automatic
                ' An automatic-width parent gives a percentage nothing fixed to resolve against.
                ' Only 100% is supported, and it is expressed as align-self: stretch.
                If (pWidth.Value <> 100) Then
                  Throw New Exception("Relative widths other than 100% of children of parents who have an automatic width are not supported.")
                End If
                lStyleProperties.Add(CssStyleAlignSelfProperty.FromStretch)
              Case Else
                lStyleProperties.Add(CssStyleWidthProperty.FromPercentage(pWidth.Value))
            End Select
        End Select
      Case ControlStackDirection.Horizontal
        Select Case pWidth.Type
          Case ComponentLengthType.Automatic
            lStyleProperties.Add(CssStyleFlexBasisProperty.FromAuto)
            lStyleProperties.Add(CssStyleFlexGrowProperty.FromNone)
            lStyleProperties.Add(CssStyleFlexShrinkProperty.FromNone)
          Case ComponentLengthType.Absolute
            ' A fixed width neither grows nor shrinks, and min-width holds it at the pixel value.
            lStyleProperties.Add(CssStyleFlexBasisProperty.FromPixels(pWidth.Value))
            lStyleProperties.Add(CssStyleFlexGrowProperty.FromNone)
            lStyleProperties.Add(CssStyleFlexShrinkProperty.FromNone)
            lStyleProperties.Add(CssStyleMinWidthProperty.FromPixels(pWidth.Value))
          Case ComponentLengthType.Relative
            ' With a basis of 0, grow splits the free space in proportion to the values. Siblings
            ' of 1 and 3 get 25% and 75%. Fixed-width siblings are subtracted first: in a 500px
            ' row with a 100px sibling, two 50% siblings get 200px each.
            lStyleProperties.Add(CssStyleFlexBasisProperty.FromZero)
            lStyleProperties.Add(CssStyleFlexGrowProperty.FromValue(pWidth.Value))
            lStyleProperties.Add(CssStyleFlexShrinkProperty.FromValue(pWidth.Value))
        End Select
    End Select

    Return lStyleProperties
  End Function

  ''' <summary>
  ''' Gets the CSS style properties for the specified height of a component.
  ''' </summary>
  ''' <param name="pHeight">The height to get the CSS style properties for.</param>
  ''' <returns>The CSS style properties to apply to the component.</returns>
  Friend Shared Function GetComponentHeightCssStyleProperties(pComponent As Component, pHeight As ComponentLength) As CssStylePropertyCollection
    Dim lStyleProperties As New CssStylePropertyCollection
    Dim lParentStackDirection As ControlStackDirection = If(pComponent.Parent Is Nothing, ControlStackDirection.None, pComponent.Parent.GetBoxStackDirection())
    ' A component without a parent is treated as sitting in a non-stacked parent with a relative
    ' height.
    Dim lParentHeightType As ComponentLengthType = If(pComponent.Parent Is Nothing, ComponentLengthType.Relative, pComponent.Parent.GetBoxHeight.Type)

    Select Case lParentStackDirection
      ' In a horizontal or unstacked parent, height is the cross axis. In a vertical stack it is
      ' the main axis and maps to flex properties.
      Case ControlStackDirection.None, ControlStackDirection.Horizontal
        Select Case pHeight.Type
          Case ComponentLengthType.Automatic
            lStyleProperties.Add(CssStyleHeightProperty.FromAuto)
          Case ComponentLengthType.Absolute
            lStyleProperties.Add(CssStyleHeightProperty.FromPixels(pHeight.Value))
          Case ComponentLengthType.Relative
            Select Case lParentHeightType
              Case ComponentLengthType.Automatic
                ' Only 100% is supported under an automatic-height parent, expressed as
                ' align-self: stretch.
                If (pHeight.Value <> 100) Then
                  Throw New Exception("Relative heights other than 100% of children of parents who have an automatic height are not supported.")
                End If
                lStyleProperties.Add(CssStyleAlignSelfProperty.FromStretch)
              Case Else
                lStyleProperties.Add(CssStyleHeightProperty.FromPercentage(pHeight.Value))
            End Select
        End Select
      Case ControlStackDirection.Vertical
        Select Case pHeight.Type
          Case ComponentLengthType.Automatic
            lStyleProperties.Add(CssStyleFlexBasisProperty.FromAuto)
            lStyleProperties.Add(CssStyleFlexGrowProperty.FromNone)
            lStyleProperties.Add(CssStyleFlexShrinkProperty.FromNone)
          Case ComponentLengthType.Absolute
            lStyleProperties.Add(CssStyleFlexBasisProperty.FromPixels(pHeight.Value))
            lStyleProperties.Add(CssStyleFlexGrowProperty.FromNone)
            lStyleProperties.Add(CssStyleFlexShrinkProperty.FromNone)
          Case ComponentLengthType.Relative
            ' Same proportional split as for widths, along the vertical axis.
            lStyleProperties.Add(CssStyleFlexBasisProperty.FromZero)
            lStyleProperties.Add(CssStyleFlexGrowProperty.FromValue(pHeight.Value))
            lStyleProperties.Add(CssStyleFlexShrinkProperty.FromValue(pHeight.Value))
        End Select
    End Select

    Return lStyleProperties
  End Function

  ''' <summary>
  ''' Gets the CSS style property value for the specified way of positioning.
  ''' </summary>
  ''' <param name="pPosition">The way of positioning.</param>
  ''' <returns>The CSS style property value.</returns>
  Friend Shared Function GetPositionCssStyleProperty(pPosition As ControlPosition) As CssStylePositionProperty
    Select Case pPosition
      ' Normal positioning corresponds to CSS static. Any other enum value throws.
      Case ControlPosition.Normal
        Return CssStylePositionProperty.FromStatic
      Case ControlPosition.Absolute
        Return CssStylePositionProperty.FromAbsolute
      Case ControlPosition.Relative
        Return CssStylePositionProperty.FromRelative
      Case Else
        Throw New Exception($"The component position '{pPosition.ToString}' cannot be converted to a CSS style property.")
    End Select
  End Function

  ''' <summary>
  ''' Focuses the first input within the specified input field.
  ''' </summary>
  ''' <param name="pField">The field containing the input.</param>
  Friend Shared Sub FocusInputField(pField As InputField)
    ' Focuses the first Input in the order GetAllChildComponents returns. When the field has no
    ' Input, FocusInputId is left unchanged.
    For Each lComponent As Component In pField.GetAllChildComponents
      If (TypeOf lComponent Is Input) Then
        UiServiceRequestContext.FocusInputId = lComponent.Id
        Return
      End If
    Next
  End Sub

  ''' <summary>
  ''' Deletes the specified entity.
  ''' </summary>
  ''' <param name="pEntity">The entity to delete.</param>
  ''' <param name="pCallback">The callback to call after deleting the entity.</param>
  ''' <exception cref="ArgumentException">An error occurred while deleting the specified entity.</exception>
  Friend Shared Sub DeleteEntity(pEntity As Entity, pCallback As System.Action)
    Dim lNotification As Notification = Nothing

    ' Named entities get a confirmation that shows the item's name.
    If (TypeOf pEntity Is IHaveAName) Then
      lNotification = Notification.CreateReallyDeleteThisNamedItemUiNotification(DirectCast(pEntity, IHaveAName).Name)
    Else
      lNotification = Notification.CreateReallyDeleteThisItemUiNotification()
    End If

    ' Deletion happens only inside the dialog's result callback. Cancelling deletes nothing and
    ' never calls pCallback.
    UiServiceRequestContext.Page.DisplayNotificationDialog(New NotificationDialog(lNotification,
                                                                                  Sub(pResult As NotificationDialog.NotificationDialogResult)
                                                                                    Dim lResult As RepositoryOperationResult = Nothing

                                                                                    If Not pResult.HasBeenCancelled Then
                                                                                      lResult = pEntity.Delete
                                                                                      If lResult.Success Then
                                                                                        ' pCallback runs only after a successful delete. On
                                                                                        ' failure the repository's notification is shown
                                                                                        ' instead.
                                                                                        pCallback.Invoke
                                                                                      Else
                                                                                        UiServiceRequestContext.Page.DisplayNotificationDialog(New NotificationDialog(lResult.GetNotification()))
                                                                                      End If
                                                                                    End If
                                                                                  End Sub))
  End Sub

  ''' <summary>
  ''' Persists the specified entity.
  ''' </summary>
  ''' <param name="pEntity">The entity to persist.</param>
  ''' <returns>Bool indicating if the entity has been persisted successfully.</returns>
  Friend Shared Function PersistEntity(pEntity As Entity) As Boolean
    Dim lResult As RepositoryOperationResult = Nothing

    ' A failure is already shown to the user here, so callers only act on the returned Boolean.
    lResult = pEntity.Persist
    If (lResult.Success) Then
      Return True
    Else
      UiServiceRequestContext.Page.DisplayNotificationDialog(New NotificationDialog(lResult.GetNotification()))
      Return False
    End If
  End Function

  ''' <summary>
  ''' Validates the specified entity.
  ''' </summary>
  ''' <param name="pEntity">The entity to validate.</param>
  ''' <returns>Bool indicating if the entity is valid.</returns>
  Friend Shared Function ValidateEntity(pEntity As Entity) As Boolean
    Dim lResult As EntityValidationResult = Nothing

    lResult = pEntity.Validate
    If (lResult.Success) Then
      Return True
    Else
      ' Unlike PersistEntity, the entity itself is passed to the dialog along with the
      ' notification.
      UiServiceRequestContext.Page.DisplayNotificationDialog(New NotificationDialog(lResult.GetNotification(), pEntity, Nothing))
      Return False
    End If
  End Function

  ''' <summary>
  ''' Performs a syntax validation.
  ''' </summary>
  ''' <param name="pExpression">The expression to validate or NULL to validate a whole module.</param>
  ''' <param name="pCustomGlobalModule">The custom global module to consider during validation or NULL to not consider a custom global module.</param>
  ''' <exception cref="ExpressionCompilerException">An error occurred in the syntax.</exception>
  ''' <exception cref="Exception">Another error occurred.</exception>
  Friend Shared Sub PerformSyntaxValidation(pExpression As Expression, pCustomGlobalModule As GlobalModule)
    ' Without a custom module the compiler gets an empty list, not Nothing.
    Dim lCustomGlobalModules As New List(Of GlobalModule)

    Try
      If (pCustomGlobalModule IsNot Nothing) Then
        lCustomGlobalModules.Add(pCustomGlobalModule)
      End If

      ExpressionCompiler.ValidateSyntax(pExpression, Nothing, lCustomGlobalModules)

      ' Nothing means the whole module was validated, which selects the module message instead of
      ' the expression message.
      If (pExpression Is Nothing) Then
        UiServiceRequestContext.Page.DisplayNotificationDialog(New NotificationDialog(New Notification(Notification.NotificationType.Information,
                                                                                                       New LocalizableString("[@Core.Ui.ExpressionSyntaxValidationResultSheet.Notification.GlobalModuleSyntaxValid.Title@]"),
                                                                                                       New LocalizableString("[@Core.Ui.ExpressionSyntaxValidationResultSheet.Notification.GlobalModuleSyntaxValid.Message@]"))))
      Else
        UiServiceRequestContext.Page.DisplayNotificationDialog(New NotificationDialog(New Notification(Notification.NotificationType.Information,
                                                                                                       New LocalizableString("[@Core.Ui.ExpressionSyntaxValidationResultSheet.Notification.ExpressionSyntaxValid.Title@]"),
                                                                                                       New LocalizableString("[@Core.Ui.ExpressionSyntaxValidationResultSheet.Notification.ExpressionSyntaxValid.Message@]"))))
      End If
    Catch e As ExpressionCompilerException
      ' Syntax errors are shown in a result window and not rethrown. This catch has to stay ahead
      ' of the general one, or that one would take them.
      UiServiceRequestContext.Page.DisplayWindow(New Window(New ExpressionSyntaxValidationResultSheet(e)))
    Catch e As Exception
      ' Any other failure is shown as a general error dialog and not rethrown.
      UiServiceRequestContext.Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateGeneralExceptionNotification(e)))
    End Try
  End Sub
End Class

End Namespace
