Namespace Ui
''' <summary>
''' Top 0, Center 1 and Bottom 2, the same numbers as Data.VerticalContentAlignment.
''' </summary>
Friend Enum ControlVerticalAlignment As Byte

#Region "Values"

  ''' <summary>
  ''' Top aligned.
  ''' </summary>
  ''' <remarks></remarks>
  Top

  ''' <summary>
  ''' Center aligned.
  ''' </summary>
  ''' <remarks></remarks>
  Center

  ''' <summary>
  ''' Bottom aligned.
  ''' </summary>
  ''' <remarks></remarks>
  Bottom

#End Region

End Enum
End Namespace
