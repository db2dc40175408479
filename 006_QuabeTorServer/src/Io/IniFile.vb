Imports System.Text

Namespace Io
  Public Class IniFile

#Region " Instance "

#Region " Declarations "

    Public ReadOnly Property Sections As New List(Of Section)

#End Region

#Region " Constructors "

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(pFilePath As String)
      MyBase.New()
      Me.Load(pFilePath)
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Sections are cleared before the file is read, so a read failure leaves this object empty.
    ''' Entries go into the last section read; those above the first header go into a first section
    ''' with an empty name, which SaveAs writes back without a header. Lines that are neither headers
    ''' nor contain "=" are dropped, so SaveAs does not write them back.
    ''' </summary>
    Public Sub Load(pFilePath As String)
      Dim tmpLine As String = String.Empty
      Dim tmpSection As Section = Nothing

      'Clear all sections
      Me.Sections.Clear()

      'Loop through each line
      For Each line As String In System.IO.File.ReadAllLines(pFilePath)
        'Trim the line
        tmpLine = line.Trim()
        'Is this a section?
        If tmpLine.StartsWith("[") AndAlso tmpLine.EndsWith("]") Then
          ' A line "[]" gives a section with an empty name.
          tmpSection = New Section(tmpLine.Substring(1, tmpLine.Length - 2))
          Me.Sections.Add(tmpSection)
        ElseIf tmpLine.Contains("=") Then
          If tmpSection Is Nothing Then
            tmpSection = New Section(String.Empty)
            Me.Sections.Add(tmpSection)
          End If
          ' The name is the text before the first "=" and the value is everything after it,
          ' neither trimmed: "a = b=c" gives name "a " and value " b=c".
          tmpSection.Entries.Add(New Entry(tmpLine.Split("="c).First(), tmpLine.Substring(tmpLine.IndexOf("=") + 1)))
        End If
      Next
    End Sub

    Public Sub SaveAs(pFilePath As String)
      Dim builder As New StringBuilder

      'String builder it
      With builder
        For Each section In Me.Sections
          If section IsNot Me.Sections.First() OrElse section.Name <> String.Empty Then
            .AppendLine("[" & section.Name & "]")
          End If
          For Each entry In section.Entries
            .AppendLine(entry.Name & "=" & entry.Value)
          Next
        Next
      End With

      'Write file
      System.IO.File.WriteAllText(pFilePath, builder.ToString())
    End Sub

    ''' <summary>
    ''' Returns the first match, so a later section with the same name is never found. Case folding
    ''' uses ToLower with the current culture.
    ''' </summary>
    Public Function GetSection(pName As String, pIgnoreCase As Boolean) As Section
      Dim tmpName As String = String.Empty
      Dim tmpCurrentName As String = String.Empty

      'Set allocate names 
      tmpName = pName
      If pIgnoreCase = True Then
        tmpName = tmpName.ToLower()
      End If

      'Loop through each section
      For Each section In Me.Sections
        tmpCurrentName = section.Name
        If pIgnoreCase = True Then
          tmpCurrentName = tmpCurrentName.ToLower()
        End If
        'Is this the section we are looking for?
        If tmpCurrentName = tmpName Then
          Return section
        End If
      Next

      'No match found
      Return Nothing
    End Function

#End Region

#Region " Section "

    Public Class Section

#Region " Declarations "

      Public Property Name As String = String.Empty
      Public ReadOnly Property Entries As New List(Of Entry)

#End Region

#Region " Constructors "

      Public Sub New(pName As String)
        MyBase.New
        Me.Name = pName
      End Sub

#End Region

#Region " Methods "

      ''' <summary>
      ''' Same rules as GetSection: the first matching entry wins.
      ''' </summary>
      Public Function GetEntry(pName As String, pIgnoreCase As Boolean) As Entry
        Dim tmpName As String = String.Empty
        Dim tmpCurrentName As String = String.Empty

        'Set allocate names 
        tmpName = pName
        If pIgnoreCase = True Then
          tmpName = tmpName.ToLower()
        End If

        'Loop through each entry
        For Each entry In Me.Entries
          tmpCurrentName = entry.Name
          If pIgnoreCase = True Then
            tmpCurrentName = tmpCurrentName.ToLower()
          End If
          'Is this the entry we are looking for?
          If tmpCurrentName = tmpName Then
            Return entry
          End If
        Next

        'No match found
        Return Nothing
      End Function

#End Region

    End Class

#End Region

#Region " Entry "

    Public Class Entry

#Region " Declarations "

      Public Property Name As String = String.Empty
      Public Property Value As String = String.Empty

#End Region

#Region " Constructors "

      Public Sub New(pName As String, pValue As String)
        MyBase.New
        Me.Name = pName
        Me.Value = pValue
      End Sub

#End Region

    End Class

#End Region

#End Region

  End Class
End Namespace
