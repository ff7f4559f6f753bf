Imports System.ServiceModel
Imports elteTra

Public Module ModulBinding

    ''' <summary>
    ''' Builds a BasicHttpBinding whose message and buffer limits are raised to Int32.MaxValue, so
    ''' very large service responses are accepted. With the default arguments, security is None and
    ''' no client credential is sent. The result is Nothing if construction throws.
    ''' </summary>
    Public Function getBindingWebService(ByVal bindingName As String, Optional ByVal securityMode As BasicHttpSecurityMode = BasicHttpSecurityMode.None, Optional ByVal clientCredentialType As HttpClientCredentialType = HttpClientCredentialType.None) As BasicHttpBinding

        Dim timeout = New TimeSpan(0, 1, 0)

        getBindingWebService = Nothing

        Try
            Dim binding As New BasicHttpBinding() With {
                .Name = bindingName,
                .MaxBufferSize = Int32.MaxValue,
                .MaxBufferPoolSize = Int32.MaxValue,
                .MaxReceivedMessageSize = Int32.MaxValue}


            Dim quotas = binding.ReaderQuotas
            ' Nesting depth and bytes per read stay bounded at 64 and 8192, while the other reader
            ' quotas are opened to the maximum.
            quotas.MaxDepth = 64
            quotas.MaxStringContentLength = Int32.MaxValue
            quotas.MaxArrayLength = Int32.MaxValue
            quotas.MaxBytesPerRead = 8192
            quotas.MaxNameTableCharCount = Int32.MaxValue


            With binding.Security
                .Mode = securityMode
                .Transport.ClientCredentialType = clientCredentialType
            End With

            getBindingWebService = binding

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function


End Module
