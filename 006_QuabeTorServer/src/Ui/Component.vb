' Component is the abstract base for UI pieces that render themselves as HTML fragments. Each
' instance gets a fresh Guid, a parent link, a visibility flag and reflection-based event
' dispatch. The constructor registers the instance in the request context's CreatedComponents when
' a context exists, and ForceUpdate adds it to UpdatedComponents. Subclasses write markup through
' the two Append methods, and ToOuterHtmlCode and ToInnerHtmlCode wrap those in a StringBuilder.
' m_Parent is written only through SetParent, and the ancestor queries walk that Parent chain
' upward.
Imports System.Text

Namespace Ui
  ''' <summary>
  ''' This class exists to separate the rendering and event capabilites from the data
  ''' </summary>
  Friend MustInherit Class Component
    Inherits Data.BaseObject

    Private m_Parent As Control = Nothing
    Private m_Visible As ComponentScalarProperty(Of Boolean) = New ComponentScalarProperty(Of Boolean)(Me, True, True)

    Friend MustOverride Sub AppendOuterHtmlCode(ByVal pCodeBuilder As StringBuilder)
    Friend MustOverride Sub AppendInnerHtmlCode(ByVal pCodeBuilder As StringBuilder)

    ''' <summary>
    ''' Each instance gets a new Guid. TextLiteral uses it as the HTML element id, and
    ''' SetComponentContentClientInstruction sends it as ComponentId, so the two must match.
    ''' </summary>
    Private _Id As Guid = Guid.NewGuid
    ''' <summary>
    ''' Defaults to OuterHtml. Because UpdateScope is Overridable, a subclass can report InnerHtml
    ''' instead, which decides which render method SetComponentContentClientInstruction calls.
    ''' </summary>
    Private _UpdateScope As ComponentUpdateScope = ComponentUpdateScope.OuterHtml

    Friend ReadOnly Property Id As Guid
      Get
        Return _Id
      End Get
    End Property

    Friend ReadOnly Property Parent As Control
      Get
        Return m_Parent
      End Get
    End Property

    ''' <summary>
    ''' Read from the request context rather than the parent chain, so it depends on a current
    ''' request, not on where the component sits in the tree.
    ''' </summary>
    Friend ReadOnly Property Page As Page
      Get
        Return Services.UiServiceRequestContext.Page
      End Get
    End Property

    Friend Overridable ReadOnly Property UpdateScope As ComponentUpdateScope
      Get
        Return _UpdateScope
      End Get
    End Property

    Friend Overridable Property Visible As Boolean
      Get
        Return m_Visible.Value
      End Get
      Set(ByVal pValue As Boolean)
        m_Visible.Value = pValue
      End Set
    End Property

    ''' <summary>
    ''' Components built while no request context exists are not recorded anywhere.
    ''' </summary>
    Protected Sub New()
      If Services.UiServiceRequestContext.DoesExist Then
        Services.UiServiceRequestContext.CreatedComponents.Add(Me)
      End If
    End Sub

    Friend Function ToOuterHtmlCode() As String
      Dim lCodeBuilder As StringBuilder = New StringBuilder
      AppendOuterHtmlCode(lCodeBuilder)
      Return lCodeBuilder.ToString
    End Function

    Friend Function ToInnerHtmlCode() As String
      Dim lCodeBuilder As StringBuilder = New StringBuilder
      AppendInnerHtmlCode(lCodeBuilder)
      Return lCodeBuilder.ToString
    End Function

    ''' <summary>
    ''' Starts at the immediate parent and returns the nearest ancestor of type T. It returns
    ''' Nothing when no ancestor matches or when there is no parent.
    ''' </summary>
    Friend Function GetParent(Of T As Control)() As T
      Dim lParent As Control = Parent
      Dim lResult As T

      Do Until lParent Is Nothing
        If TypeOf lParent Is T Then
          lResult = lParent
          Exit Do
        End If
        lParent = lParent.Parent
      Loop

      Return lResult
    End Function

    ''' <summary>
    ''' Ancestors are listed nearest first. A component without a parent gets an empty list.
    ''' </summary>
    Friend Function GetParents() As IEnumerable(Of Control)
      Dim lParent As Control = Parent
      Dim lResult As List(Of Control) = New List(Of Control)

      Do Until lParent Is Nothing
        lResult.Add(lParent)
        lParent = lParent.Parent
      Loop

      Return lResult
    End Function

    ''' <summary>
    ''' Filters GetParents by type and keeps its nearest-first order.
    ''' </summary>
    Friend Function GetParents(Of T As Control)() As IEnumerable(Of T)
      Dim lResult As List(Of T) = New List(Of T)

      For Each lParent In GetParents()
        If TypeOf lParent Is T Then lResult.Add(lParent)
      Next

      Return lResult
    End Function

    ''' <summary>
    ''' Assigns the private m_Parent by matching the field name through reflection. If that field
    ''' were renamed, nothing would match and the parent would silently stay unchanged.
    ''' </summary>
    Protected Shared Sub SetParent(ByVal pComponent As Component, ByVal pParent As Control)
      For Each lField In GetType(Component).GetFields(System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance)
        If lField.Name = "m_Parent" Then lField.SetValue(pComponent, pParent)
      Next
    End Sub

    ''' <summary>
    ''' The name comes in as a string and is matched to a non-public instance event. An unknown name
    ''' does nothing. The VB backing field "&lt;name&gt;Event" is then searched for up the base-type
    ''' chain.
    ''' </summary>
    Friend Sub HandleEvent(ByVal pName As String, ByVal pSender As String, ByVal pParameter As String)
      Dim lComponentClass As Type = Nothing
      Dim lEventField As System.Reflection.FieldInfo = Nothing
      Dim lEvent As System.Reflection.EventInfo = Nothing
      Dim lEventDelegate As MulticastDelegate = Nothing
      Dim lSearchClass As Type = Nothing
      Dim lParameters As List(Of Object) = New List(Of Object)

      lComponentClass = Me.GetType
      lEvent = lComponentClass.GetEvent(pName, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)

      If lEvent IsNot Nothing Then
        lSearchClass = lComponentClass
        Do
          ' Reaching Object without finding the backing field ends the call silently.
          If lSearchClass Is GetType(Object) Then Exit Sub
          lEventField = lSearchClass.GetField(pName & "Event", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
          If lEventField IsNot Nothing Then Exit Do
          lSearchClass = lSearchClass.BaseType
        Loop

        ' A handler with (sender, e) gets pSender and pParameter, both as strings. A one-argument
        ' handler gets only pSender, a parameterless one gets nothing, and more than two arguments
        ' throws.
        Select Case lEvent.EventHandlerType.GetMethod("Invoke").GetParameters.Count
          Case 1 'Sender
            lParameters.Add(pSender)
          Case 2 'Sender, EventArgs
            lParameters.Add(pSender)
            lParameters.Add(pParameter)
          Case Is > 2
            Throw New Exception("The event declaration '" & pName & "' of type '" & Me.GetType.Name & "' has an invalid signature.")
        End Select

        ' A null delegate means nobody subscribed, so no handler runs.
        lEventDelegate = lEventField.GetValue(Me)
        If lEventDelegate IsNot Nothing Then
          For Each lCallback In lEventDelegate.GetInvocationList
            ' Each subscriber is invoked separately through MethodInfo.Invoke. An exception is
            ' wrapped in TargetInvocationException and skips the remaining subscribers.
            lCallback.Method.Invoke(lCallback.Target, lParameters.ToArray)
          Next
        End If
      End If
    End Sub

    ''' <summary>
    ''' Unlike the constructor, this does not check DoesExist before touching the context.
    ''' </summary>
    Protected Sub ForceUpdate()
      Services.UiServiceRequestContext.UpdatedComponents.Add(Me)
    End Sub

  End Class
End Namespace
