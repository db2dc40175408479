' Tracks when an alert last fired and when each of its individual values last fired, and checks
' whether a value is still silenced. Both UpdateStatistics overloads load or create the alert's
' single statistics record, stamp the current UTC time and persist. They do this while holding a
' per-alert lock built from a shared id list that GeneralLock guards. IsValueSilenced reads the
' same record without that lock and never persists.
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Threading

Namespace Persistency.Entities


#Region "AlertStatistics"

  Partial Friend Class AlertStatistics
    Inherits RootEntity


#Region "Fields"

    <EntityProperty(EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion)>
    Friend Property Alert As Alert = Nothing

    ''' <summary>
    ''' Starts at DateTime.MaxValue. Only the id-only UpdateStatistics overload sets it; the
    ''' value-list overload stamps TriggeredValues entries instead.
    ''' </summary>
    <EntityProperty()>
    Friend Property LastTriggerDateTimeUtc As DateTime = DateTime.MaxValue

    <ChildEntityList()>
    Friend ReadOnly Property TriggeredValues As New EntityList(Of TriggeredAlertValue)

#End Region

#Region "Construction"


#End Region

#Region "Methods"

    ''' <summary>
    ''' Spins until the id can be claimed. The check and the add run under GeneralLock, and the 50
    ''' ms sleep happens after that lock is released so the current holder can reach
    ''' UnlockAlertStatistics.
    ''' </summary>
    Private Shared Sub LockAlertStatistics(pAlertId As Guid)
      Do
        Using GeneralLock.CreateLock
          If Not LockedAlertIds.Contains(pAlertId) Then
            LockedAlertIds.Add(pAlertId)
            Exit Do
          End If
        End Using
        System.Threading.Thread.Sleep(50)
      Loop
    End Sub

    ''' <summary>
    ''' Both update methods call this from Finally; a missed call would leave every later caller for
    ''' that id spinning forever.
    ''' </summary>
    Private Shared Sub UnlockAlertStatistics(pAlertId As Guid)
      Using GeneralLock.CreateLock
        LockedAlertIds.Remove(pAlertId)
      End Using
    End Sub

    Friend Shared Sub UpdateStatistics(pAlertId As Guid)
      Dim lAlert As Alert = Nothing
      Dim lStatistics As AlertStatistics = Nothing

      LockAlertStatistics(pAlertId)
      Try
        lAlert = RuntimeContext.Repository.QueryEntity(Of Alert)(pAlertId)
        ' Finds the record whose Alert matches the id, giving Nothing when none exists and the
        ' first one when several do.
        lStatistics = RuntimeContext.Repository.QueryEntities(Of AlertStatistics)(New EntityPropertyQueryCondition(NameOf(Alert), EntityPropertyQueryOperator.Equals, pAlertId)).FirstOrDefault

        If lStatistics Is Nothing Then
          lStatistics = New AlertStatistics
          lStatistics.Alert = lAlert
        End If

        lStatistics.LastTriggerDateTimeUtc = DateTime.UtcNow
        lStatistics.Persist()

      Finally
        UnlockAlertStatistics(pAlertId)
      End Try

    End Sub

    Friend Shared Sub UpdateStatistics(pAlertId As Guid, pTriggeredValues As IEnumerable(Of String))
      Dim lAlert As Alert = Nothing
      Dim lStatistics As AlertStatistics = Nothing
      Dim lTriggeredValue As TriggeredAlertValue = Nothing

      LockAlertStatistics(pAlertId)
      Try
        lAlert = RuntimeContext.Repository.QueryEntity(Of Alert)(pAlertId)
        lStatistics = RuntimeContext.Repository.QueryEntities(Of AlertStatistics)(New EntityPropertyQueryCondition(NameOf(Alert), EntityPropertyQueryOperator.Equals, pAlertId)).FirstOrDefault

        If lStatistics Is Nothing Then
          lStatistics = New AlertStatistics
          lStatistics.Alert = lAlert
        End If

        ' Duplicate input strings reuse the same entry, which is found by a linear search on
        ' Value. All changes are saved by the single Persist after the loop.
        For Each lValue In pTriggeredValues
          lTriggeredValue = Nothing
          For Each lTV In lStatistics.TriggeredValues
            If lTV.Value = lValue Then lTriggeredValue = lTV : Exit For
          Next
          If lTriggeredValue Is Nothing Then
            lTriggeredValue = New TriggeredAlertValue()
            lTriggeredValue.Value = lValue
            lStatistics.TriggeredValues.Add(lTriggeredValue)
          End If
          lTriggeredValue.LastTriggerDateTimeUtc = DateTime.UtcNow
        Next

        lStatistics.Persist()

      Finally
        UnlockAlertStatistics(pAlertId)
      End Try

    End Sub
    Friend Shared Function IsValueSilenced(pAlertId As Guid, pValue As String) As Boolean
      Dim lAlert As Alert = Nothing
      Dim lStatistics As AlertStatistics = Nothing

      lAlert = RuntimeContext.Repository.QueryEntity(Of Alert)(pAlertId)
      lStatistics = RuntimeContext.Repository.QueryEntities(Of AlertStatistics)(New EntityPropertyQueryCondition(NameOf(Alert), EntityPropertyQueryOperator.Equals, pAlertId)).FirstOrDefault

      If lStatistics Is Nothing Then
        lStatistics = New AlertStatistics
        lStatistics.Alert = lAlert
      End If

      For Each lTV In lStatistics.TriggeredValues
        If lTV.Value = pValue Then
          ' A value is silenced while now is before its last trigger plus the alert's
          ' SilencePeriod. A value stamped 5 minutes ago under a 15-minute period gives True, and
          ' one stamped 20 minutes ago gives False. Values never recorded give False.
          If DateTime.UtcNow < lTV.LastTriggerDateTimeUtc.Add(lAlert.SilencePeriod) Then Return True
        End If
      Next

      Return False
    End Function

#End Region


#Region "Static Members"

    Private Shared ReadOnly _GeneralLock As New Lockable
    Private Shared ReadOnly Property GeneralLock As Lockable
      Get
        Return _GeneralLock
      End Get
    End Property
    Private Shared ReadOnly _LockedAlertIds As New List(Of Guid)
    Private Shared ReadOnly Property LockedAlertIds As List(Of Guid)
      Get
        Return _LockedAlertIds
      End Get
    End Property

#End Region

  End Class

#End Region

End Namespace
