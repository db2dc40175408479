Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml

Namespace Localization

    ''' <summary>
    ''' Holds the phrases of one language, loaded from the resource named "Localization_Dictionary_"
    ''' &amp; code &amp; "_xml".
    ''' </summary>
    Friend Class LanguageDictionary

#Region "Fields"

        Private ReadOnly Property PhrasesByKey As New Dictionary(Of String, String)

#End Region

#Region "Constructors"

        ''' <summary>
        ''' A RootNamespace prefixes the keys of the phrases read after it. Example: RootNamespace
        ''' "Main" with Key "Title" is stored as "Main.Title".
        ''' </summary>
        Public Sub New(pCode As String)

            Dim rootNamespace As String = String.Empty

            ' Load the XML into the object.
            Using stringReader As New StringReader(Runtime.RuntimeContext.GetResource(Of String)("Localization_Dictionary_" & pCode & "_xml"))

                Using xmlReader As New XmlTextReader(stringReader)

                    While xmlReader.Read()

                        Select Case xmlReader.NodeType

                            Case XmlNodeType.Element
                                If xmlReader.Name = "LocalizationDictionary" Then
                                    rootNamespace = If(xmlReader.GetAttribute("RootNamespace"), String.Empty)
                                    If rootNamespace.Length > 0 Then rootNamespace &= "."
                                End If
                                If xmlReader.Name = "Phrase" Then
                                    ' Dictionary.Add throws on a duplicate key, so each full key
                                    ' may appear only once per dictionary.
                                    PhrasesByKey.Add(rootNamespace & xmlReader.GetAttribute("Key"), xmlReader.GetAttribute("Value"))
                                End If

                        End Select

                    End While

                End Using

            End Using

        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Localize a given expression.
        ''' </summary>
        ''' <param name="pExpression">The text to replace.</param>
        ''' <param name="pParameters">Optional parameters which are part of the original text, and which must be identified by %0%, %1% and so on.</param>
        ''' <returns>Returns the text including the original parameters.</returns>
        ''' <remarks></remarks>
        Friend Function Localize(pExpression As String, ParamArray pParameters() As String) As String

            Dim key As String = String.Empty

            ' Create the output value.
            Dim returnValue As String = pExpression

            ' Create a list of all localization related data.
            Dim localizeDataList As New List(Of String)

            ' Initialize the regex.
            Dim regex As New Regex("\[\@.*?\@\]")

            ' Collect all localization data.
            For Each match As Match In regex.Matches(returnValue)

                localizeDataList.Add(match.Value)

            Next

            ' Replace all collected data by localized text.
            For Each localizeData As String In localizeDataList

                ' The two-character markers are stripped from each end. Example: "[@Main.Title@]"
                ' gives the key "Main.Title".
                key = localizeData.Substring(2, localizeData.Length - 4)
                If PhrasesByKey.ContainsKey(key) Then
                    ' The phrase is localized again, so it may contain further markers. A phrase
                    ' must not lead back to itself, or the recursion never ends. Unknown keys stay
                    ' in the text as they are.
                    returnValue = returnValue.Replace(localizeData, Localize(PhrasesByKey(key)))
                End If

            Next

            ' Replace all parameter by localized text.
            For i As Integer = 0 To pParameters.Count - 1
                ' Parameters are filled in after phrase replacement, so %0% inside a phrase is
                ' filled too. Each parameter is localized before insertion.
                returnValue = returnValue.Replace("%" & i.ToString & "%", Localize(pParameters(i)))
            Next

            Return returnValue

        End Function

#End Region

    End Class

End Namespace
