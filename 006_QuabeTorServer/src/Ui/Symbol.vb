' Represents a single icon rendered as an HTML div whose content is a numeric character reference,
' styled by one of two CSS classes. Callers get symbols only through the shared properties,
' because every constructor is private. Each property builds a fresh instance from a fixed
' reference, a symbol type and an optional horizontal mirror. Width and a custom class name can
' then be set on that instance, and AppendInnerHtmlCode combines them with the visibility flag
' into the markup.
Namespace Ui
    Friend Class Symbol
        Inherits Primitive

#Region "Properties"

        ''' <summary>
        ''' An optional width declaration. While it is Nothing, the rendered style has no width at
        ''' all.
        ''' </summary>
        Friend Property Width As QuabeTor.Server.Web.CssStyleWidthProperty
            Get
                Return m_Width.Value
            End Get
            Set(pValue As QuabeTor.Server.Web.CssStyleWidthProperty)
                m_Width.Value = pValue
            End Set
        End Property
        ''' <summary>
        ''' Field initializers like this one run right after MyBase.New in the three-argument
        ''' constructor, so each instance gets its own property object bound to itself.
        ''' </summary>
        Private ReadOnly m_Width As ComponentScalarProperty(Of QuabeTor.Server.Web.CssStyleWidthProperty) = New ComponentScalarProperty(Of QuabeTor.Server.Web.CssStyleWidthProperty)(Me, Nothing)
        ''' <summary>
        ''' An extra class written after the type class, separated by one space.
        ''' </summary>
        Friend Property CustomCssClassName As String
            Get
                Return Me.m_CustomCssClassName.Value
            End Get
            Set(pValue As String)
                Me.m_CustomCssClassName.Value = pValue
            End Set
        End Property
        ''' <summary>
        ''' An empty value means no extra class, and the class attribute then holds only the type
        ''' class with no trailing space.
        ''' </summary>
        Private ReadOnly m_CustomCssClassName As ComponentScalarProperty(Of String) = New ComponentScalarProperty(Of String)(Me, String.Empty)
        ''' <summary>
        ''' Set only by the constructor. When True, the div is mirrored left to right through a CSS
        ''' scale transform.
        ''' </summary>
        Private ReadOnly Property FlipHorizontally As Boolean = False
        ''' <summary>
        ''' Holds an HTML numeric character reference, which is written as is as the div's content
        ''' so the browser turns it into one character.
        ''' </summary>
        Friend ReadOnly Property CharacterCode As String = String.Empty
        ''' <summary>
        ''' Chooses between the two CSS classes at render time. It is Normal unless a property
        ''' passes Brand.
        ''' </summary>
        Private ReadOnly Property Type As SymbolType = SymbolType.Normal

#End Region

#Region "Symbols"

        ''' <summary>
        ''' Each shared property returns a new Symbol on every read, so a Width or class set on one
        ''' result never affects another use of the same name.
        ''' </summary>
        Friend Shared ReadOnly Property Abort As Symbol
            Get
                Return New Symbol("&#xF256;")
            End Get
        End Property
        Friend Shared ReadOnly Property Activate As Symbol
            Get
                Return New Symbol("&#xF058;")
            End Get
        End Property
        Friend Shared ReadOnly Property Add As Symbol
            Get
                ' Hex digits in these references mix upper and lower case. HTML treats both cases
                ' the same, so the casing does not change the character.
                Return New Symbol("&#xF0fe;")
            End Get
        End Property
        Friend Shared ReadOnly Property Alert As Symbol
            Get
                Return New Symbol("&#xF843;")
            End Get
        End Property
        Friend Shared ReadOnly Property AmazonAws As Symbol
            Get
                ' Uses the Brand type, so the div gets Base_SymbolBrand instead of Base_Symbol.
                Return New Symbol("&#xF375;", SymbolType.Brand)
            End Get
        End Property
        Friend Shared ReadOnly Property Attachment As Symbol
            Get
                Return New Symbol("&#xF0c6;")
            End Get
        End Property
        Friend Shared ReadOnly Property Authorization As Symbol
            Get
                Return New Symbol("&#xF5ab;")
            End Get
        End Property
        Friend Shared ReadOnly Property Backup As Symbol
            Get
                Return New Symbol("&#xF0a0;")
            End Get
        End Property
        Friend Shared ReadOnly Property Bug As Symbol
            Get
                Return New Symbol("&#xF188;")
            End Get
        End Property
        Friend Shared ReadOnly Property Calendar As Symbol
            Get
                Return New Symbol("&#xF073;")
            End Get
        End Property
        Friend Shared ReadOnly Property Cancel As Symbol
            Get
                ' PastTaskExecutionSheet uses this symbol for its Close header button.
                Return New Symbol("&#xF00d;")
            End Get
        End Property
        Friend Shared ReadOnly Property Certificate As Symbol
            Get
                ' Uses the same reference as License, so the two render identically.
                Return New Symbol("&#xF5f3;")
            End Get
        End Property
        Friend Shared ReadOnly Property Chart As Symbol
            Get
                Return New Symbol("&#xF64e;")
            End Get
        End Property
        Friend Shared ReadOnly Property Clone As Symbol
            Get
                Return New Symbol("&#xF24d;")
            End Get
        End Property
        Friend Shared ReadOnly Property CodeModule As Symbol
            Get
                Return New Symbol("&#xf7ea;")
            End Get
        End Property
        Friend Shared ReadOnly Property Collapse As Symbol
            Get
                Return New Symbol("&#xf0d8;")
            End Get
        End Property
        Friend Shared ReadOnly Property CollapseDouble As Symbol
            Get
                Return New Symbol("&#xf325;")
            End Get
        End Property
        Friend Shared ReadOnly Property Condition As Symbol
            Get
                Return New Symbol("&#xF1e0;")
            End Get
        End Property
        Friend Shared ReadOnly Property Connection As Symbol
            Get
                Return New Symbol("&#xf1e6;")
            End Get
        End Property
        Friend Shared ReadOnly Property Convert As Symbol
            Get
                Return New Symbol("&#xF074;")
            End Get
        End Property
        Friend Shared ReadOnly Property CopyToWorkspace As Symbol
            Get
                Return New Symbol("&#xe2f2;")
            End Get
        End Property
        Friend Shared ReadOnly Property Create As Symbol
            Get
                Return New Symbol("&#xF15b;")
            End Get
        End Property
        Friend Shared ReadOnly Property CsvFile As Symbol
            Get
                Return New Symbol("&#xF6dd;")
            End Get
        End Property
        Friend Shared ReadOnly Property Culture As Symbol
            Get
                Return New Symbol("&#xF7a2;")
            End Get
        End Property
        Friend Shared ReadOnly Property CustomProperty As Symbol
            Get
                Return New Symbol("&#xF64b;")
            End Get
        End Property
        Friend Shared ReadOnly Property Cycle As Symbol
            Get
                Return New Symbol("&#xF2ea;")
            End Get
        End Property
        Friend Shared ReadOnly Property DataExchange As Symbol
            Get
                Return New Symbol("&#xF362;")
            End Get
        End Property
        Friend Shared ReadOnly Property Datasource As Symbol
            Get
                Return New Symbol("&#xF1C0;")
            End Get
        End Property
        Friend Shared ReadOnly Property Delete As Symbol
            Get
                Return New Symbol("&#xF1f8;")
            End Get
        End Property
        Friend Shared ReadOnly Property Dependencies As Symbol
            Get
                Return New Symbol("&#xf542;")
            End Get
        End Property
        Friend Shared ReadOnly Property Deployment As Symbol
            Get
                Return New Symbol("&#xf467;")
            End Get
        End Property
        Friend Shared ReadOnly Property Design As Symbol
            Get
                Return New Symbol("&#xF31c;")
            End Get
        End Property
        Friend Shared ReadOnly Property DocumentationTopic As Symbol
            Get
                ' Uses the same reference as TextFile.
                Return New Symbol("&#xF15c;")
            End Get
        End Property
        Friend Shared ReadOnly Property Door As Symbol
            Get
                Return New Symbol("&#xF52a;")
            End Get
        End Property
        Friend Shared ReadOnly Property Download As Symbol
            Get
                Return New Symbol("&#xf019;")
            End Get
        End Property
        Friend Shared ReadOnly Property Dropbox As Symbol
            Get
                ' Built with the Brand type, like AmazonAws.
                Return New Symbol("&#xF16b;", SymbolType.Brand)
            End Get
        End Property
        Friend Shared ReadOnly Property Edit As Symbol
            Get
                Return New Symbol("&#xF044;")
            End Get
        End Property
        Friend Shared ReadOnly Property EMail As Symbol
            Get
                Return New Symbol("&#xF0e0;")
            End Get
        End Property
        Friend Shared ReadOnly Property EMailAddress As Symbol
            Get
                Return New Symbol("&#xF1fa;")
            End Get
        End Property
        Friend Shared ReadOnly Property Exception As Symbol
            Get
                Return New Symbol("&#xF321;")
            End Get
        End Property
        Friend Shared ReadOnly Property Execution As Symbol
            Get
                Return New Symbol("&#xF085;")
            End Get
        End Property
        Friend Shared ReadOnly Property ExecutionPlan As Symbol
            Get
                Return New Symbol("&#xF736;")
            End Get
        End Property
        Friend Shared ReadOnly Property Expand As Symbol
            Get
                Return New Symbol("&#xf0da;")
            End Get
        End Property
        Friend Shared ReadOnly Property ExpandDouble As Symbol
            Get
                Return New Symbol("&#xf322;")
            End Get
        End Property
        Friend Shared ReadOnly Property ExpandAllSides As Symbol
            Get
                Return New Symbol("&#xF31e;")
            End Get
        End Property
        Friend Shared ReadOnly Property Export As Symbol
            Get
                Return New Symbol("&#xF56e;")
            End Get
        End Property
        Friend Shared ReadOnly Property Expression As Symbol
            Get
                Return New Symbol("&#xF661;")
            End Get
        End Property
        Friend Shared ReadOnly Property Filter As Symbol
            Get
                Return New Symbol("&#xF0b0;")
            End Get
        End Property
        Friend Shared ReadOnly Property Folder As Symbol
            Get
                Return New Symbol("&#xF07b;")
            End Get
        End Property
        Friend Shared ReadOnly Property GoToNext As Symbol
            Get
                ' Paginator uses this symbol and GoToPrevious for its page buttons.
                Return New Symbol("&#xf0a9;")
            End Get
        End Property
        Friend Shared ReadOnly Property GoToPrevious As Symbol
            Get
                Return New Symbol("&#xf0a8;")
            End Get
        End Property
        Friend Shared ReadOnly Property Group As Symbol
            Get
                Return New Symbol("&#xF0c9;")
            End Get
        End Property
        Friend Shared ReadOnly Property GroupStart As Symbol
            Get
                ' The True argument selects the flip overload, so this symbol renders mirrored
                ' left to right. GroupEnd below is built the same way.
                Return New Symbol("&#xF3be;", True)
            End Get
        End Property
        Friend Shared ReadOnly Property GroupEnd As Symbol
            Get
                Return New Symbol("&#xF3bf;", True)
            End Get
        End Property
        Friend Shared ReadOnly Property History As Symbol
            Get
                Return New Symbol("&#xF1da;")
            End Get
        End Property
        Friend Shared ReadOnly Property Home As Symbol
            Get
                Return New Symbol("&#xF015;")
            End Get
        End Property
        Friend Shared ReadOnly Property Hourglass As Symbol
            Get
                Return New Symbol("&#xF252;")
            End Get
        End Property
        Friend Shared ReadOnly Property Html As Symbol
            Get
                ' Uses the same reference as XmlFile.
                Return New Symbol("&#xf1c9;")
            End Get
        End Property
        Friend Shared ReadOnly Property IdentityProvider As Symbol
            Get
                Return New Symbol("&#xF2c1;")
            End Get
        End Property
        Friend Shared ReadOnly Property Image As Symbol
            Get
                Return New Symbol("&#xF03e;")
            End Get
        End Property
        Friend Shared ReadOnly Property ImageFile As Symbol
            Get
                Return New Symbol("&#xF1c5;")
            End Get
        End Property
        Friend Shared ReadOnly Property Information As Symbol
            Get
                Return New Symbol("&#xF05a;")
            End Get
        End Property
        Friend Shared ReadOnly Property Key As Symbol
            Get
                Return New Symbol("&#xF084;")
            End Get
        End Property
        Friend Shared ReadOnly Property Library As Symbol
            Get
                Return New Symbol("&#xF5db;")
            End Get
        End Property
        Friend Shared ReadOnly Property License As Symbol
            Get
                ' Uses the same reference as Certificate.
                Return New Symbol("&#xF5f3;")
            End Get
        End Property
        Friend Shared ReadOnly Property Manual As Symbol
            Get
                Return New Symbol("&#xF02d;")
            End Get
        End Property
        Friend Shared ReadOnly Property MergeDocuments As Symbol
            Get
                Return New Symbol("&#xF7fd;")
            End Get
        End Property
        Friend Shared ReadOnly Property MicrosoftExcelWorkbook As Symbol
            Get
                Return New Symbol("&#xF1c3;")
            End Get
        End Property
        Friend Shared ReadOnly Property Microsoft As Symbol
            Get
                Return New Symbol("&#xf3ca;")
            End Get
        End Property
        Friend Shared ReadOnly Property MicrosoftPowerPointPresentation As Symbol
            Get
                Return New Symbol("&#xF1c4;")
            End Get
        End Property
        Friend Shared ReadOnly Property MicrosoftWordDocument As Symbol
            Get
                Return New Symbol("&#xF1c2;")
            End Get
        End Property
        Friend Shared ReadOnly Property Okay As Symbol
            Get
                ' Uses the same reference as SaveAndClose, so the two render identically.
                Return New Symbol("&#xF00c;")
            End Get
        End Property
        Friend Shared ReadOnly Property Parameter As Symbol
            Get
                Return New Symbol("&#xF1de;")
            End Get
        End Property
        Friend Shared ReadOnly Property Pick As Symbol
            Get
                Return New Symbol("&#xf05b;")
            End Get
        End Property
        Friend Shared ReadOnly Property Preview As Symbol
            Get
                Return New Symbol("&#xF865;")
            End Get
        End Property
        Friend Shared ReadOnly Property Printer As Symbol
            Get
                Return New Symbol("&#xF02f;")
            End Get
        End Property
        Friend Shared ReadOnly Property Question As Symbol
            Get
                Return New Symbol("&#xF059;")
            End Get
        End Property
        Friend Shared ReadOnly Property Refresh As Symbol
            Get
                Return New Symbol("&#xF021;")
            End Get
        End Property
        Friend Shared ReadOnly Property Remove As Symbol
            Get
                Return New Symbol("&#xF146;")
            End Get
        End Property
        Friend Shared ReadOnly Property Report As Symbol
            Get
                Return New Symbol("&#xF659;")
            End Get
        End Property
        Friend Shared ReadOnly Property Save As Symbol
            Get
                Return New Symbol("&#xF0c7;")
            End Get
        End Property
        Friend Shared ReadOnly Property SaveAndClose As Symbol
            Get
                ' Uses the same reference as Okay.
                Return New Symbol("&#xF00c;")
            End Get
        End Property
        Friend Shared ReadOnly Property Server As Symbol
            Get
                Return New Symbol("&#xF233;")
            End Get
        End Property
        Friend Shared ReadOnly Property Settings As Symbol
            Get
                Return New Symbol("&#xF013;")
            End Get
        End Property
        Friend Shared ReadOnly Property Share As Symbol
            Get
                Return New Symbol("&#xF14d;")
            End Get
        End Property
        Friend Shared ReadOnly Property SortedAscending As Symbol
            Get
                Return New Symbol("&#xF106;")
            End Get
        End Property
        Friend Shared ReadOnly Property SortedDescending As Symbol
            Get
                Return New Symbol("&#xF107;")
            End Get
        End Property
        Friend Shared ReadOnly Property Upload As Symbol
            Get
                Return New Symbol("&#xf093;")
            End Get
        End Property
        Friend Shared ReadOnly Property VersionControl As Symbol
            Get
                Return New Symbol("&#xF126;")
            End Get
        End Property
        Friend Shared ReadOnly Property Shell As Symbol
            Get
                Return New Symbol("&#xf120;")
            End Get
        End Property
        Friend Shared ReadOnly Property Start As Symbol
            Get
                Return New Symbol("&#xf04b;")
            End Get
        End Property
        Friend Shared ReadOnly Property Status As Symbol
            Get
                Return New Symbol("&#xF611;")
            End Get
        End Property
        Friend Shared ReadOnly Property StopOperation As Symbol
            Get
                Return New Symbol("&#xF04d;")
            End Get
        End Property
        Friend Shared ReadOnly Property Style As Symbol
            Get
                Return New Symbol("&#xF5aa;")
            End Get
        End Property
        Friend Shared ReadOnly Property Subscription As Symbol
            Get
                Return New Symbol("&#xF4fd;")
            End Get
        End Property
        Friend Shared ReadOnly Property Table As Symbol
            Get
                Return New Symbol("&#xf0ce;")
            End Get
        End Property
        ''' <summary>
        ''' PastTaskExecutionSheet uses this symbol as its title symbol.
        ''' </summary>
        Friend Shared ReadOnly Property Task As Symbol
            Get
                Return New Symbol("&#xF737;")
            End Get
        End Property
        Friend Shared ReadOnly Property Test As Symbol
            Get
                Return New Symbol("&#xf560;")
            End Get
        End Property
        Friend Shared ReadOnly Property TextFile As Symbol
            Get
                ' Uses the same reference as DocumentationTopic.
                Return New Symbol("&#xF15c;")
            End Get
        End Property
        Friend Shared ReadOnly Property User As Symbol
            Get
                Return New Symbol("&#xF007;")
            End Get
        End Property
        Friend Shared ReadOnly Property UserDirectory As Symbol
            Get
                Return New Symbol("&#xF509;")
            End Get
        End Property
        Friend Shared ReadOnly Property UserGroup As Symbol
            Get
                Return New Symbol("&#xF500;")
            End Get
        End Property
        Friend Shared ReadOnly Property UserPreferences As Symbol
            Get
                Return New Symbol("&#xf4fe;")
            End Get
        End Property
        Friend Shared ReadOnly Property UserProfile As Symbol
            Get
                Return New Symbol("&#xF2bd;")
            End Get
        End Property
        Friend Shared ReadOnly Property Variable As Symbol
            Get
                Return New Symbol("&#xF12b;")
            End Get
        End Property
        Friend Shared ReadOnly Property View As Symbol
            Get
                Return New Symbol("&#xf06e;")
            End Get
        End Property
        Friend Shared ReadOnly Property Warning As Symbol
            Get
                Return New Symbol("&#xF071;")
            End Get
        End Property
        Friend Shared ReadOnly Property Window As Symbol
            Get
                Return New Symbol("&#xF40e;")
            End Get
        End Property
        Friend Shared ReadOnly Property Workspace As Symbol
            Get
                Return New Symbol("&#xF0f2;")
            End Get
        End Property
        Friend Shared ReadOnly Property XmlFile As Symbol
            Get
                ' Uses the same reference as Html.
                Return New Symbol("&#xf1c9;")
            End Get
        End Property

