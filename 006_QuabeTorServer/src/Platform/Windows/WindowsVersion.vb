Namespace Platform.Windows
Friend Enum WindowsVersion As Byte

#Region "Values"

  ''' <summary>
  ''' Windows2000 is 0, and members follow release order. Comparisons such as value &gt;=
  ''' WindowsVistaOrServer2008 hold only while new members are added at the end.
  ''' </summary>
  Windows2000

  ''' <summary>
  ''' XP Edition
  ''' </summary>
  ''' <remarks></remarks>
  WindowsXp

  ''' <summary>
  ''' XP 64 Edition
  ''' or
  ''' Windows Server 2003
  ''' </summary>
  ''' <remarks></remarks>
  WindowsXp64EditionOrServer2003

  ''' <summary>
  ''' Windows Vista Edition
  ''' or
  ''' Windows Server 2008
  ''' </summary>
  ''' <remarks></remarks>
  WindowsVistaOrServer2008

  Windows7OrServer2008R2

  Windows8OrServer2012

  Windows81OrServer2012R2

  ''' <summary>
  ''' Windows 10 Edition
  ''' or
  ''' Windows Server 2016
  ''' or
  ''' Windows Server 2019
  ''' </summary>
  ''' <remarks></remarks>
  Windows10OrServer2016OrServer2019

#End Region

End Enum
End Namespace
