' Edits a page size and its four margins through six numeric fields that hold values in tenths of
' the structure's unit. Value converts in both directions by a factor of ten, so reading builds a
' new structure from the fields and writing overwrites every field.
Imports QuabeTor.Interop

Namespace Ui
Friend Class PageSizePropertyGridEditor
    Inherits QuabeTor.Designer.Ui.StackedPropertyGridEditor

    Friend Property Value As PageSizeStructure
        Get
            ' Each field is divided by ten, e.g. a field value of 2100 gives a width of 210.
            Return New PageSizeStructure() _
                With {.Width = CDec(Me.WidthFld.Value / 10),
                .Height = CDec(Me.HeightFld.Value / 10),
                .MarginTop = CDec(Me.MarginTopFld.Value / 10),
                .MarginBottom = CDec(Me.MarginBottomFld.Value / 10),
                .MarginLeft = CDec(Me.MarginLeftFld.Value / 10),
                .MarginRight = CDec(Me.MarginRightFld.Value / 10)}
        End Get
        Set(value As PageSizeStructure)
            ' A missing structure is replaced by a default one, so the fields take its default
            ' values instead of failing on member access.
            If value Is Nothing Then
                value = New PageSizeStructure
            End If

            ' CType rounds to the nearest integer rather than truncating, so 21.04 becomes 210 and
            ' detail finer than one tenth is lost.
            Me.WidthFld.Value = CType((value.Width * 10), Integer)
            Me.HeightFld.Value = CType((value.Height * 10), Integer)
            Me.MarginTopFld.Value = CType((value.MarginTop * 10), Integer)
            Me.MarginBottomFld.Value = CType((value.MarginBottom * 10), Integer)
            Me.MarginLeftFld.Value = CType((value.MarginLeft * 10), Integer)
            Me.MarginRightFld.Value = CType((value.MarginRight * 10), Integer)
        End Set
    End Property

#Region "Non-Public Constructors"

    ''' <remarks>
    ''' Perform configuration after component initialization, that could not be achieved using Visual Studio designer.
    ''' </remarks>
    Public Sub New()
        MyBase.New()

        Me.InitializeComponent()
    End Sub

#End Region
End Class
End Namespace
