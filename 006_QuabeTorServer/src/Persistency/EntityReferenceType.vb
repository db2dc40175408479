' Reference kinds in one Byte: Root is 0 and so the default, Component is 1.
Namespace Persistency
Friend Enum EntityReferenceType As Byte

#Region "Values"

  Root

  Component

#End Region

End Enum
End Namespace
