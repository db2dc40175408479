' Groups the identifiers of master objects with those of each sheet's objects, handing the
' per-sheet lists out read-only.
Namespace Connectors.QlikSense.Model
Friend Class QsGenericObjectIdentifierCollection

#Region "Instantiation"

  Friend Sub New(ByVal pMasterObjectIdentifiers As IEnumerable(Of QsGenericObjectIdentifier),
                 ByVal pObjectIdentifiersBySheet As Dictionary(Of QsSheet, List(Of QsGenericObjectIdentifier)))
    ' Each sheet's list is wrapped, not copied, in a ReadOnlyCollection, so later changes to a
    ' caller's list show through; the dictionary itself is a new one wrapped in a
    ' ReadOnlyDictionary, so the set of sheets is fixed at construction.
    Dim lObjectIdentifiersBySheet As New Dictionary(Of QsSheet, IEnumerable(Of QsGenericObjectIdentifier))
    ' Master identifiers are kept as given, without a read-only wrapper.
    _MasterObjectIdentifiers = pMasterObjectIdentifiers
    For Each lPair In pObjectIdentifiersBySheet
      lObjectIdentifiersBySheet.Add(lPair.Key, New ObjectModel.ReadOnlyCollection(Of QsGenericObjectIdentifier)(lPair.Value))
    Next
    _ObjectIdentifiersBySheet = New ObjectModel.ReadOnlyDictionary(Of QsSheet, IEnumerable(Of QsGenericObjectIdentifier))(lObjectIdentifiersBySheet)
  End Sub

#End Region

#Region "MasterObjectIdentifiers"

  Private _MasterObjectIdentifiers As IEnumerable(Of QsGenericObjectIdentifier) = Nothing
  Friend ReadOnly Property MasterObjectIdentifiers As IEnumerable(Of QsGenericObjectIdentifier)
    Get
      Return _MasterObjectIdentifiers
    End Get
  End Property

#End Region

#Region "ObjectIdentifiersBySheet"

  Private _ObjectIdentifiersBySheet As ObjectModel.ReadOnlyDictionary(Of QsSheet, IEnumerable(Of QsGenericObjectIdentifier)) = Nothing
  Friend ReadOnly Property ObjectIdentifiersBySheet As ObjectModel.ReadOnlyDictionary(Of QsSheet, IEnumerable(Of QsGenericObjectIdentifier))
    Get
      Return _ObjectIdentifiersBySheet
    End Get
  End Property

#End Region

End Class
End Namespace
