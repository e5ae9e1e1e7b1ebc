' Numbers message kinds from zero, from plain text through errors, commands, results and image
' entries.
Namespace RENVILIA

    Friend Enum SEMessageType
        mtPlainText = 0
        mtMessage
        mtWarning
        mtError
        mtCommand
        mtHistory
        mtResult
        mtROutput
        mtSyntax
        mtImagePath
        mtImageCaption
        mtInformation
    End Enum
End Namespace
