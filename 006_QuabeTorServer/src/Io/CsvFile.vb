Namespace Io
  ''' <summary>
  ''' Allows to load, manipulate and save Comma Separated Value (CSV) files.
  ''' </summary>
  Friend Class CsvFile
    Implements IDisposable

#Region " Instance "

#Region " Declarations "

    Friend ReadOnly Property Entries As List(Of Entry)

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Create an empty CSV file object.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub New()
      MyBase.New()
      Me.Entries = New List(Of Entry)
    End Sub

    ''' <summary>
    ''' Create a CSV file object for the file path specified.
    ''' </summary>
    ''' <param name="pFilePath"></param>
    ''' <remarks></remarks>
    Friend Sub New(pFilePath As String)
      MyBase.New()
      Me.Entries = New List(Of Entry)
      ' Lines that are empty or only whitespace are skipped, so Entries holds no empty rows.
      For Each line In System.IO.File.ReadAllLines(pFilePath)
        If Not line.Trim() = String.Empty Then
          Me.Entries.Add(Entry.FromString(line))
        End If
      Next
    End Sub

#End Region

#Region " Methods "

    Private Sub Close()
    End Sub

    Friend Shared Function GetSupportedOutputFileTypes() As FileType()
      Dim types As New List(Of FileType)
      types.Add(FileType.CsvFile)
      Return types.ToArray()
    End Function

    Protected Sub Dispose() Implements IDisposable.Dispose
      Me.Close()
    End Sub

#End Region

#Region " Entry "

    Friend Class Entry

#Region " Declarations "

      ''' <summary>
      ''' Gets the columns of the entry.
      ''' </summary>
      ''' <value></value>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Friend ReadOnly Property Columns As New List(Of String)

#End Region

#Region " Constructors "

      ''' <summary>
      ''' Creates an empty Entry object.
      ''' </summary>
      ''' <remarks></remarks>
      Public Sub New()
        MyBase.New()
      End Sub

#End Region

#Region " Methods "

      ''' <summary>
      ''' Gets an Entry object from a string that contains separated values.
      ''' </summary>
      ''' <param name="pString"></param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Friend Shared Function FromString(pString As String) As Entry
        Dim entry As New Entry()
        ' Values are separated by semicolons, not commas, and quotes are not recognized: a;"b;c"
        ' gives three columns. Empty fields are kept, so "a;;b" gives three columns, and a line
        ' without ";" gives one.
        entry.Columns.AddRange(pString.Split(";"c))
        Return entry
      End Function

#End Region

    End Class

#End Region

#End Region

  End Class
End Namespace
