' Holds an ordered, observable list of CSS style properties and renders it as one declaration
' string. The constructors seed the list from parameter arrays and existing collections in the
' order given, so entries added later can override earlier ones. ToCssDeclaration reduces the list
' to one property per runtime type, keeping the last instance of each type at the position where
' it last occurs.
Imports System.Text
Imports QuabeTor.Server.Collections

Namespace Web

    Friend Class CssStylePropertyCollection
        Inherits ObservableList(Of CssStyleProperty)

#Region "Constructors"
        ''' <summary>
        ''' Creates a new CSS style collection for the given CSS style properties.
        ''' </summary>
        ''' <param name="pProperties">The properties.</param>
        Friend Sub New(ByVal ParamArray pProperties() As CssStyleProperty)
            MyBase.New()
            MyBase.AddRange(pProperties)
        End Sub ' New
        ''' <summary>
        ''' Copied entries are added before the extra properties, so an extra property of the same
        ''' type replaces the copied one in ToCssDeclaration.
        ''' </summary>
        Friend Sub New(ByVal pCollection As CssStylePropertyCollection, ByVal ParamArray pProperties() As CssStyleProperty)
            MyBase.New()
            MyBase.AddRange(pCollection)
            MyBase.AddRange(pProperties)
        End Sub ' New
        Friend Sub New(ByVal pCollection1 As CssStylePropertyCollection, ByVal pCollection2 As ObservableList(Of CssStyleProperty))
            MyBase.New()
            MyBase.AddRange(pCollection1)
            MyBase.AddRange(pCollection2)
        End Sub ' New
#End Region

#Region "Friend methods"
        ''' <summary>
        ''' Gets the full CSS declaration of this style.
        ''' </summary>
        ''' <returns>The full CSS declaration.</returns>
        Friend Function ToCssDeclaration() As String
            Dim lCurrentKey As Type = Nothing
            Dim lKeys As New List(Of Type)
            Dim lProperties As New Dictionary(Of Type, CssStyleProperty)
            For Each lProperty As CssStyleProperty In Me
                lCurrentKey = lProperty.GetType
                ' A repeated type is removed from both the key list and the dictionary before
                ' being added again, which moves it to the end and keeps only the newest instance.
                ' For example, Top(1px), Cursor, Top(5px) gives Cursor followed by Top(5px).
                If lKeys.Contains(lCurrentKey) Then
                    lKeys.Remove(lCurrentKey)
                    lProperties.Remove(lCurrentKey)
                End If
                lKeys.Add(lCurrentKey)
                lProperties.Add(lCurrentKey, lProperty)
            Next
            Dim lBuilder As New StringBuilder
            For Each lKey As Type In lKeys
                ' No separator is added here; the output is the plain concatenation of each
                ' property's own declaration.
                lBuilder.Append(lProperties(lKey).ToCssDeclaration)
            Next
            Return lBuilder.ToString
        End Function ' ToCssDeclaration
#End Region

    End Class 'CssStylePropertyCollection

End Namespace
