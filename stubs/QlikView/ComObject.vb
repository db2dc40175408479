' Part of the stand-in for the QlikView desktop program (see Application.vb). There is no COM
' here, so this file plays its part: every object the stand-in hands out is wrapped in a proxy
' that answers a cast to any interface the object names (as QueryInterface would, whichever
' assembly declares that interface) and calls the object's own member of the same name, as a
' late-bound COM call would.
Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies

Namespace QlikView.StandIn

  ''' <summary>An object of the stand-in program; InterfaceNames are the interfaces it answers to.</summary>
  Public MustInherit Class ComObject
    Inherits MarshalByRefObject

    Protected Friend MustOverride ReadOnly Property InterfaceNames As String()

    Friend Shared Function Wrap(pValue As Object) As Object
      If TypeOf pValue Is ComObject AndAlso Not RemotingServices.IsTransparentProxy(pValue) Then
        Return New ComObjectProxy(DirectCast(pValue, ComObject)).GetTransparentProxy()
      End If
      If TypeOf pValue Is Object() Then Return DirectCast(pValue, Object()).Select(Function(pItem) Wrap(pItem)).ToArray()
      Return pValue
    End Function

    Friend Shared Function Unwrap(pValue As Object) As Object
      If pValue IsNot Nothing AndAlso RemotingServices.IsTransparentProxy(pValue) Then
        Dim lProxy As ComObjectProxy = TryCast(RemotingServices.GetRealProxy(pValue), ComObjectProxy)
        If lProxy IsNot Nothing Then Return lProxy.Target
      End If
      Return pValue
    End Function

  End Class

  Friend Class ComObjectProxy
    Inherits RealProxy
    Implements IRemotingTypeInfo

    Friend ReadOnly Target As ComObject

    Friend Sub New(pTarget As ComObject)
      MyBase.New(pTarget.GetType())
      Target = pTarget
    End Sub

    Public Property TypeName As String Implements IRemotingTypeInfo.TypeName

    Public Function CanCastTo(pType As Type, pObject As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
      Return pType.IsInstanceOfType(Target) OrElse (pType.IsInterface AndAlso Target.InterfaceNames.Contains(pType.Name))
    End Function

    Public Overrides Function Invoke(pMessage As IMessage) As IMessage
      Dim lCall As IMethodCallMessage = DirectCast(pMessage, IMethodCallMessage)
      Dim lCalled As MethodInfo = TryCast(lCall.MethodBase, MethodInfo)
      Dim lMethod As MethodInfo = Target.GetType().GetMethods(BindingFlags.Public Or BindingFlags.Instance).FirstOrDefault(Function(pMethod) pMethod.Name = lCall.MethodName AndAlso pMethod.GetParameters().Length = lCall.ArgCount)
      Try
        If lMethod Is Nothing Then
          Throw New MissingMemberException($"The QlikView stand-in's {Target.GetType().Name} has no member {lCall.MethodName} with {lCall.ArgCount} argument(s).")
        End If
        Dim lParameters As ParameterInfo() = lMethod.GetParameters()
        Dim lArguments As Object() = lCall.Args.Select(Function(pArgument, pIndex) ConvertTo(ComObject.Unwrap(pArgument), lParameters(pIndex).ParameterType)).ToArray()
        Dim lResult As Object = lMethod.Invoke(Target, lArguments)
        If lCalled IsNot Nothing AndAlso lCalled.ReturnType IsNot GetType(Void) Then lResult = ConvertTo(lResult, lCalled.ReturnType)
        Return New ReturnMessage(ComObject.Wrap(lResult), Nothing, 0, lCall.LogicalCallContext, lCall)
      Catch lException As TargetInvocationException
        Return New ReturnMessage(lException.InnerException, lCall)
      Catch lException As Exception
        Return New ReturnMessage(lException, lCall)
      End Try
    End Function

    Private Shared Function ConvertTo(pValue As Object, pType As Type) As Object
      ' An optional argument left out of a COM call arrives as Missing.
      If pValue Is Reflection.Missing.Value Then Return Nothing
      If pValue Is Nothing OrElse pType.IsInstanceOfType(pValue) OrElse Not (pType.IsPrimitive OrElse pType Is GetType(String)) Then Return pValue
      Return Convert.ChangeType(pValue, pType, Globalization.CultureInfo.InvariantCulture)
    End Function

  End Class

End Namespace