#End Region

#Region "Construction"

        ''' <summary>
        ''' The only constructor that calls MyBase.New. The three overloads below chain into it and
        ''' fill the arguments they lack with Normal and False.
        ''' </summary>
        Private Sub New(pCharacterCode As String, pType As SymbolType, pFlipHorizontally As Boolean)
            MyBase.New()

            Me.CharacterCode = pCharacterCode
            Me.Type = pType
            Me.FlipHorizontally = pFlipHorizontally
        End Sub
        Private Sub New(pCharacterCode As String)
            ' The default case, used by most properties: Normal type and no flip.
            Me.New(pCharacterCode, SymbolType.Normal, False)
        End Sub
        Private Sub New(pCharacterCode As String, pType As SymbolType)
            ' Used only by the Brand symbols.
            Me.New(pCharacterCode, pType, False)
        End Sub
        Private Sub New(pCharacterCode As String, pFlipHorizontally As Boolean)
            ' Used only by the mirrored group symbols.
            Me.New(pCharacterCode, SymbolType.Normal, pFlipHorizontally)
        End Sub

#End Region

#Region "Design"

        ''' <summary>
        ''' Writes one div, with the type class plus any custom class, then a style holding the
        ''' display, optional width and optional mirror, then the character reference. For example,
        ''' a visible Normal symbol with CustomCssClassName x, no width and no flip gets class
        ''' Base_Symbol x and a style holding only the inline-block display declaration.
        ''' </summary>
        Friend Overrides Sub AppendInnerHtmlCode(pCodeBuilder As System.Text.StringBuilder)
            Dim oSymbolClassName = String.Empty
            ' The enum has just these two values, so one of the two class names is chosen.
            Select Case Me.Type
                Case SymbolType.Normal
                    oSymbolClassName = "Base_Symbol"
                Case SymbolType.Brand
                    oSymbolClassName = "Base_SymbolBrand"
            End Select

            With pCodeBuilder
                ' A hidden symbol still produces its div, just with the none display declaration
                ' instead of inline-block.
                .Append("<div class='" & oSymbolClassName & If(Me.CustomCssClassName = String.Empty, String.Empty, Space(1) & Me.CustomCssClassName) & "' style='" & If(Visible, QuabeTor.Server.Web.CssStyleDisplayProperty.FromInlineBlock, QuabeTor.Server.Web.CssStyleDisplayProperty.FromNone).ToCssDeclaration & If(Me.Width Is Nothing, String.Empty, Me.Width.ToCssDeclaration) & If(Me.FlipHorizontally, "transform:scale(-1,1);", String.Empty) & "'>")
                ' Appended as is, so the reference reaches the browser as markup and is decoded
                ' there.
                .Append(Me.CharacterCode)
                .Append("</div>")
            End With
        End Sub

#End Region

#Region "Types"

        ''' <summary>
        ''' Stored as Byte. Normal is 0, which matches the initial value of the Type property.
        ''' </summary>
        Private Enum SymbolType As Byte
            Normal = 0
            Brand = 1
        End Enum

#End Region

    End Class
End Namespace
