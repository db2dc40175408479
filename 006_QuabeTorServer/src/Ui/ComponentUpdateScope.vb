Namespace Ui
''' <summary>
''' Integer-backed. InnerHtml is 0, so an unset scope leaves the element's own tag and attributes
''' untouched.
''' </summary>
Friend Enum ComponentUpdateScope

#Region "Values"

  ''' <summary>
  ''' Only inner html (content) of the html element will be updated.
  ''' </summary>
  ''' <remarks></remarks>
  InnerHtml

  ''' <summary>
  ''' Entire html element including the actual tag with its attributes will be updated.
  ''' </summary>
  ''' <remarks></remarks>
  OuterHtml

#End Region

End Enum
End Namespace
