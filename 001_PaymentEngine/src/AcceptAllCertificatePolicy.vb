' Supplies a certificate policy that passes a server certificate only when the reported problem
' code is zero.
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Namespace PaymentEngine

    Friend Class AcceptAllCertificatePolicy : Implements ICertificatePolicy

        ''' <summary>
        ''' The service point, certificate and request are not examined; only the problem code
        ''' decides.
        ''' </summary>
        Public Function CheckValidationResult(ByVal srvPoint As ServicePoint, ByVal certificate As X509Certificate, ByVal request As WebRequest, ByVal certificateProblem As Integer) As Boolean Implements ICertificatePolicy.CheckValidationResult
            ' Accept only certificates without validation problems
            Return certificateProblem = 0
        End Function

    End Class

End Namespace
