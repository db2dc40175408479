' Layout component that holds child components together with its position, offsets, stacking,
' alignment and scrolling settings. Each setting lives in a ComponentScalarProperty owned by this
' container. Changing one during a UI request marks the container as updated, while assigning an
' equal value does nothing. The GetBox overrides pass the current settings to the base class on
' demand. Children are reached through Components, a collection built in the constructor over the
' base class's ChildComponents.
Namespace Ui
	Friend Class Container
		Inherits StyleableControl

		#Region "Private - Members"

		''' <summary>
		''' The defaults are normal position, automatic X and Y, horizontal stacking with zero
		''' spacing, left and top alignment, and automatic scrolling in both directions. The
		''' constructor overwrites only stacking and alignment.
		''' </summary>
		Private ReadOnly m_Position As New ComponentScalarProperty(Of ControlPosition)(
			Me, ControlPosition.Normal
		)
		Private ReadOnly m_X As New ComponentScalarProperty(Of ComponentLength)(
			Me, ComponentLength.FromAutomatic()
		)
		Private ReadOnly m_Y As New ComponentScalarProperty(Of ComponentLength)(
			Me, ComponentLength.FromAutomatic()
		)

		Private ReadOnly m_StackDirection As New ComponentScalarProperty(Of ControlStackDirection)(
			Me, ControlStackDirection.Horizontal
		)
		Private ReadOnly m_StackSpacing As New ComponentScalarProperty(Of Double)(
			Me, 0
		)
		Private ReadOnly m_HorizontalAlignment As New ComponentScalarProperty(Of ControlHorizontalAlignment)(
			Me, ControlHorizontalAlignment.Left
		)
		Private ReadOnly m_VerticalAlignment As New ComponentScalarProperty(Of ControlVerticalAlignment)(
			Me, ControlVerticalAlignment.Top
		)

		Private ReadOnly m_HorizontalScrollingType As New ComponentScalarProperty(Of ControlScrollingType)(
			Me, ControlScrollingType.Automatic
		)
		Private ReadOnly m_VerticalScrollingType As New ComponentScalarProperty(Of ControlScrollingType)(
			Me, ControlScrollingType.Automatic
		)

		Private ReadOnly _Components As ComponentCollection(Of Component)

		#End Region

		#Region "Friend - Properties"

		Friend Property Position As ControlPosition
			Get
				Return Me.m_Position.Value
			End Get
			Set(value As ControlPosition)
				Me.m_Position.Value = value
			End Set
		End Property

		Friend Property X As ComponentLength
			Get
				Return Me.m_X.Value
			End Get
			Set(value As ComponentLength)
				Me.m_X.Value = value
			End Set
		End Property

		Friend Property Y As ComponentLength
			Get
				Return Me.m_Y.Value
			End Get
			Set(value As ComponentLength)
				Me.m_Y.Value = value
			End Set
		End Property

		Friend Property StackDirection As ControlStackDirection
			Get
				Return Me.m_StackDirection.Value
			End Get
			Set(value As ControlStackDirection)
				Me.m_StackDirection.Value = value
			End Set
		End Property

		Friend Property StackSpacing As Double
			Get
				Return Me.m_StackSpacing.Value
			End Get
			Set(value As Double)
				Me.m_StackSpacing.Value = value
			End Set
		End Property

		Friend Property HorizontalAlignment As ControlHorizontalAlignment
			Get
				Return Me.m_HorizontalAlignment.Value
			End Get
			Set(value As ControlHorizontalAlignment)
				Me.m_HorizontalAlignment.Value = value
			End Set
		End Property

		Friend Property VerticalAlignment As ControlVerticalAlignment
			Get
				Return Me.m_VerticalAlignment.Value
			End Get
			Set(value As ControlVerticalAlignment)
				Me.m_VerticalAlignment.Value = value
			End Set
		End Property

		Friend Property HorizontalScrollingType As ControlScrollingType
			Get
				Return Me.m_HorizontalScrollingType.Value
			End Get
			Set
				' This Set block has no declared parameter, so Value here is the implicit setter
				' argument, not a member of this class. The same applies to VerticalScrollingType
				' below.
				Me.m_HorizontalScrollingType.Value = Value
			End Set
		End Property

		Friend Property VerticalScrollingType As ControlScrollingType
			Get
				Return Me.m_VerticalScrollingType.Value
			End Get
			Set
				Me.m_VerticalScrollingType.Value = Value
			End Set
		End Property

		Friend ReadOnly Property Components As ComponentCollection(Of Component)
			Get
				Return Me._Components
			End Get
		End Property

		#End Region

		#Region "(Constructors)"

		Friend Sub New(pWidth As ComponentLength, pHeight As ComponentLength, pStackDirection As ControlStackDirection, pStackSpacing As Double, pHorizontalAlignment As ControlHorizontalAlignment, pVerticalAlignment As ControlVerticalAlignment)
			MyBase.New
			' Components is created right after the base constructor, so it already exists when
			' callers add children after construction.
			Me._Components = New ComponentCollection(Of Component)(Me.ChildComponents)

			' Width and Height are inherited from the base class. The other four arguments go
			' through this class's properties, so during a UI request each one that differs from
			' its default marks the container as updated. Position, X, Y and scrolling keep their
			' field defaults.
			Me.Width = pWidth
			Me.Height = pHeight
			Me.StackDirection = pStackDirection
			Me.StackSpacing = pStackSpacing
			Me.HorizontalAlignment = pHorizontalAlignment
			Me.VerticalAlignment = pVerticalAlignment
		End Sub

		#End Region

		#Region "(Methods)"

		''' <summary>
		''' Each GetBox override returns the live property, so the base class sees later changes on
		''' its next call rather than a snapshot from construction.
		''' </summary>
		Protected Overrides Function GetBoxPosition() As ControlPosition
			Return Me.Position
		End Function

		Protected Overrides Function GetBoxX() As ComponentLength
			Return Me.X
		End Function

		Protected Overrides Function GetBoxY() As ComponentLength
			Return Me.Y
		End Function

		''' <summary>
		''' Unlike its siblings, this override is Friend rather than Protected, so code outside the
		''' class hierarchy can also read the stack direction through it.
		''' </summary>
		Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
			Return Me.StackDirection
		End Function

		Protected Overrides Function GetBoxStackSpacing() As Double
			Return Me.StackSpacing
		End Function

		Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
			Return Me.HorizontalAlignment
		End Function

		Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
			Return Me.VerticalAlignment
		End Function

		Protected Overrides Function GetBoxHorizontalScrollingType() As ControlScrollingType
			Return Me.HorizontalScrollingType
		End Function

		Protected Overrides Function GetBoxVerticalScrollingType() As ControlScrollingType
			Return Me.VerticalScrollingType
		End Function

		#End Region

	End Class

End Namespace
