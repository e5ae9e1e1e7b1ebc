' Base for commands: holds licence-requirement flags, the message log and the parameters, and
' acquires an ESRI licence when one is required and not yet held; Calculate returns False unless a
' subclass overrides it.
Option Explicit On

Namespace RENVILIA
	Friend Class CmdBase
		Protected bRequiresR As Boolean = False, bRequiresESRI As Boolean = True
		Protected bHasR As Boolean = False, bHasESRI As Boolean = False
		Protected MsgLog As UTMessageLog
		Protected ParameterArray() As String

		Friend Sub New()

		End Sub

		Protected Sub LicensesAcquire()
			' Failure is logged and sets the global G_ERROR rather than throwing; MsgLog must be
			' assigned before this runs.
			If bRequiresESRI AndAlso Not G_HAS_ESRI_LICENSE Then
				If ESRILicenseConsume() Then
					MsgLog.AddMessage("Acquired ESRI ArcView license", SEMessageType.mtInformation)
				Else
					MsgLog.AddMessage("ESRI ArcView license could not be acquired", SEMessageType.mtError)
					G_ERROR = True
				End If
			End If
		End Sub

		Friend Overridable Function Calculate(ByRef Parameters() As String, ByRef Arguments() As String) As Boolean

		End Function

	End Class
End Namespace
