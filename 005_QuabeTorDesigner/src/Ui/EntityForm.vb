' Provides a base modal dialog for editing an entity structure, with subclasses supplying the type
' and the hook methods. ShowDialog either creates a new entity with a fresh Guid or takes a given
' one. It keeps a clone as a snapshot, calls LoadEntityStructure and shows the form over the main
' form. Cancel copies the snapshot back onto the edited entity. Okay, under a data lock, validates
' and saves, then optionally persists a root entity to the server before closing with OK.
Imports QuabeTor.Designer.Connectors

Namespace Ui
Friend Class EntityForm
    Inherits BaseForm

    Protected Overridable ReadOnly Property EntityStructureType() As Type
        Get
            Return Nothing
        End Get
    End Property

    Protected m_Entity As QuabeTor.Interop.EntityStructure = Nothing

    Protected Friend Property Entity() As QuabeTor.Interop.EntityStructure
        Get
            Return Me.m_Entity
        End Get
        Protected Set(ByVal value As QuabeTor.Interop.EntityStructure)
            Me.m_Entity = value
        End Set
    End Property

    Private Property OriginalEntity() As QuabeTor.Interop.EntityStructure = Nothing

    Protected Overridable ReadOnly Property PersistEntity() As Boolean
        Get
            Return False
        End Get
    End Property

    Friend Overloads Function ShowDialog() As DialogResult
        ' EntityStructureType returns Nothing here, so this overload needs a subclass that
        ' overrides it with a creatable type derived from EntityStructure.
        Dim lNewEntity As QuabeTor.Interop.EntityStructure = Activator.CreateInstance(EntityStructureType)
        lNewEntity.Id = Guid.NewGuid()

        Return ShowDialog(lNewEntity)
    End Function

    Friend Overloads Function ShowDialog(ByVal pEntity As QuabeTor.Interop.EntityStructure) As DialogResult
        Me.Entity = pEntity

        ' The snapshot is taken before loading, so Cancel can restore the same object the caller
        ' passed in, since the form edits that reference directly.
        Me.OriginalEntity = Me.Entity.GetClone()

        LoadEntityStructure()

        Return MyBase.ShowDialog(Runtime.RuntimeContext.MainForm)
    End Function

    Friend Overrides Sub Initialize()
        MyBase.Initialize()

        LoadSupportingData()
    End Sub

    Friend Overrides Sub PerformLayouting()
        With CancelBtn
            .Width = DpiContext.Scale(28)
            .Height = DpiContext.Scale(26)
            ' Anchors to the bottom-right corner: at scale 1 with a client width of 400, Left =
            ' 400 - 10 - 28 = 362.
            .Left = Me.ClientRectangle.Width - DpiContext.Scale(10) - .Width
            .Top = Me.ClientRectangle.Height - DpiContext.Scale(10) - .Height
            .Image = DpiContext.Scale(My.Resources.Image_Cancel_016)
        End With

        With OkayBtn
            .Width = CancelBtn.Width
            .Height = CancelBtn.Height
            ' OK shares Cancel's size and top and sits 3 scaled pixels to its left.
            .Left = CancelBtn.Left - DpiContext.Scale(3) - .Width
            .Top = CancelBtn.Top
            .Image = DpiContext.Scale(My.Resources.Image_Okay_016)
        End With
    End Sub

    Protected Overridable Sub LoadSupportingData()
    End Sub

    Protected Overridable Function ValidateFormData() As Boolean
        Return True
    End Function

    Protected Overridable Sub LoadEntityStructure()
    End Sub

    Protected Overridable Sub SaveEntityStructure()
    End Sub

    Private Sub CancelBtn_Click(sender As Object, e As EventArgs) Handles CancelBtn.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel

        If (Me.OriginalEntity IsNot Nothing) Then
            ' Copies values into the existing object rather than replacing the reference, so
            ' holders of that object see the restored state.
            Me.OriginalEntity.CloneTo(Me.Entity)
        End If

        Me.Close()
    End Sub

    Private Sub OkayBtn_Click(sender As Object, e As EventArgs) Handles OkayBtn.Click
        ' The lock spans validation, save and persist. An Exit Sub leaves the Using block, which
        ' releases the lock and keeps the dialog open.
        Using Data.DataContext.CreateLock()
            If (ValidateFormData() = False) Then Exit Sub

            SaveEntityStructure()

            ' Persists only when a subclass opts in and the entity is a root structure.
            If (PersistEntity) AndAlso (TypeOf Entity Is QuabeTor.Interop.RootEntityStructure) Then
                Try
                    Using New UiProcessingStatusContext
                        Runtime.RuntimeContext.ServerConnector.Persist(CType(Entity, QuabeTor.Interop.RootEntityStructure))
                    End Using
                Catch ex As ServerNotificationException
                    ' The dialog stays open, but the entity already holds the changes written by
                    ' SaveEntityStructure.
                    NotificationForm.Show(ex.Notification)
                    Exit Sub
                End Try
            End If

            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End Using
    End Sub

End Class
End Namespace
