' Base for actions that create a report document. Each subclass describes its output through meta
' information: either a name with a fixed file type, or a name whose type is taken from another,
' referenced report document. GetCreatedReportDocumentFileType resolves the effective type. It
' follows those references recursively through the flattened action hierarchy and collects each
' distinct fixed type it reaches. It returns Unknown unless exactly one type was found.
Imports QuabeTor.Server.Io

Namespace Persistency.Entities
Friend MustInherit Class ReportDocumentCreatingAction
   Inherits Action

#Region "Methods"
#Region "Class-specific methods"
   Protected MustOverride Function GetReportDocumentCreationMetaInformation() As ReportDocumentCreationMetaInformation
   Friend MustOverride Function GetCreatedReportDocumentInformation(pHierarchy As Execution.ActionHierarchy) As CreatedReportDocumentInformation

   ''' <summary>
   ''' Example: this action derives its type from "Sales". If two actions create "Sales", one as PDF
   ''' and one as another type, two types are collected and the result is Unknown. If both use PDF,
   ''' the result is PDF. If no action creating "Sales" has a fixed type, nothing is collected and
   ''' the result is also Unknown.
   ''' </summary>
   Protected Function GetCreatedReportDocumentFileType(pHierarchy As Execution.ActionHierarchy) As Io.FileType
      Dim lEffectiveFileTypes As Generic.List(Of Io.FileType) = New Generic.List(Of Io.FileType)

      CollectEffectiveCreatedReportDocumentFileTypes(Me, pHierarchy, New Generic.List(Of Guid), lEffectiveFileTypes)

      If (lEffectiveFileTypes.Count = 0) Then
         Return Io.FileType.Unknown
      ElseIf (lEffectiveFileTypes.Distinct().Count() = 1) Then
         Return lEffectiveFileTypes.First()
      Else
         Return Io.FileType.Unknown
      End If
   End Function

   ''' <summary>
   ''' Each call works on its own copy of the visited ids plus the current action's id. This blocks
   ''' cycles along one reference path, such as A referencing B and B referencing A. Actions reached
   ''' through a different branch can still be visited again, while pResults is shared across all
   ''' calls and stays free of duplicates.
   ''' </summary>
   Private Sub CollectEffectiveCreatedReportDocumentFileTypes(pAction As ReportDocumentCreatingAction, pHierarchy As Execution.ActionHierarchy, pProcessedActionIds As Generic.List(Of Guid), pResults As Generic.List(Of Io.FileType))
      Dim lCreatedReportDocumentName As String = String.Empty
      Dim lProcessedActionIds As Generic.List(Of Guid) = New Generic.List(Of Guid)

      lProcessedActionIds.AddRange(pProcessedActionIds)
      lProcessedActionIds.Add(pAction.Id)

      ' The current action's meta information is used without a null check, so it must not be
      ' Nothing. Other actions returning Nothing are skipped in the loop below.
      With pAction.GetReportDocumentCreationMetaInformation()
         ' A deriving action adds no type of its own and redirects the search to the referenced
         ' name. A fixed-type action adds its type and then searches for other actions that create
         ' the same name.
         If (.DerivesFileTypeFromReferencedReportDocument) Then
            lCreatedReportDocumentName = .ReferencedReportDocumentName
         Else
            lCreatedReportDocumentName = .Name

            If (Not pResults.Contains(.FileType)) Then pResults.Add(.FileType)
         End If
      End With

      ' Each unvisited creating action whose meta name equals the sought name either contributes
      ' its fixed type or is followed recursively to its own reference.
      For Each lAction As Action In pHierarchy.GetFlattenedHierarchy()
         If (TypeOf lAction Is ReportDocumentCreatingAction AndAlso Not lProcessedActionIds.Contains(lAction.Id)) Then
            ' GetReportDocumentCreationMetaInformation may be called several times for the same
            ' action here, so subclasses should return consistent results on each call.
            If (lAction.CastAs(Of ReportDocumentCreatingAction).GetReportDocumentCreationMetaInformation() IsNot Nothing AndAlso lAction.CastAs(Of ReportDocumentCreatingAction).GetReportDocumentCreationMetaInformation().Name = lCreatedReportDocumentName) Then
               With lAction.CastAs(Of ReportDocumentCreatingAction).GetReportDocumentCreationMetaInformation()
                  If (Not .DerivesFileTypeFromReferencedReportDocument) Then
                     If (Not pResults.Contains(.FileType)) Then pResults.Add(.FileType)
                  ElseIf (.DerivesFileTypeFromReferencedReportDocument) Then
                     CollectEffectiveCreatedReportDocumentFileTypes(DirectCast(lAction, ReportDocumentCreatingAction), pHierarchy, lProcessedActionIds, pResults)
                  End If
               End With
            End If
         End If
      Next
   End Sub
#End Region
#End Region

#Region "Nested types"
   ''' <summary>
   ''' The private constructor forces use of the two factories. FromNormal stores a fixed type with
   ''' an empty referenced name, and FromDerivedFileType stores Unknown with the derive flag set.
   ''' </summary>
   Protected Class ReportDocumentCreationMetaInformation
#Region "Properties"
      Friend ReadOnly Property Name As String = String.Empty
      Friend ReadOnly Property FileType As FileType = FileType.AdobePdfDocument
      Friend ReadOnly Property DerivesFileTypeFromReferencedReportDocument As Boolean = False
      Friend ReadOnly Property ReferencedReportDocumentName As String
#End Region

#Region "Constructors"
      Private Sub New(pName As String, pFileType As FileType, pDerivesFileTypeFromReferencedReportDocument As Boolean, pReferencedReportDocumentName As String)
         Me.Name = pName
         Me.FileType = pFileType
         Me.DerivesFileTypeFromReferencedReportDocument = pDerivesFileTypeFromReferencedReportDocument
         Me.ReferencedReportDocumentName = pReferencedReportDocumentName
      End Sub
#End Region

#Region "Factory methods"
      Friend Shared Function FromNormal(pName As String, pFileType As FileType) As ReportDocumentCreationMetaInformation
         Return New ReportDocumentCreationMetaInformation(pName, pFileType, False, String.Empty)
      End Function

      Friend Shared Function FromDerivedFileType(pName As String, pReferencedReportDocumentName As String) As ReportDocumentCreationMetaInformation
         Return New ReportDocumentCreationMetaInformation(pName, FileType.Unknown, True, pReferencedReportDocumentName)
      End Function
#End Region
   End Class

   ''' <summary>
   ''' An immutable pair of name and file type, set only through the constructor.
   ''' </summary>
   Friend Class CreatedReportDocumentInformation
#Region "Properties"
      Friend ReadOnly Property Name As String = String.Empty
      Friend ReadOnly Property FileType As FileType = FileType.AdobePdfDocument
#End Region

#Region "Constructors"
      Friend Sub New(pName As String, pFileType As FileType)
         Me.Name = pName
         Me.FileType = pFileType
      End Sub
#End Region
   End Class
#End Region
End Class
End Namespace
