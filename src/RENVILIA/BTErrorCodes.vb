Namespace RENVILIA

    ''' <summary>
    ''' Values for BTProgressMonitor.ErrorCode, where 0 means no error.
    ''' </summary>
    Friend Enum BTErrorCodes
        NoError = 0
    End Enum
End Namespace
