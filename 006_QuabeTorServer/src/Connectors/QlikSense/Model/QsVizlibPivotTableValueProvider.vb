' Abstract base for Vizlib pivot table value providers. It declares the text and background color
' settings that each subclass must read from its own JSON, split into general, header and totals
' flags. It passes the JSON object and both indices through to QsValueProvider unchanged.
Imports System.Drawing

Namespace Connectors.QlikSense.Model
    Friend MustInherit Class QsVizlibPivotTableValueProvider : Inherits QsValueProvider

#Region "Properties"
        Friend MustOverride ReadOnly Property UseCustomTextColor As Boolean

        Friend MustOverride ReadOnly Property UseCustomTextColorForHeader As Boolean

        Friend MustOverride ReadOnly Property UseCustomTextColorForTotals As Boolean

        Friend MustOverride ReadOnly Property CustomTextColor As Color

        Friend MustOverride ReadOnly Property UseCustomBackgroundColor As Boolean

        Friend MustOverride ReadOnly Property UseCustomBackgroundColorForHeader As Boolean

        Friend MustOverride ReadOnly Property CustomBackgroundColor As Color
#End Region

        Friend Sub New(pJsonObject As Json.JsonObject, pDefinitionIndex As Integer, pOrderedIndex As Integer)
            MyBase.New(pJsonObject, pDefinitionIndex, pOrderedIndex)
        End Sub

    End Class
End Namespace
