''' <summary>
''' Holds a name and a list of date-times; the array starts empty rather than Nothing.
''' </summary>
Public Class CalendarStructure
            Inherits RootEntityStructure

            <InteropStructureProperty(False)> Public Property Name As String = String.Empty
            <InteropStructureProperty(False)> Public Property DateTimes As DateTime() = New DateTime(-1) {}

        End Class
