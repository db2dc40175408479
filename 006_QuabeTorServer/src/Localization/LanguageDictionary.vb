' Loads one language's phrases from XML resources into a key-to-text table and expands localizable
' expressions against that table. The constructor reads the LocalizationDictionary and Phrase
' elements of each matched resource. Both Localize methods replace each [@key@] token with its
' stored text, which is expanded in turn, then fill %n% placeholders with LocalizableString
' parameters, which call back into Localize for their own text. The two methods differ only in
' whether parameter text is HTML-encoded.
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace Localization

  Friend Class LanguageDictionary

    ''' <summary>
    ''' Keys are full dotted names without the [@ and @] markers and are compared case-sensitively.
    ''' A value can be Nothing when a Phrase element has no Value attribute.
    ''' </summary>
    Private _PhrasesByKey As New Dictionary(Of String, String)

    Friend Sub New(pLanguage As Persistency.Entities.Language)
      Me.New(pLanguage.Code)
    End Sub

    Friend Sub New(pCode As String, Optional pIgnoreTypeLoadExceptions As Boolean = False)
      MyBase.New()
      Dim aRootNamespace As String = String.Empty
      Dim aTypes As IEnumerable(Of Type) = Nothing
      ' With the flag set, the types come from a helper that tolerates types that fail to load.
      ' Otherwise GetTypes on the executing assembly is used, which throws if any type cannot be
      ' loaded.
      If pIgnoreTypeLoadExceptions Then
        aTypes = Runtime.RuntimeContext.GetTypesIgnoringTypeLoadExceptions()
      Else
        aTypes = System.Reflection.Assembly.GetExecutingAssembly().GetTypes()
      End If
      ' The pattern is the escaped Localization_Dictionary, then a lazy run of any characters,
      ' then the escaped code plus _xml, so for code "en" it ends in en_xml. Dictionary.Add throws
      ' if the same key appears twice across all matched resources.
      For Each aResource As String In Runtime.RuntimeContext.GetResources(Of String)(String.Concat(Text.RegularExpressionSupporter.Escape("Localization_Dictionary"), ".*?", Text.RegularExpressionSupporter.Escape(String.Concat(pCode, "_xml"))), aTypes)
        Using aStringReader As New System.IO.StringReader(aResource)
          Using aXmlTextReader As New XmlTextReader(aStringReader)
            ' Clearing the resolver stops the reader from fetching external DTDs or entities that
            ' the resource refers to.
            aXmlTextReader.XmlResolver = Nothing
            Do While aXmlTextReader.Read()
              Select Case aXmlTextReader.NodeType
                Case XmlNodeType.Element
                  ' The prefix applies to the Phrase elements that follow, including those of
                  ' later resources lacking their own root element. RootNamespace "Core" with Key
                  ' "Phrase.Boolean.True" gives "Core.Phrase.Boolean.True". A missing attribute
                  ' counts as empty.
                  If aXmlTextReader.Name = "LocalizationDictionary" Then
                    aRootNamespace = If(aXmlTextReader.GetAttribute("RootNamespace"), String.Empty)
                    If aRootNamespace.Length > 0 Then aRootNamespace = String.Concat(aRootNamespace, ".")
                  End If
                  If aXmlTextReader.Name = "Phrase" Then
                    ' A missing Key attribute concatenates as empty, so the prefix alone becomes
                    ' the key.
                    Me.PhrasesByKey.Add(String.Concat(aRootNamespace, aXmlTextReader.GetAttribute("Key")), aXmlTextReader.GetAttribute("Value"))
                  End If
              End Select
            Loop
          End Using
        End Using
      Next
    End Sub

    Private ReadOnly Property PhrasesByKey As Dictionary(Of String, String)
      Get
        Return _PhrasesByKey
      End Get
    End Property

    ''' <summary>Returns the localized text for <paramref name="pExpression"/> based on stored language dictionaries.</summary>
    ''' <param name="pExpression">Any localizable expression (e.g. "[@CoreWebServer.Enum.Icon.None@]" or "This [@Core.Phrase.Reference@] number %0% is invalid").</param>
    Friend Function LocalizeNonHtmlEncoded(pExpression As String, ParamArray pParameters As LocalizableString()) As String
      Dim aKey As String = String.Empty
      Dim aPendingExpression As String = pExpression
      Dim aStringList As New List(Of String)
      If pExpression Is Nothing Then Return String.Empty
      ' The lazy pattern ends each token at the first @] that follows, so "[@A@] and [@B@]" gives
      ' two tokens. Matches are collected first because the loop below rewrites the string.
      For Each aMatch As Match In New Regex("\[\@.*?\@\]").Matches(aPendingExpression)
        aStringList.Add(aMatch.Value)
      Next
      For Each aString As String In aStringList
        ' Strips the two-character markers at each end, so "[@Core.Phrase.Reference@]" gives
        ' "Core.Phrase.Reference". A token with no entry stays in the text unchanged.
        aKey = aString.Substring(2, aString.Length - 4)
        If Me.PhrasesByKey.ContainsKey(aKey) Then
          ' The stored text passes through Localize, so it may contain further tokens. Any %n% in
          ' it is filled by the parameter loop below.
          aPendingExpression = aPendingExpression.Replace(aString, Localize(Me.PhrasesByKey(aKey)))
        End If
      Next
      For i As Integer = 0 To pParameters.Count - 1
        ' Placeholders are filled after tokens, so placeholders inside phrase text count too. For
        ' "number %0% is invalid", %0% takes parameter 0's localized text without encoding.
        aPendingExpression = aPendingExpression.Replace(String.Concat("%", i.ToString(), "%"), pParameters(i).GetLocalizedText(Me))
      Next
      Return aPendingExpression
    End Function

    ''' <summary>Returns the localized alias of an identified unit (e.g. for pExpression "[@Acme.Chart.Axis.XAxis.Caption@]" returns "X Axis" if the context language is English).</summary>
    ''' <param name="pExpression">Any localizable expression (e.g., "[@CoreWebServer.Enum.Icons.None@]" or "This [@Core.Phrase.Reference@] number %0% is invalid").</param>
    Friend Function Localize(pExpression As String, ParamArray pParameters As LocalizableString()) As String
      Dim aKey As String = String.Empty
      Dim aPendingExpression As String = pExpression
      Dim aStringList As New List(Of String)
      If pExpression Is Nothing Then Return String.Empty
      For Each aMatch As Match In New Regex("\[\@.*?\@\]").Matches(aPendingExpression)
        aStringList.Add(aMatch.Value)
      Next
      For Each aString As String In aStringList
        aKey = aString.Substring(2, aString.Length - 4)
        If Me.PhrasesByKey.ContainsKey(aKey) Then
          aPendingExpression = aPendingExpression.Replace(aString, Localize(PhrasesByKey(aKey)))
        End If
      Next
      For i As Integer = 0 To pParameters.Count - 1
        ' Unlike LocalizeNonHtmlEncoded, each parameter's text is HTML-encoded before it is
        ' inserted; the phrase text itself is not encoded.
        aPendingExpression = aPendingExpression.Replace(String.Concat("%", i.ToString(), "%"), Net.WebUtility.HtmlEncode(pParameters(i).GetLocalizedText(Me)))
      Next
      Return aPendingExpression
    End Function

  End Class

End Namespace
