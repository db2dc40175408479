Namespace Connectors.QlikSense

    Friend Class QsSupporter

        ''' <summary>
        ''' Splits each page into consecutive slices with the same Left and Width, so that each
        ''' slice holds at most 10000 cells, or a single row when one row alone holds more.
        ''' Pages with no cells are skipped. The slices keep the
        ''' input order.
        ''' </summary>
        Friend Shared Function DistributeAcrossPages(ParamArray pPages() As QuabeTor.Server.Connectors.QlikSense.Model.QsNxPage) As IEnumerable(Of QuabeTor.Server.Connectors.QlikSense.Model.QsNxPage)

            Dim returnValue As New List(Of QuabeTor.Server.Connectors.QlikSense.Model.QsNxPage)

            Dim sectionTop As Integer = Integer.MinValue
            Dim currentBottom As Integer = Integer.MinValue
            Dim remainingHeight As Integer = Integer.MinValue
            Dim maximumHeight As Integer = Integer.MinValue

            For Each page In pPages

                'Check the number of row which is zero, it means there is no element to draw.
                If page.GetCellCount = 0 Then Continue For

                sectionTop = 0
                currentBottom = 0
                remainingHeight = page.Height
                ' These are the rows allowed per slice. Example: Width 30 gives Floor(10000/30) =
                ' 333, so a height of 1000 becomes slices of 333, 333, 333 and 1 rows.
                maximumHeight = Math.Max(1, Convert.ToInt32(Math.Floor(10000 / page.Width)))

                'Try to adjust the page to the maximum height allowed
                Do
                    If remainingHeight = 0 Then Exit Do

                    'Set the new current top to the maximum height or the remaining of the height for the current space
                    sectionTop = Math.Min(maximumHeight, remainingHeight)

                    'Add the new page
                    returnValue.Add(New QuabeTor.Server.Connectors.QlikSense.Model.QsNxPage(page.Top + currentBottom, page.Left, page.Width, sectionTop))
                    remainingHeight -= sectionTop
                    currentBottom += sectionTop

                    sectionTop = 0

                Loop

            Next

            Return New ObjectModel.ReadOnlyCollection(Of QuabeTor.Server.Connectors.QlikSense.Model.QsNxPage)(returnValue)

        End Function

    End Class

End Namespace
