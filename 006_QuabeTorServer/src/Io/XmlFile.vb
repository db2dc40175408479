Imports System.Text
Imports System.Text.RegularExpressions
Imports QuabeTor.Server.Text

Namespace Io
  ''' <summary>
  ''' Allows to load, manipulate and save an XML file.
  ''' </summary>
  Friend Class XmlFile

#Region " Instance "

#Region " Declarations "

    ''' <summary>
    ''' The XML is held as plain text and is not parsed. All positions below are character indices
    ''' into this text.
    ''' </summary>
    Private Property XmlCode As StringBuilder = Nothing

#End Region

#Region " Constructors "

    Friend Sub New()
      MyBase.New()
      Me.XmlCode = New StringBuilder()
    End Sub

    Friend Sub New(pFilePath As String)
      MyBase.New()
      Me.XmlCode = New StringBuilder(System.IO.File.ReadAllText(pFilePath))
    End Sub

    ''' <summary>
    ''' Note this constructor expects text content encoded using UTF8.
    ''' For content encoded in other formats, we can add support in a future.
    ''' </summary>
    ''' <param name="pContent">The content to place in this object.</param>
    ''' <remarks></remarks>
    Friend Sub New(pContent As Byte())
      MyBase.New()
      ' A UTF-8 byte order mark decodes to a leading U+FEFF character, which counts in every
      ' index.
      Me.XmlCode = New StringBuilder(Encoding.UTF8.GetString(pContent))
    End Sub

#End Region

#Region " Methods "

    Friend Function GetContent() As Byte()
      ' Encoding.UTF8.GetBytes writes no byte order mark.
      Return Encoding.UTF8.GetBytes(Me.XmlCode.ToString())
    End Function

    Friend Shared Function GetSupportedOutputFileTypes() As FileType()
      Dim types As New List(Of FileType)

      types.Add(FileType.XmlFile)

      Return types.ToArray()
    End Function

    Friend Function FindContent(pPattern As String) As IEnumerable(Of XmlPortion)
      Dim output As New List(Of XmlPortion)

      For Each match In RegularExpressionSupporter.GetAllMatches(pPattern, Me.XmlCode.ToString())
        ' EndIndex is inclusive: a 3-character match at index 10 gives 10..12.
        output.Add(New XmlPortion(match.Index, match.Index + match.Length - 1, match.Value))
      Next

      Return output
    End Function

    Friend Sub SetContent(pPortion As XmlPortion, pContent As String)
      Me.SetContent(pPortion.StartIndex, pPortion.EndIndex, pContent)
    End Sub

    ''' <summary>
    ''' Both indices are inclusive: on "&lt;a&gt;x&lt;/a&gt;", SetContent(3, 3, "yy") gives
    ''' "&lt;a&gt;yy&lt;/a&gt;". When the new content changes the length, portions found earlier
    ''' that lie past this point are off by the difference and must be searched again.
    ''' </summary>
    Friend Sub SetContent(pStartIndex As Integer, pEndIndex As Integer, pContent As String)
      Dim code As String = String.Empty
      'Form new code
      code = Me.XmlCode.ToString().Substring(0, pStartIndex) & pContent & Me.XmlCode.ToString().Substring(pEndIndex + 1)
      'Replace the XML code with this new code
      Me.XmlCode.Clear()
      Me.XmlCode.Append(code)
    End Sub

    ''' <summary>
    ''' Gets the current XML code as a String containing the code.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetXmlCode() As String
      Return Me.XmlCode.ToString()
    End Function

    ''' <summary>
    ''' Gets a portio of the XML code as a String within the StartIndex
    ''' and EndIndex (inclusive).
    ''' </summary>
    ''' <param name="pStartIndex">The start index of the code to get.</param>
    ''' <param name="pEndIndex">The end index of the code to get.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetXmlCode(pStartIndex As Integer, pEndIndex As Integer) As String
      ' The range is inclusive: (3, 5) returns 3 characters.
      Return Me.XmlCode.ToString().Substring(pStartIndex, pEndIndex - pStartIndex + 1)
    End Function

    ''' <summary>
    ''' Sets the XML code in the class with the code provided.
    ''' NOTE This code will replace the XML code that is current in the object!
    ''' </summary>
    ''' <param name="pCode"></param>
    ''' <remarks></remarks>
    Friend Sub SetXmlCode(pCode As String)
      Me.XmlCode = New StringBuilder(pCode)
    End Sub

#End Region

#Region " XmlPortion "

    Friend Class XmlPortion

#Region " Declarations "

      Friend ReadOnly Property StartIndex As Integer = Integer.MinValue
      Friend ReadOnly Property EndIndex As Integer = Integer.MinValue
      Friend ReadOnly Property Length As Integer
        Get
          Return Me.EndIndex - Me.StartIndex + 1
        End Get
      End Property
      Friend ReadOnly Property Content As String = String.Empty

#End Region

#Region " Constructors "

      Friend Sub New(pStartIndex As Integer, pEndIndex As Integer, pContent As String)
        MyBase.New()
        Me.StartIndex = pStartIndex
        Me.EndIndex = pEndIndex
        Me.Content = pContent
      End Sub

#End Region

    End Class

#End Region

#End Region

  End Class
End Namespace
