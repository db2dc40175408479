Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Interop
''' <summary>
''' Base class for all COM objects
''' </summary>
Friend MustInherit Class ComObject
#Region "Events"
#End Region

#Region "Properties"
  ''' <summary>
  ''' Holds the Proxy object
  ''' </summary>
  Private m_ProxyObject As Object = Nothing
  ''' <summary>
  ''' Gets/Sets the Proxy object
  ''' </summary>
  Protected Overloads Property ProxyObject As Object
    Get
      Return Me.m_ProxyObject
    End Get
    Private Set(value As Object)
      Me.m_ProxyObject = value
    End Set
  End Property
  ''' <summary>
  ''' Gets the childobjects
  ''' </summary>
  Private ReadOnly Property ChildComObjects As New List(Of ComObject)
#End Region

#Region "Constructors"
  ''' <summary>
  ''' Creates a new Instance of a given ProxyObject
  ''' </summary>
  ''' <param name="pProxyObject">The ProxyObject</param>
  ''' <param name="pPrecondition">An action containing the precondition</param>
  Protected Sub New(ByVal pProxyObject As Object, Optional ByVal pPrecondition As Action = Nothing)
    ' The precondition runs before the proxy is stored. If it throws, no proxy is set.
    If pPrecondition IsNot Nothing Then
      pPrecondition()
    End If

    Me.ProxyObject = pProxyObject
  End Sub

  ''' <summary>
  ''' Creates a new Instance of a given ProxyObject
  ''' </summary>
  ''' <param name="pProxyObjectType">The Type of the ProxyObject</param>
  ''' <param name="pPrecondition">An action containing the precondition</param>
  Protected Sub New(ByVal pProxyObjectType As Type, Optional ByVal pPrecondition As Action = Nothing)
    ' Activator.CreateInstance is evaluated as an argument, so on this path the COM instance
    ' exists before the precondition runs.
    Me.New(Activator.CreateInstance(pProxyObjectType), pPrecondition)
  End Sub

  ''' <summary>
  ''' Creates a new Instance of a given ProxyObject
  ''' </summary>
  ''' <param name="pProxyObjectType">The Type of the ProxyObject</param>
  ''' <param name="pCloseMethodName">The name of the close method</param>
  ''' <param name="pPrecondition">An action containing the precondition</param>
  Protected Sub New(ByVal pProxyObjectType As Type, ByVal pCloseMethodName As String, Optional ByVal pPrecondition As Action = Nothing)
    'Create 2 new instances of the ProxyObject
    Dim NewInstance1 As Object = Nothing
    Dim NewInstance2 As Object = Nothing

    ' On this path the precondition runs before any instance is created.
    If pPrecondition IsNot Nothing Then
      pPrecondition()
    End If

    'Create the 2 instances and close the first one
    NewInstance1 = Activator.CreateInstance(pProxyObjectType)
    NewInstance2 = Activator.CreateInstance(pProxyObjectType)
    ' The first instance is closed through the named method and fully released. Only the second
    ' one is kept as the proxy.
    pProxyObjectType.InvokeMember(pCloseMethodName, BindingFlags.InvokeMethod, Nothing, NewInstance1, Nothing)

    'Finally release the close object
    If Marshal.IsComObject(NewInstance1) Then Marshal.FinalReleaseComObject(NewInstance1)
    Me.ProxyObject = NewInstance2
  End Sub
#End Region

#Region "Methods"
  ''' <summary>
  ''' Gets the type of a ProgId. Mono has no COM activation and throws NotImplementedException;
  ''' there the class that CreateObject finds for the ProgId (a stand-in) is taken.
  ''' </summary>
  Protected Shared Function GetTypeFromProgID(ByVal pProgId As String) As Type
    Try
      Return Type.GetTypeFromProgID(pProgId)
    Catch ex As NotImplementedException
      Return CreateObject(pProgId).GetType()
    End Try
  End Function

  ''' <summary>
  ''' Gets a property
  ''' </summary>
  ''' <param name="pName">The Name of the Property</param>
  ''' <param name="pArguments">The arguments</param>
  ''' <returns>
  ''' The value of the property
  ''' </returns>
  Protected Function GetComProperty(Of T)(ByVal pName As String, ByVal ParamArray pArguments() As Object) As T
    ' All access is late-bound by name, so a misspelled member fails only when called. After
    ' Release the proxy is Nothing and this line throws NullReferenceException.
    Dim Result As Object = Me.ProxyObject.GetType().InvokeMember(pName, BindingFlags.GetProperty, Nothing, Me.ProxyObject, pArguments)
    ' Object results are returned unconverted so COM references stay usable. Other types go
    ' through Convert.ChangeType, for example a numeric handle into Long.
    If GetType(T) Is GetType(Object) Then
      Return CType(Result, T)
    Else
      Return CType(Convert.ChangeType(Result, GetType(T)), T)
    End If
  End Function

  ''' <summary>
  ''' Sets a property
  ''' </summary>
  ''' <param name="pName">The Name of the Property</param>
  ''' <param name="pValue">The value to be set</param>
  Protected Sub SetComProperty(ByVal pName As String, ByVal pValue As Object)
    Me.ProxyObject.GetType().InvokeMember(pName, BindingFlags.SetProperty, Nothing, Me.ProxyObject, New Object() {pValue})
  End Sub

  ''' <summary>
  ''' Invokes a Method
  ''' </summary>
  ''' <param name="pName">The Name of the Method</param>
  ''' <param name="pArguments">The arguments</param>
  Protected Function InvokeComMethod(ByVal pName As String, ByVal ParamArray pArguments() As Object) As Object
    Return Me.ProxyObject.GetType().InvokeMember(pName, BindingFlags.InvokeMethod, Nothing, Me.ProxyObject, pArguments)
  End Function

  ''' <summary>
  ''' Releases the Proxy object
  ''' </summary>
  Protected Sub Release()
    If Me.ProxyObject IsNot Nothing Then
      'Release the childobjects
      For Each ChildComObject As ComObject In Me.ChildComObjects
        ChildComObject.Release()
      Next

      'Release the proxyobject
      If Marshal.IsComObject(Me.ProxyObject) Then Marshal.FinalReleaseComObject(Me.ProxyObject)
      Me.ProxyObject = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Registers a ComObject as child of the current object
  ''' </summary>
  ''' <param name="pChildObject">The child object</param>
  Protected Sub RegisterChildObject(ByVal pChildObject As ComObject)
    ' Registered children are released together with this object.
    Me.ChildComObjects.Add(pChildObject)
  End Sub
#End Region

End Class
End Namespace
