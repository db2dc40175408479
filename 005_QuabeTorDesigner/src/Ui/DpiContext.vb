Namespace Ui
	''' <summary>
	''' Converts 96-DPI design sizes, fonts and images to the form's current DeviceDpi and back.
	''' </summary>
	Friend Class DpiContext
		Private _Form As BaseForm = Nothing
		Private ReadOnly Property Form As BaseForm
			Get
				Return Me._Form
			End Get
		End Property
		Private _CachedDpi As Integer = 96
		Private Property CachedDpi As Integer
			Get
				Return Me._CachedDpi
			End Get
			Set(ByVal pValue As Integer)
				Me._CachedDpi = pValue
			End Set
		End Property

		Friend Sub New(ByVal pForm As BaseForm)
			Me._Form = pForm
			' Reads the form's DPI at once, so scaling is correct before any later UpdateCache
			' call.
			Me.UpdateCache()
		End Sub

		''' <summary> Re-checks the DPI settings of this device. </summary>
		''' <returns>TRUE, if DPI settings changed - FALSE otherwise.</returns>
		Friend Function UpdateCache() As Boolean
			Dim newDpi As Integer = 96
			newDpi = Me.Form.DeviceDpi
			' Returns False when the DPI is unchanged, so callers can skip a relayout.
			If newDpi = Me.CachedDpi Then
				Return False
			End If
			Me.CachedDpi = newDpi
			Return True
		End Function

		''' <summary>
		''' Scales the specified un-scaled amount.
		''' </summary>
		''' <param name="pNativeAmount">The un-scaled amount.</param>
		''' <returns>The scaled amount.</returns>
		Friend Function Scale(ByVal pNativeAmount As Single) As Integer
			' The result is floored, not rounded: at 144 DPI (factor 1.5), 5 becomes 7.5 and then
			' 7.
			Return Convert.ToInt32(Math.Floor(Convert.ToDecimal(pNativeAmount * Convert.ToSingle(Me.GetScaleFactor()))))
		End Function

		''' <summary>
		''' Un-scales the specified scaled amount.
		''' </summary>
		''' <param name="pScaledAmount">The scaled amount.</param>
		''' <returns>The un-scaled amount.</returns>
		Friend Function Unscale(ByVal pScaledAmount As Single) As Single
			Return pScaledAmount / Convert.ToSingle(Me.GetScaleFactor())
		End Function

		''' <summary>
		''' Scales the specified un-scale font.
		''' </summary>
		''' <param name="pNativeFont">The un-scaled font.</param>
		''' <returns>The scaled font.</returns>
		Friend Function Scale(ByVal pNativeFont As Drawing.Font) As Drawing.Font
			Return New System.Drawing.Font(pNativeFont.FontFamily, Convert.ToSingle(Me.GetScaleFactor()) * pNativeFont.Size, pNativeFont.Style)
		End Function

		''' <summary>
		''' Gives the control the scaled copy of the un-scaled font, which is disposed, and disposes
		''' the scaled font that pAppliedFont held before; pAppliedFont then holds the new one.
		''' </summary>
		Friend Sub ApplyScaledFont(ByVal pControl As System.Windows.Forms.Control, ByRef pAppliedFont As Drawing.Font, ByVal pNativeFont As Drawing.Font)
			Dim previousFont As Drawing.Font = pAppliedFont
			pAppliedFont = Me.Scale(pNativeFont)
			pNativeFont.Dispose()
			pControl.Font = pAppliedFont
			If previousFont IsNot Nothing Then previousFont.Dispose()
		End Sub

		''' <summary>
		''' Adjusts the specified image to the currently set DPI.
		''' </summary>
		''' <param name="pImage">The image to scale.</param>
		''' <returns>The scaled image.</returns>
		Friend Function Scale(ByVal pImage As System.Drawing.Image) As System.Drawing.Image
			Dim newImage As System.Drawing.Bitmap = Nothing

			' no scaling neccessary at all
			If Me.GetScaleFactor() = 1 Then
				Return pImage
			End If

			' otherwise: scale it up/down
			newImage = New System.Drawing.Bitmap(Convert.ToInt32(New Decimal(pImage.Width) * Me.GetScaleFactor()), Convert.ToInt32(New Decimal(pImage.Height) * Me.GetScaleFactor()))
			Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(newImage)
				g.DrawImage(pImage, 0, 0, newImage.Width, newImage.Height)
			End Using
			Return newImage
		End Function

		Private Function GetScaleFactor() As Decimal
			' Example: 120 DPI / 96 = 1.25; 192 DPI gives 2.
			Return New Decimal(Me.CachedDpi) / 96
		End Function
	End Class
End Namespace
