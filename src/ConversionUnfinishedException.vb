''' <summary>
''' Thrown by BuildRom once a step has reported its failure to the progress window, so that the
''' remaining steps are left out.
''' </summary>
Public Class ConversionUnfinishedException
    Inherits Exception
End Class
