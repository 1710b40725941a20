Namespace SollaRio

    ''' <summary>
    ''' The product numbers that licence keys are issued for.
    ''' </summary>
    Public Class ProductCodes
        Public Const OCP As UInt16 = 10005
    End Class

End Namespace
