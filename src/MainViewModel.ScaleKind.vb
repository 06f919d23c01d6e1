' Declares a private Linear-or-Ratio enum nested inside MainViewModel.
Partial Public Class MainViewModel

    ''' <summary>
    ''' Explicit values pin the underlying integers to 0 and 1.
    ''' </summary>
    Private Enum ScaleKind As Integer
        Linear = 0
        Ratio = 1
    End Enum

End Class
