Namespace Processors
    ''' <summary>
    ''' The same helper as FennoTix.Helper, reached from inside Namespace Processors.
    ''' </summary>
    Public Class Helper
        Inherits FennoTix.Helper

    End Class
End Namespace
