Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace [Interface]

	''' <summary>
	''' Depth-first lookups over a control tree. Results are kept in fields, so they carry over
	''' between calls on the same instance.
	''' </summary>
	Friend Class Misc

		Private items As New ArrayList
		Private foundControl As Control

		Friend Function RecursiveFindControl(ByVal name As String, ByVal containerControl As Control) As Control

			Dim ctrl As Control

			' Children of a matching control are not searched. When several controls match, the
			' last one found in traversal order is returned. An empty name matches no control.
			For Each ctrl In containerControl.Controls
				If name <> "" AndAlso ctrl.ID = name Then
					foundControl = ctrl
				Else
					RecursiveFindControl(name, ctrl)
				End If
			Next

			Return foundControl

		End Function

		Friend Function RecursiveFindControl(ByVal type As Type, ByVal containerControl As Control) As Control

			Dim ctrl As Control

			For Each ctrl In containerControl.Controls
				' Object.ToString gives the full type name, so only that exact type matches and
				' derived types do not.
				If ctrl.ToString() = type.FullName Then
					foundControl = ctrl
				Else
					RecursiveFindControl(type, ctrl)
				End If
			Next

			Return foundControl

		End Function

		Friend Function RecursiveFindControls(ByVal type As Type, ByVal containerControl As Control) As Control()

			Dim ctrl As Control

			For Each ctrl In containerControl.Controls
				If ctrl.ToString() = type.FullName Then
					' items is never cleared, so each call's results are added to those of earlier
					' calls.
					items.Add(ctrl)
				Else
					RecursiveFindControls(type, ctrl)
				End If
			Next

			Return CType(items.ToArray(type), Control())

		End Function

	End Class

End Namespace
