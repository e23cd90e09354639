Namespace Processors
    ''' <summary>
    ''' This class declares no members, so it exposes only what Object provides.
    ''' </summary>
    Public Class Helper

    End Class
End Namespace
