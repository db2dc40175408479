' Common base of the entity editors. It fixes a vertical box layout with spacing 10, keeps a
' vertical scrolling setting that defaults to Automatic, and declares the two transfers between
' the entity and the interface.
Namespace Ui
   Friend MustInherit Class EntityEditorBase
      Inherits SizableControl

#Region "Fields"

      Private ReadOnly m_VerticalScrollingType As ComponentScalarProperty(Of ControlScrollingType)

#End Region

#Region "Properties"

      Friend Property VerticalScrollingType As ControlScrollingType
         Get
            Return m_VerticalScrollingType.Value
         End Get
         Set
            m_VerticalScrollingType.Value = Value
         End Set
      End Property

#End Region

#Region "Methods"

      Protected MustOverride Sub LoadEntityIntoUserInterface()
      Protected MustOverride Sub WriteEntityFromUserInterface()

      Protected Sub New()

         Me.m_VerticalScrollingType = New ComponentScalarProperty(Of ControlScrollingType)(Me, ControlScrollingType.Automatic)

      End Sub

      ''' <summary>
      ''' Runs the LoadSupportingData hook, which does nothing unless a derived class overrides it.
      ''' </summary>
      Protected Overridable Sub Initialize()

         'Load any supporting data to initialize dropdown lists
         Me.LoadSupportingData()

      End Sub

      Friend Overrides Function GetBoxStackDirection() As ControlStackDirection

         Return ControlStackDirection.Vertical

      End Function

      Protected Overrides Function GetBoxStackSpacing() As Double

         Return 10

      End Function

      ''' <summary>
      ''' The box layout reads its scrolling from VerticalScrollingType, so changing that property
      ''' changes how the editor scrolls.
      ''' </summary>
      Protected Overrides Function GetBoxVerticalScrollingType() As ControlScrollingType

         Return Me.VerticalScrollingType

      End Function

      Protected Overridable Sub LoadSupportingData()
      End Sub

#End Region

   End Class
End Namespace
