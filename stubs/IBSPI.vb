' Stand-in for IBSPI, the host program's payment plug-in contract, which no registry serves.

Namespace IBSPI

    Public Interface IIBSPI
        Inherits J2BasePI.iJ2BasePI
    End Interface

    Public Interface iEPayments
        ''' <summary>The payment data that the host hands in.</summary>
        Property PaymentData As XElement
        ReadOnly Property EPaymentFile As IO.FileInfo
        ReadOnly Property IBAN As String
        ReadOnly Property BIC As String
        Function GenerateEPaymentFile() As Boolean
    End Interface

End Namespace
