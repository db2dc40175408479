' Describes one cell placed on a sheet grid: its name, its type, its starting row and column, and
' how many rows and columns it spans, all fixed at construction by FromJsonObject.
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Model
  Friend Class QsSheetCell
    
    Private _Name As String = System.String.Empty
    
    Private _Type As String = System.String.Empty
    
    ''' <summary>
    ''' The MinValue initialisers are always overwritten by the constructor, so no instance exposes
    ''' them.
    ''' </summary>
    Private _Row As Int32 = System.Int32.MinValue
    
    Private _RowSpan As Int32 = System.Int32.MinValue
    
    Private _Column As Int32 = System.Int32.MinValue
    
    Private _ColumnSpan As Int32 = System.Int32.MinValue
    
    Friend ReadOnly Property Name() As System.String
      Get
        Return Me._Name
      End Get
    End Property
    
    Friend ReadOnly Property Type() As System.String
      Get
        Return Me._Type
      End Get
    End Property
    
    Friend ReadOnly Property Row() As System.Int32
      Get
        Return Me._Row
      End Get
    End Property
    
    Friend ReadOnly Property RowSpan() As System.Int32
      Get
        Return Me._RowSpan
      End Get
    End Property
    
    Friend ReadOnly Property Column() As System.Int32
      Get
        Return Me._Column
      End Get
    End Property
    
    Friend ReadOnly Property ColumnSpan() As System.Int32
      Get
        Return Me._ColumnSpan
      End Get
    End Property
    
    Private Sub New(pName As String, pType As String, pRow As Int32, pRowSpan As Int32, pColumn As Int32, pColumnSpan As Int32)
      MyBase.New
      Me._Name = pName
      Me._Type = pType
      Me._Row = pRow
      Me._RowSpan = pRowSpan
      Me._Column = pColumn
      Me._ColumnSpan = pColumnSpan
    End Sub
    
    Friend Shared Function FromJsonObject(pObject As JsonObject) As QsSheetCell
      ' Maps the JSON keys "row", "rowspan", "col" and "colspan" onto the position fields. Any
      ' missing key yields 0 for numbers and an empty string for "name" or "type", so a cell with
      ' no placement data reads as row 0, column 0 with zero span.
      Return New QsSheetCell(pObject.GetString("name", ""), pObject.GetString("type", ""), pObject.GetInt32("row", 0), pObject.GetInt32("rowspan", 0), pObject.GetInt32("col", 0), pObject.GetInt32("colspan", 0))
    End Function
  End Class
End Namespace
