Namespace Global.DLL_Error_Log
    ''' <summary>
    ''' Declares a public class with no members, so it keeps no state.
    ''' </summary>
    Public Class clsErrorLog
    End Class
End Namespace
