' Holds one object's identifier, type string and rectangle (X, Y, Width, Height as Decimal) as a
' fixed value. The sole constructor sets all six fields, and the read-only properties only return
' them.
Namespace Connectors.QlikSense.Model

    Friend Class QsLayoutContainerObject

#Region "Member declarations"

        Private _ObjectId As String = String.Empty
        Private _Type As String = String.Empty
        ''' <summary>
        ''' Assigning Nothing to a Decimal yields 0. The constructor overwrites every field, so
        ''' these defaults never show through the properties.
        ''' </summary>
        Private _X As Decimal = Nothing
        Private _Y As Decimal = Nothing
        Private _Width As Decimal = Nothing
        Private _Height As Decimal = Nothing

#End Region 'Member declarations


#Region "Properties"

        Friend ReadOnly Property ObjectId As String
            Get
                Return Me._ObjectId
            End Get
        End Property

        Friend ReadOnly Property Type As String
            Get
                Return Me._Type
            End Get
        End Property

        Friend ReadOnly Property X As Decimal
            Get
                Return Me._X
            End Get
        End Property

        Friend ReadOnly Property Y As Decimal
            Get
                Return Me._Y
            End Get
        End Property

        Friend ReadOnly Property Width As Decimal
            Get
                Return Me._Width
            End Get
        End Property

        Friend ReadOnly Property Height As Decimal
            Get
                Return Me._Height
            End Get
        End Property

#End Region 'Properties

#Region "Construction"

        ''' <summary>
        ''' Stores the arguments as given, with no checks, so a null identifier or negative size is
        ''' kept unchanged.
        ''' </summary>
        Friend Sub New(pObjectId As String, pType As String, pX As Decimal, pY As Decimal, pWidth As Decimal, pHeight As Decimal)
            Me._ObjectId = pObjectId
            Me._Type = pType
            Me._X = pX
            Me._Y = pY
            Me._Width = pWidth
            Me._Height = pHeight
        End Sub

#End Region 'Construction

    End Class

End Namespace
