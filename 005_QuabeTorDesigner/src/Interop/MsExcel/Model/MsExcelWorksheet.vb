' Wraps one Excel worksheet COM object so the worksheet collection can register it as a child.
Namespace Interop.MsExcel.Model

    Friend Class MsExcelWorksheet : Inherits ComObject

#Region "constructors"

        Friend Sub New(pProxyObject As Object)

            MyBase.New(pProxyObject, Nothing)
        End Sub

#End Region

    End Class

End Namespace
